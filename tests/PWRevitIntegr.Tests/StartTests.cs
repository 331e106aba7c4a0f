using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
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

        // DMS off: a taken-over host command runs as the host's own command.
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
