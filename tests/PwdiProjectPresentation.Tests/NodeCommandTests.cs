using System.IO;
using System.Linq;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation.Links;
using PwdiProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.Parameters;
using PwdiProjectPresentation.ProjectPresentation;
using SolriLia;
using Xunit;

namespace PwdiProjectPresentation.Tests
{
    /// <summary>
    /// The browser's part for the node view models: the open project
    /// </summary>
    sealed class OpenProject : IProjectHolder
    {
        public OpenProject(ProjectDocumentManager pdm) { ProjectDocManager = pdm; }
        /// <summary>
        /// Reads the manager's current project on each call, so the holder follows any project the
        /// manager opens later.
        /// </summary>
        public ProjectDocument ProjectDocument => ProjectDocManager.CurrentProject;
        public ProjectDocumentManager ProjectDocManager { get; }
        public void RaiseCurrentObjectUpdated(NamedObject obj = null) { }
        public ProjectBrowserViewModel ProjectBrowserViewModel => null;
        public IParameterProvider ParameterProvider => null;
        public ILinkService LinkReloader => null;
        public IAppInfoProvider AppInfo => null;
    }

    public class NodeCommandTests
    {
        /// <summary>
        /// Loads a new Project from the data-source directory, independent of the manager's open
        /// copy.
        /// </summary>
        static Project ServerCopy(HostFixture host)
        {
            var project = new Project(Path.Combine(host.ProjectDir, "Tower" + Project.Ext));
            project.Load();
            return project;
        }

        [Fact]
        public void DeletingAFolderNodeExcludesTheFolderFromTheStoredProjectOnlyWhenConfirmed()
        {
            using (var host = new HostFixture())
            {
                var pdm = new ProjectDocumentManager();
                Assert.True(pdm.OpenProject(host.ProjectOdmaid, null, true));
                var holder = new OpenProject(pdm);
                var work = pdm.CurrentProject.Project.Folders.Single(f => f.Name == "Work");
                var node = new FolderNodeViewModel(null, work, holder);

                // HostFixture returns Answer for yes/no message boxes, so this answer makes the
                // delete question decline.
                host.Answer = MessageBoxResult.No;
                node.DeleteCmdExecute(null);
                Assert.Contains(ServerCopy(host).Folders, f => f.Name == "Work");
                // The project must be checked in again even when nothing was deleted.
                Assert.Contains("state=in", host.ServerProps);

                host.Answer = MessageBoxResult.Yes;
                node.DeleteCmdExecute(null);
                Assert.DoesNotContain(ServerCopy(host).Folders, f => f.Name == "Work");
                Assert.Contains("state=in", host.ServerProps);
                // After a confirmed delete, the open document is no longer checked out either.
                Assert.False(pdm.CurrentProject.CheckedOut);
            }
        }

        [Fact]
        public void ALockedProjectIsNotChanged()
        {
            using (var host = new HostFixture())
            {
                var pdm = new ProjectDocumentManager();
                Assert.True(pdm.OpenProject(host.ProjectOdmaid, null, true));
                // Rewrites the props after opening to mark the project checked out by bob, so the
                // delete meets another user's lock.
                File.WriteAllText(Path.Combine(host.ProjectDir, ".docs", "Tower" + Project.Ext + ".props"), "id=5\nstate=out\noutuser=bob\n");
                var work = pdm.CurrentProject.Project.Folders.Single(f => f.Name == "Work");

                new FolderNodeViewModel(null, work, new OpenProject(pdm)).DeleteCmdExecute(null);
                Assert.Contains(ServerCopy(host).Folders, f => f.Name == "Work");
                Assert.Contains("outuser=bob", host.ServerProps);
                // Exactly one message box is recorded, presumably the one telling the user why the
                // delete was refused.
                Assert.Single(host.Messages, m => m.StartsWith("box: "));
            }
        }
    }
}
