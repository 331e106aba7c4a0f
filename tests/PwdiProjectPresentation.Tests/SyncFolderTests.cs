using System.IO;
using System.Linq;
using System.Net;
using PwdiProject;
using SolriLia;
using Xunit;

namespace PwdiProjectPresentation.Tests
{
    public class SyncFolderTests
    {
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

        [Fact]
        public void SyncingAPublishFolderLeavesItsItemsAsTheyWere()
        {
            using (var host = new HostFixture())
            {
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
                Assert.Equal(HttpStatusCode.OK, document.BeginUpdate());
                ProjectFolder publish = DmsFolder(document.Project, "Pub", FolderRole.PublishFolder, 3);
                ProjectFolder working = DmsFolder(document.Project, "Work2", FolderRole.WorkingFolder, 2);
                ProjectItem sheet = DmsItem(document.Project, publish, "sheet.pdf", 7);
                ProjectItem model = DmsItem(document.Project, working, "model.rvt", 8);

                Assert.True(document.SyncFolder(publish, false));
                Assert.True(document.SyncFolder(working, false));

                Assert.Same(sheet, publish.Items.Single());
                Assert.False(sheet.IsActive);
                Assert.Same(model, working.Items.Single());
                Assert.False(model.IsActive);
            }
        }
    }
}
