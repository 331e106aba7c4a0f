/*
 * Tests WorkingDirectory and DataShortcutProject over a local working folder with no document
 * management. NoDms is installed as WDManager.Dms, so each host query gets an empty string, false
 * or an empty list, and log lines are kept in a list. The constructor writes project Road, with a
 * ShortcutsHistory.xml giving its id, three shortcut files under _Shortcuts, and a
 * ShortcutsFolders.xml that places CL1 in folder Main. It also adds a NotAProject folder with none
 * of these. The tests reload the folder, save a shortcut and reload it, or package the project and
 * open the package from another folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CivilDataShortcut;
using Xunit;

namespace DataShortcutProject.Core.Tests
{
    // The host's DMS services (the Civil plug-in hands them in as WDManager.Dms): here a working folder with no DMS.
    public class NoDms : DmsInterface
    {
        /// <summary>
        /// WriteLog and WriteError both append here, WriteError with an ERROR prefix. The package
        /// test prints this list when opening fails.
        /// </summary>
        public List<string> Log = new List<string>();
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
        public void WriteLog(string message) { Log.Add(message); }
        public void WriteError(string message) { Log.Add("ERROR " + message); }
        public void SetCacheEnabled(bool bOdmaidCacheEnabled) { }
        public List<string> SelectAndOpenDocuments(string title, string filter) { return new List<string>(); }
    }

    public class WorkingDirectoryTests : IDisposable
    {
        /// <summary>
        /// The id is a name, a hyphen and a GUID, and its name part matches the project folder
        /// Road.
        /// </summary>
        const string ProjectId = "Road-0f8fad5b-d9cb-469f-a165-70867728950e";
        /// <summary>
        /// Each test instance gets its own root, so tests never share files.
        /// </summary>
        readonly string _root = Path.Combine(Path.GetTempPath(), "ds_" + Guid.NewGuid().ToString("N"));

        public WorkingDirectoryTests()
        {
            // WDManager.Dms is static, so each test installs a new NoDms before building the tree.
            WDManager.Dms = new NoDms();
            string shortcuts = Path.Combine(_root, "Road", "_Shortcuts");
            Directory.CreateDirectory(Path.Combine(shortcuts, "Alignments"));
            Directory.CreateDirectory(Path.Combine(shortcuts, "Surfaces"));
            File.WriteAllText(Path.Combine(shortcuts, "ShortcutsHistory.xml"),
                "<History><ShortProjectID uuid=\"" + ProjectId + "\" desc=\"main road\" /></History>");
            // CL1 and OF1 go in Alignments, with OF1 typed as an offset alignment, and EG goes in
            // Surfaces. Each has its own GUID in the file name and its own ModelId.
            WriteShortcut(Path.Combine(shortcuts, "Alignments"), "CL1", "AeccDbAlignment", "a.dwg", "11111111111111111111111111111111", 3);
            WriteShortcut(Path.Combine(shortcuts, "Alignments"), "OF1", "AeccDbAlignmentOffset", "a.dwg", "22222222222222222222222222222222", 4);
            WriteShortcut(Path.Combine(shortcuts, "Surfaces"), "EG", "AeccDbSurfaceTin", "s.dwg", "33333333333333333333333333333333", 7);
            // Only CL1 is placed in a folder. Its root folder has entityType 1, which the reload
            // test expects to read back as DataShortcutType.Alignments.
            File.WriteAllText(Path.Combine(_root, "Road", "ShortcutsFolders.xml"),
                "<ShortcutFolders><RootFolder entityType=\"1\" alignType=\"1\"><Folder name=\"Main\">" +
                ShortcutXml("CL1", "AeccDbAlignment", "a.dwg", 3) + "</Folder></RootFolder></ShortcutFolders>");
            // This folder has no history file, so Reload must not list it as a project.
            Directory.CreateDirectory(Path.Combine(_root, "NotAProject"));
        }

        /// <summary>
        /// Builds one Shortcut element. For example, ("EG", "AeccDbSurfaceTin", "s.dwg", 7) gives
        /// the name s.dwg:EG, ModelId 7 and handleLow 107.
        /// </summary>
        static string ShortcutXml(string name, string type, string file, int modelId)
        {
            return "<Shortcut name=\"" + file + ":" + name + "\"><Criteria><File name=\"" + file + "\" ModelId=\"" + modelId +
                "\" /><Object name=\"" + name + "\" type=\"" + type + "\" useName=\"-1\" useHandle=\"-1\" handleLow=\"" + (100 + modelId) + "\" handleHigh=\"0\"" +
                " parentHandleLow=\"0\" parentHandleHigh=\"0\" /></Criteria><DwgRelPath path=\"\" /></Shortcut>";
        }

        /// <summary>
        /// The file is named after the shortcut and its GUID, for example CL1_1111…1111.xml.
        /// </summary>
        static void WriteShortcut(string folder, string name, string type, string file, string guid, int modelId)
        {
            File.WriteAllText(Path.Combine(folder, name + "_" + guid + ".xml"),
                "<ProjectInfo><Shortcuts>" + ShortcutXml(name, type, file, modelId) + "</Shortcuts></ProjectInfo>");
        }

        public void Dispose()
        {
            // IOException is swallowed so that a locked or already-deleted file does not fail the
            // test in cleanup.
            try { Directory.Delete(_root, true); } catch (IOException) { }
        }

        [Fact]
        public void Reload_LoadsTheWorkingFoldersProjectsWithShortcutsAndFolders()
        {
            // CurrentProjectId is set before Reload, so CurrentProject resolves to the loaded Road
            // project.
            var wd = new WorkingDirectory(_root) { CurrentProjectId = ProjectId };
            wd.Reload();

            Assert.True(wd.IsLocal);
            // Only Road is listed, because NotAProject is skipped.
            Assert.Equal(new[] { ProjectId }, wd.Projects.Keys.ToArray());
            var project = wd.CurrentProject;
            Assert.Same(wd.Projects[ProjectId], project);
            Assert.Equal("Road", project.Name);
            Assert.Equal(3, project.Items.Count());
            Assert.Equal(AlignmentType.Offset, project.GetDataShortcutByName("OF1").AlignmentType);
            Assert.Equal(DataShortcutType.Surfaces, project.GetDataShortcutByName("EG").Type);

            var root = project.Folders.Single();
            Assert.True(root.IsRootFolder);
            Assert.Equal(DataShortcutType.Alignments, root.RootFolderType);
            var main = root.Folders.Single();
            Assert.Equal("Main", main.Name);
            Assert.Same(main, project.GetDataShortcutByName("CL1").Folder);
            // OF1 is not named in ShortcutsFolders.xml, so it has no folder.
            Assert.Null(project.GetDataShortcutByName("OF1").Folder);
        }

        [Fact]
        public void Save_KeepsAChangedMatchModeThroughAReload()
        {
            var wd = new WorkingDirectory(_root) { CurrentProjectId = ProjectId };
            wd.Reload();
            var shortcut = wd.CurrentProject.GetDataShortcutByName("CL1");
            // Two saves in a row: the second must overwrite the first, so that the reload sees
            // NameOnly and not HandleOnly.
            shortcut.UseToMatch = UseToMatch.HandleOnly;
            shortcut.Save();
            shortcut.UseToMatch = UseToMatch.NameOnly;
            shortcut.Save();

            // A new WorkingDirectory rereads everything from disk, so this checks what Save wrote
            // and not the cached object.
            var reloaded = new WorkingDirectory(_root) { CurrentProjectId = ProjectId };
            reloaded.Reload();
            Assert.Equal(UseToMatch.NameOnly, reloaded.CurrentProject.GetDataShortcutByName("CL1").UseToMatch);
        }

        [Fact]
        public void Package_OpensElsewhereWithTheSameShortcuts()
        {
            var wd = new WorkingDirectory(_root);
            wd.Reload();
            var project = wd.Projects[ProjectId];
            // UpdatePackage writes Road plus Ext beside the project folder, which the next asserts
            // locate.
            project.UpdatePackage();
            string package = Path.Combine(_root, "Road" + CivilDataShortcut.DataShortcutProject.Ext);
            Assert.True(File.Exists(package));

            string other = Path.Combine(_root, "other");
            Directory.CreateDirectory(other);
            string copy = Path.Combine(other, Path.GetFileName(package));
            File.Copy(package, copy);
            // The package is opened from a copy in another folder. When this returns null, the
            // assert message shows what NoDms logged.
            var opened = CivilDataShortcut.DataShortcutProject.OpenByDMSPRJ(copy);

            Assert.True(opened != null, string.Join("\n", ((NoDms)WDManager.Dms).Log));
            Assert.Equal(ProjectId, opened.ID);
            // The names are sorted before comparing, so the test does not depend on the order in
            // which Items yields them.
            Assert.Equal(new[] { "CL1", "EG", "OF1" }, opened.Items.Select(d => d.Name).OrderBy(n => n).ToArray());
            Assert.Equal(7, opened.GetDataShortcutByName("EG").ModelId);
            Assert.Equal("Main", opened.GetDataShortcutByName("CL1").Folder.Name);
        }
    }
}
