using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using ProjectPlugin.Utils;
using Xunit;

namespace PWRevitIntegr.Tests
{
    public partial class AddInTests : IClassFixture<RevitSession>
    {
        readonly RevitSession _session;
        public AddInTests(RevitSession session) { _session = session; }

        // Start: the host loads the manifest's class; the add-in sets ProjectPlugin's basic services, starts it and
        // puts its ribbon tab up with ProjectPlugin's three buttons and its own.
        [Fact]
        public void StartBuildsTheRibbonAndStartsProjectPlugin()
        {
            Assert.NotNull(_session.AddIn);
            Assert.IsType<BasicIntegrationServices>(IntegrationServices.Basic);
            Assert.Same(RevitHost.Host.CtrlApp, ProjectPlugin.Application.Instance.UiControlledApplication);
            var tab = UIFramework.RevitRibbonControl.RibbonControl.Tabs.Single(t => t.Id == "PWRevitIntegr_ID");
            var texts = tab.Panels.SelectMany(p => p.Source.Items).Select(i => i.Text).ToList();
            Assert.Equal(new[] { ProjectPlugin.LocalizedStrings.Project, ProjectPlugin.LocalizedStrings.Application_InitialiseUi_, ProjectPlugin.LocalizedStrings.Application_InitialiseUi_Issues,
                DS.LocalizedStrings.RibbonBtnOpenLocalProject, DS.LocalizedStrings.RibbonBtnReloadXref, DS.LocalizedStrings.RibbonBtnUpdateServerCopy, DS.LocalizedStrings.RibbonBtnDocProp,
                DS.LocalizedStrings.RibbonBtnEnableIntegration, DS.LocalizedStrings.RibbonBtnOpt, DS.LocalizedStrings.RibbonBtnHelp }, texts);
        }

        // Open, save, properties: the host's Open, taken over, opens the model picked in the data source (checked
        // out to the user); the host's Save, taken over, saves and writes the model back to the data source; the
        // document properties button shows the data source's properties of that model. Then it is closed.
        [Fact]
        public void OpenFromDataSourceSaveBackAndShowProperties()
        {
            var doc = _session.OpenModel();
            try
            {
                Assert.NotNull(doc);
                Assert.Contains("state=out", _session.ModelProps);
                Assert.Equal("tower.rvt", Path.GetFileName(doc.PathName));
                Assert.NotNull(DS.DocStorage.Instance.GetDocumentByAppID(PWRevitIntegr.Utils.GetDocumentID(doc)));

                doc.IsModified = true;
                RevitHost.Host.Click("ID_REVIT_FILE_SAVE");
                Assert.Equal(File.ReadAllText(doc.PathName), _session.ModelContent);
                Assert.NotEqual("model", _session.ModelContent);

                string shown = null;
                Action<string, string> record = (dialog, odmaId) => shown = dialog + " " + odmaId;
                pwintegrator.Interop.PWIntegratorClass.DialogShown += record;
                try
                {
                    Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, RevitHost.Host.ClickButton(DS.LocalizedStrings.RibbonBtnDocProp));
                }
                finally
                {
                    pwintegrator.Interop.PWIntegratorClass.DialogShown -= record;
                }
                Assert.Equal(@"Properties ::ODMA\PWise\7", shown);
            }
            finally
            {
                doc?.Close(false);
            }
        }

        // Close: models 7 and 8 open, 8 changed and saved; closing them checks both in, 8's server copy changed.
        [Fact]
        public void ClosingModelsChecksThemIn()
        {
            var tower = _session.OpenModel();
            var site = _session.OpenModel(@"::ODMA\PWise\8");
            Assert.Contains("state=out", _session.Props("site.rvt"));
            site.IsModified = true;
            RevitHost.Host.Click("ID_REVIT_FILE_SAVE");
            site.Close();
            tower.Close();
            Assert.Contains("state=in", _session.Props("tower.rvt"));
            Assert.Contains("state=in", _session.Props("site.rvt"));
            Assert.NotEqual("site model", File.ReadAllText(Path.Combine(_session.DataSource, "Models", "site.rvt")));
        }

        // Open of an ODMA id the data source does not hold: the add-in's message shows over the host's main window
        // (answered there) and nothing opens; a later Open of model 7 works.
        [Fact]
        public void UnknownOdmaIdShowsTheMessageAndALaterOpenWorks()
        {
            int before = RevitHost.Host.UIApp.Application.Documents.Size;
            RevitHost.Host.WindowsAnswered.Clear();
            RevitHost.Host.AnswerWindows = true;
            try
            {
                _session.OpenModel(@"::ODMA\PWise\99");
            }
            finally
            {
                RevitHost.Host.AnswerWindows = false;
            }
            Assert.Equal(before, RevitHost.Host.UIApp.Application.Documents.Size);
            Assert.Contains(DS.LocalizedStrings.GeneralDlgTitle + ": " + DS.LocalizedStrings.CannotCheckOutSelectedDocument, RevitHost.Host.WindowsAnswered);

            var doc = _session.OpenModel();
            Assert.Equal("tower.rvt", Path.GetFileName(doc.PathName));
            doc.Close(false);
        }

