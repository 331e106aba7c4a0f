using System;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Xunit;

namespace PWRevitIntegr.Tests
{
    public partial class AddInTests
    {
        // The menu commands the registry holds by id only, sent to the host's main window: the main window's hook runs
        // each registered command (its trace in the client's log); the ones with nothing of the data source to do hand
        // the command on to the host (RenameElement on both models); Save Family and Save Group put what the host saved
        // into the model's folder of the data source (Save Family on both models); the others, with nothing picked in
        // the client's dialogs, are cancelled there.
        [Fact]
        public void MenuCommandsRunTheirRegisteredCommands()
        {
            ResetModels();
            string log = Path.Combine(_session.Root, "odma.log");
            Environment.SetEnvironmentVariable("ODMA_LOG_FILE", log);
            RevitHost.Host.AnswerWindows = true;
            RevitHost.Host.CommandsRun.Clear();
            var tower = _session.OpenModel();
            var site = _session.OpenModel(@"::ODMA\PWise\8");
            try
            {
                var commands = new[] { Tuple.Create(33792, "MakeElementEditable"), Tuple.Create(33879, "MakeWorksetEditable"), Tuple.Create(35280, "DuplicateViewAsDependent"),
                    Tuple.Create(33246, "DeleteView"), Tuple.Create(33247, "RenameElement"), Tuple.Create(1104, "MakeFamilyElementEditable"), Tuple.Create(782, "ReloadFamilyCmd"),
                    Tuple.Create(1386, "ReloadFrom"), Tuple.Create(57604, "SaveAsProject"), Tuple.Create(33912, "SaveToFamilyCmd"), Tuple.Create(33696, "SaveToFamilyGRPCmd") };
                foreach (var command in commands)
                    RevitHost.Host.SendMenuCommand(command.Item1);
                RevitHost.Host.UIApp.ActiveUIDocument = new Autodesk.Revit.UI.UIDocument(tower);
                RevitHost.Host.SendMenuCommand(33247);
                RevitHost.Host.SendMenuCommand(33912);

                string traces = File.ReadAllText(log);
                foreach (var command in commands)
                    Assert.Contains("CMD STARTED: " + command.Item2, traces);
                Assert.Equal(new[] { "33792", "33879", "35280", "33246", "33247", "1104", "1386", "33912", "33696", "33247", "33912" }, RevitHost.Host.CommandsRun);
                Assert.Contains("state=in", File.ReadAllText(ModelFile(".docs/site desk.rfa.props")));
                Assert.Contains("state=in", File.ReadAllText(ModelFile(".docs/tower desk.rfa.props")));
                Assert.Equal("Group 1", File.ReadAllText(ModelFile("Group 1.rvt")));
            }
            finally
            {
                Environment.SetEnvironmentVariable("ODMA_LOG_FILE", null);
                RevitHost.Host.AnswerWindows = false;
                site.Close(false);
                tower.Close(false);
                foreach (string file in new[] { "site desk.rfa", "tower desk.rfa", "Group 1.rvt" })
                {
                    File.Delete(ModelFile(file));
                    File.Delete(ModelFile(".docs/" + file + ".props"));
                }
                ResetModels();
            }
        }

