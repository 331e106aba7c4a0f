using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Xunit;

namespace PWRevitIntegr.Tests
{
    public partial class AddInTests
    {
        string ModelFile(string file) => Path.Combine(_session.DataSource, "Models", file);

        // the models as the fixture made them (no links, no references, version 1), and the drawing 9
        void ResetModels()
        {
            File.WriteAllText(ModelFile("tower.rvt"), "model");
            File.WriteAllText(ModelFile(".docs/tower.rvt.props"), "id=7\nversion=1\nstate=in\n");
            File.WriteAllText(ModelFile("site.rvt"), "site model");
            File.WriteAllText(ModelFile(".docs/site.rvt.props"), "id=8\nversion=1\nstate=in\n");
            File.WriteAllText(ModelFile("plan.dwg"), "plan");
            File.WriteAllText(ModelFile(".docs/plan.dwg.props"), "id=9\nversion=1\nstate=in\n");
        }

        // another user checks a new version of site.rvt in (the user's local copy stays where it was)
        void NewSiteVersion()
        {
            File.WriteAllText(ModelFile("site.rvt"), "site model 2");
            File.WriteAllText(ModelFile(".docs/site.rvt.props"), File.ReadAllText(ModelFile(".docs/site.rvt.props")).Replace("version=1", "version=2"));
        }

        // the documents the data source holds as references of tower.rvt
        string[] TowerReferences() =>
            File.ReadAllLines(ModelFile(".docs/tower.rvt.props")).Where(l => l.StartsWith("ref.")).Select(l => l.Split('=')[1]).OrderBy(id => id).ToArray();

        Document OpenTowerWithSiteLinked()
        {
            var doc = _session.OpenModel();
            RevitHost.Host.Picks.Enqueue(@"::ODMA\PWise\8");
            RevitHost.Host.RunCommand("ID_RVTDOC_LINK");
            RevitHost.Host.Idle(TimeSpan.FromMilliseconds(300)); // the polling the link started has had its first look
            return doc;
        }

        // Link: the links made in a model of the data source (Revit, CAD) are its references there, kept when it is
        // checked in and opened again (with its links); an id the data source lacks links and records nothing.
        [Fact]
        public void LinksAreRecordedAsReferencesInTheDataSource()
        {
            ResetModels();
            RevitHost.Host.AnswerWindows = true;
            var doc = OpenTowerWithSiteLinked();
            try
            {
                RevitHost.Host.Picks.Enqueue(@"::ODMA\PWise\9");
                RevitHost.Host.RunCommand("ID_FILE_CADFORMAT_LINK");
                RevitHost.Host.Picks.Enqueue(@"::ODMA\PWise\99");
                RevitHost.Host.RunCommand("ID_RVTDOC_LINK");
                doc.Close();
                Assert.Contains("state=in", _session.ModelProps);

                doc = _session.OpenModel();
                Assert.Equal(new[] { "8", "9" }, TowerReferences());
                Assert.Equal(new[] { "plan.dwg", "site.rvt" }, new FilteredElementCollector(doc).OfClass(typeof(LinkElementType)).Select(l => l.Name).OrderBy(n => n));
            }
            finally
            {
                RevitHost.Host.AnswerWindows = false;
                RevitHost.Host.Picks.Clear();
                doc.Close(false);
                ResetModels();
            }
        }

        // Reload links: the reference changed in the data source since the model took it is named to the user and
        // its link reloaded; taken then, a second reload names nothing.
        [Fact]
        public void ReloadNamesTheChangedReferenceAndReloadsItsLink()
        {
            ResetModels();
            RevitHost.Host.AnswerWindows = true;
            var doc = OpenTowerWithSiteLinked();
            try
            {
                NewSiteVersion();
                RevitHost.Host.WindowsAnswered.Clear();
                RevitHost.Host.ClickButton(DS.LocalizedStrings.RibbonBtnReloadXref);
                Assert.Contains(RevitHost.Host.WindowsAnswered, w => w.Contains(DS.LocalizedStrings.ReferenceDocumentsModified) && w.Contains(" - site.rvt"));
                Assert.Equal("site.rvt", Path.GetFileName(RevitPlugin.Instance.UpdatedLinks.Single()));

                RevitHost.Host.WindowsAnswered.Clear();
                RevitHost.Host.ClickButton(DS.LocalizedStrings.RibbonBtnReloadXref);
                Assert.Empty(RevitHost.Host.WindowsAnswered);
            }
            finally
            {
                RevitHost.Host.AnswerWindows = false;
                doc.Close(false);
                ResetModels();
            }
        }

        // Polling: the model opened again after its reference changed in the data source polls its references; the
        // poll names the changed one (once) and, at the host's next idle moment, its link is reloaded.
        [Fact]
        public void PollingNamesTheReferenceChangedSinceTheModelTookIt()
        {
            ResetModels();
            RevitHost.Host.AnswerWindows = true;
            var doc = OpenTowerWithSiteLinked();
            try
            {
                doc.Close();
                NewSiteVersion();
                RevitHost.Host.WindowsAnswered.Clear();
                doc = _session.OpenModel();
                for (int i = 0; i < 50 && !RevitHost.Host.WindowsAnswered.Any(w => w.Contains(" - site.rvt")); i++)
                    RevitHost.Host.Idle(TimeSpan.FromMilliseconds(100));
                Assert.Contains(RevitHost.Host.WindowsAnswered, w => w.Contains(DS.LocalizedStrings.ReferenceDocumentsModified) && w.IndexOf(" - site.rvt") >= 0 && w.IndexOf(" - site.rvt") == w.LastIndexOf(" - site.rvt"));
                Assert.Equal("site.rvt", Path.GetFileName(RevitPlugin.Instance.UpdatedLinks.Single()));
            }
            finally
            {
                RevitHost.Host.AnswerWindows = false;
                doc.Close(false);
                ResetModels();
            }
        }

