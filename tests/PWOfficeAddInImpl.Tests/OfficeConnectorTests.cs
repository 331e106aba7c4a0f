/*
 * Connects the Office add-in to Word, Excel, PowerPoint, Visio, Project and Outlook the way Office
 * does. It then runs the open, save, check-in, Save As and attachment flows against a data source
 * of temporary folders. Each test gets a new instance: the constructor writes Project A with
 * Spec.docx (id 7), points the DMS variables at it, clears any custom processors and connects
 * Word. Helpers write further documents with their props, connect another application, run
 * Office's save command and the application's quit, and check props and content afterwards.
 * Dialogs are answered through the static ChooseDocument delegate or a Windows Forms timer, and
 * the delegate is reset in finally wherever it is set.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using Extensibility;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;
using PWOfficeAddIn;
using PWOfficeAddInImpl;
using pwintegrator.Interop;
using Xunit;

namespace PWOfficeAddInImpl.Tests
{
    [Collection("one data source at a time")] // the tests set the process's DMS environment
    public class OfficeConnectorTests
    {
        /// <summary>
        /// A ribbon control as Office passes it to callbacks: Id selects the button, Context
        /// carries the window (the Outlook explorer here), and Tag is always empty.
        /// </summary>
        internal class Control : IRibbonControl
        {
            public string Id { get; set; }
            public object Context { get; set; }
            public string Tag { get { return ""; } }
        }

        /// <summary>
        /// Counts Invalidate calls so a test can tell the ribbon was refreshed; InvalidateControl
        /// does nothing.
        /// </summary>
        internal class Ribbon : IRibbonUI
        {
            public int Invalidated;
            public void Invalidate() { Invalidated++; }
            public void InvalidateControl(string controlID) { }
        }

        /// <summary>
        /// Unique per test, because xUnit creates a new instance for each test.
        /// </summary>
        readonly string m_root = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        readonly string m_source;
        /// <summary>
        /// These are created with the instance, so every test connects a new Word, including the
        /// tests that drive other applications.
        /// </summary>
        readonly ApplicationClass m_word = new ApplicationClass();
        readonly AddIn m_addIn = new AddIn();
        readonly Office15Connector m_connector = new Office15Connector();

        // a data source with one document (id 7), and Word with the add-in connected as Office connects it
        public OfficeConnectorTests()
        {
            m_source = Path.Combine(m_root, "ds", "Project A");
            Directory.CreateDirectory(Path.Combine(m_source, ".docs"));
            File.WriteAllText(Path.Combine(m_source, ".project"), "id=1\n");
            File.WriteAllText(Path.Combine(m_source, "Spec.docx"), "v1");
            File.WriteAllText(Path.Combine(m_source, ".docs", "Spec.docx.props"), "id=7\nstate=in\n");
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", Path.Combine(m_root, "ds"));
            Environment.SetEnvironmentVariable("DMS_WORKDIR", Path.Combine(m_root, "work"));
            Environment.SetEnvironmentVariable("DMS_USER", "ann");
            // no add-in extends the Office add-in here (the design-map tests register one in the tests' registry)
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(EventsProcessor.CustomProcessorsKey, false);
            Array custom = new object[0];
            // The processors key is deleted with false, so a missing key is not an error. Only
            // OnConnection and OnStartupComplete run here; tests that need the ribbon call OnLoad
            // themselves.
            m_connector.OnConnection(m_word, ext_ConnectMode.ext_cm_Startup, m_addIn, ref custom);
            m_connector.OnStartupComplete(ref custom);
        }

        // the DMS client hands a document to the application through its DDE server
        Document OpenThroughDms()
        {
            try { ((PWIntegratorClass)m_addIn.Object).OpenThroughDde(PWIntegratorClass.OdmaPrefix + "7", false); }
            catch (ArgumentException) { } // Marshal.ReleaseComObject of Word's document: no COM object here
            // Single throws unless Word holds exactly one document, the one just opened.
            return m_word.Documents.Cast<Document>().Single();
        }

        [Fact]
        public void WordOpensADocumentHandedOnByTheDmsAndSavesItBack()
        {
            var doc = OpenThroughDms();
            // The copy opens from the working folder, inside a subfolder named after the project.
            Assert.Equal(Path.Combine(m_root, "work", "Project A", "Spec.docx"), doc.FullName);
            Assert.False(doc.ReadOnly);
            // Opening read-write checks the document out.
            Assert.Contains("state=out", File.ReadAllText(Path.Combine(m_source, ".docs", "Spec.docx.props")));
            // The integrator records the features used, and open must be among them.
            Assert.Contains("open", ((PWIntegratorClass)m_addIn.Object).RecordedFeatures);

            doc.Range().Text = "v2";
            doc.Save();
            // The copy back to the data source may finish after Save returns, so the test polls
            // for up to 50 × 100 ms = 5 s.
            for (int i = 0; i < 50 && File.ReadAllText(Path.Combine(m_source, "Spec.docx")) != "v2"; i++)
                Thread.Sleep(100);
            Assert.Equal("v2", File.ReadAllText(Path.Combine(m_source, "Spec.docx")));
        }

        // Word quits: it closes the document, whose close the add-in reports to the DMS once Office disconnects it
        [Fact]
        public void WordChecksInTheDocumentItClosesOnQuit()
        {
            var doc = OpenThroughDms();
            doc.Range().Text = "v2";
            doc.Save();
            ((_Application)m_word).Quit();
            // OnBeginShutdown comes before OnDisconnection, as Office calls them when the host
            // shuts down.
            Array custom = new object[0];
            m_connector.OnBeginShutdown(ref custom);
            try { m_connector.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom); }
            catch (ArgumentException) { } // Marshal.ReleaseComObject of Word's objects: no COM objects here

            string props = File.ReadAllText(Path.Combine(m_source, ".docs", "Spec.docx.props"));
            Assert.Contains("state=in", props);
            // Check-in removes the outuser line written at checkout.
            Assert.DoesNotContain("outuser", props);
            Assert.Equal("v2", File.ReadAllText(Path.Combine(m_source, "Spec.docx")));
        }

        // Save As: Word's Save As command asks the add-in, which saves the document as a new one in the folder picked
        // in the DMS client's dialog; once Word has saved it there, the original is checked in
        [Fact]
        public void WordSavesADocumentAsANewOneInThePickedFolder()
        {
            string archive = Path.Combine(m_root, "ds", "Archive");
            Directory.CreateDirectory(archive);
            File.WriteAllText(Path.Combine(archive, ".project"), "id=2\n");
            var doc = OpenThroughDms();
            doc.Range().Text = "v2";
            // Answers the DMS dialog without a user; the assertions below show that the returned
            // id selects Archive.
            PWIntegratorClass.ChooseDocument = (title, filter) => PWIntegratorClass.OdmaPrefix + "F2";
            try
            {
                bool cancelDefault = false;
                // The add-in's Save As command runs first, then Word's own FileSaveAs;
                // cancelDefault is not checked in this test.
                m_connector.OnAppSaveAsDoc(new Control { Id = "FileSaveAs" }, ref cancelDefault);
                m_word.FileSaveAs();
            }
            finally
            {
                // The delegate is static, so it is reset for later tests even if the calls throw.
                PWIntegratorClass.ChooseDocument = null;
            }
            Assert.Equal(Path.Combine(m_root, "work", "Archive", "Spec.docx"), doc.FullName);
            string props = Path.Combine(m_source, ".docs", "Spec.docx.props");
            // The original's check-in can lag behind the save, hence the poll of up to 5 s.
            for (int i = 0; i < 50 && !File.ReadAllText(props).Contains("state=in"); i++)
                Thread.Sleep(100);
            Assert.Contains("state=in", File.ReadAllText(props));
            // The original keeps v1, while the new document in Archive holds v2.
            Assert.Equal("v1", File.ReadAllText(Path.Combine(m_source, "Spec.docx")));
            Assert.Equal("v2", File.ReadAllText(Path.Combine(archive, "Spec.docx")));
        }

        // Office starts the application (a stand-in of stubs/), lists the add-in among its add-ins and connects it
        Office15Connector Start(object application, out PWIntegratorClass integrator)
        {
            // The application's type differs from test to test, so COMAddIns is read by reflection
            // before the add-in is added.
            var addIn = new AddIn();
            ((COMAddInsClass)application.GetType().GetProperty("COMAddIns").GetValue(application)).Add(addIn);
            var connector = new Office15Connector();
            Array custom = new object[0];
            connector.OnConnection(application, ext_ConnectMode.ext_cm_Startup, addIn, ref custom);
            connector.OnStartupComplete(ref custom);
            // The integrator is read only after connection, through the add-in's Object property.
            integrator = (PWIntegratorClass)addIn.Object;
            return connector;
        }

        // a document of the data source's project: its ODMA id
        string Document(string name, string content, string props)
        {
            File.WriteAllText(Path.Combine(m_source, name), content);
            File.WriteAllText(Path.Combine(m_source, ".docs", name + ".props"), props);
            // Takes the digits between 'id=' and the first newline. For 'id=9\nstate=in\n',
            // IndexOf('\n') is 4, so Substring(3, 1) gives '9'; for 'id=10\n…' it gives '10'.
            // props must therefore start with 'id=' and contain a newline.
            return PWIntegratorClass.OdmaPrefix + props.Substring(3, props.IndexOf('\n') - 3);
        }

        // the user clicks Save: Office calls the add-in's FileSave command, then saves unless the add-in cancelled
        static void Save(Office15Connector connector, Action save)
        {
            bool cancelDefault = false;
            // The add-in may set cancelDefault to take over the save, and then the application's
            // own save does not run.
            connector.OnAppSaveDoc(new Control { Id = "FileSave" }, ref cancelDefault);
            if (!cancelDefault)
                save();
        }

        // the application quits: it closes the document, whose close the add-in reports to the DMS (which checks it
        // in); the add-in stays connected (its disconnection releases what it shares within the process)
        void Quit(Action quit, string document)
        {
            // Waits up to 5 s for state=in. On timeout it ends silently, leaving the failure to
            // the assertions that follow.
            quit();
            string props = Path.Combine(m_source, ".docs", document + ".props");
            for (int i = 0; i < 50 && !File.ReadAllText(props).Contains("state=in"); i++)
                Thread.Sleep(100);
        }

        void AssertCheckedInWith(string document, string content)
        {
            string props = File.ReadAllText(Path.Combine(m_source, ".docs", document + ".props"));
            Assert.Contains("state=in", props);
            Assert.DoesNotContain("outuser", props);
            Assert.Contains(content, File.ReadAllText(Path.Combine(m_source, document)));
        }

        [Fact]
        public void ExcelSavesTheChangedWorkbookToTheDmsAndChecksItInOnQuitLeavingTheReadOnlyOneAlone()
        {
            var excel = new Microsoft.Office.Interop.Excel.ApplicationClass { Visible = true };
            Office15Connector connector = Start(excel, out PWIntegratorClass integrator);
            // Costs.xlsx (id 9) is checked in, so it opens read-write. Pumps.xlsx (id 10) is
            // checked out to another user, so it opens read-only from the working folder.
            integrator.OpenThroughDde(Document("Costs.xlsx", "Item\tFlow\nP-101\t50\n", "id=9\nstate=in\n"), false);
            // checked out to someone else: the copy opens read-only and the document stays bob's
            integrator.OpenThroughDde(Document("Pumps.xlsx", "x1", "id=10\nstate=out\noutuser=bob\n"), false);
            Assert.True(excel.ActiveWorkbook.ReadOnly);
            Assert.Equal(Path.Combine(m_root, "work", "Project A", "Pumps.xlsx"), excel.ActiveWorkbook.FullName);

            // Pumps was opened last and is active, so Costs is activated before it is edited.
            excel.Workbooks.get_Item("Costs.xlsx").Activate();
            excel.Range("B2").Value = "55";
            Save(connector, excel.ActiveWorkbook.Save);
            Quit(excel.Quit, "Costs.xlsx");

            AssertCheckedInWith("Costs.xlsx", "P-101\t55");
            // Pumps' props must be exactly unchanged: neither checked out nor checked in.
            Assert.Equal("id=10\nstate=out\noutuser=bob\n", File.ReadAllText(Path.Combine(m_source, ".docs", "Pumps.xlsx.props")));
        }

        // Office shuts down with two DMS workbooks open: the add-in closes them and its timer reports each close once
        [Fact]
        public void ExcelChecksInEveryWorkbookItClosesOnShutdown()
        {
            var excel = new Microsoft.Office.Interop.Excel.ApplicationClass { Visible = true };
            Office15Connector connector = Start(excel, out PWIntegratorClass integrator);
            integrator.OpenThroughDde(Document("Costs.xlsx", "c1", "id=9\nstate=in\n"), false);
            integrator.OpenThroughDde(Document("Pumps.xlsx", "p1", "id=10\nstate=in\n"), false);
            Array custom = new object[0];
            // Beginning shutdown is the quit action here. The wait covers Pumps, then both
            // workbooks are asserted checked in with their content unchanged.
            Quit(() => connector.OnBeginShutdown(ref custom), "Pumps.xlsx");

            AssertCheckedInWith("Costs.xlsx", "c1");
            AssertCheckedInWith("Pumps.xlsx", "p1");
        }

        [Fact]
        public void PowerPointSavesThePresentationToTheDmsAndChecksItInOnQuit()
        {
            var powerPoint = new Microsoft.Office.Interop.PowerPoint.ApplicationClass();
            Office15Connector connector = Start(powerPoint, out PWIntegratorClass integrator);
            integrator.OpenThroughDde(Document("Deck.pptx", "p1", "id=8\nstate=in\n"), false);
            var show = (Microsoft.Office.Interop.PowerPoint.PresentationClass)powerPoint.ActivePresentation;
            Assert.Equal(Path.Combine(m_root, "work", "Project A", "Deck.pptx"), show.FullName);
            // PowerPoint's custom UI also carries the DMS tab.
            Assert.Contains("<tab idQ=\"pw:ProjectWiseTab\" label=\"DMS\">", connector.GetCustomUI("Microsoft.PowerPoint.Presentation"));

            show.Type("p2");
            Save(connector, show.Save);
            // Asserted right after Save, with no polling.
            Assert.Contains("p2", File.ReadAllText(Path.Combine(m_source, "Deck.pptx")));
            Quit(powerPoint.Quit, "Deck.pptx");
            AssertCheckedInWith("Deck.pptx", "p2");
        }

        [Fact]
        public void VisioSavesTheDrawingToTheDmsAndChecksItInOnQuit()
        {
            var visio = new Microsoft.Office.Interop.Visio.ApplicationClass();
            Office15Connector connector = Start(visio, out PWIntegratorClass integrator);
            integrator.OpenThroughDde(Document("Plan.vsdx", "d1", "id=10\nstate=in\n"), false);
            var drawing = (Microsoft.Office.Interop.Visio.DocumentClass)visio.ActiveDocument;
            // Visio is created without setting Visible, so opening the drawing must make it
            // visible.
            Assert.True(visio.Visible);

            drawing.Type("d2");
            Save(connector, drawing.Save);
            Quit(visio.Quit, "Plan.vsdx");
            AssertCheckedInWith("Plan.vsdx", "d2");
        }

        [Fact]
        public void VisioOpensADrawingReadOnlyWhenAskedSo()
        {
            var visio = new Microsoft.Office.Interop.Visio.ApplicationClass();
            Start(visio, out PWIntegratorClass integrator);
            integrator.OpenThroughDde(Document("Plan.vsdx", "d1", "id=10\nstate=in\n"), true);

            Assert.Equal(Path.Combine(m_root, "work", "Project A", "Plan.vsdx"), visio.ActiveDocument.FullName);
            // Visio's ReadOnly is a COM boolean, where -1 means true.
            Assert.Equal(-1, visio.ActiveDocument.ReadOnly);
            // A read-only open leaves the document checked in.
            Assert.Contains("state=in", File.ReadAllText(Path.Combine(m_source, ".docs", "Plan.vsdx.props")));
        }

        [Fact]
        public void ProjectSavesTheProjectToTheDmsAndChecksItInOnQuit()
        {
            var project = new Microsoft.Office.Interop.MSProject.ApplicationClass();
            Office15Connector connector = Start(project, out PWIntegratorClass integrator);
            integrator.OpenThroughDde(Document("Plan.mpp", "Design\n", "id=11\nstate=in\n"), false);

            ((Microsoft.Office.Interop.MSProject.ProjectClass)project.ActiveProject).Type("Commissioning");
            Save(connector, () => project.FileSave());
            Quit(project.Quit, "Plan.mpp");
            AssertCheckedInWith("Plan.mpp", "Commissioning");
        }

        [Fact]
        public void ProjectThatRefusesTheFileFreesTheDocument()
        {
            var project = new Microsoft.Office.Interop.MSProject.ApplicationClass();
            Start(project, out PWIntegratorClass integrator);
            // Content that begins with a NUL character, which Project does not open, as the null
            // ActiveProject shows.
            integrator.OpenThroughDde(Document("Plan.mpp", "\0m1", "id=11\nstate=in\n"), false);

            Assert.Null(project.ActiveProject);
            // The refused open must not leave the document checked out.
            string props = File.ReadAllText(Path.Combine(m_source, ".docs", "Plan.mpp.props"));
            Assert.Contains("state=in", props);
            Assert.DoesNotContain("outuser", props);
        }

        // Outlook, whose folder holds a mail with two attachments and one without
        Microsoft.Office.Interop.Outlook.ApplicationClass StartOutlook()
        {
            // Each inbox subfolder matches a mail subject: Meeting has no files, while Report
            // holds message.txt plus a.txt and b.txt, which the tests treat as its two
            // attachments.
            string inbox = Path.Combine(m_root, "inbox");
            Directory.CreateDirectory(Path.Combine(inbox, "Meeting"));
            Directory.CreateDirectory(Path.Combine(inbox, "Report"));
            File.WriteAllText(Path.Combine(inbox, "Report", "message.txt"), "See attached.");
            File.WriteAllText(Path.Combine(inbox, "Report", "a.txt"), "first");
            File.WriteAllText(Path.Combine(inbox, "Report", "b.txt"), "second");
            // The variable is set only while the application is constructed; finally clears it
            // once the return value has been made.
            Environment.SetEnvironmentVariable("OUTLOOK_INBOX", inbox);
            try { return new Microsoft.Office.Interop.Outlook.ApplicationClass(); }
            finally { Environment.SetEnvironmentVariable("OUTLOOK_INBOX", null); }
        }

        static void SelectMail(Microsoft.Office.Interop.Outlook.ApplicationClass outlook, string subject)
        {
            // Replaces the selection with the one item of that subject. Single throws if none or
            // several match.
            outlook.Explorer.ClearSelection();
            outlook.Explorer.AddToSelection(outlook.Explorer.Items.Single(m => m.Subject == subject));
        }

        [Fact]
        public void OutlookOffersToSaveTheSelectedItemAndItsAttachmentsOnlyWhenItHasThem()
        {
            var outlook = StartOutlook();
            Office15Connector connector = Start(outlook, out PWIntegratorClass integrator);

            var saveAttachments = new Control { Id = "AttachmentsSaveToPW", Context = outlook.Explorer };
            var saveItem = new Control { Id = "MailItemSaveToPW", Context = outlook.Explorer };
            // With nothing selected, the save-item button is disabled.
            Assert.False(connector.GetAppPWButtonEnabled(saveItem));
            SelectMail(outlook, "Meeting");
            Assert.True(connector.GetAppPWButtonEnabled(saveItem));
            // Meeting has no attachments, so only the save-item button is enabled.
            Assert.False(connector.GetAppPWButtonEnabled(saveAttachments));
            SelectMail(outlook, "Report");
            Assert.True(connector.GetAppPWButtonEnabled(saveAttachments));
            Assert.Contains("AttachmentsSaveToPW", connector.GetCustomUI("Microsoft.Outlook.Explorer"));
        }

        // the DMS client's Save As dialog asks for the first attachment's folder, where the other goes too; cancelled,
        // nothing is made
        [Fact]
        public void OutlookSavesTheSelectedMailsAttachmentsIntoThePickedFolder()
        {
            var outlook = StartOutlook();
            Office15Connector connector = Start(outlook, out PWIntegratorClass integrator);
            SelectMail(outlook, "Report");
            // the user accepts the attachments dialog, which selects them all
            int selected = 0, asked = 0;
            var user = new System.Windows.Forms.Timer { Interval = 50 };
            user.Tick += (sender, e) =>
            {
                // Records how many attachments the dialog preselected; setting DialogResult to OK
                // then closes the modal dialog.
                foreach (SaveAsMailItems dialog in System.Windows.Forms.Application.OpenForms.OfType<SaveAsMailItems>().ToArray())
                {
                    selected = dialog.lbxAttachments.SelectedItems.Count;
                    dialog.DialogResult = System.Windows.Forms.DialogResult.OK;
                }
            };
            user.Start();
            string pick = null;
            // Counts each call to the DMS dialog and returns the current round's pick.
            PWIntegratorClass.ChooseDocument = (title, filter) => { asked++; return pick; };
            try
            {
                // Round one cancels with a null pick, and round two picks a folder. The asserted
                // paths show that the files land in Project A.
                foreach (string folder in new[] { null, PWIntegratorClass.OdmaPrefix + "F1" })
                {
                    pick = folder;
                    try { connector.OnAppPWButtonClicked(new Control { Id = "AttachmentsSaveToPW", Context = outlook.Explorer }); }
                    catch (ArgumentException) { } // Marshal.ReleaseComObject of the attachments: no COM objects here
                    // After the cancelled round, every file under the data source must still be
                    // inside Project A.
                    if (folder == null)
                        Assert.DoesNotContain(Directory.GetFiles(Path.Combine(m_root, "ds"), "*", SearchOption.AllDirectories), f => !f.StartsWith(m_source));
                }
            }
            finally
            {
                PWIntegratorClass.ChooseDocument = null;
                user.Dispose();
            }

            // Both attachments were preselected, and the DMS dialog was asked once per round: 2
            // rounds, 2 calls, with the second attachment following the first one's folder.
            Assert.Equal(2, selected);
            Assert.Equal(2, asked);
            Assert.Equal("first", File.ReadAllText(Path.Combine(m_source, "a.txt")));
            Assert.Equal("second", File.ReadAllText(Path.Combine(m_source, "b.txt")));
            // The second attachment is stored checked in.
            Assert.Contains("state=in", File.ReadAllText(Path.Combine(m_source, ".docs", "b.txt.props")));
        }

        [Fact]
        public void RibbonHasTheDmsTabAndRecentDocuments()
        {
            string ribbon = m_connector.GetCustomUI("Microsoft.Word.Document");
            Assert.Contains("<tab idQ=\"pw:ProjectWiseTab\" label=\"DMS\">", ribbon);
            // The custom UI routes an open action to the OnAppOpenDoc callback.
            Assert.Contains("onAction=\"OnAppOpenDoc\"", ribbon);

            OpenThroughDms();
            string recent = m_connector.GetMRUContent(new Control { Id = "PWMRUdynMenu" });
            // The recent list numbers its entries with an accelerator, and '&' appears escaped as
            // &amp; in the XML.
            Assert.Contains("label=\"&amp;1  Spec.docx\"", recent);
            // Integration starts on, so the switch offers to disable it; its image is 32 pixels
            // wide.
            Assert.Equal("Disable Integration", m_connector.GetIntegrationSwitchLabel(new Control { Id = "PWIntegrationSwitch" }));
            Assert.Equal(32, m_connector.GetPWImage(new Control { Id = "PWIntegrationSwitch" }).Width);
        }

        [Fact]
        public void IntegrationSwitchHandsOpeningBackToWord()
        {
            var ribbon = new Ribbon();
            // OnLoad hands the counting ribbon to the connector, so the switch can invalidate it.
            m_connector.OnLoad(ribbon);
            var open = new Control { Id = "FileOpen" };
            bool cancelDefault = false;
            m_connector.OnAppOpenDoc(open, ref cancelDefault);
            Assert.True(cancelDefault); // the DMS dialog took Word's place (and was cancelled)

            // Turning the switch off invalidates the ribbon exactly once.
            m_connector.OnAppPWButtonClicked(new Control { Id = "PWIntegrationSwitch" });
            Assert.Equal(1, ribbon.Invalidated);
            Assert.Equal("Enable Integration", m_connector.GetIntegrationSwitchLabel(new Control { Id = "PWIntegrationSwitch" }));
            // cancelDefault is set to true first, so the assertion proves the connector reset it
            // to false and let Word open the file itself.
            cancelDefault = true;
            m_connector.OnAppOpenDoc(open, ref cancelDefault);
            Assert.False(cancelDefault);
        }
    }
}