        // Load as Group: the model picked in the data source is shown in the add-in's load dialog and the host's Load
        // as Group dialog gets its copy and the dialog's options; Reload Family (menu id 782) gives the host's file
        // dialog the family picked in the data source; a family the filter does not show is not taken. Save Group from
        // the ribbon: the host's posted command saves it, and at its next idle moment it goes into the data source; saved
        // again under that name, as a new version; a group whose name holds a period is saved under its whole name.
        [Fact]
        public void HostFileDialogsGetTheDocumentsPickedInTheDataSource()
        {
            ResetModels();
            File.WriteAllText(ModelFile("chair.rfa"), "chair");
            File.WriteAllText(ModelFile(".docs/chair.rfa.props"), "id=11\nversion=1\nstate=in\n");
            RevitHost.Host.AnswerWindows = true;
            RevitHost.Host.WindowsAnswered.Clear();
            RevitHost.Host.FileDialogFiles.Clear();
            var doc = _session.OpenModel();
            try
            {
                RevitHost.Host.Picks.Enqueue(@"::ODMA\PWise\8");
                RevitHost.Host.RunCommand("ID_LOAD_GROUP");
                Assert.Contains("RevitLoadFamilyGRP Load as group: ", RevitHost.Host.WindowsAnswered);
                Assert.Contains("site", new FilteredElementCollector(doc).OfClass(typeof(Group)).Select(g => g.Name));

                RevitHost.Host.Picks.Enqueue(@"::ODMA\PWise\8");
                RevitHost.Host.SendMenuCommand(782);
                RevitHost.Host.Picks.Enqueue(@"::ODMA\PWise\11");
                RevitHost.Host.SendMenuCommand(782);
                Assert.Equal(new[] { "site.rvt", "chair.rfa" }, RevitHost.Host.FileDialogFiles.Select(Path.GetFileName));
                Assert.Contains("chair", new FilteredElementCollector(doc).OfClass(typeof(Family)).Select(f => f.Name));

                RevitHost.Host.RunCommand("ID_SAVE_GROUP_TO_LIBRARY");
                Assert.Equal("Group 1", File.ReadAllText(ModelFile("Group 1.rvt")));
                RevitHost.Host.RunCommand("ID_SAVE_GROUP_TO_LIBRARY");
                Assert.Contains("version=2", File.ReadAllText(ModelFile(".docs/Group 1.rvt.props")));
                new FilteredElementCollector(doc).OfClass(typeof(Group)).First().Name = "Level 1.2";
                RevitHost.Host.RunCommand("ID_SAVE_GROUP_TO_LIBRARY");
                Assert.Equal("Level 1.2", File.ReadAllText(ModelFile("Level 1.2.rvt")));
            }
            finally
            {
                RevitHost.Host.AnswerWindows = false;
                RevitHost.Host.Picks.Clear();
                doc.Close(false);
                foreach (string file in new[] { "chair.rfa", "Group 1.rvt", "Level 1.2.rvt" })
                {
                    File.Delete(ModelFile(file));
                    File.Delete(ModelFile(".docs/" + file + ".props"));
                }
            }
        }

        // Save As (menu id 57604): the model is saved as a new document, named after it, in the folder picked in the
        // client's Save As dialog (its server copy the model), and checked in when it closes.
        [Fact]
        public void SaveAsMakesTheModelANewDocumentInThePickedFolder()
        {
            ResetModels();
            string archive = Path.Combine(_session.DataSource, "Archive");
            Directory.CreateDirectory(archive);
            File.WriteAllText(Path.Combine(archive, ".project"), "id=2\nname=Archive\n");
            var doc = _session.OpenModel();
            try
            {
                RevitHost.Host.Picks.Enqueue(@"::ODMA\PWise\F2");
                RevitHost.Host.SendMenuCommand(57604);
                Assert.Equal(Path.Combine("Archive", "tower.rvt"), Path.Combine(Path.GetFileName(Path.GetDirectoryName(doc.PathName)), Path.GetFileName(doc.PathName)));
                Assert.Equal("tower", File.ReadAllText(Path.Combine(archive, "tower.rvt")).Trim());
                RevitHost.Host.CloseActive();
                Assert.Contains("state=in", File.ReadAllText(Path.Combine(archive, ".docs", "tower.rvt.props")));
            }
            finally
            {
                RevitHost.Host.Picks.Clear();
                if (doc.IsValidObject)
                    doc.Close(false);
                Directory.Delete(archive, true);
                ResetModels();
            }
        }

        // Start: the host's version tells DS which permission files the host writes (their names, longer from 2024
        // on, leave a workshared model's name less room).
        [Fact]
        public void HostVersionTellsDSThePermissionFiles()
        {
            var app = RevitHost.Host.UIApp.Application;
            string version = app.VersionNumber;
            long room2024 = 0, roomOlder = 0;
            try
            {
                app.VersionNumber = "2024";
                RevitPlugin.Instance.SetHostVersion();
                DS.DocStorage.Instance.CheckWorksharedFileNameLength("a.rvt", ref room2024);
                app.VersionNumber = "2023";
                RevitPlugin.Instance.SetHostVersion();
                DS.DocStorage.Instance.CheckWorksharedFileNameLength("a.rvt", ref roomOlder);
            }
            finally
            {
                app.VersionNumber = version;
                RevitPlugin.Instance.SetHostVersion();
            }
            Assert.Equal("editingrequests".Length - "requests".Length, roomOlder - room2024);
        }

        // A step that fails: with the integration off the working folder is unmapped and the open model's save fails;
        // the host reports it and goes on (the model closes without saving).
        [Fact]
        public void FailedSaveIsReportedAndTheHostGoesOn()
        {
            var doc = _session.OpenModel();
            RevitHost.Host.ClickButton(DS.LocalizedStrings.RibbonBtnEnableIntegration);
            try
            {
                doc.IsModified = true;
                RevitHost.Host.Click("ID_REVIT_FILE_SAVE");
                Assert.True(doc.IsModified);
                RevitHost.Host.CloseActive();
                Assert.False(doc.IsValidObject);
            }
            finally
            {
                RevitHost.Host.ClickButton(DS.LocalizedStrings.RibbonBtnEnableIntegration);
            }
        }
    }
}
