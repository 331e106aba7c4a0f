/*
 * Manages a project of data shortcuts: it loads them from a folder of XML files into a Guid-keyed
 * dictionary, gives each a model id, sorts them into a tree of ProjectFolder objects, and writes
 * them back. A project is either local or kept in a package file; Unpack extracts the package into
 * Folder and Pack rebuilds it from there. DataShortcuts and Folders stay null until Load,
 * ReloadProject or Clone fills them, so one of those must run before members that read them.
 * Repath methods ask WDManager.Dms for current document ids and paths and rewrite the shortcut
 * file names, and Save persists the result. Import, export and SaveAs each work on a Clone placed
 * in another working directory.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Windows.Forms;
using System.Web;
using System.IO;
using System.IO.Packaging;
using System.Xml.Serialization;

namespace CivilDataShortcut
{
    /// <summary>
    /// Holds one project's shortcuts, its model id counter, its duplicate-id index and its folder
    /// tree. The constructor is private, so instances come only from the static factory methods and
    /// from Clone.
    /// </summary>
    public class DataShortcutProject
    {
        public const string Ext = ".CivilDSProj";
        /// <summary>
        /// Inserted in front of a drawing's file name to mark a shortcut whose source document is
        /// gone. OriginalPathFromSavedPath strips it again so that marked paths still match their
        /// originals.
        /// </summary>
        public const string Deleted_Prefix = "dms_deleted.";
        public const string FileDeleted_Prefix = "deleted_";
        /// <summary>
        /// Appended to the project folder path in Unpack to make the name the old folder is moved
        /// to before it is deleted.
        /// </summary>
        public const string DirectoryRenamed_Prefix = "renamed_";
        /// <summary>
        /// Puts prefix in front of the file name part only. For example, "C:\Proj\road.dwg" with
        /// Deleted_Prefix becomes "C:\Proj\dms_deleted.road.dwg". A backslash is always used as the
        /// separator.
        /// </summary>
        public static string GeneratePrefixedName(string pathName, string prefix)
        {
            return Path.GetDirectoryName(pathName).ToString() + '\\' + prefix + Path.GetFileName(pathName).ToString();
        }

        /// <summary>
        /// Highest model id handed out so far; each new id is ++LastModelId. Load replaces this
        /// starting value with the history XML attribute (or 0) and raises it to the largest id it
        /// reads, and Save writes it back to that attribute.
        /// </summary>
        private int LastModelId = 1;
        public const string LastModelIdAttrName = "LastModelId";
        private const long BUFFER_SIZE = 4096;
        /// <summary>
        /// Every shortcut of the project, keyed by its Guid. Load, ReloadProject and Clone each
        /// replace it with a new dictionary.
        /// </summary>
        private IDictionary<Guid, DataShortcut> DataShortcuts;
        /// <summary>
        /// Maps a ModelId to the shortcuts that share it. RecheckForDuplicates creates entries only
        /// for ids used by two or more shortcuts, so a present key means the id is ambiguous.
        /// </summary>
        private Dictionary<int, List<DataShortcut>> modelIdDuplicated = new Dictionary<int, List<DataShortcut>>();
        private string _odmaid;
        /// <summary>
        /// Filled by ImportProject. It maps a drawing path to the document id returned when that
        /// drawing was imported, which may be empty, so each drawing is handled only once per
        /// import.
        /// </summary>
        internal Dictionary<string, string> ImportedDocumentsMap { get; private set; }
        private string _packageFileName;
        /// <summary>
        /// Only initialises the import map; Folder, ID and the shortcut dictionary are set by
        /// whichever factory method or Clone creates the instance.
        /// </summary>
        private DataShortcutProject()
        {
            ImportedDocumentsMap = new Dictionary<string, string>();
        }

        public string Folder { get; private set; }
        public string ID { get; private set; }
        public string Description { get; private set; }
        public bool IsLocal { get; private set; }

        /// <summary>
        /// Resolved lazily from PackageFileName through WDManager.Dms the first time it is read. An
        /// empty result is not kept, so the lookup runs again on the next read.
        /// </summary>
        public string ODMAID
        {
            get
            {
                if (string.IsNullOrEmpty(_odmaid))
                    _odmaid = WDManager.Dms.GetOdmaidByFilename(PackageFileName);
                return _odmaid;
            }
            private set { _odmaid = value; }
        }

        public WorkingDirectory WorkingDirectory { get; private set; }

        /// <summary>
        /// When no explicit value is set and a working directory exists, the name is derived on
        /// every read and never cached. For example, WorkingDirectory.Folder "C:\W" and Name "Site"
        /// give "C:\W\Site.CivilDSProj".
        /// </summary>
        public string PackageFileName
        {

            get
            {
                if (string.IsNullOrEmpty(_packageFileName) && WorkingDirectory != null)
                {
                    var path = Path.Combine(WorkingDirectory.Folder, this.Name + Ext);
                    // If the derived path equals Folder, ignoring case, the extension is added a
                    // second time so that the package file and the extracted project folder never
                    // share a path.
                    if (path.ToLower() == Folder.ToLower())
                    {
                        path += Ext;
                    }
                    return path;
                }
                return _packageFileName;
            }
            set { _packageFileName = value; }
        }
        /// <summary>
        /// Returns the text before the first hyphen. For example, "Site-1b2c..." gives "Site",
        /// which is why SaveAs joins the name and the Guid with a hyphen.
        /// </summary>
        public static string NameFromID(string id)
        {
            return id.Split('-')[0];
        }
        public string Name
        {
            get
            {
                return NameFromID(ID);
            }
        }

        /// <summary>
        /// Check if ModelsId duplication exist.
        /// </summary>
        /// <param name="modelId">ModelId.</param>
        /// <returns>True if duplication exist, False if not.</returns>
        public bool IsModelIdDuplicated(int modelId)
        {
            // The answer comes from the index that RecheckForDuplicates last built, so ids changed
            // later by Add or AssignNewModelId are not reflected until the next recheck.
            return modelIdDuplicated.ContainsKey(modelId);
        }

        /// <summary>
        /// Remove Datashortcut from ModelId's duplication list.
        /// </summary>
        /// <param name="oldModelId">OldModelId.</param>
        /// <param name="ds">DataShortcut.</param>
        /// <returns>True if deletion was successful,False if not.</returns>
        public bool RemoveDuplicatedModelIdDs(int oldModelId, DataShortcut ds)
        {
            // If oldModelId has a group, the shortcut is removed from it by reference, or failing
            // that by equal Guid. If no match is found there, the method returns false without
            // looking in other groups. If the id has no group, every group is searched, and the
            // first entry equal by reference or Guid is removed. An emptied list stays in the
            // dictionary, so IsModelIdDuplicated keeps reporting that id.
            if (modelIdDuplicated.ContainsKey(oldModelId))
            {
                if (modelIdDuplicated[oldModelId].Contains(ds))
                {
                    return modelIdDuplicated[oldModelId].Remove(ds);
                }
                else if (modelIdDuplicated[oldModelId].Find(d => ds.Guid == d.Guid) != null)
                {
                    var tmp = modelIdDuplicated[oldModelId].Find(d => ds.Guid == d.Guid);
                    return modelIdDuplicated[oldModelId].Remove(tmp);
                }
            }
            else
            {
                foreach (var kvp in modelIdDuplicated)
                {
                    var list = kvp.Value;
                    var tmp = list.Find(d => ds == d || d.Guid == ds.Guid);
                    if (tmp != null)
                    {
                        return kvp.Value.Remove(tmp);
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Exposes the live value collection of the dictionary, so adding or removing shortcuts
        /// while a caller enumerates it makes that enumeration throw.
        /// </summary>
        public IEnumerable<DataShortcut> Items
        {
            get
            {
                return DataShortcuts.Values;
            }
        }
        /// <summary>
        /// Both conditions are needed: a shortcut from another project can carry a Guid that is
        /// also a key here.
        /// </summary>
        public bool Contains(DataShortcut ds)
        {
            return ds.Project == this && DataShortcuts.ContainsKey(ds.Guid);
        }

        /// <summary>
        /// Returns false, changing nothing, when the shortcut is not in this project, when either
        /// folder is null, or when the shortcut is already in the target folder. Otherwise both
        /// folders' lists and ds.Folder are updated together, so the tree stays consistent.
        /// </summary>
        public bool Move(DataShortcut ds, ProjectFolder folder)
        {
            // internal folders are managed by DataShortcutProject class so direct change of ds.Folder is prohibited
            if (!this.Contains(ds)) return false;
            if (ds.Folder == null || folder == null) return false;
            if (ds.Folder == folder) return false;
            ds.Folder.DataShortcuts.Remove(ds);
            ds.Folder = folder;
            folder.DataShortcuts.Add(ds);
            return true;
        }

        public DataShortcut Add(DataShortcut ds)
        {
            return Add(ds, null);
        }

        /// <summary>
        /// Adds a clone of ds that belongs to this project and returns that clone; ds itself is
        /// left unchanged. It returns null if ds already belongs here or its Guid is taken, or if a
        /// folder is requested while the project has no folders.
        /// </summary>
        public DataShortcut Add(DataShortcut ds, ProjectFolder folder)
        {
            if (ds.Project == this || DataShortcuts.ContainsKey(ds.Guid))
                return null;
            if (folder != null && Folders.Count == 0) return null;
            var myDS = ds.Clone(this);
            var addFolder = folder;
            // With no folder given, the clone goes to the first root folder whose type and
            // alignment type match the shortcut. Profiles and SampleLineGroups skip this search
            // and are added without a folder.
            if (addFolder == null && Folders.Count > 0 && ds.Type != DataShortcutType.Profiles && DataShortcutType.SampleLineGroups != ds.Type)
            {
                foreach (var folderCandidate in Folders)
                {
                    if (folderCandidate.RootFolderAlignmentType == ds.AlignmentType && folderCandidate.RootFolderType == ds.Type)
                    {
                        addFolder = folderCandidate;
                        break;
                    }
                }
                // No matching root folder means the add is refused. The clone is dropped before it
                // joins the dictionary or any folder, so nothing has changed.
                if (addFolder == null)
                {
                    return null;
                }
            }
            if (addFolder != null)
            {
                myDS.Folder = addFolder;
                addFolder.DataShortcuts.Add(myDS);
            }
            // The new shortcut always gets a fresh id. For example, LastModelId 12 becomes 13 and
            // the shortcut gets 13. The duplicate index is not rebuilt here.
            myDS.ModelId = ++LastModelId;
            DataShortcuts.Add(myDS.Guid, myDS);
            return myDS;
        }
        public bool Remove(DataShortcut ds)
        {
            if (ds.Project != this || !DataShortcuts.ContainsKey(ds.Guid))
                return false;

            // The shortcut's XML file is deleted from disk at once, not at the next Save. The
            // in-memory entry and the folder link are then removed.
            if (File.Exists(ds.XmlFilename))
                File.Delete(ds.XmlFilename);
            DataShortcuts.Remove(ds.Guid);
            if (ds.Folder != null) ds.Folder.DataShortcuts.Remove(ds);
            return true;
        }

        /// <summary>
        /// Location of the project history XML, which holds the project id, description and
        /// LastModelId. Load, Save, Clone and Pack all use it.
        /// </summary>
        internal string ProjectInformationPath
        {
            get
            {
                var shortcutFolder = Path.Combine(Folder, "_Shortcuts");
                return Path.Combine(shortcutFolder, "ShortcutsHistory.xml");
            }
        }
        /// <summary>
        /// Location of the folder-tree XML, which sits in the project folder itself, next to the
        /// "_Shortcuts" directory.
        /// </summary>
        internal string FoldersInformationPath
        {
            get
            {
                return Path.Combine(Folder, "ShortcutsFolders.xml");

            }
        }

        /// <summary>
        /// Removes every occurrence of Deleted_Prefix. For example, "C:\p\dms_deleted.a.dwg"
        /// becomes "C:\p\a.dwg".
        /// </summary>
        static string OriginalPathFromSavedPath(string path)
        {
            return path.Replace(Deleted_Prefix, "");
        }
        /// <summary>
        /// Builds a local project from an already extracted folder. Any exception, or a history
        /// file without an id, yields null. The empty dictionary passed to SetMissingModelIds means
        /// every shortcut with id 0 gets a new sequential id. IsLocal makes
        /// UpdateAllDataShortcutDWGs skip the project later.
        /// </summary>
        internal static DataShortcutProject CreateLocalFromFolder(string folder, WorkingDirectory wd)
        {

            try
            {
                WDManager.WriteLog("DataShortcutProject.CreateLocalFromFolder:" + folder);
                DataShortcutProject result = new DataShortcutProject();
                result.Folder = folder;
                result.Load();
                result.SetMissingModelIds(new Dictionary<Guid, DataShortcut>());
                if (string.IsNullOrEmpty(result.ID))
                {
                    return null;
                }
                result.IsLocal = true;
                result.WorkingDirectory = wd;
                return result;
            }
            catch (Exception ex)
            {
                WDManager.WriteError("DataShortcutProject.CreateLocalFromFolder:" + ex.Message);
            }
            return null;

        }

        /// <summary>
        /// Loads a folder as a new package-based project and imports it. WorkingDirectory must be
        /// set before UpdatePackage, because without an explicit package name PackageFileName is
        /// derived from WorkingDirectory.Folder and Name. UpdatePackage writes the package, which
        /// is then imported into wd.DmsFolder, and the returned id is stored so that ODMAID needs
        /// no lookup.
        /// </summary>
        internal static DataShortcutProject CreateEmptyDMSProjectFromFolder(string folder, WorkingDirectory wd)
        {

            try
            {
                WDManager.WriteLog("DataShortcutProject.CreateEmptyDMSProjectFromFolder:" + folder);
                DataShortcutProject result = new DataShortcutProject();
                result.Folder = folder;
                result.Load();
                result.SetMissingModelIds(new Dictionary<Guid, DataShortcut>());
                if (string.IsNullOrEmpty(result.ID))
                {
                    return null;
                }
                result.WorkingDirectory = wd;
                result.UpdatePackage();
                result.ODMAID = WDManager.Dms.ImportDocument(wd.DmsFolder, result.PackageFileName, true, false, false);
                return result;
            }
            catch (Exception ex)
            {
                WDManager.WriteError("DataShortcutProject.CreateEmptyDMSProjectFromFolder:" + ex.Message);
            }
            return null;

        }

        /// <summary>
        /// Opens an existing package. Folder is the package path without its extension, for example
        /// "C:\W\Site.CivilDSProj" becomes "C:\W\Site". ReloadProject(true) extracts the package
        /// there before loading. Returns null for a null name or on any exception.
        /// </summary>
        internal static DataShortcutProject CreateDmsFromFile(string fileName, WorkingDirectory wd)
        {
            if (fileName == null) return null;
            try
            {
                WDManager.WriteLog("DataShortcutProject.CreateDmsFromFile:" + fileName);
                DataShortcutProject result = new DataShortcutProject() {
                    PackageFileName = fileName,
                    Folder = Path.Combine(Path.GetDirectoryName(fileName), Path.GetFileNameWithoutExtension(fileName))
                };

                result.ReloadProject(true);
                result.IsLocal = false;
                result.WorkingDirectory = wd;
                return result;
            }
            catch (Exception ex)
            {
                WDManager.WriteError("DataShortcutProject.CreateDmsFromFile:" + ex.Message);
            }
            return null;
        }
        /// <summary>
        /// Like CreateDmsFromFile, but builds a new WorkingDirectory from the package's directory
        /// instead of taking one.
        /// </summary>
        public static DataShortcutProject OpenByDMSPRJ(string fileName)
        {
            if (fileName == null) return null;
            try
            {
                WDManager.WriteLog("DataShortcutProject.OpenByDMSPRJ:" + fileName);
                var result = new DataShortcutProject();
                result.PackageFileName = fileName;
                result.Folder = Path.Combine(Path.GetDirectoryName(fileName), Path.GetFileNameWithoutExtension(fileName));
                result.ReloadProject(true);
                result.IsLocal = false;
                result.WorkingDirectory = new WorkingDirectory(Path.GetDirectoryName(fileName));
                return result;
            }
            catch (Exception ex)
            {
                WDManager.WriteError("DataShortcutProject.OpenByDMSPRJ:" + ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Loads a project whose package was already extracted, without unpacking or calling
        /// SetMissingModelIds, so shortcuts stored with ModelId 0 keep that id.
        /// </summary>
        public static DataShortcutProject OpenUnpackedByDMSPRJ(string fileName)
        {
            if (fileName == null) return null;
            try
            {
                WDManager.WriteLog("DataShortcutProject.OpenByDMSPRJ:" + fileName);
                DataShortcutProject result = new DataShortcutProject()
                {
                    PackageFileName = fileName,
                    Folder = Path.Combine(Path.GetDirectoryName(fileName), Path.GetFileNameWithoutExtension(fileName))
                };                
                result.Load();                
                result.IsLocal = false;
                result.WorkingDirectory = new WorkingDirectory(Path.GetDirectoryName(fileName));
                return result;
            }
            catch (Exception ex)
            {
                WDManager.WriteError("DataShortcutProject.OpenByDMSPRJ:" + ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Reloads the shortcuts and reports whether any Guid is now present that was not there
        /// before. A snapshot of the old shortcuts is taken first and passed to SetMissingModelIds,
        /// so reloaded shortcuts without a ModelId can take back the id of the old shortcut they
        /// match.
        /// </summary>
        public bool ReloadProject(bool updateFromPackege)
        {
            WDManager.WriteLog("DataShortcutProject.OpenByDMSPRJ:" + (PackageFileName ?? "null"));
            var oldDatashortcuts = new Dictionary<Guid, DataShortcut>();
            if (DataShortcuts != null)
            {
                foreach (var dskey in DataShortcuts.Keys)
                {
                    oldDatashortcuts.Add(dskey, DataShortcuts[dskey]);
                }
            }
            this.DataShortcuts = new Dictionary<Guid, DataShortcut>();
            if (updateFromPackege)
                this.Unpack();
            this.Load();
            this.SetMissingModelIds(oldDatashortcuts);
            // A larger count already proves a new key exists. Otherwise each key is checked, which
            // catches one shortcut replaced by another at the same count.
            if (this.DataShortcuts.Count > oldDatashortcuts.Count)
            {
                return true;
            }
            else
                foreach (var key in this.DataShortcuts.Keys)
                {
                    if (!oldDatashortcuts.ContainsKey(key))
                        return true;
                }
            return false;
        }

        /// <summary>
        /// Save must come first: Pack reads the shortcut XML files and the history file from disk,
        /// so unsaved changes would not reach the package.
        /// </summary>
        public void UpdatePackage()
        {
            WDManager.WriteLog("DataShortcutProject.UpdatePackage:" + (PackageFileName ?? "null"));
            Save();
            Pack();
        }

        /// <summary>
        /// Replaces the contents of the extracted project folder with the package contents. It does
        /// nothing when there is no package name.
        /// </summary>
        private void Unpack()
        {
            WDManager.WriteLog("DataShortcutProject.Unpack:" + (PackageFileName ?? "null"));
            if (PackageFileName == null) return;
            string directory = Path.GetDirectoryName(PackageFileName);
            string folderPath = Path.Combine(directory, Path.GetFileNameWithoutExtension(PackageFileName));
            // GetTempFileName creates an empty temporary file. ShortcutsFolders.xml is copied into
            // it, if present and non-empty, so the folder tree survives the clearing of the
            // project folder below.
            var tempFolderPath = Path.GetTempFileName();
            // preserve FoldersInformationPath
            if (File.Exists(this.FoldersInformationPath) && new FileInfo(this.FoldersInformationPath).Length > 0)
                File.Copy(this.FoldersInformationPath, tempFolderPath, true);
            bool renamed = false;
            try
            {
                if (Directory.Exists(folderPath))
                {
                    WDManager.WriteLog(@"DataShortcutProject.Unpack: clear existing project folder " + folderPath);
                    // The old folder is moved to a sibling path before deletion. For example,
                    // "C:\W\Site" becomes "C:\W\Siterenamed_". A leftover folder with that name
                    // from an earlier run is deleted first.
                    var tmpPath = Path.GetFullPath(folderPath) + DirectoryRenamed_Prefix;
                    if (Directory.Exists(tmpPath))
                    {
                        WDManager.WriteLog(@"DataShortcutProject.Unpack: deleting temporary project folder " + tmpPath);
                        Directory.Delete(tmpPath, true);
                    }
                    WDManager.WriteLog(@"DataShortcutProject.Unpack: moving project folder to temporary folder");
                    Directory.Move(folderPath, tmpPath);
                    renamed = true;

                    WDManager.WriteLog(@"DataShortcutProject.Unpack: deleting temporary project folder " + tmpPath);
                    Directory.Delete(tmpPath, true);
                }
            }
            catch (Exception ex)
            {
                WDManager.WriteError("DataShortcutProject.Unpack:" + ex.Message);
            }
            // If the move or delete did not happen, or the folder did not exist, only the files
            // are removed and the directories stay. ClearFilesInFolder returns false for a missing
            // folder, so that case takes the failure log branch.
            if (!renamed)
            {
                WDManager.WriteLog("DataShortcutProject.Unpack: deleting files in project directory: " + folderPath);
                if (!ClearFilesInFolder(folderPath))
                {
                    WDManager.WriteError(@"DataShortcutProject.Unpack: failed to delete all files in project directories.");
                    
                }
                else
                {
                    WDManager.WriteLog(@"DataShortcutProject.Unpack: files in project directory were successfully deleted.");
                }
            }
            //unpacking zip
            using (var zip = Package.Open(PackageFileName, FileMode.Open, FileAccess.Read))
            {
                foreach (var part in zip.GetParts())
                {
                    // Part URIs begin with "/" and are URL-encoded. Decoding and appending gives,
                    // for example, "C:\W\Site" + "/_Shortcuts/ShortcutsHistory.xml". A part whose
                    // resolved path falls outside Folder is logged and skipped instead of written.
                    var filename = Folder + HttpUtility.UrlDecode(part.Uri.ToString());
                    if (!IsPathInsideFolder(filename, Folder))
                    {
                        WDManager.WriteError("DataShortcutProject.Unpack: package part outside of project folder skipped: " + part.Uri);
                        continue;
                    }
                    Directory.CreateDirectory(Path.GetDirectoryName(filename));
                    using (var source = part.GetStream(FileMode.Open, FileAccess.Read))
                    using (var target = File.Create(filename))
                    {
                        byte[] buffer = new byte[BUFFER_SIZE];
                        int read;
                        while ((read = source.Read(buffer, 0, buffer.Length)) > 0)
                        {
                            target.Write(buffer, 0, read);
                        }
                    }
                }
            }
            try
            {
                // The saved folder tree is put back only if the package did not bring a non-empty
                // ShortcutsFolders.xml. The temporary file is then deleted either way, and errors
                // here are only logged.
                if (!File.Exists(this.FoldersInformationPath) || new FileInfo(this.FoldersInformationPath).Length == 0)
                {
                    if (new FileInfo(tempFolderPath).Length > 0)
                        File.Copy(tempFolderPath, this.FoldersInformationPath);
                }
                File.Delete(tempFolderPath);
            }
            catch (Exception ex)
            {
                WDManager.WriteError(@"DataShortcutProject.Unpack error:" +ex.Message);
            }
        }
        /// <summary>
        /// A separator is added to the root before the prefix test, so "C:\W\Site" does not count
        /// as a parent of "C:\W\Site2\x". The comparison ignores case.
        /// </summary>
        private static bool IsPathInsideFolder(string path, string folder)
        {
            var root = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            return Path.GetFullPath(path).StartsWith(root, StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// Deletes every file in the folder and, by default, in all subfolders, but leaves the
        /// directories. A failure on one file is logged and the rest continue. The result is true
        /// only if the folder existed and every deletion succeeded.
        /// </summary>
        private bool ClearFilesInFolder(string path, bool inSubFolders = true)
        {
            DirectoryInfo directory = new DirectoryInfo(path);
            if (!directory.Exists)
            {
                WDManager.WriteLog(@"DataShortcutProject.ClearFilesInFolder: folder not exists '"+ path+ @"'");
                return false;
            }
            bool success = true;

            foreach (var file in directory.GetFiles())
            {
                try
                {
                    file.Delete();
                }
                catch(Exception ex)
                {
                    success = false;
                    WDManager.WriteError(@"DataShortcutProject.ClearFilesInFolder: " + ex.ToString());
                }
            }
            if (inSubFolders)
            {
                foreach (var dir in directory.GetDirectories())
                {
                    success &= ClearFilesInFolder(dir.FullName, inSubFolders);
                }
            }
            return success;
        }
        /// <summary>
        /// Reads the project from Folder: id, description and LastModelId from the history XML,
        /// then one DataShortcut per file in each recognised type subfolder, then the folder tree
        /// and the duplicate index. A missing history file or a missing ShortProjectID node throws,
        /// and the factory methods turn that into a null result.
        /// </summary>
        private void Load()
        {
            WDManager.WriteLog("DataShortcutProject.Load:" + (PackageFileName ?? "null"));
            DataShortcuts = new Dictionary<Guid, DataShortcut>();
            var shortcutFolder = Path.Combine(Folder, "_Shortcuts");
            var document = new XmlDocument();
            document.Load(ProjectInformationPath);

            var node = document.SelectSingleNode("History/ShortProjectID");
            ID = node.Attributes["uuid"].Value;
            Description = node.Attributes["desc"].Value;
            int lastModelId = 0;
            // A missing or non-numeric LastModelId attribute resets the counter to 0. It is then
            // raised to the highest ModelId found among the loaded files.
            if (node.Attributes[LastModelIdAttrName] != null && int.TryParse(node.Attributes[LastModelIdAttrName].Value, out lastModelId))
            {
                LastModelId = lastModelId;
            }
            else
                LastModelId = 0;

            if (!Directory.Exists(shortcutFolder))
                return;
            foreach (var directory in Directory.GetDirectories(shortcutFolder))
            {
                DataShortcutType type = DataShortcutType.Undefined;
                var rootFolderName = Path.GetFileName(directory);
                // Subfolder names must match exactly. Any other name leaves the type Undefined,
                // and that folder's files are not read.
                switch (rootFolderName)
                {
                    case "Alignments": type = DataShortcutType.Alignments; break;
                    case "PipeNetworks": type = DataShortcutType.PipeNetworks; break;
                    case "PressurePipeNetworks": type = DataShortcutType.PressurePipeNetworks; break;
                    case "Profiles": type = DataShortcutType.Profiles; break;
                    case "Surfaces": type = DataShortcutType.Surfaces; break;
                    case "ViewframeGroups": type = DataShortcutType.ViewframeGroups; break;
                    case "Corridors": type = DataShortcutType.Corridors; break;
                    case "SampleLineGroups": type = DataShortcutType.SampleLineGroups; break;
                    default: break;
                }
                if (type != DataShortcutType.Undefined)
                    foreach (var fileName in Directory.GetFiles(directory))
                    {
                        var ds = new DataShortcut(type, this);
                        // A file that fails to load, or whose Guid is already in the dictionary,
                        // is logged and skipped, so one bad file does not stop the rest of the
                        // project from loading.
                        try
                        {
                            ds.Load(Path.Combine(directory, fileName));
                            DataShortcuts.Add(ds.Guid, ds);
                            if (ds.ModelId > LastModelId)
                                LastModelId = ds.ModelId;
                        }
                        catch (Exception ex)
                        {

                            WDManager.WriteError("Cannot load Data Shortcut from: " + fileName + "Error: " + ex.Message);
                        }
                    }


            }
            // Folders are loaded after the shortcuts because LoadFolders matches folder entries
            // against the shortcuts already in DataShortcuts.
            LoadFolders();
            RecheckForDuplicates();
        }

        /// <summary>
        /// Rebuilds the duplicate index by comparing every shortcut with every other one. Shortcuts
        /// already listed under their id are skipped. For example, if A, B and C all have id 5,
        /// processing A stores [B, C, A], and B and C are then skipped. A shortcut with a unique id
        /// gets no entry.
        /// </summary>
        public void RecheckForDuplicates()
        {
            modelIdDuplicated.Clear();
            foreach (var ds in DataShortcuts.Values)
            {
                var modelId = ds.ModelId;
                if (!modelIdDuplicated.ContainsKey(modelId) || !modelIdDuplicated[modelId].Contains(ds))
                {
                    bool dublicate = false;
                    foreach (var oldDs in DataShortcuts.Values)
                    {
                        if (oldDs.ModelId == modelId && ds != oldDs)
                        {
                            if (!modelIdDuplicated.ContainsKey(modelId))
                                modelIdDuplicated.Add(modelId, new List<DataShortcut>());
                            modelIdDuplicated[modelId].Add(oldDs);
                            dublicate = true;
                        }
                    }
                    if (dublicate)
                    {
                        modelIdDuplicated[modelId].Add(ds);
                    }
                }
            }
        }
        /// <summary>
        /// Gives an id to every shortcut whose ModelId is 0. It first tries to reuse the id of a
        /// matching shortcut from oldDatashortcuts, matched by handle or name. Any shortcut still
        /// at 0 then gets a fresh id. Returns whether any id changed.
        /// </summary>
        private bool SetMissingModelIds(Dictionary<Guid, DataShortcut> oldDatashortcuts)
        {
            WDManager.WriteLog("DataShortcutProject.SetMissingModelIds:" + (PackageFileName ?? "null"));
            bool changed = false;
            foreach (var ds in DataShortcuts.Values)
            {
                if (ds.ModelId == 0)
                {
                    foreach (var oldDs in oldDatashortcuts.Values)
                    {
                        if (oldDs.IsMatching(ds, UseToMatch.HandleOrName))
                        {
                            // An old id is reused only if no current shortcut already has it, so
                            // reuse never creates a duplicate. Otherwise the next matching old
                            // shortcut is tried.
                            if (DataShortcuts.Values.FirstOrDefault(d => d.ModelId == oldDs.ModelId) == null)
                            {
                                if (ds.ModelId != oldDs.ModelId) changed = true;
                                ds.ModelId = oldDs.ModelId;
                                if (ds.ModelId > LastModelId)
                                    LastModelId = ds.ModelId;
                                break;
                            }
                        }
                    }
                }
            }
            // Remaining zeros are numbered in dictionary order. For example, with LastModelId 7,
            // two such shortcuts get 8 and 9.
            foreach (var ds in DataShortcuts.Values)
            {
                if (ds.ModelId == 0)
                {
                    changed = true;
                    ds.ModelId = ++LastModelId;
                }
            }
            return changed;
        }

        

        #region repack
        /// <summary>
        /// Deletes any existing package and writes a new one. The part layout is the one Unpack and
        /// Load expect: the history file under "_Shortcuts", the folder tree at the root, and each
        /// shortcut XML under "_Shortcuts\&lt;Type&gt;". The type name matches the subfolder names
        /// in Load's switch.
        /// </summary>
        private void Pack()
        {
            WDManager.WriteLog("DataShortcutProject.Pack:" + (PackageFileName ?? "null"));
            if (PackageFileName == null)
                return;
            if (File.Exists(PackageFileName))
                File.Delete(PackageFileName);
            using (Package zip = Package.Open(PackageFileName, FileMode.OpenOrCreate))
            {
                var shortcutFolder = Path.Combine(Folder, "_Shortcuts");
                var shortcutHistoryFile = Path.Combine(shortcutFolder, "ShortcutsHistory.xml");
                AddFileToZip(zip, "_Shortcuts", shortcutHistoryFile);
                if (File.Exists(FoldersInformationPath))
                {
                    AddFileToZip(zip, "", FoldersInformationPath);
                }

                foreach (var ds in DataShortcuts.Values)
                {
                    AddFileToZip(zip, Path.Combine("_Shortcuts", ds.Type.ToString()), ds.XmlFilename);
                }
            }
        }

        private void AddFileToZip(Package zip, string path, string fileToAdd)
        {
            // Builds a relative path such as ".\_Shortcuts\Alignments\road.xml" and turns it into
            // a part URI. "#" is replaced because it would start a URI fragment, so a file name
            // containing it is extracted later with "_" in its place.
            String uriPath = ".\\" + Path.Combine(path, Path.GetFileName(fileToAdd).Replace("#", "_"));
            Uri uri = PackUriHelper.CreatePartUri(new Uri(uriPath, UriKind.Relative));
            // An existing part with the same URI is replaced, so two files that map to the same
            // part name leave only the last one in the package.
            if (zip.PartExists(uri))
            {
                zip.DeletePart(uri);
            }
            PackagePart part = zip.CreatePart(uri, "", CompressionOption.Normal);
            using (FileStream fileStream = new FileStream(fileToAdd, FileMode.Open, FileAccess.Read))
            {
                using (Stream dest = part.GetStream())
                {
                    CopyStream(fileStream, dest);

                }
            }

        }

        private static void CopyStream(FileStream inputStream, Stream outputStream)
            {
                // The buffer is the file length when that is below 4096. An empty file gets a
                // zero-length buffer, the first Read returns 0, and an empty part is written.
                long bufferSize = inputStream.Length < BUFFER_SIZE ? inputStream.Length : BUFFER_SIZE;
                byte[] buffer = new byte[bufferSize];
                int bytesRead = 0;
                long bytesWritten = 0;
                while ((bytesRead = inputStream.Read(buffer, 0, buffer.Length)) != 0)
                {
                    outputStream.Write(buffer, 0, bytesRead);
                    bytesWritten += bufferSize;
                }
            }
        #endregion

        /// <summary>
        /// Writes the folder tree first, then every shortcut's XML, then stores LastModelId in the
        /// history file. If the ShortProjectID node is missing, the history file is left unchanged.
        /// </summary>
        public void Save()
        {
            WDManager.WriteLog("DataShortcutProject.Save:" + (PackageFileName ?? "null"));
            UpdateShortcutsInFolders();
            foreach (var ds in DataShortcuts.Values)
            {
                ds.Save();
            }
            var document = new XmlDocument();

            document.Load(ProjectInformationPath);
            var node = document.SelectSingleNode("History/ShortProjectID") as XmlElement;
            if (node != null)
            {
                node.SetAttribute(LastModelIdAttrName, LastModelId.ToString());
                document.Save(ProjectInformationPath);
            }
        }

        /// <summary>
        /// Saves the current state first so that Clone copies up-to-date files. The clone's ID is
        /// "&lt;newName&gt;-&lt;newId&gt;", and the new id is written as the uuid in the copied
        /// history file so that a later Load reads it.
        /// </summary>
        public DataShortcutProject SaveAs(string newFolder, string newName, Guid newId)
        {
            WDManager.WriteLog("DataShortcutProject.SaveAs");
            Save();
            WorkingDirectory newWorkingDirectory = new WorkingDirectory(newFolder);
            var newProjectName = newName + '-' + newId.ToString();
            var newShortcut = Clone(newWorkingDirectory, newProjectName);
            //Fix shortcut Project's ID
            var document = new XmlDocument();
            document.Load(newShortcut.ProjectInformationPath);
            var node = document.SelectSingleNode("History/ShortProjectID") as XmlElement;
            if (node != null)
            {
                node.SetAttribute("uuid", newProjectName);
                document.Save(newShortcut.ProjectInformationPath);
            }
            return newShortcut;
        }

        /// <summary>
        /// Direct dictionary lookup. Returns null for an unknown Guid.
        /// </summary>
        public DataShortcut GetDataShortcut(Guid guid)
        {
            WDManager.WriteLog("DataShortcutProject.GetDataShortcut:" + (PackageFileName ?? "null") + " :" + guid);
            if (DataShortcuts.ContainsKey(guid))
                return DataShortcuts[guid];
            return null;
        }

        /// <summary>
        /// Linear scan that returns the first shortcut with this ModelId in dictionary order. When
        /// ids are duplicated, which one is returned depends on that order.
        /// </summary>
        public DataShortcut GetDataShortcut(int modelid)
        {
            WDManager.WriteLog("DataShortcutProject.GetDataShortcut:" + (PackageFileName ?? "null") + " :" + modelid);
            foreach (var ds in DataShortcuts.Values)
            {
                if (ds.ModelId == modelid)
                    return ds;
            }
            return null;
        }
        /// <summary>
        /// Matches either the stored relative path or the full file name exactly, including case,
        /// and returns the first hit.
        /// </summary>
        public DataShortcut GetDataShortcut(string referencepath)
        {
            WDManager.WriteLog("DataShortcutProject.GetDataShortcut:" + (PackageFileName ?? "null") + " :" + referencepath);
            foreach (var ds in DataShortcuts.Values)
            {
                if (ds.DWGRelPath == referencepath || ds.Filename == referencepath)
                    return ds;
            }
            return null;
        }
        /// <summary>
        /// Exact, case-sensitive name match that returns the first hit. GetDataShortcutsByName
        /// returns all of them.
        /// </summary>
        public DataShortcut GetDataShortcutByName(string datashortcutName)
        {
            WDManager.WriteLog("DataShortcutProject.GetDataShortcut:" + (PackageFileName ?? "null") + " :" + datashortcutName);
            foreach (var ds in DataShortcuts.Values)
            {
                if (ds.Name == datashortcutName)
                    return ds;
            }
            return null;
        }

        public List<DataShortcut> GetDataShortcutsByName(string datashortcutName)
        {
            WDManager.WriteLog("DataShortcutProject.GetDataShortcut:" + (PackageFileName ?? "null") + " :" + datashortcutName);
            var datashortcuts = new List<DataShortcut>();
            foreach (var ds in DataShortcuts.Values)
            {
                if (ds.Name == datashortcutName)
                    datashortcuts.Add(ds);
            }
            return datashortcuts;
        }

        /// <summary>
        /// Path of file without root path of dms folder
        /// no dependency on/of computer paths 
        /// </summary>
        /// <param name="sFileName"></param>
        /// <returns></returns>
        public static string GetFileNameWithDMSFolder(string sFileName)
        {
            try
            {
                if (string.IsNullOrEmpty(sFileName)) { return ""; }
                var dir = Path.GetDirectoryName(sFileName);
                if (string.IsNullOrEmpty(dir)) { return ""; }
                if (Path.GetFileName(dir).ToLower().StartsWith("ver"))
                {
                    dir = Path.GetDirectoryName(dir);
                }
                dir = Path.GetDirectoryName(dir);
                if (string.IsNullOrEmpty(dir)) { return ""; };
                return Path.GetFullPath(sFileName).Replace(dir, "");
            }
            catch
            {
                WDManager.WriteError(@"GetFileNameWithDMSFolder: the path '" + (sFileName ?? "null") + @"' cannot be processed");
            }
            return "";
        }
        /// <summary>
        /// path of file releative to dms root folder
        /// </summary>
        /// <param name="sFileName"></param>
        /// <returns></returns>
        public static string GetRelativePathForDMSDocument(string sFileName)
        {
            var res = GetFileNameWithDMSFolder(sFileName);
            if (res == "")
            {
                return "";
            }
            return ".." + res;
        }
        /// <summary>
        /// True only if both paths reduce to non-empty, case-insensitively equal tails. Two copies
        /// of a drawing in different local roots therefore count as the same document.
        /// </summary>
        public static bool IsSameDmsPath(string localPath1, string localPath2)
        {
            var clearfile1 = GetFileNameWithDMSFolder(localPath1);
            if (string.IsNullOrEmpty(clearfile1)) { return false; }
            var clearfile2 = GetFileNameWithDMSFolder(localPath2);
            if (string.IsNullOrEmpty(clearfile2)) { return false; }
            return clearfile1.Equals(clearfile2, StringComparison.OrdinalIgnoreCase);
        }

        private UpdateResult IsUpdateNeeded(string oldPath, string newPath, UpdateResult baseResult)
        {
            // Picks DmsUpdates when both paths point to the same document tail and Updated
            // otherwise. It then keeps whichever of that and baseResult has the larger underlying
            // value, so repeated calls never lower the result.
            UpdateResult type = (IsSameDmsPath(oldPath, newPath) ? UpdateResult.DmsUpdates : UpdateResult.Updated);
            return (int)baseResult < (int)type ? type : baseResult;
        }

        public DataShortcut GetDataShortcutByFileName(string sFileName)
        {
            WDManager.WriteLog("DataShortcutProject.GetDataShortcutByFileName:" + (PackageFileName ?? "null") + " :" + sFileName);

            // Compares reduced paths ignoring case under the current culture, so the same drawing
            // matches even when the local roots differ.
            var clearfile = GetFileNameWithDMSFolder(sFileName);
            if (string.IsNullOrEmpty(sFileName))
            {
                return null;
            }

            foreach (var ds in DataShortcuts.Values)
            {
                if (GetFileNameWithDMSFolder(ds.Filename).Equals(clearfile, StringComparison.CurrentCultureIgnoreCase))
                    return ds;
            }
            return null;
        }
        public DataShortcut GetDataShortcutByPathAndName(string sFileName, string sName)
        {
            if (string.IsNullOrEmpty(sFileName))
            {
                return null;
            }
            var clearfile = GetFileNameWithDMSFolder(sFileName);

            foreach (var ds in DataShortcuts.Values)
            {
                if (GetFileNameWithDMSFolder(ds.Filename).Equals(clearfile, StringComparison.CurrentCultureIgnoreCase) && ds.Name.Equals(sName, StringComparison.CurrentCultureIgnoreCase))
                    return ds;
            }
            return null;
        }
        public DataShortcut GetDataShortcutByHandlesAndFileName(string sFilePath, uint hLow, uint hHigh)
        {
            // Handles of 0 and 0 are treated as no handle and return null. Shortcuts set to match
            // by name only are never returned here. The file name comparison is case-sensitive.
            if (hLow == 0 && hHigh == 0) return null;
            string fileName = Path.GetFileName(sFilePath);
            foreach (var ds in DataShortcuts.Values)
            {
                var dsFileName = Path.GetFileName(ds.Filename);
                if (ds.UseToMatch != UseToMatch.NameOnly && ds.HandleLow == hLow && ds.HandleHigh == hHigh && dsFileName == fileName)
                    return ds;
            }
            return null;
        }
        public DataShortcut GetDataShortcutByFileNameAndName(string sFileName, string sName)
        {
            if (string.IsNullOrEmpty(sFileName))
            {
                return null;
            }
            string fileName = Path.GetFileName(sFileName);

            foreach (var ds in DataShortcuts.Values)
            {
                // Names are trimmed and compared case-sensitively. File names are compared without
                // directory and ignoring case.
                if (sName.Trim() == ds.Name.Trim())
                {
                    var dsFileName = Path.GetFileName(ds.Filename);
                    if (dsFileName != null && dsFileName.ToLower() == fileName.ToLower())
                        return ds;
                }
            }
            return null;
        }

        public DataShortcut GetMatchingDS(DataShortcut toMatch)
        {
            return GetMatchingDS(toMatch, toMatch.UseToMatch);
        }

        /// <summary>
        /// Returns the first shortcut that IsMatching accepts under the given rule, in dictionary
        /// order.
        /// </summary>
        public DataShortcut GetMatchingDS(DataShortcut toMatch, UseToMatch matchType)
        {
            foreach (var ds in DataShortcuts.Values)
            {
                if (ds.IsMatching(toMatch, matchType))
                    return ds;
            }
            return null;
        }

        public IList<DataShortcutRefInfo> GetReferenceInformation()
        {
            IList<DataShortcutRefInfo> list = new List<DataShortcutRefInfo>();
            foreach (var ds in DataShortcuts.Values)
            {
                // Only shortcuts with a non-empty document id that are not marked deleted
                // contribute reference information.
                if (ds.ReferenceODMAID != "" && !ds.IsDeleted)
                    list.Add(ds.RefInfo);
            }
            return list;
        }

        /// <summary>
        /// Indexes the reference information by element id. When two entries share an id, the first
        /// is kept and the second is only logged.
        /// </summary>
        public IDictionary<UInt64, DataShortcutRefInfo> GetReferenceInformationByElementId()
        {
            Dictionary<UInt64, DataShortcutRefInfo> result = new Dictionary<ulong, DataShortcutRefInfo>();
            foreach (var ds in GetReferenceInformation())
            {
                if (!result.ContainsKey(ds.RefElmID))
                {
                    result.Add(ds.RefElmID, ds);
                }
                else
                {
                    WDManager.WriteLog("RefElmID is duplicated:" + ds.RefElmID);
                }
            }
            return result;
        }

        /// <summary>
        /// Finds a local copy of a drawing: first the stored path, then the file name in each
        /// search folder in order, then a file dialog. Cancelling the dialog returns "".
        /// </summary>
        public string GetDSLocalFileName(string sInitialFileName, List<string> sSearchPathes)
        {
            if (File.Exists(sInitialFileName)) return sInitialFileName;
            string fileName = Path.GetFileName(sInitialFileName);
            foreach (var srcPath in sSearchPathes)
            {
                var fp = srcPath + "\\" + fileName;
                if (File.Exists(fp)) return fp;
            }
            var dlg = new OpenFileDialog()
            {
                Filter = string.Format(LocalizedStrings.TargetFileFilter, fileName),
                FileName = fileName,
                CheckFileExists = true
            };
            var res = dlg.ShowDialog();
            if (res == DialogResult.OK)
            {
                // If the user picked a file in a new folder and agrees, that folder is added to
                // the caller's list, so later drawings in the same run are found there without a
                // dialog.
                if (!sSearchPathes.Contains(Path.GetDirectoryName(dlg.FileName)))
                {
                    if (MessageBox.Show(String.Format(LocalizedStrings.QuestionAboutSearchPath, Path.GetDirectoryName(dlg.FileName)),
                    LocalizedStrings.PWCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                    {
                        sSearchPathes.Add(Path.GetDirectoryName(dlg.FileName));
                    }
                }
                return dlg.FileName;
            }
            return "";
        }

        /// <summary>
        /// Looks the path up as it is, then with Deleted_Prefix removed, and returns the mapped
        /// path for the first hit. For example, "C:\p\dms_deleted.a.dwg" resolves through the key
        /// "C:\p\a.dwg". Null, empty and unmapped paths are returned unchanged.
        /// </summary>
        private string UpdatePathByMap(string path, Dictionary<string, string> pathMap)
        {
            if (!string.IsNullOrEmpty(path))
            {
                if (pathMap.ContainsKey(path))
                {
                    return pathMap[path];
                }
                var origin = OriginalPathFromSavedPath(path);
                if (pathMap.ContainsKey(origin))
                {
                    return pathMap[origin];
                }
            }
            return path;
        }
        /// <summary>
        /// Clones the project into the new working directory, imports its package, then imports
        /// every referenced drawing and rewrites the shortcuts to point at the imported copies. It
        /// returns null if cloning fails or the package import returns an empty id. At the end it
        /// saves, packs, registers references and associations, and adds the project to the new
        /// directory.
        /// </summary>
        public DataShortcutProject ImportProject(WorkingDirectory newWorkingDirectory)
        {
            var project = Clone(newWorkingDirectory);
            if (project == null) return null;
            var odmaid = WDManager.Dms.ImportDocument(newWorkingDirectory.DmsFolder, project.PackageFileName, true, false, false);
            if (odmaid == "") return null;
            project.ODMAID = odmaid;
            var searchPathes = new List<string>();
            var skipDocs = new List<string>();
            var pathMap = new Dictionary<string, string>();
            string pwFolderID = "";
            foreach (var ds in project.DataShortcuts.Values)
            {
                // A drawing already imported for an earlier shortcut is reused: the new path comes
                // from pathMap and the document id from ImportedDocumentsMap, which was keyed by
                // that new path.
                if (pathMap.ContainsKey(ds.Filename))
                {
                    ds.Filename = pathMap[ds.Filename];
                    ds.ReferenceODMAID = project.ImportedDocumentsMap[ds.Filename];
                    ds.DWGRelPath = GetRelativePathForDMSDocument(Path.GetFullPath(ds.Filename));
                }
                else if (!skipDocs.Contains(ds.Filename) && !project.ImportedDocumentsMap.ContainsKey(ds.Filename))
                {

                    var sLocalFileName = GetDSLocalFileName(ds.Filename, searchPathes);
                    if (sLocalFileName != "")
                    {
                        // Until the user chooses a target folder, drawings are imported with the
                        // two-argument overload. After that, every import goes into pwFolderID.
                        if (pwFolderID == "")
                        {
                            ds.ReferenceODMAID = WDManager.Dms.ImportDocument(sLocalFileName, true);
                        }
                        else
                        {
                            ds.ReferenceODMAID = WDManager.Dms.ImportDocument(pwFolderID, sLocalFileName, true, true, true, false);
                        }
                        if (ds.ReferenceODMAID != "")
                        {
                            // The drawing's new location is read back from its document id. That
                            // path becomes both the new Filename and the mapping target for later
                            // shortcuts with the same source file.
                            pathMap.Add(ds.Filename, WDManager.Dms.GetFilePathByOdmaid(ds.ReferenceODMAID));                            
                            ds.Filename = pathMap[ds.Filename];
                            ds.DWGRelPath = GetRelativePathForDMSDocument(Path.GetFullPath(ds.Filename));
                            var source_directory = Path.GetDirectoryName(sLocalFileName);
                            var source_filename = Path.GetFileNameWithoutExtension(sLocalFileName);
                            // Helper files are the drawing's siblings named "<drawing>_*.grs" and
                            // "<drawing>_*.mms" in the same folder.
                            List<string> helperFiles = new List<string>(Directory.GetFiles(source_directory, source_filename + "_*.grs", SearchOption.TopDirectoryOnly));
                            helperFiles.AddRange(Directory.GetFiles(source_directory, source_filename + "_*.mms", SearchOption.TopDirectoryOnly));
                            var target_filename = Path.GetFileNameWithoutExtension(ds.Filename);
                            if (helperFiles.Count > 0)
                            {
                                string pwSubfolderPath;
                                var pwSubfolderOdmaid = WDManager.Dms.GetDmsLocationByFolderPath(ds.Filename, out pwSubfolderPath);
                                foreach (var file_source_path in helperFiles)
                                {
                                    string pathToImport = file_source_path;
                                    // When the imported drawing got a different name, each helper
                                    // is copied to the temp folder under the new base name before
                                    // import. For example, with source "road" and target "road2",
                                    // "road_surf.grs" becomes "road2_surf.grs". The source name is
                                    // located at its first occurrence in the full path, ignoring
                                    // case.
                                    if (source_filename != target_filename)
                                    {
                                        int elemIndex = file_source_path.IndexOf(source_filename, StringComparison.CurrentCultureIgnoreCase);
                                        if (elemIndex == -1)
                                        {
                                            WDManager.WriteError("Could not identify GRS/MMS reference.");
                                            continue;
                                        }
                                        var file_source_path_new = Path.GetTempPath() + target_filename + file_source_path.Substring(elemIndex + source_filename.Length);
                                        File.Copy(file_source_path, file_source_path_new, true);
                                        pathToImport = file_source_path_new;
                                    }
                                    var file_odmaid = WDManager.Dms.ImportDocument(pwSubfolderOdmaid, pathToImport, true, true, true, false);
                                    // Each helper that imported successfully is registered as a
                                    // satellite of the drawing's document.
                                    if (!string.IsNullOrEmpty(file_odmaid)) WDManager.Dms.RegisterSatellite(ds.ReferenceODMAID, file_odmaid);
                                }
                            }
                            // After the first successful drawing import, in a project with more
                            // than one shortcut, the user may choose to put all further drawings
                            // in the folder of that drawing.
                            if (pwFolderID == "" && project.DataShortcuts.Count > 1)
                            {
                                if (MessageBox.Show(LocalizedStrings.QuestionAboutSavePath,
                                    LocalizedStrings.PWCaption,
                                    MessageBoxButtons.YesNo,
                                    MessageBoxIcon.Question) == DialogResult.Yes)
                                {
                                    string ds_pwfolder;
                                    pwFolderID = WDManager.Dms.GetDmsLocationByFolderPath(ds.Filename, out ds_pwfolder);
                                }
                            }

                        }
                        if (!project.ImportedDocumentsMap.ContainsKey(ds.Filename))
                            project.ImportedDocumentsMap.Add(ds.Filename, ds.ReferenceODMAID);
                    }
                    else
                    {
                        skipDocs.Add(ds.Filename);
                    }

                }
            }
            // Parent alignment references are remapped only after every drawing has been handled,
            // because a parent may be imported after the shortcut that points to it.
            foreach (var ds in project.DataShortcuts.Values)
            {
                ds.ParentAlignmentPath = UpdatePathByMap(ds.ParentAlignmentPath, pathMap);
                ds.ParentAlignmentGeometryFileName = UpdatePathByMap(ds.ParentAlignmentGeometryFileName, pathMap);
            }
            project.UpdateShortcutsInFolders(pathMap);
            // Save must precede Pack, which reads the saved XML files. The references registered
            // next are taken from the updated shortcuts.
            project.Save();
            project.Pack();
            WDManager.Dms.RegisterReference(project.ODMAID, project.GetReferenceInformation());

            // Entries with an empty document id are failed imports and are skipped. Each imported
            // drawing is associated with the project and then unlocked.
            foreach (var refODMAID in project.ImportedDocumentsMap.Values)
            {
                if (string.IsNullOrEmpty(refODMAID))
                {
                    continue;
                }
                WDManager.Dms.RegisterProjectAssotiation(project.ODMAID, refODMAID);

                WDManager.Dms.UnlockDocumentSilent(refODMAID);
            }
            newWorkingDirectory.Projects.Add(project.ID, project);
            return project;
        }

        public void UpdateShortcutsRegistration()
        {
            WDManager.WriteLog("DataShortcutProject.UpdateShortcutsRegistration:" + (PackageFileName ?? "null"));
            WDManager.Dms.RegisterReference(this.ODMAID, GetReferenceInformation());
        }

        /// <summary>
        /// Returns a newly created folder in the working directory named
        /// "DataShortcuts_&lt;Name&gt;". If that exists, "_1", "_2" and so on are tried until a
        /// free name is found, so the returned folder never already existed.
        /// </summary>
        private string GetFolderForDataShortcuts()
        {
            var retVal = Path.Combine(this.WorkingDirectory.Folder, "DataShortcuts_" + this.Name);
            if (!Directory.Exists(retVal))
            {
                return Directory.CreateDirectory(retVal).FullName;
            }
            int j = 1;
            while (true)
            {
                var tempVal = retVal + "_" + j.ToString();
                if (!Directory.Exists(tempVal))
                {
                    return Directory.CreateDirectory(tempVal).FullName;
                }
                j++;
            }
        }

        /// <summary>
        /// Export Project and DSs to new location offline. Old location is not changed.
        /// </summary>
        /// <param name="newWorkingDirectory"> Working folder for project </param>
        public DataShortcutProject ExportProject(WorkingDirectory newWorkingDirectory)
        {
            var newProject = Clone(newWorkingDirectory);
            if (newProject == null) return null;

            // Paths are refreshed on the clone first. For a local project this returns at once
            // without changes.
            newProject.UpdateAllDataShortcutDWGs();
            string folder = newProject.GetFolderForDataShortcuts();
            Dictionary<string, string> pathMap = new Dictionary<string, string>();
            foreach (var ds in newProject.DataShortcuts.Values)
            {
                var fullpath = Path.GetFullPath(ds.Filename);
                if (File.Exists(fullpath))
                {
                    // A drawing shared by several shortcuts is copied once; later shortcuts reuse
                    // the copy recorded in pathMap under the source's full path.
                    if (pathMap.ContainsKey(fullpath))
                    {
                        ds.Filename = pathMap[fullpath];
                        ds.DWGRelPath = ".." + Path.GetFullPath(pathMap[fullpath]).Remove(0, Path.GetDirectoryName(Path.GetDirectoryName(pathMap[fullpath])).Length);
                        ds.Save();
                        continue;
                    }
                    string newPath = Path.Combine(folder, Path.GetFileName(fullpath));
                    // If the export folder already holds a file with this name, a new numbered
                    // folder is created, so two drawings with the same name never overwrite each
                    // other.
                    if (File.Exists(newPath))
                    {
                        folder = newProject.GetFolderForDataShortcuts();
                        newPath = Path.Combine(folder, Path.GetFileName(fullpath));
                    }

                    /* helper files processing */
                    var source_directory = Path.GetDirectoryName(fullpath);
                    var source_filename = Path.GetFileNameWithoutExtension(fullpath);
                    List<string> helperFiles = new List<string>(Directory.GetFiles(source_directory, source_filename + "_*.grs", SearchOption.TopDirectoryOnly));
                    helperFiles.AddRange(Directory.GetFiles(source_directory, source_filename + "_*.mms", SearchOption.TopDirectoryOnly));
                    foreach(var relatedPath in helperFiles)
                    {
                        var newHelperPath = Path.Combine(folder, Path.GetFileName(relatedPath));
                        File.Copy(relatedPath, newHelperPath);
                    }
                    File.Copy(fullpath, newPath);
                    ds.Filename = newPath;
                    pathMap.Add(fullpath, newPath);
                    var ds_rootdir = Path.GetDirectoryName(Path.GetDirectoryName(newPath));
                    // The relative path keeps the export folder and file name. For example,
                    // "C:\W\DataShortcuts_Site\road.dwg" with root "C:\W" gives
                    // "..\DataShortcuts_Site\road.dwg".
                    ds.DWGRelPath = ".." + Path.GetFullPath(newPath).Remove(0, ds_rootdir.Length);
                    ds.Save();
                }
            }
            // Parent alignment paths are remapped only after all copies exist. A shortcut is saved
            // again only when one of its two parent paths actually changed.
            foreach (var ds in newProject.DataShortcuts.Values)
            {
                bool changed = false;
                var parent = UpdatePathByMap(ds.ParentAlignmentPath, pathMap);
                if (parent != ds.ParentAlignmentPath)
                {
                    ds.ParentAlignmentPath = parent;
                    changed = true;
                }

                var parentGeom = UpdatePathByMap(ds.ParentAlignmentGeometryFileName, pathMap);
                if (parentGeom != ds.ParentAlignmentGeometryFileName)
                {
                    ds.ParentAlignmentGeometryFileName = parentGeom;
                    changed = true;
                }
                if (changed) ds.Save();
            }
            newProject.UpdateShortcutsInFolders(pathMap);
            newWorkingDirectory.Projects.Add(newProject.ID, newProject);
            return newProject;
        }

        internal DataShortcutProject Clone(WorkingDirectory newWorkingDirectory)
        {
            return Clone(newWorkingDirectory, null);
        }

        /// <summary>
        /// Builds a copy with new instances of every shortcut, the same counter and description,
        /// and either the same or a new ID. It then copies the history and folder-tree files and
        /// loads the folder tree. A failed file copy returns null.
        /// </summary>
        internal DataShortcutProject Clone(WorkingDirectory newWorkingDirectory, string newId)
        {
            DataShortcutProject project = new DataShortcutProject();
            project.LastModelId = LastModelId;
            project.ID = string.IsNullOrEmpty(newId) ? ID : newId;
            project.IsLocal = IsLocal;
            // Reading ODMAID on the source may trigger its lazy lookup. The clone starts with the
            // same id until ImportProject assigns its own.
            project.ODMAID = ODMAID;
            project.WorkingDirectory = newWorkingDirectory;
            project.DataShortcuts = new Dictionary<Guid, DataShortcut>();
            // The folder is moved by swapping the working directory prefix. For example,
            // "C:\Old\Site" with new directory "D:\New" becomes "D:\New\Site". If the remaining
            // folder name differs from the clone's Name, as when a new id "Copy-<guid>" is given,
            // that name is replaced, giving "D:\New\Copy".
            project.Folder = Folder.Replace(WorkingDirectory.Folder, newWorkingDirectory.Folder);
            project.Description = this.Description;
            string newFolderName = project.Folder.Replace(newWorkingDirectory.Folder, "").Replace(@"\", "");
            if (newFolderName != project.Name)
            {
                project.Folder = project.Folder.Replace(newFolderName, project.Name);
            }
            foreach (var shortcut in DataShortcuts.Values)
            {
                var newDS = shortcut.Clone(project);
                project.DataShortcuts.Add(newDS.Guid, newDS);
            }

            var newShortcutFolder = Path.GetDirectoryName(project.ProjectInformationPath);
            Directory.CreateDirectory(newShortcutFolder);
            try
            {
                File.Copy(ProjectInformationPath, project.ProjectInformationPath, true);
              
                if (File.Exists(FoldersInformationPath))
                    File.Copy(FoldersInformationPath, project.FoldersInformationPath, true);
            }
            catch
            {
                return null;
            }
            project.LoadFolders();
            return project;
        }
        public override string ToString()
        {
            return this.Name;
        }
        
        public UpdateResult UpdateAllDataShortcutDWGs()
        {
            return UpdateAllDataShortcutDWGs(true);
        }

        /// <summary>
        /// Refreshes every shortcut's drawing path from WDManager.Dms and then repairs the parent
        /// alignment paths that depend on them. The result reports the strongest kind of change
        /// seen. Local projects return NoUpdates at once.
        /// </summary>
        public UpdateResult UpdateAllDataShortcutDWGs(bool allowUpdateFiles)
        {
            WDManager.WriteLog("Enter DataShortcutProject.UpdateAllDataShortcutDWGs:" + (PackageFileName ?? "null"));
            if (IsLocal)
            {
                WDManager.WriteLog("Leave DataShortcutProject.UpdateAllDataShortcutDWGs:" + (PackageFileName ?? "null"));
                return UpdateResult.NoUpdates;
            }

            var res = UpdateResult.NoUpdates;
            // dmsCache avoids a second lookup for a document shared by several shortcuts, and it
            // stores null for a failed lookup. dmsEnabledFolders maps a reduced drawing path to
            // the first current full path seen for it. renamedMap collects old paths whose file
            // name changed, for the folder-tree update at the end.
            var dmsCache = new Dictionary<string, string>();
            var dmsEnabledFolders = new Dictionary<string, string>();
            var renamedMap = new Dictionary<string, string>();
            foreach (var ds in DataShortcuts.Values)
            {
                var newODMAID = WDManager.Dms.GetOdmaidByReferenceId(this.ODMAID, (ulong)ds.ModelId);
                if (string.IsNullOrEmpty(newODMAID))
                {
                    WDManager.WriteError("Datashortcut is not found in project set:" + ds.Name);
                }
                // The id found through the project's reference list replaces the stored one only
                // when the ModelId is unique, because a duplicated ModelId cannot identify one
                // shortcut.
                if (!string.IsNullOrEmpty(newODMAID) && newODMAID != ds.ReferenceODMAID && !IsModelIdDuplicated(ds.ModelId))
                {

                    ds.ReferenceODMAID = newODMAID;
                }
                if (ds.ReferenceODMAID != "")
                {
                    // With allowUpdateFiles the document is copied out and its local path
                    // returned. Otherwise only its path is looked up.
                    var path = dmsCache.ContainsKey(ds.ReferenceODMAID) ? dmsCache[ds.ReferenceODMAID]
                        : (allowUpdateFiles ? WDManager.Dms.CopyOutDocument(ds.ReferenceODMAID) : WDManager.Dms.GetFilePathByOdmaid(ds.ReferenceODMAID));
                    if (!dmsCache.ContainsKey(ds.ReferenceODMAID))
                        dmsCache.Add(ds.ReferenceODMAID, string.IsNullOrEmpty(path) ? null : path);
                    // A document that can no longer be found marks the shortcut deleted: the file
                    // name gets Deleted_Prefix unless it already has it, and the document id is
                    // cleared. Shortcuts with no file name are left as they are.
                    if (string.IsNullOrEmpty(path))
                    {
                        if (string.IsNullOrEmpty(ds.Filename))
                        {
                            continue;
                        }
                        path = ds.IsDeleted ? ds.Filename : GeneratePrefixedName(ds.Filename, Deleted_Prefix);
                        ds.ReferenceODMAID = "";
                        WDManager.WriteError("Marked as deleted because not found by ODMAID on PW: " + ds.Name);
                    }
                    // Paths equal except for case are not treated as a change. A different file
                    // name, and not just a different folder, is also recorded in renamedMap.
                    if (path.ToLower() != ds.Filename.ToLower())
                    {
                        res = IsUpdateNeeded(ds.Filename, path, res);
                        if (Path.GetFileName(path).ToLower() != Path.GetFileName(ds.Filename).ToLower())
                            renamedMap[ds.Filename] = path;
                        ds.Filename = path;
                        ds.DWGRelPath = GetRelativePathForDMSDocument(ds.Filename);
                        WDManager.WriteLog("Path updated for:" + ds.Name + " new path is:" + ds.Filename);
                    }
                    var dmsfolder = GetFileNameWithDMSFolder(ds.Filename).ToLower();
                    if (!dmsEnabledFolders.ContainsKey(dmsfolder))
                        dmsEnabledFolders.Add(dmsfolder, ds.Filename);
                }
                else if (string.IsNullOrEmpty(newODMAID) && WDManager.LooksLikeDmsPath(ds.Filename) && !ds.IsDeleted)
                {
                    ds.Filename = GeneratePrefixedName(ds.Filename, Deleted_Prefix);
                    ds.DWGRelPath = GetRelativePathForDMSDocument(ds.Filename);
                    WDManager.WriteLog("Marked as deleted because source document not found: " + ds.Name + " new path is:" + ds.Filename);
                    res = UpdateResult.DmsUpdates;
                }
            }
            foreach (var ds in DataShortcuts.Values)
            {
                DataShortcut parent = null;
                try
                {
                    // The parent is the first alignment shortcut whose file name matches the
                    // stored parent file name with Deleted_Prefix removed.
                    var strParentFile = ds.ParentAlignmentPath;
                    if (!string.IsNullOrEmpty(strParentFile))
                    {
                        foreach (var aligment in DataShortcuts.Values)
                        {
                            if (aligment.Type != DataShortcutType.Alignments)
                                continue;
                            if (Path.GetFileName(aligment.Filename).ToLower() ==
                                Path.GetFileName(OriginalPathFromSavedPath(strParentFile)).ToLower())
                            {
                                parent = aligment;
                                break;
                            }
                        }
                        var strParentFolder = GetFileNameWithDMSFolder(OriginalPathFromSavedPath(strParentFile)).ToLower();

                        // A parent whose reduced path matches a drawing refreshed above takes that
                        // drawing's current full path. Otherwise, if a parent alignment was found,
                        // the parent path is set to the parent's file name.
                        if (dmsEnabledFolders.ContainsKey(strParentFolder))
                        {
                            if (strParentFile != dmsEnabledFolders[strParentFolder])
                            {
                                res = IsUpdateNeeded(strParentFile, dmsEnabledFolders[strParentFolder], res);
                                ds.ParentAlignmentPath = dmsEnabledFolders[strParentFolder];
                            }
                        }
                        else if(parent!= null && !dmsEnabledFolders.ContainsKey(strParentFolder))
                        {
                            res = IsUpdateNeeded(ds.ParentAlignmentPath, parent.Filename, res);
                            ds.ParentAlignmentPath = parent.Filename;
                        }
                    }
                    var strParentGeomFileName = ds.ParentAlignmentGeometryFileName; 
                    if (!string.IsNullOrEmpty(strParentGeomFileName))
                    {
                        // The geometry file name follows the same rules. It reuses the parent
                        // found for the alignment path and searches again only when none was
                        // found.
                        if (parent == null)
                        {
                            foreach (var aligment in DataShortcuts.Values)
                            {
                                if (aligment.Type != DataShortcutType.Alignments)
                                    continue;
                                if (Path.GetFileName(aligment.Filename).ToLower() ==
                                    Path.GetFileName(OriginalPathFromSavedPath(strParentGeomFileName)).ToLower())
                                {
                                    parent = aligment;
                                    break;
                                }
                            }
                        }
                        var strParentGeomFolder = GetFileNameWithDMSFolder(OriginalPathFromSavedPath(strParentGeomFileName)).ToLower();

                        if (dmsEnabledFolders.ContainsKey(strParentGeomFolder))
                        {
                            if (strParentGeomFileName != dmsEnabledFolders[strParentGeomFolder])
                            {
                                res = IsUpdateNeeded(strParentGeomFileName, dmsEnabledFolders[strParentGeomFolder], res);
                                ds.ParentAlignmentGeometryFileName = dmsEnabledFolders[strParentGeomFolder];
                            }
                        }
                        else if (parent != null && !dmsEnabledFolders.ContainsKey(strParentGeomFolder))
                        {
                            res = IsUpdateNeeded(ds.ParentAlignmentGeometryFileName, parent.Filename, res);
                            ds.ParentAlignmentGeometryFileName = parent.Filename;
                        }
                    }

                    if (parent != null)
                    {
                        // When a shortcut and its parent differ only by case, the shortcut takes
                        // the parent's exact spelling so that later case-sensitive comparisons
                        // agree.
                        if (ds.Filename.ToLower() == parent.Filename.ToLower() && ds.Filename != parent.Filename)
                        {
                            res = IsUpdateNeeded(ds.Filename, parent.Filename, res);
                            ds.Filename = parent.Filename;
                        }

                        if (ds.DWGRelPath.ToLower() == parent.DWGRelPath.ToLower() && ds.DWGRelPath != parent.DWGRelPath)
                        {
                            res = IsUpdateNeeded(ds.DWGRelPath, parent.DWGRelPath, res);
                            ds.DWGRelPath = parent.DWGRelPath;
                        }
                    }
                }
                catch
                {
                    WDManager.WriteError("DataShortcutProject.UpdateAllDataShortcutDWGs failed to process parent alignment for:" + (ds.Name ?? "null") );
                }
            }

            // The folder-tree file is rewritten here with the renames applied. The shortcut XML
            // files themselves are only written by a later Save.
            UpdateShortcutsInFolders(renamedMap);
            WDManager.WriteLog("Leave DataShortcutProject.UpdateAllDataShortcutDWGs:" + (PackageFileName ?? "null"));
            return res;
        }

        public bool IsEmpty
        {
            get
            {
                return DataShortcuts.Count == 0;
            }
        }
        public bool HaveDmsDatashortcuts()
        {
            foreach (var ds in DataShortcuts.Values)
            {
                if (WDManager.LooksLikeDmsPath(ds.Filename))
                    return true;
            }
            return false;
        }
        public bool DoRepath()
        {
            return DoRepath(true);
        }

        /// <summary>
        /// Reloads from the package and refreshes paths without copying documents out, inside an
        /// OdmaidCacheEnabler scope. It returns true only for DmsUpdates and saves no shortcut XML,
        /// though the folder-tree file is rewritten during the refresh.
        /// </summary>
        public bool LiteRepath()
        {
            WDManager.WriteLog("Enter DataShortcutProject.LiteRepath:" + (PackageFileName ?? "null"));
            using (new OdmaidCacheEnabler()) {
                this.ReloadProject(true);
                if (this.UpdateAllDataShortcutDWGs(false) == UpdateResult.DmsUpdates)
                {
                    WDManager.WriteLog("Leave DataShortcutProject.LiteRepath:" + (PackageFileName ?? "null changed"));
                    return true;
                }
            }
            WDManager.WriteLog("Leave DataShortcutProject.LiteRepath:" + (PackageFileName ?? "null not changed"));
            return false;
        }

        /// <summary>
        /// Reloads from the package and refreshes paths. On any change it saves, then reloads from
        /// the folder without unpacking so that memory matches what was written. The package itself
        /// is not rebuilt; UpdatePackage does that.
        /// </summary>
        public bool DoRepath(bool allowUpdateFiles)
        {
            WDManager.WriteLog("Enter DataShortcutProject.DoRepath:" + (PackageFileName ?? "null"));
            using (new OdmaidCacheEnabler())
            {
                this.ReloadProject(true);
                if (this.UpdateAllDataShortcutDWGs(allowUpdateFiles) != UpdateResult.NoUpdates)
                {
                    this.Save();
                    this.ReloadProject(false);
                    WDManager.WriteLog("Leave DataShortcutProject.DoRepath:" + (PackageFileName ?? "null changed"));
                    return true;
                }
            }
            WDManager.WriteLog("Leave DataShortcutProject.DoRepath:" + (PackageFileName ?? "null not changed"));
            return false;
        }

        public int DSCount
        {
            get
            {
                return DataShortcuts.Count;
            }

        }

        internal string ToStringExtended()
        {
            var str = this.ID + " :\n";
            foreach (var ds in DataShortcuts.Values)
            {
                str += ds.Name + "(" + ds.Filename + ") \n";
            }
            return str;
        }

        /// <summary>
        /// Takes the next id from the shared counter. The duplicate index is not rebuilt, so
        /// callers must run RecheckForDuplicates if they rely on it.
        /// </summary>
        public void AssignNewModelId(DataShortcut ds)
        {
            ds.ModelId = ++LastModelId;
        }

        /// <summary>
        /// Root folders read from ShortcutsFolders.xml. It is null until LoadFolders runs, and it
        /// is an empty list when that file is missing.
        /// </summary>
        public List<ProjectFolder> Folders { get; private set; }
        /// <summary>
        /// Walks one level of the folder XML recursively. Folder elements become child folders that
        /// take over the root's type and alignment type. Shortcut elements attach the matching
        /// loaded shortcut to this folder.
        /// </summary>
        private void LoadSubFolders(ProjectFolder parentFolder, XmlNode parentFolderNode)
        {
            foreach (XmlElement checkFolder in parentFolderNode.ChildNodes)
            {
                if (checkFolder.Name == "Folder")
                {
                    var newFolder = new ProjectFolder()
                    {
                        Name = checkFolder.Attributes["name"].Value,
                        ParentFolder = parentFolder,
                        RootFolderType = parentFolder.RootFolderType,
                        RootFolderAlignmentType = parentFolder.RootFolderAlignmentType
                    };
                    LoadSubFolders(newFolder, checkFolder);
                    parentFolder.Folders.Add(newFolder);
                }
                else if (checkFolder.Name == "Shortcut")
                {
                    var fldDS = new DataShortcut(parentFolder.RootFolderType, this);
                    fldDS.LoadFromShorcutNode(checkFolder);
                    // A folder entry is matched to a loaded shortcut by handle or name first. If
                    // that fails, and the entry is not handle-only, it is matched by file name and
                    // name with Deleted_Prefix removed. Entries with no match are dropped.
                    var foundDS = GetMatchingDS(fldDS, UseToMatch.HandleOrName);
                    if (foundDS == null && fldDS.UseToMatch != UseToMatch.HandleOnly)
                    {
                        foundDS = GetDataShortcutByFileNameAndName(OriginalPathFromSavedPath(fldDS.Filename), fldDS.Name);
                    }
                    if (foundDS != null)
                    {
                        parentFolder.DataShortcuts.Add(foundDS);
                        foundDS.Folder = parentFolder;
                    }
                }
            }
        }
        /// <summary>
        /// Rebuilds Folders from ShortcutsFolders.xml. Each RootFolder must have integer entityType
        /// and alignType attributes, or int.Parse throws.
        /// </summary>
        private void LoadFolders()
        {
            WDManager.WriteLog("Enter DataShortcutProject.LoadFolders");
            Folders = new List<ProjectFolder>();
            if (!File.Exists(FoldersInformationPath))
            {
                WDManager.WriteError("No folder xml found");
                return;
            }
            var document = new XmlDocument();
            document.Load(FoldersInformationPath);
            var foldersNode = document.SelectSingleNode("ShortcutFolders");
            if (foldersNode != null)
            {
                foreach (XmlElement checkFolder in foldersNode.ChildNodes)
                {
                    if (checkFolder.Name == "RootFolder")
                    {
                        var newFolder = new ProjectFolder()
                        {
                            EntityType = int.Parse(checkFolder.Attributes["entityType"].Value),
                            AlignType = int.Parse(checkFolder.Attributes["alignType"].Value)
                        };
                        LoadSubFolders(newFolder, checkFolder);
                        Folders.Add(newFolder);
                        // Runs after the subfolders are loaded, so shortcuts listed in a subfolder
                        // stay there. Any shortcut still without a folder whose type and alignment
                        // type match this root is placed in the root.
                        foreach (var ds in Items)
                        {
                            if (ds.Folder == null && ds.Type == newFolder.RootFolderType && ds.AlignmentType == newFolder.RootFolderAlignmentType)
                            {
                                newFolder.DataShortcuts.Add(ds);
                                ds.Folder = newFolder;
                            }
                        }
                    }
                }
            }
            WDManager.WriteLog("Leave DataShortcutProject.LoadFolders");
        }

        /// <summary>
        /// Brings one folder's XML node in line with the in-memory folder. Matched Shortcut nodes
        /// are overwritten with current data. In non-root folders, unmatched nodes are removed and
        /// nodes are appended for shortcuts the XML lacked. Subfolder nodes are handled
        /// recursively, by the first folder with the same name.
        /// </summary>
        private void UpdateShortcutsInFolderNode(ProjectFolder parentFolder, XmlElement parentFolderNode, Dictionary<string, string> sourcesRenamed)
        {
            Dictionary<string, DataShortcut> processedDataSheets = new Dictionary<string, DataShortcut>();
            List<XmlElement> nodesToRemove = new List<XmlElement>();
            foreach (XmlElement checkFolder in parentFolderNode.ChildNodes)
            {
                if (checkFolder.Name == "Folder")
                {
                    foreach (var folder in parentFolder.Folders)
                    {
                        if (folder.Name == checkFolder.Attributes["name"].Value)
                        {
                            UpdateShortcutsInFolderNode(folder, checkFolder, sourcesRenamed);
                            break;
                        }
                    }
                }
                else if (checkFolder.Name == "Shortcut")
                {
                    var fldDS = new DataShortcut(parentFolder.RootFolderType, this);
                    fldDS.LoadFromShorcutNode(checkFolder);
                    var found = true;
                    foreach (var ds in parentFolder.DataShortcuts)
                    {
                        // Before matching, the node's file name is mapped through the rename
                        // table, so a renamed drawing still matches its shortcut.
                        if (sourcesRenamed != null && sourcesRenamed.ContainsKey(fldDS.Filename))
                        {
                            fldDS.Filename = sourcesRenamed[fldDS.Filename];
                        }

                        if (ds.IsMatching(fldDS))
                        {
                            // Processed shortcuts are recorded by Name, so two shortcuts with the
                            // same name in one folder count as one when missing nodes are appended
                            // below.
                            if (!processedDataSheets.ContainsKey(ds.Name))
                                processedDataSheets.Add(ds.Name, ds);
                            ds.SaveToShorcutNode(checkFolder);
                            found = false;
                            break;
                        }
                    }
                    if (found)
                    {
                        // Removal is deferred to after the loop, because removing a child while
                        // enumerating ChildNodes would break the enumeration.
                        nodesToRemove.Add(checkFolder);
                    }
                }
            }
            // Root folders keep their XML entries apart from the updates above, because unlisted
            // shortcuts are placed in the root automatically by LoadFolders.
            if (!parentFolder.IsRootFolder)
            {
                foreach (var xmlDS in nodesToRemove)
                {
                    parentFolderNode.RemoveChild(xmlDS);
                }

                foreach (var ds in parentFolder.DataShortcuts)
                {
                    if (!processedDataSheets.ContainsKey(ds.Name))
                    {
                        XmlDocument document = new XmlDocument();
                        document.Load(ds.XmlFilename);
                        // The appended node is copied from the shortcut's own XML file, which must
                        // already exist on disk, and imported into the folder document before it
                        // is attached.
                        var node = document.SelectSingleNode("ProjectInfo/Shortcuts/Shortcut");
                        var importedNode = parentFolderNode.OwnerDocument.ImportNode(node, true);
                        parentFolderNode.AppendChild(importedNode);
                    }
                }
            }
        }
        /// <summary>
        /// Rewrites ShortcutsFolders.xml from the in-memory tree, pairing each RootFolder node with
        /// the loaded root that has the same entity and alignment types. If the file is missing,
        /// nothing is written. Otherwise it is saved even when nothing changed.
        /// </summary>
        private void UpdateShortcutsInFolders(Dictionary<string, string> sourcesRenamed = null)
        {
            WDManager.WriteLog("Enter DataShortcutProject.UpdateShortcutsInFolders");
            if (!File.Exists(FoldersInformationPath))
            {
                WDManager.WriteError("No folder xml found");
                return;
            }
            var document = new XmlDocument();
            document.Load(FoldersInformationPath);
            var foldersNode = document.SelectSingleNode("ShortcutFolders");
            if (foldersNode != null)
            {
                foreach (XmlElement checkFolder in foldersNode.ChildNodes)
                {
                    if (checkFolder.Name == "RootFolder")
                    {
                        var entityType = int.Parse(checkFolder.Attributes["entityType"].Value);
                        var alignType = int.Parse(checkFolder.Attributes["alignType"].Value);
                        foreach (var f in Folders)
                        {
                            if (f.AlignType == alignType && f.EntityType == entityType)
                            {
                                UpdateShortcutsInFolderNode(f, checkFolder, sourcesRenamed);
                                break;
                            }
                        }
                    }
                }
            }
            document.Save(FoldersInformationPath);
            WDManager.WriteLog("Leave DataShortcutProject.UpdateShortcutsInFolders");
        }

    }
}
