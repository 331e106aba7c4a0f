using System.IO;
using System.Linq;
using System.Net;
using PwdiProject;
using PwdiProjectPresentation.Utils;
using SolriLia;
using Xunit;

namespace PwdiProjectPresentation.Tests
{
    public class SyncFolderTests
    {
        /// <summary>
        /// Links the item both ways (ParentFolder and folder.Add) and registers it with the
        /// project, starting inactive.
        /// </summary>
        static ProjectItem DmsItem(Project project, ProjectFolder folder, string name, int docId)
        {
            var item = new ProjectItem
            {
                Name = name, ParentFolder = folder, IsActive = false,
                Document = new RepositoryObjectRef { RepositoryId = @"::ODMA\DMS\D" + docId + "!Cds", Repository = new Repository { RepositoryType = RepositoryType.PW } }
            };
            project.Add(item);
            folder.Add(item);
            return item;
        }

        static ProjectFolder DmsFolder(Project project, string name, FolderRole role, int folderId)
        {
            var folder = new ProjectFolder
            {
                Name = name, FolderRole = role,
                MappedRepositoryFolder = new RepositoryObjectRef { RepositoryId = @"::ODMA\DMS\F" + folderId + "!Cds", Repository = new Repository { RepositoryType = RepositoryType.PW } }
            };
            project.Add(folder);
            return folder;
        }

        /// <summary>
        /// The path serves as both the item's name and its repository path, so "?version=1" marks
        /// an older version of the same file.
        /// </summary>
        static ProjectItem DmsVersion(Project project, ProjectFolder folder, string path, int docId, bool active)
        {
            var item = new ProjectItem
            {
                Name = path, ParentFolder = folder, IsActive = active,
                Document = new RepositoryObjectRef { RepositoryId = @"::ODMA\DMS\D" + docId + "!Cds", RepositoryPath = path, Repository = new Repository { RepositoryType = RepositoryType.PW } }
            };
            project.Add(item);
            folder.Add(item);
            return item;
        }

        [Fact]
        public void WithoutTheMostRecentLinksSwitchingToActiveVersionsKeepsAChosenOlderVersion()
        {
            using (var host = new HostFixture())
            {
                var pdm = new ProjectDocumentManager();
                Assert.True(pdm.OpenProject(host.ProjectOdmaid, null, true), string.Join("; ", host.Messages));
                ProjectDocument document = pdm.CurrentProject;
                document.Project.UseMostRecentLinks = false;
                ProjectFolder incoming = DmsFolder(document.Project, "In", FolderRole.DmsIncoming, 4);
                // DmsFolder leaves the folder's Project unset, so it is set here before switching
                // versions.
                incoming.Project = document.Project;
                // For a.dgn, the head (D11) is inactive and version 1 (D12) is active, so version
                // 1 is the chosen one.
                ProjectItem chosenHead = DmsVersion(document.Project, incoming, @"ds\In\a.dgn", 11, false);
                ProjectItem chosen = DmsVersion(document.Project, incoming, @"ds\In\a.dgn?version=1", 12, true);
                // For b.dgn, neither the head (D13) nor version 1 (D14) is active, so the test
                // expects the head to be picked.
                ProjectItem head = DmsVersion(document.Project, incoming, @"ds\In\b.dgn", 13, false);
                ProjectItem older = DmsVersion(document.Project, incoming, @"ds\In\b.dgn?version=1", 14, false);

                document.SwitchToActiveVersions();

                Assert.True(chosen.IsActive);
                Assert.False(chosenHead.IsActive);
                Assert.True(head.IsActive);
                Assert.False(older.IsActive);
            }
        }

        [Fact]
        public void SyncingAPublishFolderLeavesItsItemsAsTheyWere()
        {
            using (var host = new HostFixture())
            {
                // Each tuple gives a DMS directory, its folder id, a file and its document id. The
                // file is written with content and props marking it version 1 and checked in.
                foreach (var (dir, id, file, docId) in new[] { ("Pub", 3, "sheet.pdf", 7), ("Work", 2, "model.rvt", 8) })
                {
                    Directory.CreateDirectory(Path.Combine(host.ProjectDir, dir, ".docs"));
                    File.WriteAllText(Path.Combine(host.ProjectDir, dir, ".project"), "id=" + id + "\n");
                    File.WriteAllText(Path.Combine(host.ProjectDir, dir, file), "content");
                    File.WriteAllText(Path.Combine(host.ProjectDir, dir, ".docs", file + ".props"), "id=" + docId + "\nversion=1\nstate=in\n");
                }
                var pdm = new ProjectDocumentManager();
                Assert.True(pdm.OpenProject(host.ProjectOdmaid, null, true), string.Join("; ", host.Messages));
                ProjectDocument document = pdm.CurrentProject;
                // The project is checked out before syncing, since syncing may change it.
                Assert.Equal(HttpStatusCode.OK, document.BeginUpdate());
                ProjectFolder publish = DmsFolder(document.Project, "Pub", FolderRole.PublishFolder, 3);
                // The project folder is named Work2 but maps to F2, the DMS directory Work.
                ProjectFolder working = DmsFolder(document.Project, "Work2", FolderRole.WorkingFolder, 2);
                ProjectItem sheet = DmsItem(document.Project, publish, "sheet.pdf", 7);
                ProjectItem model = DmsItem(document.Project, working, "model.rvt", 8);

                // SyncFolder reports success for both folders.
                Assert.True(document.SyncFolder(publish, false));
                Assert.True(document.SyncFolder(working, false));

                // The same item objects stay in place, not replaced by new ones, and stay
                // inactive.
                Assert.Same(sheet, publish.Items.Single());
                Assert.False(sheet.IsActive);
                Assert.Same(model, working.Items.Single());
                Assert.False(model.IsActive);
            }
        }
    }
}