        // DMS off with a model open: the model is checked in and the integration is off; on again after.
        [Fact]
        public void DmsOffChecksTheOpenModelIn()
        {
            var doc = _session.OpenModel();
            try
            {
                Assert.Contains("state=out", _session.ModelProps);
                RevitHost.Host.ClickButton(DS.LocalizedStrings.RibbonBtnEnableIntegration);
                Assert.False(DS.DocStorage.Instance.IntegrationEnabled);
                Assert.Contains("state=in", _session.ModelProps);
            }
            finally
            {
                RevitHost.Host.ClickButton(DS.LocalizedStrings.RibbonBtnEnableIntegration);
                doc.Close(false);
            }
            Assert.True(DS.DocStorage.Instance.IntegrationEnabled);
        }

        // The host's command binding runs the registered command in the host's place: Reload Latest runs the
        // add-in's (which posts the host's own, unbound until the host is idle again), also a second time; the DXF
        // export of a model of the data source goes through the export options dialog into the model's folder there.
        [Fact]
        public void BoundCommandsRunTheAddInsCommands()
        {
            var doc = _session.OpenModel();
            RevitHost.Host.WindowsAnswered.Clear();
            RevitHost.Host.AnswerWindows = true;
            try
            {
                Assert.True(RevitHost.Host.UIApp.RunCommand("ID_WORKSETS_RELOAD_LATEST"));
                Assert.Contains("ID_WORKSETS_RELOAD_LATEST", UIFrameworkServices.CommandHandlerService.Invoked);
                Assert.False(Autodesk.Revit.UI.RevitCommandId.LookupCommandId("ID_WORKSETS_RELOAD_LATEST").HasBinding);
                RevitHost.Host.RunPostedCommands();
                Assert.True(RevitHost.Host.UIApp.RunCommand("ID_WORKSETS_RELOAD_LATEST"));
                RevitHost.Host.RunPostedCommands();

                Assert.True(RevitHost.Host.UIApp.RunCommand("ID_EXPORT_DXF"));
                Assert.Contains("RevitExportOptions Export options: ", RevitHost.Host.WindowsAnswered);
                Assert.Contains("state=in", _session.Props("tower.dxf"));
            }
            finally
            {
                RevitHost.Host.AnswerWindows = false;
                UIFrameworkServices.CommandHandlerService.Invoked.Clear();
                doc.Close(false);
            }
        }

        // Link: on a model of the data source the host's Link Revit, bound by the add-in, picks the document in the
        // data source, shows RevitAttachOptionDLG for it and links it, placed as the dialog's default (center to center).
        // A drawing is no model: the dialog, whose filter does not show it, cannot pick it; Link CAD links it.
        [Fact]
        public void AttachingADocumentShowsTheAttachDialogAndLinksIt()
        {
            var doc = _session.OpenModel();
            File.WriteAllText(Path.Combine(_session.DataSource, "Models", "plan.dwg"), "plan");
            File.WriteAllText(Path.Combine(_session.DataSource, "Models", ".docs", "plan.dwg.props"), "id=9\nversion=1\nstate=in\n");
            RevitHost.Host.WindowsAnswered.Clear();
            RevitHost.Host.AnswerWindows = true;
            RevitHost.Host.Picks.Enqueue(@"::ODMA\PWise\9");
            try
            {
                RevitHost.Host.RunCommand("ID_RVTDOC_LINK");
                Assert.Empty(RevitHost.Host.WindowsAnswered);
                Assert.Empty(new FilteredElementCollector(doc).OfClass(typeof(RevitLinkType)));

                RevitHost.Host.Picks.Enqueue(@"::ODMA\PWise\8");
                RevitHost.Host.RunCommand("ID_RVTDOC_LINK");
                Assert.Contains("RevitAttachOptionDLG Attach options: ", RevitHost.Host.WindowsAnswered);
                var link = new FilteredElementCollector(doc).OfClass(typeof(RevitLinkType)).Cast<RevitLinkType>().Single();
                Assert.Equal(Path.Combine(Path.GetDirectoryName(doc.PathName), "site.rvt"), ModelPathUtils.ConvertModelPathToUserVisiblePath(link.GetPath()));
                var instance = new FilteredElementCollector(doc).OfClass(typeof(RevitLinkInstance)).Cast<RevitLinkInstance>().Single();
                Assert.Equal(ImportPlacement.Centered, instance.Placement);

                // the drawing through the host's Link CAD: its options dialog
                RevitHost.Host.Picks.Enqueue(@"::ODMA\PWise\9");
                RevitHost.Host.RunCommand("ID_FILE_CADFORMAT_LINK");
                Assert.Contains("RevitAttachCADOptionDLG Attach CAD Link Options: ", RevitHost.Host.WindowsAnswered);
                Assert.Equal("plan.dwg", new FilteredElementCollector(doc).OfClass(typeof(CADLinkType)).Single().Name);
            }
            finally
            {
                RevitHost.Host.AnswerWindows = false;
                RevitHost.Host.Picks.Clear();
                doc.Close(false);
            }
        }

