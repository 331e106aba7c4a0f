using System;
using System.IO;
using System.Linq;
using System.Threading;
using Extensibility;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;
using PWOfficeAddIn;
using pwintegrator.Interop;
using Xunit;

namespace PWOfficeAddInImpl.Tests
{
    [Collection("one data source at a time")] // the tests set the process's DMS environment
    public class OfficeConnectorTests
    {
        internal class Control : IRibbonControl
        {
            public string Id { get; set; }
            public object Context { get; set; }
            public string Tag { get { return ""; } }
        }

        internal class Ribbon : IRibbonUI
        {
            public int Invalidated;
            public void Invalidate() { Invalidated++; }
            public void InvalidateControl(string controlID) { }
        }

        readonly string m_root = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        readonly string m_source;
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
            m_connector.OnConnection(m_word, ext_ConnectMode.ext_cm_Startup, m_addIn, ref custom);
            m_connector.OnStartupComplete(ref custom);
        }

        // the DMS client hands a document to the application through its DDE server
        Document OpenThroughDms()
        {
            try { ((PWIntegratorClass)m_addIn.Object).OpenThroughDde(PWIntegratorClass.OdmaPrefix + "7", false); }
            catch (ArgumentException) { } // Marshal.ReleaseComObject of Word's document: no COM object here
            return m_word.Documents.Cast<Document>().Single();
        }

        [Fact]
        public void WordOpensADocumentHandedOnByTheDmsAndSavesItBack()
        {
            var doc = OpenThroughDms();
            Assert.Equal(Path.Combine(m_root, "work", "Project A", "Spec.docx"), doc.FullName);
            Assert.False(doc.ReadOnly);
            Assert.Contains("state=out", File.ReadAllText(Path.Combine(m_source, ".docs", "Spec.docx.props")));
            Assert.Contains("open", ((PWIntegratorClass)m_addIn.Object).RecordedFeatures);

            doc.Range().Text = "v2";
            doc.Save();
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
            Array custom = new object[0];
            m_connector.OnBeginShutdown(ref custom);
            try { m_connector.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom); }
            catch (ArgumentException) { } // Marshal.ReleaseComObject of Word's objects: no COM objects here

