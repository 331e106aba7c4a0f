/*
 * HostFixture builds a temporary data-source directory for each test, laid out for the file-based
 * provider loaded from idodma_mgd.dll. It holds folder Proj with subfolder Work, and the Tower
 * project file with one working folder, registered as document 5 at version 1, checked in.
 * DMS_DATASOURCE, DMS_WORKDIR and DMS_USER (alice) point the provider at that directory, and the
 * fixture installs it as the shared Dms.Provider. The fixture also registers itself as the message
 * provider, so errors, warnings and message boxes are recorded in Messages instead of shown. Since
 * these are process-wide settings, the assembly turns off parallel test runs, and Dispose undoes
 * each step.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using DmsApi;
using PwdiProject;
using PwdiProjectPresentation.Messages;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PwdiProjectPresentation.Tests
{
    /// <summary>
    /// The host's part: a DMS data source of the provider stand-in holding project "Tower" (Proj/Tower.PwdiProj,
    /// document id 5) and a message provider that records what the user would be told
    /// </summary>
    public sealed class HostFixture : IDisposable, IUserMessageProvider
    {
        public string Root { get; private set; }
        public string WorkDir { get; private set; }
        public string ProjectDir { get { return Path.Combine(Root, "Proj"); } }
        public string ProjectOdmaid { get { return @"::ODMA\DMS\D5!Cds"; } }
        public List<string> Messages { get; private set; }

        public HostFixture()
        {
            Messages = new List<string>();
            // A fresh GUID in "N" form (32 hex digits, no hyphens) gives every fixture its own
            // directory tree.
            string baseDir = Path.Combine(Path.GetTempPath(), "pwdipres-" + Guid.NewGuid().ToString("N"));
            Root = Path.Combine(baseDir, "ds");
            WorkDir = Path.Combine(baseDir, "work");
            Directory.CreateDirectory(Path.Combine(ProjectDir, ".docs"));
            Directory.CreateDirectory(Path.Combine(ProjectDir, "Work"));
            // The id in each .project file is the folder's DMS id, so Proj is F1 and Work is F2,
            // as the tests expect.
            File.WriteAllText(Path.Combine(ProjectDir, ".project"), "id=1\n");
            File.WriteAllText(Path.Combine(ProjectDir, "Work", ".project"), "id=2\n");
            // The project is saved with one working folder named Work, which the tests look up by
            // name.
            var project = new Project(Path.Combine(ProjectDir, "Tower" + Project.Ext)) { Name = "Tower" };
            project.Add(new ProjectFolder { Name = "Work", FolderRole = FolderRole.WorkingFolder });
            project.Save();
            // Document id 5 in the props matches ProjectOdmaid (D5).
            File.WriteAllText(Path.Combine(ProjectDir, ".docs", "Tower" + Project.Ext + ".props"), "id=5\nversion=1\nstate=in\n");

            System.Environment.SetEnvironmentVariable("DMS_DATASOURCE", Root);
            System.Environment.SetEnvironmentVariable("DMS_WORKDIR", WorkDir);
            System.Environment.SetEnvironmentVariable("DMS_USER", "alice");
            // The provider is loaded by type name from the assembly next to the test binaries and
            // takes its settings from the variables above.
            var provider = ProviderFactory.CreateProvider(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "idodma_mgd.dll"), "PwIntegrationProvider.Provider");
            provider.Initiliase("PwdiProjectPresentation.Tests", IntPtr.Zero);
            PwdiProjectPresentationDms.Dms.Provider = provider;
            Ump.SetupMessageboxProvider(this);
        }

        /// <summary>
        /// Read from disk on each access, so it reflects the server state at that moment.
        /// </summary>
        public string ServerProps { get { return File.ReadAllText(Path.Combine(ProjectDir, ".docs", "Tower" + Project.Ext + ".props")); } }

        public void Dispose()
        {
            Ump.RemoveMessageProvider();
            PwdiProjectPresentationDms.Dms.Provider = null;
            foreach (var name in new[] { "DMS_DATASOURCE", "DMS_WORKDIR", "DMS_USER" }) System.Environment.SetEnvironmentVariable(name, null);
            // Deletes the parent of Root, which removes both the data source and the work
            // directory.
            Directory.Delete(Path.GetDirectoryName(Root), true);
        }

        sealed class Session : IDisposable { public void Dispose() { } }

        /// <summary>
        /// Message sessions are not tracked; the returned session does nothing when disposed.
        /// </summary>
        public IDisposable InitMsgSession(string Key) { return new Session(); }
        public void WriteError(string message, bool visibleForUser = false) { Messages.Add("error: " + message); }
        public void WriteWarning(string message, bool visibleForUser = false) { Messages.Add("warning: " + message); }
        /// <summary>
        /// Info messages are dropped, so only errors, warnings and boxes appear in Messages.
        /// </summary>
        public void WriteInfo(string message, bool visibleForUser = false) { }
        /// <summary>The user's answer to a yes/no question</summary>
        public MessageBoxResult Answer { get; set; } = MessageBoxResult.Yes;

        /// <summary>
        /// Records the message as "box: ". Yes/no boxes return Answer, and every other button set
        /// returns OK.
        /// </summary>
        public MessageBoxResult MsgBox(string message, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error) { Messages.Add("box: " + message); return btn == MessageBoxButton.YesNo ? Answer : MessageBoxResult.OK; }
        /// <summary>
        /// The remaining overloads ignore owner, session, checkbox text and items, and forward to
        /// the basic MsgBox.
        /// </summary>
        public MessageBoxResult MsgBox(string message, string msgSessionID, string chbText, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error) { return MsgBox(message, caption, btn, image); }
        public MessageBoxResult MsgBox(string message, List<string> items, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error) { return MsgBox(message, caption, btn, image); }
        public MessageBoxResult MsgBox(Window owner, string message, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error) { return MsgBox(message, caption, btn, image); }
        public MessageBoxResult MsgBox(Window owner, string message, string msgSessionID, string chbText, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error) { return MsgBox(message, caption, btn, image); }
        public MessageBoxResult MsgBox(Window owner, string message, List<string> items, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error) { return MsgBox(message, caption, btn, image); }
    }
}