        // Open: a link of the model whose file no document of the data source stands for (its document moved into
        // the model's folder) shows the resolve-links dialog, which resolves it there; accepted, the link takes that
        // document, which becomes the model's reference.
        [Fact]
        public void MovedLinkIsResolvedInTheResolveLinksDialog()
        {
            ResetModels();
            string oldPath = Path.Combine(_session.Root, "map", "Old", "site.rvt");
            File.WriteAllText(ModelFile("tower.rvt"), "tower\nRevitLink\t" + oldPath + "\n");
            string shown = null;
            var timer = new Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                var dialog = Application.OpenForms.OfType<RevitResolveLinksDialog>().FirstOrDefault();
                if (dialog == null) return;
                timer.Stop();
                shown = dialog.Text;
                dialog.Controls.OfType<Button>().Single(b => b.Name == "btnOK").PerformClick();
            };
            timer.Start();
            var doc = _session.OpenModel();
            try
            {
                Assert.Equal("Resolve links", shown);
                var link = new FilteredElementCollector(doc).OfClass(typeof(RevitLinkType)).Cast<RevitLinkType>().Single();
                Assert.Equal(Path.Combine(Path.GetDirectoryName(doc.PathName), "site.rvt"), ModelPathUtils.ConvertModelPathToUserVisiblePath(link.GetPath()).Replace('\\', '/'));
                Assert.Equal(new[] { "8" }, TowerReferences());
            }
            finally
            {
                timer.Dispose();
                doc.Close(false);
                ResetModels();
            }
        }

        // Save As (menu id 57604) of a model with a link: the new document records the model's reference to the linked
        // document (DS's SynchronizeReferencesAfterSaveAs), lists it when opened again, and its reload of links names
        // the linked document's new version.
        [Fact]
        public void SaveAsCarriesTheReferencesOverToTheNewDocument()
        {
            ResetModels();
            string archive = Path.Combine(_session.DataSource, "Archive");
            Directory.CreateDirectory(archive);
            File.WriteAllText(Path.Combine(archive, ".project"), "id=2\nname=Archive\n");
            RevitHost.Host.AnswerWindows = true;
            var doc = OpenTowerWithSiteLinked();
            try
            {
                RevitHost.Host.Picks.Enqueue(@"::ODMA\PWise\F2");
                RevitHost.Host.SendMenuCommand(57604);
                doc.Close();
                string[] props = File.ReadAllLines(Path.Combine(archive, ".docs", "tower.rvt.props"));
                Assert.Contains("version=1", props);

                doc = _session.OpenModel(@"::ODMA\PWise\" + props.First(l => l.StartsWith("id=")).Substring(3));
                Assert.Equal(@"::ODMA\PWise\8", DS.DocStorage.Instance.GetDocumentByAppPath(doc.PathName).GetReferences().Single().ReferenceODMAID);
                NewSiteVersion();
                RevitHost.Host.WindowsAnswered.Clear();
                RevitHost.Host.ClickButton(DS.LocalizedStrings.RibbonBtnReloadXref);
                Assert.Contains(RevitHost.Host.WindowsAnswered, w => w.Contains(DS.LocalizedStrings.ReferenceDocumentsModified) && w.Contains(" - site.rvt"));
            }
            finally
            {
                RevitHost.Host.AnswerWindows = false;
                RevitHost.Host.Picks.Clear();
                if (doc.IsValidObject)
                    doc.Close(false);
                Directory.Delete(archive, true);
                ResetModels();
            }
        }

        // Reload From of the Manage Links dialog (menu id 1386) with a link selected, in the model opened again: the
        // document picked in the data source to replace it becomes the link's file and the model's reference in its
        // place; the drawing is no model and cannot replace it.
        [Fact]
        public void ReloadFromReplacesTheSelectedLinkByThePickedDocument()
        {
            ResetModels();
            File.WriteAllText(ModelFile("depot.rvt"), "depot model");
            File.WriteAllText(ModelFile(".docs/depot.rvt.props"), "id=10\nversion=1\nstate=in\n");
            RevitHost.Host.AnswerWindows = true;
            var doc = OpenTowerWithSiteLinked();
            doc.Close();
            doc = _session.OpenModel();
            try
            {
                var link = new FilteredElementCollector(doc).OfClass(typeof(RevitLinkType)).Single();
                RevitHost.Host.UIApp.ActiveUIDocument.Selection.SetElementIds(new[] { link.Id });
                RevitHost.Host.Picks.Enqueue(@"::ODMA\PWise\9");
                RevitHost.Host.SendMenuCommand(1386);
                Assert.Equal("site.rvt", Path.GetFileName(ModelPathUtils.ConvertModelPathToUserVisiblePath(((RevitLinkType)link).GetPath())));

                RevitHost.Host.Picks.Enqueue(@"::ODMA\PWise\10");
                RevitHost.Host.SendMenuCommand(1386);
                Assert.Equal("depot.rvt", Path.GetFileName(ModelPathUtils.ConvertModelPathToUserVisiblePath(((RevitLinkType)link).GetPath())));
                Assert.Equal(new[] { "10" }, TowerReferences());
            }
            finally
            {
                RevitHost.Host.AnswerWindows = false;
                RevitHost.Host.Picks.Clear();
                doc.Close(false);
                File.Delete(ModelFile("depot.rvt"));
                File.Delete(ModelFile(".docs/depot.rvt.props"));
                ResetModels();
            }
        }
    }
}