            string props = File.ReadAllText(Path.Combine(m_source, ".docs", "Spec.docx.props"));
            Assert.Contains("state=in", props);
            Assert.DoesNotContain("outuser", props);
            Assert.Equal("v2", File.ReadAllText(Path.Combine(m_source, "Spec.docx")));
        }

        [Fact]
        public void PowerPointGetsItsOwnProcessorWhichOpensAndSavesThroughTheDms()
        {
            var powerPoint = new PowerPointApp();
            var addIn = new AddIn();
            var connector = new Office15Connector();
            Array custom = new object[0];
            connector.OnConnection(powerPoint, ext_ConnectMode.ext_cm_Startup, addIn, ref custom);
            connector.OnStartupComplete(ref custom);

            File.WriteAllText(Path.Combine(m_source, "Deck.pptx"), "p1");
            File.WriteAllText(Path.Combine(m_source, ".docs", "Deck.pptx.props"), "id=8\nstate=in\n");
            ((PWIntegratorClass)addIn.Object).OpenThroughDde(PWIntegratorClass.OdmaPrefix + "8", false);

            var show = powerPoint.Open.Single();
            Assert.Equal(Path.Combine(m_root, "work", "Project A", "Deck.pptx"), show.FullName);
            Assert.Equal(MsoTriState.msoFalse, show.ReadOnly);
            Assert.Contains("<tab idQ=\"pw:ProjectWiseTab\" label=\"DMS\">", connector.GetCustomUI("Microsoft.PowerPoint.Presentation"));

            powerPoint.Save(show, "p2");
            Assert.Equal("p2", File.ReadAllText(Path.Combine(m_source, "Deck.pptx")));
        }

        [Fact]
        public void ExcelOpensAWorkbookHandedOnByTheDmsReadOnly()
        {
            var excel = new ExcelApp();
            var addIn = new AddIn();
            var connector = new Office15Connector();
            Array custom = new object[0];
            connector.OnConnection(excel, ext_ConnectMode.ext_cm_Startup, addIn, ref custom);
            connector.OnStartupComplete(ref custom);

            File.WriteAllText(Path.Combine(m_source, "Costs.xlsx"), "x1");
            File.WriteAllText(Path.Combine(m_source, ".docs", "Costs.xlsx.props"), "id=9\nstate=out\noutuser=bob\n");
            ((PWIntegratorClass)addIn.Object).OpenThroughDde(PWIntegratorClass.OdmaPrefix + "9", false);

            // checked out to someone else: the copy opens read-only and the document stays bob's
            var book = excel.Open.Single();
            Assert.Equal(Path.Combine(m_root, "work", "Project A", "Costs.xlsx"), book.FullName);
            Assert.True(book.ReadOnly);
            Assert.True(excel.Visible && book.Visible);
            Assert.Contains("outuser=bob", File.ReadAllText(Path.Combine(m_source, ".docs", "Costs.xlsx.props")));
        }

        [Fact]
        public void OutlookOffersToSaveTheSelectedItemAndItsAttachmentsOnlyWhenItHasThem()
        {
            var outlook = new OutlookApp();
            var connector = new Office15Connector();
            Array custom = new object[0];
            connector.OnConnection(outlook, ext_ConnectMode.ext_cm_Startup, new AddIn(), ref custom);

            var saveAttachments = new Control { Id = "AttachmentsSaveToPW", Context = outlook.Explorer };
            var saveItem = new Control { Id = "MailItemSaveToPW", Context = outlook.Explorer };
            Assert.False(connector.GetAppPWButtonEnabled(saveItem));
            outlook.Explorer.Selected.Add(new Mail(0));
            Assert.True(connector.GetAppPWButtonEnabled(saveItem));
            Assert.False(connector.GetAppPWButtonEnabled(saveAttachments));
            outlook.Explorer.Selected[0] = new Mail(2);
            Assert.True(connector.GetAppPWButtonEnabled(saveAttachments));
            Assert.Contains("AttachmentsSaveToPW", connector.GetCustomUI("Microsoft.Outlook.Explorer"));
        }

        PWIntegratorClass Connect(object application)
        {
            var addIn = new AddIn();
            Array custom = new object[0];
            new Office15Connector().OnConnection(application, ext_ConnectMode.ext_cm_Startup, addIn, ref custom);
            return (PWIntegratorClass)addIn.Object;
        }

        [Fact]
        public void VisioOpensADrawingReadOnlyWhenAskedSo()
        {
            var visio = new VisioApp();
            var integrator = Connect(visio);
            File.WriteAllText(Path.Combine(m_source, "Plan.vsdx"), "d1");
            File.WriteAllText(Path.Combine(m_source, ".docs", "Plan.vsdx.props"), "id=10\nstate=in\n");
            integrator.OpenThroughDde(PWIntegratorClass.OdmaPrefix + "10", true);

            var opened = visio.Opened.Single();
            Assert.Equal(Path.Combine(m_root, "work", "Project A", "Plan.vsdx"), opened.Key);
            Assert.Equal((short)Microsoft.Office.Interop.Visio.VisOpenSaveArgs.visOpenRO, opened.Value);
            Assert.True(visio.Visible);
            Assert.Contains("state=in", File.ReadAllText(Path.Combine(m_source, ".docs", "Plan.vsdx.props")));
        }

        [Fact]
        public void ProjectThatRefusesTheFileFreesTheDocument()
        {
            var project = new RefusingProjectApp();
            var integrator = Connect(project);
            File.WriteAllText(Path.Combine(m_source, "Plan.mpp"), "m1");
            File.WriteAllText(Path.Combine(m_source, ".docs", "Plan.mpp.props"), "id=11\nstate=in\n");
            integrator.OpenThroughDde(PWIntegratorClass.OdmaPrefix + "11", false);

            Assert.Equal(Path.Combine(m_root, "work", "Project A", "Plan.mpp"), project.Tried.Single());
            string props = File.ReadAllText(Path.Combine(m_source, ".docs", "Plan.mpp.props"));
            Assert.Contains("state=in", props);
            Assert.DoesNotContain("outuser", props);
        }

        [Fact]
        public void RibbonHasTheDmsTabAndRecentDocuments()
        {
            string ribbon = m_connector.GetCustomUI("Microsoft.Word.Document");
            Assert.Contains("<tab idQ=\"pw:ProjectWiseTab\" label=\"DMS\">", ribbon);
            Assert.Contains("onAction=\"OnAppOpenDoc\"", ribbon);

            OpenThroughDms();
            string recent = m_connector.GetMRUContent(new Control { Id = "PWMRUdynMenu" });
            Assert.Contains("label=\"&amp;1  Spec.docx\"", recent);
            Assert.Equal("Disable Integration", m_connector.GetIntegrationSwitchLabel(new Control { Id = "PWIntegrationSwitch" }));
            Assert.Equal(32, m_connector.GetPWImage(new Control { Id = "PWIntegrationSwitch" }).Width);
        }

        [Fact]
        public void IntegrationSwitchHandsOpeningBackToWord()
        {
            var ribbon = new Ribbon();
            m_connector.OnLoad(ribbon);
            var open = new Control { Id = "FileOpen" };
            bool cancelDefault = false;
            m_connector.OnAppOpenDoc(open, ref cancelDefault);
            Assert.True(cancelDefault); // the DMS dialog took Word's place (and was cancelled)

            m_connector.OnAppPWButtonClicked(new Control { Id = "PWIntegrationSwitch" });
            Assert.Equal(1, ribbon.Invalidated);
            Assert.Equal("Enable Integration", m_connector.GetIntegrationSwitchLabel(new Control { Id = "PWIntegrationSwitch" }));
            cancelDefault = true;
            m_connector.OnAppOpenDoc(open, ref cancelDefault);
            Assert.False(cancelDefault);
        }
    }
}