        // Open cancelled in the data source's dialog: the host opens nothing (and does not fall back to its own Open).
        [Fact]
        public void CancelledOpenOpensNothing()
        {
            int before = RevitHost.Host.UIApp.Application.Documents.Size;
            RevitHost.Host.CommandsRun.Clear();
            RevitHost.Host.Click("ID_REVIT_FILE_OPEN");
            Assert.Equal(before, RevitHost.Host.UIApp.Application.Documents.Size);
            Assert.Empty(RevitHost.Host.CommandsRun);
        }

        // Reload: the add-in's reload button on a model of the data source reloads the model's links in the host.
        [Fact]
        public void ReloadLinksOfTheDataSourceModel()
        {
            var doc = _session.OpenModel();
            try
            {
                string linkPath = Path.Combine(_session.Root, "site.rvt");
                File.WriteAllText(linkPath, "site");
                doc.Add(new Autodesk.Revit.DB.RevitLinkType { Name = "site", ExternalFile = new Autodesk.Revit.DB.ExternalFileReference(
                    Autodesk.Revit.DB.ExternalFileReferenceType.RevitLink, Autodesk.Revit.DB.ModelPathUtils.ConvertUserVisiblePathToModelPath(linkPath)) });

                Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, RevitHost.Host.ClickButton(DS.LocalizedStrings.RibbonBtnReloadXref));
                Assert.Equal(new[] { linkPath }, PWRevitIntegr.RevitPlugin.Instance.UpdatedLinks);
            }
            finally
            {
                doc?.Close(false);
            }
        }

        // DMS off: a taken-over host command runs as the host's own command; a bound one is posted unbound (else it
        // would come back to the binding) and bound again when the host is idle.
        [Fact]
        public void TakenOverCommandWithIntegrationOffRunsTheHostsCommand()
        {
            DS.DocStorage.Instance.IntegrationEnabled = false;
            try
            {
                UIFrameworkServices.CommandHandlerService.Invoked.Clear();
                var handler = RevitHost.Host.FindItem("ID_REVIT_FILE_OPEN") as Autodesk.Windows.RibbonCommandItem;
                Assert.IsType<PWRevitIntegr.RevitRibbonHookHandler>(handler.CommandHandler);
                handler.CommandHandler.Execute(handler);
                Assert.Equal(new[] { "ID_REVIT_FILE_OPEN" }, UIFrameworkServices.CommandHandlerService.Invoked);

                var reload = Autodesk.Revit.UI.RevitCommandId.LookupCommandId("ID_WORKSETS_RELOAD_LATEST");
                Assert.True(RevitHost.Host.UIApp.RunCommand(reload.Name));
                Assert.False(reload.HasBinding);
                Assert.Contains(reload.Name, UIFrameworkServices.CommandHandlerService.Invoked);
                RevitHost.Host.RunPostedCommands();
                Assert.True(reload.HasBinding);
            }
            finally
            {
                UIFrameworkServices.CommandHandlerService.Invoked.Clear();
                DS.DocStorage.Instance.IntegrationEnabled = true;
            }
        }

        // Options: the dialog over the integration's settings; accepted, the changed setting is kept.
        [Fact]
        public void OptionsKeepsTheChangedSetting()
        {
            bool before = DS.Configuration.ResolveLinksOnOpen;
            var timer = new Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                var form = Application.OpenForms.OfType<DS.OptionsForm>().FirstOrDefault();
                if (form == null) return;
                timer.Stop();
                var box = form.Controls.OfType<CheckBox>().First(c => c.Checked == before);
                box.Checked = !before;
                ((Button)form.AcceptButton).PerformClick();
            };
            timer.Start();
            Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, RevitHost.Host.ClickButton(DS.LocalizedStrings.RibbonBtnOpt));
            timer.Dispose();
            DS.Configuration.Load();
            Assert.Equal(!before, DS.Configuration.ResolveLinksOnOpen);
        }
    }
}
