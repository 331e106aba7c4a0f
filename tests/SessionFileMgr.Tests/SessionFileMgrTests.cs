/*
 * Tests drive an SFMFormMain against a temporary folder-tree data source, which the native client
 * library finds through process environment variables. Each test instance builds a fresh
 * DataSource holding one project, two documents and their property files, gives the manager a
 * DocumentsInfoProvider and a RecordingHandler, and disposes both afterwards. Tests register
 * documents by GUIDs that the native library returns, run commands through ExecuteCommand, and
 * then check the property files, the work-directory copies, the document states, the views built
 * by Initialise, and which commands ended or failed. Parallel runs are disabled because every data
 * source is chosen through the same process-wide environment variables.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using aaCmdTarget;
using SessionFileMgr;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SessionFileMgr.Tests
{
    /// <summary>
    /// A folder-tree data source with one project and two documents, and a working directory, for the native
    /// DMS client stand-in (LD_LIBRARY_PATH must name build/native).
    /// </summary>
    public class DataSource : IDisposable
    {
        /// <summary>
        /// Sequential layout keeps the two ints in the order the native call reads them: project
        /// id, then document id.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        struct AADOC_ITEM
        {
            public int lProjectId;
            public int lDocumentId;
        }

        /// <summary>
        /// Fills docGuids with one GUID for each item in docIds; DocumentGuid asserts that the
        /// returned flag is true.
        /// </summary>
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GetDocumentGUIDsByIds", CharSet = CharSet.Unicode)]
        static extern bool GetDocumentGUIDsByIds(int docCount, AADOC_ITEM[] docIds, [Out] Guid[] docGuids);

        /// <summary>
        /// Root is the data source folder, WorkDir receives local copies, and Project is the "Site"
        /// project inside Root; all three share one random temp parent, so Dispose can remove
        /// everything at once.
        /// </summary>
        public readonly string Root, WorkDir, Project;

        public DataSource()
        {
            // The "N" format gives 32 hex digits without hyphens, so each instance gets its own
            // folder under the temp path.
            string dir = Path.Combine(Path.GetTempPath(), "sfm-" + Guid.NewGuid().ToString("N"));
            Root = Path.Combine(dir, "ds");
            WorkDir = Path.Combine(dir, "work");
            Project = Path.Combine(Root, "Site");
            // CreateDirectory also creates Root and Project on the way down to .docs.
            Directory.CreateDirectory(Path.Combine(Project, ".docs"));
            // Project id 3 is the value DocumentGuid passes as lProjectId, and it is also the
            // number before the colon in the "3:7" and "3:8" ODMA ids the tests register.
            File.WriteAllText(Path.Combine(Project, ".project"), "id=3\nname=Site\n");
            File.WriteAllText(Path.Combine(Project, "Plan.dwg"), "plan v1");
            // Each document has a sidecar in .docs holding its id (7 for Plan.dwg, 8 for
            // Notes.txt) and a state; tests read these sidecars back to see what a command
            // changed.
            File.WriteAllText(Path.Combine(Project, ".docs", "Plan.dwg.props"), "id=7\nstate=in\n");
            File.WriteAllText(Path.Combine(Project, "Notes.txt"), "notes v1");
            File.WriteAllText(Path.Combine(Project, ".docs", "Notes.txt.props"), "id=8\nstate=in\n");
            // These variables are process-wide, so a later DataSource overwrites them; this is why
            // test parallelization is turned off.
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", Root);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", WorkDir);
            Environment.SetEnvironmentVariable("DMS_USER", "alice");
            // Moves per-user configuration into the temporary tree, so Dispose deletes it with
            // everything else.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(dir, "config"));
            Directory.CreateDirectory(Path.Combine(dir, "config", "Bentley", "ProjectWise"));   // the DMS client's settings folder
        }

        /// <summary>
        /// Asks the native library for one document of project 3; the one-element arrays match
        /// docCount = 1.
        /// </summary>
        public Guid DocumentGuid(int documentId)
        {
            Guid[] guids = new Guid[1];
            Assert.True(GetDocumentGUIDsByIds(1, new[] { new AADOC_ITEM { lProjectId = 3, lDocumentId = documentId } }, guids));
            return guids[0];
        }

        /// <summary>
        /// Reads the sidecar from disk on every call, so an assertion sees the state left by the
        /// last command.
        /// </summary>
        public string Props(string file)
        {
            return File.ReadAllText(Path.Combine(Project, ".docs", file + ".props"));
        }

        public void Dispose()
        {
            // Root's parent is the random folder, so the recursive delete also removes work and
            // config.
            Directory.Delete(Path.GetDirectoryName(Root), true);
        }
    }

    /// <summary>
    /// Allows every command and records the ids of ended and failed commands in call order, so
    /// tests can compare whole sequences.
    /// </summary>
    class RecordingHandler : ISFMCommandHandler
    {
        public ArrayList Ended = new ArrayList(), Failed = new ArrayList();
        public CmdHandleResult CommandWillStart(int cmdID, Guid documentID, CmdExecutionType execType) { return CmdHandleResult.CmdAllowed; }
        public void CommandEnded(int cmdID, Guid documentID, CmdExecutionType execType) { Ended.Add(cmdID); }
        public void CommandFailed(int cmdID, Guid documentID, CmdExecutionType execType) { Failed.Add(cmdID); }
    }

    /// <summary>
    /// xUnit makes a new instance for each test, so every test gets its own data source, manager
    /// and handler, and Dispose runs after each one.
    /// </summary>
    public class SessionFileMgrTests : IDisposable
    {
        /// <summary>
        /// Field initializers run in order, so the environment variables are set before SFMFormMain
        /// is constructed.
        /// </summary>
        readonly DataSource ds = new DataSource();
        readonly SFMFormMain sfm = new SFMFormMain();
        readonly RecordingHandler handler = new RecordingHandler();

        public SessionFileMgrTests()
        {
            sfm.SetDocInfoProvider(new DocumentsInfoProvider());
            sfm.AddEventHandler(handler);
        }

        public void Dispose()
        {
            sfm.Dispose();
            ds.Dispose();
        }

        /// <summary>
        /// Single throws if the GUID is missing from getDocumentsFiles or appears more than once.
        /// </summary>
        ISFMDocInfo Info(Guid guid)
        {
            return sfm.getDocumentsFiles().Cast<ISFMDocInfo>().Single(d => d.DocumentGuid == guid);
        }

        [Fact]
        public void AddManagedDocument_GetDocumentId_RoundTrip()
        {
            // Calls go through the ISessionFileMgr interface rather than through SFMFormMain
            // directly.
            ISessionFileMgr mgr = sfm;
            Guid plan = ds.DocumentGuid(7), notes = ds.DocumentGuid(8);
            mgr.AddManagedDocument(ref plan, "ODMA", "3:7");
            mgr.AddManagedDocument(ref notes, "ODMA", "3:8");
            // A second mapping for the same GUID under a different scheme; each scheme is looked
            // up separately.
            mgr.AddManagedDocument(ref plan, "DST", "Sheets");

            Assert.Equal(plan, mgr.GetDocumentId("ODMA", "3:7"));
            Assert.Equal(notes, mgr.GetDocumentId("ODMA", "3:8"));
            Assert.Equal("Sheets", mgr.GetMappedDocumentId(ref plan, "DST"));
            // An id with no mapping gives Guid.Empty rather than throwing.
            Assert.Equal(Guid.Empty, mgr.GetDocumentId("ODMA", "3:9"));

            // After the GUID is removed, its ODMA id no longer resolves.
            mgr.RemoveManagedDocument(ref plan);
            Assert.Equal(Guid.Empty, mgr.GetDocumentId("ODMA", "3:7"));
        }

        [Fact]
        public void CheckOut_ThenCheckIn_ChangesStateAndUploadsTheLocalCopy()
        {
            Guid plan = ds.DocumentGuid(7);
            sfm.AddManagedDocument(ref plan, "ODMA", "3:7");

            sfm.ExecuteCommand(new CommandCheckOut(), plan, CmdExecutionType.CmdSingle);
            Assert.Equal(DocumentStates.CheckedOut, Info(plan).DocumentState);
            Assert.Contains("state=out", ds.Props("Plan.dwg"));
            Assert.Contains("outuser=alice", ds.Props("Plan.dwg"));
            // The local copy lives at WorkDir, then the project folder name, then the file name.
            string local = Path.Combine(ds.WorkDir, "Site", "Plan.dwg");
            Assert.Equal("plan v1", File.ReadAllText(local));

            // Editing the local copy before check-in lets the test see that check-in uploads it
            // over the data source file.
            File.WriteAllText(local, "plan v2");
            sfm.ExecuteCommand(new CommandCheckIn(), plan, CmdExecutionType.CmdSingle);
            Assert.Contains("state=in", ds.Props("Plan.dwg"));
            Assert.Equal("plan v2", File.ReadAllText(Path.Combine(ds.Project, "Plan.dwg")));
            // After check-in the document is no longer checked out, but it stays in the session as
            // copied out.
            Assert.Equal(DocumentStates.CopiedOut, Info(plan).DocumentState);
            // Both commands are reported as ended, in the order they ran.
            Assert.Equal(new[] { (int)StdCommandsIds.CheckOut, (int)StdCommandsIds.Checkin }, handler.Ended.Cast<int>());
        }

        [Fact]
        public void Free_ReleasesTheCheckOutWithoutUpload()
        {
            Guid plan = ds.DocumentGuid(7);
            sfm.AddManagedDocument(ref plan, "ODMA", "3:7");
            sfm.ExecuteCommand(new CommandCheckOut(), plan, CmdExecutionType.CmdSingle);
            // This local edit must not reach the data source, because Free releases the check-out
            // without uploading.
            File.WriteAllText(Path.Combine(ds.WorkDir, "Site", "Plan.dwg"), "discarded");

            sfm.ExecuteCommand(new CommandFree(), plan, CmdExecutionType.CmdSingle);

            Assert.Contains("state=in", ds.Props("Plan.dwg"));
            Assert.Equal("plan v1", File.ReadAllText(Path.Combine(ds.Project, "Plan.dwg")));
            Assert.Empty(handler.Failed);
        }

        [Fact]
        public void CopyOut_ShowsTheDocumentAsCopiedOutInTheFlatView()
        {
            Guid notes = ds.DocumentGuid(8);
            // Initialise must run before the view is looked up; ShowFlatView creates the
            // DocumentFlatView that ViewsList returns.
            sfm.Initialise(InitialiseFlags.ShowFlatView);
            sfm.AddManagedDocument(ref notes, "ODMA", "3:8");
            DocumentFlatView view = sfm.ViewsList().OfType<DocumentFlatView>().Single();
            // The list control is a private field, so reflection reads it.
            ListView list = (ListView)typeof(DocumentFlatView).GetField("listViewFiles", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(view);

            view.Refresh();
            Assert.Empty(list.Items);   // neither checked out nor copied out: not in the session's files

            sfm.ExecuteCommand(new CommandCopyOut(), notes, CmdExecutionType.CmdSingle);
            view.Refresh();

            // Copy-out adds the document to the session's files; the item text is the file name.
            Assert.Equal("Notes.txt", list.Items.Cast<ListViewItem>().Single().Text);
            Assert.Equal(DocumentStates.CopiedOut, ((ISFMDocInfo)list.Items[0].Tag).DocumentState);
            // The image key is the plain document icon, not the one used for a document checked
            // out by another user.
            Assert.Equal("DOC_ITEM", list.Items[0].ImageKey);
            Assert.Equal("notes v1", File.ReadAllText(Path.Combine(ds.WorkDir, "Site", "Notes.txt")));
        }

        // Opens the flat view's context menu on its first document; the commands it enables
        static ISFMCommand[] Offered(DocumentFlatView view)
        {
            // This uses the same private field as the other tests.
            ListView list = (ListView)typeof(DocumentFlatView).GetField("listViewFiles", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(view);
            // Reading Handle creates the native control before an item is selected.
            Assert.NotEqual(IntPtr.Zero, list.Handle);
            list.Items[0].Selected = true;
            ContextMenuStrip menu = list.ContextMenuStrip;
            // Calls the private Opening handler directly with a fresh CancelEventArgs instead of
            // showing the menu.
            typeof(DocumentFlatView).GetMethod("contextMenu_Opening", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(view, new object[] { menu, new System.ComponentModel.CancelEventArgs() });
            // Keeps only the enabled items that carry a command in their Tag.
            return menu.Items.Cast<ToolStripItem>().Where(i => i.Enabled && i.Tag is ISFMCommand).Select(i => (ISFMCommand)i.Tag).ToArray();
        }

        [Fact]
        public void ContextMenu_OffersCheckInAndFreeOnlyForADocumentCheckedOut()
        {
            Guid notes = ds.DocumentGuid(8);
            sfm.Initialise(InitialiseFlags.ShowFlatView);
            sfm.AddManagedDocument(ref notes, "ODMA", "3:8");
            // The registered commands become the context menu's items, and the menu enables each
            // one according to the document's state.
            foreach (ISFMCommand command in new ISFMCommand[] { new CommandCheckIn(), new CommandCheckOut(), new CommandFree(), new CommandCopyOut() })
                sfm.AddCommand(command);
            DocumentFlatView view = sfm.ViewsList().OfType<DocumentFlatView>().Single();

            sfm.ExecuteCommand(new CommandCopyOut(), notes, CmdExecutionType.CmdSingle);
            view.Refresh();
            // After copy-out, check-out and copy-out are offered; the results are sorted by type
            // name so the order is fixed.
            Assert.Equal(new[] { typeof(CommandCheckOut), typeof(CommandCopyOut) }, Offered(view).Select(c => c.GetType()).OrderBy(t => t.Name));

            sfm.ExecuteCommand(new CommandCheckOut(), notes, CmdExecutionType.CmdSingle);
            view.Refresh();
            // After check-out, only check-in and free are offered.
            Assert.Equal(new[] { typeof(CommandCheckIn), typeof(CommandFree) }, Offered(view).Select(c => c.GetType()).OrderBy(t => t.Name));
        }

        [Fact]
        public void Commands_OnADocumentCheckedOutByAnotherUser_AreRefused()
        {
            Guid plan = ds.DocumentGuid(7);
            // Sets up another user's check-out by hand: a work copy, plus a sidecar marking the
            // document as out to that user at that path.
            string otherCopy = Path.Combine(ds.WorkDir, "Site", "Plan.dwg");
            Directory.CreateDirectory(Path.GetDirectoryName(otherCopy));
            File.WriteAllText(otherCopy, "bob's copy");
            File.WriteAllText(Path.Combine(ds.Project, ".docs", "Plan.dwg.props"), "id=7\nstate=out\noutuser=bob\noutpath=" + otherCopy + "\n");
            sfm.Initialise(InitialiseFlags.ShowFlatView);
            sfm.AddManagedDocument(ref plan, "ODMA", "3:7");
            sfm.AddCommand(new CommandCheckOut());
            DocumentFlatView view = sfm.ViewsList().OfType<DocumentFlatView>().Single();
            view.Refresh();

            // the view offers no command for it: the document's state is not among the commands' states
            ListView list = (ListView)typeof(DocumentFlatView).GetField("listViewFiles", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(view);
            // The state combines two flags: checked out by another user, and copied out.
            Assert.Equal(DocumentStates.CheckedOutByOther | DocumentStates.CopiedOut, ((ISFMDocInfo)list.Items[0].Tag).DocumentState);
            Assert.Equal("OUT_BY_ANOTHER_ITEM", list.Items[0].ImageKey);
            Assert.NotEqual(IntPtr.Zero, list.Handle);
            list.Items[0].Selected = true;
            ContextMenuStrip menu = list.ContextMenuStrip;
            typeof(DocumentFlatView).GetMethod("contextMenu_Opening", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(view, new object[] { menu, new System.ComponentModel.CancelEventArgs() });
            // The check-out item is present in the menu but disabled.
            Assert.False(menu.Items.Cast<ToolStripItem>().Single(i => i.Tag is CommandCheckOut).Enabled);

            // and the DMS refuses the check-out and the check-in
            sfm.ExecuteCommand(new CommandCheckOut(), plan, CmdExecutionType.CmdSingle);
            sfm.ExecuteCommand(new CommandCheckIn(), plan, CmdExecutionType.CmdSingle);
            // The DMS refuses both commands, and the handler records both as failed, in order.
            Assert.Equal(new[] { (int)StdCommandsIds.CheckOut, (int)StdCommandsIds.Checkin }, handler.Failed.Cast<int>());
            // The other user's check-out and the data source file are left unchanged.
            Assert.Contains("outuser=bob", ds.Props("Plan.dwg"));
            Assert.Equal("plan v1", File.ReadAllText(Path.Combine(ds.Project, "Plan.dwg")));
        }

        [Fact]
        public void OpenInPWE_ResolvesTheDocumentsFolder()
        {
            // CommandOpenInPWE.Execute hands this path to the shell (Process.Start), which Mono cannot open here
            MethodInfo getPath = typeof(CommandOpenInPWE).Assembly.GetType("SessionFileMgr.aaApi").GetMethod("GetPath");
            // A known document resolves to its project folder, and an unknown GUID gives null.
            Assert.Equal(ds.Project, getPath.Invoke(null, new object[] { ds.DocumentGuid(7), false }));
            Assert.Null(getPath.Invoke(null, new object[] { Guid.NewGuid(), false }));
        }

        [Fact]
        public void RecentList_ListsTheHostsDocumentsAndSavesThem()
        {
            Guid plan = ds.DocumentGuid(7);
            // The flags combine, so both the recent list and the flat view are created.
            sfm.Initialise(InitialiseFlags.ShowRecentList | InitialiseFlags.ShowFlatView);
            // The control is hosted in a shown form so that its load step runs.
            Form form = new Form();
            form.Controls.Add(sfm);
            form.Show();   // the recent list reads the saved list when it loads
            // Check-out runs before the document is registered, so the recent list must still pick
            // the document up afterwards.
            sfm.ExecuteCommand(new CommandCheckOut(), plan, CmdExecutionType.CmdSingle);
            sfm.AddManagedDocument(ref plan, "ODMA", "3:7");
            // A second mapping for the same GUID still yields a single entry in the recent list.
            sfm.AddManagedDocument(ref plan, "ACAD", "0");
            RecentList recent = sfm.ViewsList().OfType<RecentList>().Single();

            recent.Refresh();

            // The recent list's control is the private field "listView".
            ListView list = (ListView)typeof(RecentList).GetField("listView", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(recent);
            Assert.Equal("Plan.dwg", list.Items.Cast<ListViewItem>().Single().Text);
            // saved as the SOAP list that Read takes back (Mono's SoapFormatter cannot read its DateTime fields back)
            string saved = File.ReadAllText(recent.getSettingsFileLocation());
            // The saved file holds the document name and its ODMA id as XML elements.
            Assert.Contains(">Plan.dwg</DocumentName>", saved);
            Assert.Contains(">3:7</item>", saved);
            form.Close();
        }
    }
}
