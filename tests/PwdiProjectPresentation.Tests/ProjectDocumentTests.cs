using System.IO;
using System.Net;
using PwdiProject;
using SolriLia;
using Xunit;

namespace PwdiProjectPresentation.Tests
{
    public class ProjectDocumentTests
    {
        [Fact]
        public void OpensSavesReloadsLocksAndUnlocksAProjectStoredInTheDms()
        {
            using (var host = new HostFixture())
            {
                var pdm = new ProjectDocumentManager();
                // On failure, the recorded messages are joined into the assertion text to show why
                // the open failed.
                Assert.True(pdm.OpenProject(host.ProjectOdmaid, null, true), string.Join("; ", host.Messages));
                ProjectDocument project = pdm.CurrentProject;
                Assert.Equal("Tower", project.Name);
                // The project file sits in Proj, whose .project id is 1, so the last-used folder
                // is F1.
                Assert.Equal(@"::ODMA\DMS\F1!Cds", pdm.LastUsedProjectFolderOdmaId);
                Assert.False(project.CheckedOut);

                Assert.Equal(HttpStatusCode.OK, project.BeginUpdate());
                Assert.True(project.CheckedOut);
                // The checkout is recorded for alice, the DMS_USER set by HostFixture.
                Assert.Contains("outuser=alice", host.ServerProps);

                project.Project.Add(new ProjectFolder { Name = "Publish", FolderRole = FolderRole.PublishFolder });
                // EndUpdate(true) stores the added Publish folder and checks the project in.
                Assert.Equal(HttpStatusCode.OK, project.EndUpdate(true));
                Assert.False(project.CheckedOut);
                Assert.Contains("state=in", host.ServerProps);

                var onServer = new Project(Path.Combine(host.ProjectDir, "Tower" + Project.Ext));
                onServer.Load();
                Assert.Contains(onServer.Folders, f => f.Name == "Publish");

                // A second EndUpdate without a matching BeginUpdate is answered with
                // NotAcceptable.
                Assert.Equal(HttpStatusCode.NotAcceptable, project.EndUpdate(true));
                // Reload(false) brings back the stored state, which now includes Publish.
                Assert.Equal(HttpStatusCode.OK, project.Reload(false));
                Assert.Contains(project.Project.Folders, f => f.Name == "Publish");
            }
        }

        [Fact]
        public void AnInnerLockerLeavesTheOuterLockInPlace()
        {
            using (var host = new HostFixture())
            {
                var pdm = new ProjectDocumentManager();
                Assert.True(pdm.OpenProject(host.ProjectOdmaid, null, true));
                ProjectDocument project = pdm.CurrentProject;
                Assert.Equal(HttpStatusCode.OK, project.BeginUpdate());

                // The locker is opened while the outer BeginUpdate still holds the checkout.
                using (var locker = new PwdiProjectPresentation.ProjectLocker(project))
                {
                    Assert.True(locker.Locked);
                    project.Project.Add(new ProjectFolder { Name = "Inner", FolderRole = FolderRole.PublishFolder });
                    locker.NeedUpdate = true;
                }
                // Disposing the inner locker with NeedUpdate set neither checks in nor releases
                // the outer checkout.
                Assert.True(project.CheckedOut);
                Assert.Contains("state=out", host.ServerProps);

                // Only the outer EndUpdate checks the project in and stores the folder added under
                // the locker.
                Assert.Equal(HttpStatusCode.OK, project.EndUpdate(true));
                Assert.Contains("state=in", host.ServerProps);
                var onServer = new Project(Path.Combine(host.ProjectDir, "Tower" + Project.Ext));
                onServer.Load();
                Assert.Contains(onServer.Folders, f => f.Name == "Inner");
            }
        }

        [Fact]
        public void AProjectThatCannotBeHadIsNotOpened()
        {
            using (var host = new HostFixture())
            {
                var pdm = new ProjectDocumentManager();
                // Document D99 does not exist in the data source, so opening fails, no current
                // project is set and the cannot-open error is recorded.
                Assert.False(pdm.OpenProject(@"::ODMA\DMS\D99!Cds", null, true));
                Assert.Null(pdm.CurrentProject);
                Assert.Contains(host.Messages, m => m.StartsWith("error: " + LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_));

                // An id in GUID form, not an ODMA id, fails with the NoPSHosting error.
                Assert.False(pdm.OpenProject("0c9d8e7f-1111-2222-3333-444455556666", null, true));
                Assert.Contains(host.Messages, m => m == "error: " + LocalizedStrings.NoPSHosting);

                // The stored project file is overwritten with text that is not a project, so
                // opening it reports the corrupted-project error.
                File.WriteAllText(Path.Combine(host.ProjectDir, "Tower" + Project.Ext), "not a project");
                Assert.False(pdm.OpenProject(host.ProjectOdmaid, null, true));
                Assert.Contains(host.Messages, m => m == "error: " + LocalizedStrings.ProjectDocumentManager_OpenProject_Project_is_corrupted);
            }
        }
    }
}
