/*
 * Tests the project content Excel report and the data-shortcut name rules over a project loaded
 * from a local working folder. LoadProject sets WDManager.Dms to LocalOnly, so every DMS call the
 * library makes gets an empty string, false, an empty list or nothing. It then writes a history
 * file naming one project and one XML file per shortcut under a per-test temporary root, reloads a
 * WorkingDirectory over that root, and returns its single project. The report test reads the
 * written workbook back with OpenXml; the validation test runs both rules over view models built
 * on the project's items.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Bentley.DSProjectEditor;
using Bentley.DSProjectEditor.Reports;
using CivilDataShortcut;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Xunit;

namespace Bentley.DSProjectEditor.Tests
{
    // The editor's DMS services as it hands them to the data-shortcut library; here a local working folder.
    class LocalOnly : DmsInterface
    {
        /// <summary>
        /// Each member returns a fixed answer and changes nothing; GetDmsLocationByFolderPath also
        /// sets its out path to null.
        /// </summary>
        public string ImportDocument(string localPath, bool leaveOut) { return ""; }
        public string ImportDocument(string dmsFolder, string localPath, bool leaveOut, bool bCopy, bool bIncludeExtIntoName) { return ""; }
        public string ImportDocument(string dmsFolder, string localPath, bool leaveOut, bool bCopy, bool bIncludeExtIntoName, bool forceSilent) { return ""; }
        public string GetFilePathByOdmaid(string odmaid) { return ""; }
        public bool RegisterDataShortcutReference(string masterOdmaid, IList<DataShortcutRefInfo> referneces) { return false; }
        public bool CopyOutDocument(string documentOdmaid, string localPath) { return false; }
        public string CopyOutDocument(string documentOdmaid) { return ""; }
        public string GetOdmaidByFilename(string filename) { return ""; }
        public string GetDmsLocationByFolderPath(string filename, out string actualPath) { actualPath = null; return ""; }
        public string GetFolderMoniker(string odmaid) { return ""; }
        public string GetFileMoniker(string odmaid) { return ""; }
        public string GetOdmaidByReferenceId(string masterOdmaid, ulong refelmId) { return ""; }
        public bool UnlockDocument(string odmaId) { return false; }
        public bool UnlockDocumentSilent(string odmaId) { return false; }
        public bool RegisterProjectAssotiation(string projectOdmaId, string documentOdmaId) { return false; }
        public bool RegisterSatellite(string masterOdmaId, string satelliteOdmaId) { return false; }
        public bool IsDmsEnabled() { return false; }
        public bool IsLoggedIn() { return false; }
        public void WriteLog(string message) { }
        public void WriteError(string message) { }
        public void SetCacheEnabled(bool bOdmaidCacheEnabled) { }
        public List<string> SelectAndOpenDocuments(string title, string filter) { return new List<string>(); }
    }

    public class ReportTests : IDisposable
    {
        /// <summary>
        /// xUnit makes one instance per test, so each test writes into its own folder.
        /// </summary>
        readonly string _root = Path.Combine(Path.GetTempPath(), "dse_" + Guid.NewGuid().ToString("N"));

        public void Dispose()
        {
            // An IOException while deleting is swallowed so a file still held open does not fail
            // the test; other exceptions still propagate.
            try { Directory.Delete(_root, true); } catch (IOException) { }
        }

        /// <summary>
        /// Writes one shortcut into _Shortcuts under its type folder, in a file named with a new
        /// Guid, so two shortcuts of the same type and name do not overwrite each other. The
        /// handleLow attribute is the name's length: "Main" gives 4 and "EG" gives 2. The name and
        /// file are pasted unescaped.
        /// </summary>
        void WriteShortcut(string type, string name, string file)
        {
            string folder = Path.Combine(_root, "Road", "_Shortcuts", type);
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, name + "_" + Guid.NewGuid().ToString("N") + ".xml"),
                "<ProjectInfo><Shortcuts><Shortcut name=\"x\"><Criteria><File name=\"" + file + "\" /><Object name=\"" + name +
                "\" type=\"AeccDbAlignment\" useName=\"-1\" useHandle=\"-1\" handleLow=\"" + name.Length + "\" handleHigh=\"0\"" +
                " parentHandleLow=\"0\" parentHandleHigh=\"0\" /></Criteria></Shortcut></Shortcuts></ProjectInfo>");
        }

        /// <summary>
        /// Arguments come in triples of type, name and file; nine arguments give three shortcuts,
        /// and a count that is not a multiple of three throws on the index. WDManager.Dms is
        /// static, so it stays set after the test.
        /// </summary>
        DataShortcutProject LoadProject(params string[] typeNameFile)
        {
            WDManager.Dms = new LocalOnly();
            Directory.CreateDirectory(Path.Combine(_root, "Road", "_Shortcuts"));
            File.WriteAllText(Path.Combine(_root, "Road", "_Shortcuts", "ShortcutsHistory.xml"),
                "<History><ShortProjectID uuid=\"Road-0f8fad5b-d9cb-469f-a165-70867728950e\" desc=\"\" /></History>");
            for (int i = 0; i < typeNameFile.Length; i += 3)
                WriteShortcut(typeNameFile[i], typeNameFile[i + 1], typeNameFile[i + 2]);
            var wd = new WorkingDirectory(_root);
            wd.Reload();
            // The history names one project, so Single expects exactly one.
            return wd.Projects.Values.Single();
        }

        [Fact]
        public void ProjectContentReport_ListsEachShortcutByTypeAndName()
        {
            // Two alignments share one drawing and one surface uses another.
            var project = LoadProject("Surfaces", "EG", "ground.dwg", "Alignments", "Main", "align.dwg", "Alignments", "Branch", "align.dwg");
            var report = new ProjectContentExcelReport { Projects = new List<ProjectViewModel> { new ProjectViewModel { Project = project } } };
            string path = Path.Combine(_root, "content.xlsx");

            report.Generate(path);

            using (var doc = SpreadsheetDocument.Open(path, false))
            {
                var rows = doc.WorkbookPart.WorksheetParts.Single().Worksheet.Descendants<Row>()
                    .Select(r => r.Elements<Cell>().Select(c => c.CellValue.Text).ToArray()).ToList();
                // One header row plus one row per shortcut.
                Assert.Equal(4, rows.Count);
                // Alignments are expected before surfaces and, within a type, names in ascending
                // order: Branch, then Main, then EG.
                Assert.Equal(new[] { "Branch", "Main", "EG" }, rows.Skip(1).Select(r => r[2]).ToArray());
                // Column 2 holds the name, column 4 the file; the first row is the Branch
                // alignment.
                Assert.Equal(new[] { "Road", Localisation.Alignments, "Branch", Localisation._undefined_, "align.dwg", "False" }, rows[1]);
                Assert.Equal(Localisation.Surfaces, rows[3][1]);
            }
        }
    

        [Fact]
        public void Validation_FlagsDuplicateAndOverlongNames()
        {
            string longName = new string('a', 101);
            // "Main" appears once as an alignment and once as a surface, and the third name is 101
            // characters, one over the limit of 100.
            var project = LoadProject("Alignments", "Main", "a.dwg", "Surfaces", "Main", "s.dwg", "Alignments", longName, "a.dwg");
            var projectVm = new ProjectViewModel { Project = project };
            var all = project.Items.ToList();
            var vms = all.Select(ds => new DatashortcutViewModel(ds, all, projectVm)).ToList();
            // A second view model over the same Main alignment puts that shortcut into the list
            // twice.
            vms.Add(new DatashortcutViewModel(all.First(d => d.Name == "Main" && d.Type == DataShortcutType.Alignments), all, projectVm));

            var errors = new List<ValidationError>();
            foreach (var vm in vms)
            {
                // Each rule checks one view model against the whole list and appends to the shared
                // errors.
                new NameRule().Validate(vm, vms, errors);
                new DatashortcutNameLengthRule().Validate(vm, vms, errors);
            }

            // Two duplicate errors are expected: the two view models of the Main alignment each
            // get one, and the Main surface is expected to add none.
            Assert.Equal(2, errors.Count(e => e.Message == Localisation.Data_Shortcut_name_is_duplicated));
            var tooLong = errors.Single(e => e.Message == Localisation.Data_Shortcut_Name_is_longer_than_100_characters);
            Assert.Equal(ErrorSeverity.Warning, tooLong.ErrorSeverity);
            // The error's Object is the view model, and its shortcut is the long-named one.
            Assert.Equal(longName, ((DatashortcutViewModel)tooLong.Object).DataShortcut.Name);
        }
    }
}
