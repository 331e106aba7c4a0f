/*
 * Manages a data shortcut project kept as an unpacked folder and as an OPC package stored in a
 * document management system. The folder holds a history XML (project ID, description, last model
 * ID), one XML file per shortcut under _Shortcuts/<Type>, and an optional folder-tree XML. Factory
 * methods set Folder and then either unpack and load or just load; Load reads the history, the
 * shortcut files and the folder tree, and SetMissingModelIds gives any shortcut still at model ID
 * 0 a new one from the shared LastModelId counter. Save writes the folder tree, each shortcut and
 * the counter back before Pack rebuilds the package. The repath, import and export methods rewrite
 * shortcut file paths against DMS document IDs, keeping parent alignment references and the folder
 * XML in step.
 */
using System;
using System.Linq;
using System.Xml;
using System.Collections.Generic;
using System.IO;
using System.IO.Packaging;
using System.Windows.Forms;
using System.Web;

namespace CivilDataShortcut
{
    public partial class DataShortcutProject
    {
        /// <summary>
        /// Shortcuts of this project keyed by their Guid; Load and ReloadProject rebuild it from
        /// disk, and it is the set that Save and Pack write out.
        /// </summary>
        private IDictionary<Guid, DataShortcut> DataShortcuts;

        /// <summary>
        /// Extension of the packed project file; PackageFileName appends it to the project name.
        /// </summary>
        public const string Ext = ".CivilDSProj";
        /// <summary>
        /// Put in front of a shortcut's file name when its DMS document can no longer be found, as
        /// in C:\a\dms_deleted.b.dwg; OriginalPathFromSavedPath strips it again.
        /// </summary>
        public const string Deleted_Prefix = "dms_deleted.";
        public const string FileDeleted_Prefix = "deleted_";
        /// <summary>
        /// Appended to the project folder path during Unpack so the old folder can be moved aside
        /// and deleted, e.g. C:\wd\Site becomes C:\wd\Siterenamed_.
        /// </summary>
        public const string DirectoryRenamed_Prefix = "renamed_";

        public IEnumerable<DataShortcut> Shortcuts { get { return DataShortcuts.Values; } }

        /// <summary>
        /// Maps a shortcut's file path after import to the DMS document ID it got. ImportProject
        /// fills it and then associates each non-empty ID with the project.
        /// </summary>
        internal Dictionary<string, string> ImportedDocumentsMap { get; private set; }

        /// <summary>
        /// Root of the unpacked project; ProjectInformationPath and FoldersInformationPath are
        /// built from it.
        /// </summary>
        public string Folder { get; private set; }
        public string ID { get; private set; }
        public string Description { get; private set; }
        /// <summary>
        /// Set to true only by CreateLocalFromFolder; UpdateAllDataShortcutDWGs returns NoUpdates
        /// at once for such projects.
        /// </summary>
        public bool IsLocal { get; private set; }

        private string _odmaid = null;
        public string ODMAID
        {
            get
            {
                // Looked up from the DMS by package file name on first read and cached; an empty
                // result is not cached, so the lookup repeats on the next read.
                if (string.IsNullOrEmpty(_odmaid))
                {
                    _odmaid = WDManager.Dms.GetOdmaidByFilename(PackageFileName);
                }
                return _odmaid;
            }
            private set { _odmaid = value; }
        }

        public WorkingDirectory WorkingDirectory { get; private set; }

        private string _packageFileName = null;
        public string PackageFileName
        {
            get
            {
                // With no explicit package name, the name is derived on each read from the working
                // directory and project name, e.g. C:\wd plus Site gives C:\wd\Site.CivilDSProj,
                // and is not stored.
                if (String.IsNullOrEmpty(_packageFileName) && WorkingDirectory != null)
                {
                    string preffered_Name = Path.Combine(WorkingDirectory.Folder, Name + Ext);
                    // On a case-insensitive clash with Folder the extension is doubled, giving
                    // Site.CivilDSProj.CivilDSProj.
                    if (preffered_Name.ToLower() == Folder.ToLower()) //Protect for overwriting the project file
                        preffered_Name = preffered_Name + Ext;
                    return preffered_Name;               
                }
                return _packageFileName;
            }
            set { _packageFileName = value; }
        }

        /// <summary>
        /// Strips the trailing hyphen and 36-character GUID from an ID: an ID of 41 characters
        /// gives Substring(0, 41 - 36 - 1), its first 4 characters, so "Site-" followed by a GUID
        /// yields "Site". Null or empty input throws ArgumentNullException, and fewer than 36
        /// characters throws ArgumentException.
        /// </summary>
        public static string NameFromID(string id)
        {
            if (string.IsNullOrEmpty(id))
            {
                throw new ArgumentNullException("id");
            }

            if (id.Length < 36)
            {
                throw new ArgumentException("The input does not contain a valid GUID.");
            }

            // The final string must be name + "-" + original 36 length GUID
            return id.Substring(0, (id.Length - 36 - 1));
        }

        /// <summary>
        /// Derived from ID on every read, so it throws while ID is empty or shorter than 36
        /// characters.
        /// </summary>
        public string Name { get { return NameFromID(ID); } }

        /// <summary>
        /// True when the ID has an entry in modelIdDuplicated, which RecheckForDuplicates creates
        /// for IDs held by two or more shortcuts. RemoveDuplicatedModelIdDs takes shortcuts out of
        /// a list but leaves the key, so the answer stays true until the next recheck.
        /// </summary>
        public bool IsModelIdDuplicated(int modelId)
        {
            return modelIdDuplicated.ContainsKey(modelId);
        }

        /// <summary>
        /// Drops a shortcut from the duplicate list of oldModelId, matching first by reference and
        /// then by Guid, and returns whether a removal happened. If oldModelId has no list, every
        /// list is searched by reference or Guid and the first hit is removed; if the list exists
        /// but lacks the shortcut, no other list is tried.
        /// </summary>
        public bool RemoveDuplicatedModelIdDs(int oldModelId, DataShortcut ds)
        {
            if(modelIdDuplicated.ContainsKey(oldModelId))
            {
                if (modelIdDuplicated[oldModelId].Contains(ds))
                {
                    return modelIdDuplicated[oldModelId].Remove(ds);
                }

                if (modelIdDuplicated[oldModelId].Find(delegate (DataShortcut d) { return ds.Guid == d.Guid; }) != null)
                {
                    DataShortcut ds1 = modelIdDuplicated[oldModelId].Find(delegate (DataShortcut d) { return ds.Guid == d.Guid; });
                    return modelIdDuplicated[oldModelId].Remove(ds1);
                }
            }
            else
            {
                foreach(var keyVal in modelIdDuplicated)
                {
                    DataShortcut ds1 = keyVal.Value.Find(delegate (DataShortcut d) { return d == ds || d.Guid == ds.Guid; });
                    if(ds1 != null)
                    {
                        return keyVal.Value.Remove(ds1);
                    }
                }
            }
            return false;
        }

        public IEnumerable<DataShortcut> Items { get { return DataShortcuts.Values; } }

        /// <summary>
        /// Needs both the owning project to be this instance and the Guid to be registered, so a
        /// clone carrying the same Guid but owned by another project gives false.
        /// </summary>
        public bool Contains(DataShortcut ds)
        {
            return ds.Project == this && DataShortcuts.ContainsKey(ds.Guid);
        }

        /// <summary>
        /// Refiles a shortcut of this project from its current folder to another. Returns false
        /// when the shortcut is not here, has no folder, the target is null, or the target is the
        /// folder instance it already sits in.
        /// </summary>
        public bool Move(DataShortcut ds, ProjectFolder folder)
        {
            if (!Contains(ds)) return false;

            if (ds.Folder == null || folder == null) return false;

            if (ReferenceEquals(ds.Folder, folder)) return false;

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
        /// Adds a copy of a shortcut from another project, cloned with this project as owner, and
        /// returns the copy. Returns null when the shortcut already belongs here, its Guid is
        /// taken, a folder is given while the project has no folders, or no root folder fits.
        /// Without an explicit folder, shortcuts other than Profiles and SampleLineGroups go to the
        /// first root folder whose type and alignment type both match; those two types stay
        /// unfiled.
        /// </summary>
        public DataShortcut Add(DataShortcut ds, ProjectFolder folder)
        {
            if (ds.Project == this || DataShortcuts.ContainsKey(ds.Guid)) return null;

            if (folder != null && Folders.Count == 0) return null;

            DataShortcut newDS = ds.Clone(this);
            ProjectFolder targetFolder = folder;
            if (targetFolder == null && Folders.Count > 0 && ds.Type != DataShortcutType.Profiles && ds.Type != DataShortcutType.SampleLineGroups)
            {
                foreach (ProjectFolder rootFolder in Folders)
                {
                    if (rootFolder.RootFolderAlignmentType == ds.AlignmentType && rootFolder.RootFolderType == ds.Type)
                    {
                        targetFolder = rootFolder;
                        break;
                    }
                }

                if (targetFolder == null) return null;
            }

            if (targetFolder != null)
            {
                newDS.Folder = targetFolder;
                targetFolder.DataShortcuts.Add(newDS);
            }

            // Each added copy takes the next counter value, e.g. LastModelId 7 gives the copy
            // model ID 8 and leaves the counter at 8.
            newDS.ModelId = ++LastModelId;
            DataShortcuts.Add(newDS.Guid, newDS);
            return newDS;
        }

        /// <summary>
        /// Deletes the shortcut's XML file from disk, then unregisters it from the project and from
        /// its folder; modelIdDuplicated is left as it is. Returns false if the shortcut is not a
        /// registered member of this project.
        /// </summary>
        public bool Remove(DataShortcut ds)
        {
            if (ds.Project != this || !DataShortcuts.ContainsKey(ds.Guid)) return false;

            if (File.Exists(ds.XmlFilename))
                File.Delete(ds.XmlFilename);

            DataShortcuts.Remove(ds.Guid);

            if (ds.Folder != null)
                ds.Folder.DataShortcuts.Remove(ds);

            return true;
        }

        /// <summary>
        /// History file holding the project ID, description and LastModelId:
        /// &lt;Folder&gt;\_Shortcuts\ShortcutsHistory.xml. Pack stores it under the same relative
        /// path.
        /// </summary>
        internal string ProjectInformationPath
        {
            get { return Path.Combine(Path.Combine(Folder, "_Shortcuts"), "ShortcutsHistory.xml"); }
        }

        /// <summary>
        /// Folder-tree file at the project folder root; it is optional, and LoadFolders and
        /// UpdateShortcutsInFolders only log when it is missing.
        /// </summary>
        internal string FoldersInformationPath
        {
            get { return Path.Combine(Folder, "ShortcutsFolders.xml"); }
        }

        /// <summary>
        /// Removes Deleted_Prefix wherever it occurs in the path, so C:\a\dms_deleted.b.dwg gives
        /// back C:\a\b.dwg.
        /// </summary>
        private static string OriginalPathFromSavedPath(string path)
        {
            return path.Replace(Deleted_Prefix, "");
        }

        /// <summary>
        /// Builds a local project from an already unpacked folder: loads it, gives shortcuts with
        /// model ID 0 fresh IDs (the empty dictionary means no earlier IDs can be reused) and marks
        /// it local. Returns null when the history has no ID or any step throws; the exception is
        /// only logged.
        /// </summary>
        internal static DataShortcutProject CreateLocalFromFolder(string folder, WorkingDirectory wd)
        {
            try
            {
                WDManager.WriteLog("DataShortcutProject.CreateLocalFromFolder:" + folder);

                DataShortcutProject project = new DataShortcutProject() { Folder = folder };
                project.Load();
                project.SetMissingModelIds(new Dictionary<Guid, DataShortcut>());

                if (string.IsNullOrEmpty(project.ID)) return null;

                project.IsLocal = true;
                project.WorkingDirectory = wd;
                return project;
            }
            catch (Exception Ex)
            {
                WDManager.WriteError("DataShortcutProject.CreateLocalFromFolder:" + Ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Builds a project from an unpacked folder and publishes it: after loading, UpdatePackage
        /// saves and packs it to PackageFileName, and the package is imported into the working
        /// directory's DMS folder, whose returned document ID is stored. Any exception is logged
        /// and gives null.
        /// </summary>
        internal static DataShortcutProject CreateEmptyDMSProjectFromFolder(string folder, WorkingDirectory wd)
        {
            try
            {
                WDManager.WriteLog("DataShortcutProject.CreateEmptyDMSProjectFromFolder:" + folder);

                DataShortcutProject project = new DataShortcutProject() { Folder = folder };
                project.Load();
                project.SetMissingModelIds(new Dictionary<Guid, DataShortcut>());

                if (string.IsNullOrEmpty(project.ID)) return null;

                project.WorkingDirectory = wd;
                // WorkingDirectory has to be set first, because PackageFileName is derived from it
                // when no explicit name was given.
                project.UpdatePackage();
                project.ODMAID = WDManager.Dms.ImportDocument(wd.DmsFolder, project.PackageFileName, true, false, false);
                return project;
            }
            catch (Exception Ex)
            {
                WDManager.WriteError("DataShortcutProject.CreateEmptyDMSProjectFromFolder:" + Ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Opens a project from a package file: the project folder is the package path without its
        /// extension, e.g. C:\wd\Site.CivilDSProj unpacks to C:\wd\Site, and ReloadProject(true)
        /// unpacks into it before loading. Returns null for a null name or on any exception.
        /// </summary>
        internal static DataShortcutProject CreateDmsFromFile(string fileName, WorkingDirectory wd)
        {
            if (fileName == null) return null;

            try
            {
                WDManager.WriteLog("DataShortcutProject.CreateDmsFromFile:" + fileName);

                DataShortcutProject project = new DataShortcutProject()
                {
                    PackageFileName = fileName,
                    Folder = Path.Combine(Path.GetDirectoryName(fileName), Path.GetFileNameWithoutExtension(fileName))
                };
                project.ReloadProject(true);
                project.IsLocal = false;
                project.WorkingDirectory = wd;
                return project;
            }
            catch (Exception Ex)
            {
                WDManager.WriteError("DataShortcutProject.CreateDmsFromFile:" + Ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Same as CreateDmsFromFile, except that it makes its own WorkingDirectory from the
        /// package's directory instead of taking one.
        /// </summary>
        public static DataShortcutProject OpenByDMSPRJ(string fileName)
        {
            if (fileName == null) return null;

            try
            {
                WDManager.WriteLog("DataShortcutProject.OpenByDMSPRJ:" + fileName);

                DataShortcutProject project = new DataShortcutProject()
                {
                    PackageFileName = fileName,
                    Folder = Path.Combine(Path.GetDirectoryName(fileName), Path.GetFileNameWithoutExtension(fileName))
                };
                project.ReloadProject(true);
                project.IsLocal = false;
                project.WorkingDirectory = new WorkingDirectory(Path.GetDirectoryName(fileName));
                return project;
            }
            catch (Exception Ex)
            {
                WDManager.WriteError("DataShortcutProject.OpenByDMSPRJ:" + Ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Loads the folder next to the package without unpacking, so the files already on disk are
        /// used as they are; unlike the other factory methods it assigns no missing model IDs.
        /// </summary>
        public static DataShortcutProject OpenUnpackedByDMSPRJ(string fileName)
        {
            if (fileName == null) return null;

            try
            {
                WDManager.WriteLog("DataShortcutProject.OpenUnpackedByDMSPRJ:" + fileName);

                DataShortcutProject project = new DataShortcutProject()
                {
                    PackageFileName = fileName,
                    Folder = Path.Combine(Path.GetDirectoryName(fileName), Path.GetFileNameWithoutExtension(fileName))
                };
                project.Load();
                project.IsLocal = false;
                project.WorkingDirectory = new WorkingDirectory(Path.GetDirectoryName(fileName));
                return project;
            }
            catch (Exception Ex)
            {
                WDManager.WriteError("DataShortcutProject.OpenUnpackedByDMSPRJ:" + Ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Highest model ID handed out. Load resets it from the history attribute (0 if absent or
        /// not numeric) and raises it to the largest loaded model ID; Save writes it back.
        /// </summary>
        private int LastModelId = 1;
        /// <summary>
        /// Model IDs held by more than one shortcut, each mapped to all shortcuts sharing it;
        /// rebuilt by RecheckForDuplicates.
        /// </summary>
        private Dictionary<int, List<DataShortcut>> modelIdDuplicated = new Dictionary<int, List<DataShortcut>>();


        /// <summary>
        /// Instances are created only by the static factory methods and Clone in this class, each
        /// of which sets Folder before anything is loaded.
        /// </summary>
        private DataShortcutProject()
        {
            ImportedDocumentsMap = new Dictionary<string, string>();
        }

        /// <summary>
        /// Rereads the project, optionally after unpacking the package, and returns true when a
        /// shortcut with a Guid not present before appears. The previous shortcuts are kept so
        /// SetMissingModelIds can hand their model IDs to reloaded shortcuts that match by handle
        /// or name but were read with model ID 0.
        /// </summary>
        public bool ReloadProject(bool updateFromPackege)
        {
            WDManager.WriteLog("DataShortcutProject.ReloadProject:" + (PackageFileName ?? "null"));

            Dictionary<Guid, DataShortcut> oldDataShortcuts = new Dictionary<Guid, DataShortcut>();
            if (DataShortcuts != null)
            {
                foreach (var key in DataShortcuts.Keys)
                {
                    oldDataShortcuts.Add(key, DataShortcuts[key]);
                }
            }
 
            DataShortcuts = new Dictionary<Guid, DataShortcut>();

            if (updateFromPackege)
                Unpack();

            Load();
            SetMissingModelIds(oldDataShortcuts);

            // A larger count alone proves a new Guid; otherwise each key is checked, so a reload
            // that only removes shortcuts returns false.
            if (DataShortcuts.Count > oldDataShortcuts.Count)
                return true;

            foreach (var key in DataShortcuts.Keys)
            {
                if (!oldDataShortcuts.ContainsKey(key))
                    return true;
            }

            return false;
        }
     
        /// <summary>
        /// Save has to come first, because Pack only copies the files as they are on disk.
        /// </summary>
        public void UpdatePackage()
        {
            WDManager.WriteLog("DataShortcutProject.UpdatePackage:" + (PackageFileName ?? "null"));

            Save();
            Pack();
        }

        /// <summary>
        /// Replaces the unpacked project folder with the package contents. The folder-tree file is
        /// first copied to a temporary file; the old folder is then moved aside and deleted, or, if
        /// it does not exist or that fails, only its files are deleted. After every part is
        /// extracted, the saved copy of the folder-tree file is put back only when extraction left
        /// that file missing or empty.
        /// </summary>
        private void Unpack()
        {
            WDManager.WriteLog("DataShortcutProject.Unpack:" + (PackageFileName ?? "null"));

            if (PackageFileName == null) return;

            string projectFolder = Path.Combine(Path.GetDirectoryName(PackageFileName), Path.GetFileNameWithoutExtension(PackageFileName));
            // GetTempFileName creates an empty file; it stays empty when there is no non-empty
            // folder-tree file to back up, and is deleted at the end.
            string tempFolder = Path.GetTempFileName();

            if (File.Exists(FoldersInformationPath) && (new FileInfo(FoldersInformationPath).Length > 0))
                File.Copy(FoldersInformationPath, tempFolder, true);

            bool is_renamed = false;
            try
            {
                // An existing folder at the temporary path is deleted first, since Directory.Move
                // fails when the destination already exists.
                if (Directory.Exists(projectFolder))
                {
                    WDManager.WriteLog("DataShortcutProject.Unpack: clear existing project folder " + projectFolder);
                    string tmpFolder = Path.GetFullPath(projectFolder) + DirectoryRenamed_Prefix;
                    if (Directory.Exists(tmpFolder))
                    {
                        WDManager.WriteLog("DataShortcutProject.Unpack: deleting temporary project folder " + tmpFolder);
                        Directory.Delete(tmpFolder, true);
                    }
                    WDManager.WriteLog("DataShortcutProject.Unpack: moving project folder to temporary folder");
                    Directory.Move(projectFolder, tmpFolder);
                    is_renamed = true;

                    WDManager.WriteLog("DataShortcutProject.Unpack: deleting temporary project folder " + tmpFolder);
                    Directory.Delete(tmpFolder, true);
                }
            }
            catch (Exception Ex)
            {
                WDManager.WriteError("DataShortcutProject.Unpack:" + Ex.Message);
            }
            // Reached when the folder did not exist or the move failed; directories are kept and
            // only files are removed, and a missing folder makes ClearFilesInFolder return false,
            // which is logged as an error.
            if (!is_renamed)
            {
                WDManager.WriteLog("DataShortcutProject.Unpack: deleting files in project directory: " + projectFolder);
                bool areDeleted = ClearFilesInFolder(projectFolder);
                if (!areDeleted)
                {
                    WDManager.WriteError("DataShortcutProject.Unpack: failed to delete all files in project directories.");
                }
                else
                {
                    WDManager.WriteLog("DataShortcutProject.Unpack: files in project directory were successfully deleted.");
                }
            }
            
            using (Package package = Package.Open(PackageFileName, FileMode.Open, FileAccess.Read))
            {
                // The trailing separator keeps a sibling such as C:\wd\Site2 from passing the
                // prefix check for C:\wd\Site.
                string baseFolder = Path.GetFullPath(Folder + Path.DirectorySeparatorChar);
                foreach (PackagePart part in package.GetParts())
                {
                    // Part URIs are escaped and start with a slash, e.g.
                    // /_Shortcuts/Alignments/My%20Road.xml, so decoding and appending to Folder
                    // gives the file path; a part resolving outside the project folder is logged
                    // and skipped.
                    string partFileName = Path.GetFullPath(Folder + HttpUtility.UrlDecode(part.Uri.ToString()));
                    if (!partFileName.StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase))
                    {
                        WDManager.WriteError("DataShortcutProject.Unpack: package part is outside the project folder: " + part.Uri);
                        continue;
                    }
                    // Creates _Shortcuts and the per-type subfolders that Load later scans.
                    Directory.CreateDirectory(Path.GetDirectoryName(partFileName));

                    using (Stream source = part.GetStream(FileMode.Open, FileAccess.Read))
                    {
                        using (Stream target = File.Create(partFileName))
                        {
                            byte[] buffer = new byte[BUFFER_SIZE];
                            int bytesRead;
                            while ((bytesRead = source.Read(buffer, 0, buffer.Length)) > 0)
                            {
                                target.Write(buffer, 0, bytesRead);
                            }
                        }
                    }
                }
            }
            try
            {
                //Restore the folders structure
                if (!File.Exists(FoldersInformationPath) || new FileInfo(FoldersInformationPath).Length == 0)
                {
                    // An empty backup means there was no folder-tree file before unpacking, so
                    // nothing is restored.
                    if (new FileInfo(tempFolder).Length > 0)
                        File.Copy(tempFolder, FoldersInformationPath);
                }

                // Failures in this step are only logged, so Unpack still returns normally.
                File.Delete(tempFolder);
            }
            catch (Exception Ex)
            {
                WDManager.WriteError("DataShortcutProject.Unpack error:" + Ex.Message);
            }
        }

        /// <summary>
        /// Deletes every file below path, recursing into subfolders unless inSubFolders is false,
        /// and leaves the directories themselves. Returns false if the folder is missing or any
        /// file could not be deleted; each failure is logged and the remaining files are still
        /// tried.
        /// </summary>
        private bool ClearFilesInFolder(string path, bool inSubFolders = true)
        {
            DirectoryInfo FoldertoDelete = new DirectoryInfo(path);
            if (!FoldertoDelete.Exists)
            {
                WDManager.WriteLog("DataShortcutProject.ClearFilesInFolder: folder not exists '" + path + "'");
                return false;
            }

            bool result = true;
            foreach (FileInfo Fi in FoldertoDelete.GetFiles())
            {
                try
                {
                    Fi.Delete();
                }
                catch (Exception Ex)
                {
                    result = false;
                    WDManager.WriteError("DataShortcutProject.ClearFilesInFolder: " + Ex.ToString());
                }
            }
            
            if (inSubFolders)
            {
                foreach (DirectoryInfo Di in FoldertoDelete.GetDirectories())
                {
                    result &= ClearFilesInFolder(Di.FullName, inSubFolders);
                }
            }

            return result;
        }

        /// <summary>
        /// Reads the unpacked project: ID and description from the history file's ShortProjectID
        /// element, which must exist with uuid and desc attributes, then every shortcut file under
        /// _Shortcuts, then the folder tree, then the map of duplicated model IDs.
        /// </summary>
        private void Load()
        {
            WDManager.WriteLog("DataShortcutProject.Load:" + (PackageFileName ?? "null"));

            DataShortcuts = new Dictionary<Guid, DataShortcut>();

            string shortcutsFolder = Path.Combine(Folder, "_Shortcuts");

            XmlDocument doc = new XmlDocument();
            doc.Load(ProjectInformationPath);

            XmlNode signleNode = doc.SelectSingleNode("History/ShortProjectID");
            ID = signleNode.Attributes["uuid"].Value;
            Description = signleNode.Attributes["desc"].Value;
            int temp = 0;
            if (signleNode.Attributes[LastModelIdAttrName] != null && Int32.TryParse(signleNode.Attributes[LastModelIdAttrName].Value, out temp))
            {
                LastModelId = temp;
            }
            else
            {
                LastModelId = 0;
            }

            if (!Directory.Exists(shortcutsFolder)) return;
            
            foreach (string shortcutOfType in Directory.GetDirectories(shortcutsFolder))
            {
                DataShortcutType type = DataShortcutType.Undefined;
                // Subfolder names match the DataShortcutType names that Pack writes through
                // ds.Type.ToString(); any other subfolder stays Undefined and is skipped.
                switch (Path.GetFileName(shortcutOfType))
                {
                    case "Alignments": type = DataShortcutType.Alignments; break;
                    case "PipeNetworks": type = DataShortcutType.PipeNetworks; break;
                    case "PressurePipeNetworks": type = DataShortcutType.PressurePipeNetworks; break;
                    case "Profiles": type = DataShortcutType.Profiles; break;
                    case "Surfaces": type = DataShortcutType.Surfaces; break;
                    case "ViewframeGroups": type = DataShortcutType.ViewframeGroups; break;
                    case "Corridors": type = DataShortcutType.Corridors; break;
                    case "SampleLineGroups": type = DataShortcutType.SampleLineGroups; break;
                }
                if (type != DataShortcutType.Undefined)
                foreach (string file in Directory.GetFiles(shortcutOfType))
                {
                    DataShortcut ds = new DataShortcut(type, this);
                    // A file that fails to load, or whose Guid is already registered so Add
                    // throws, is logged and skipped while the rest still load.
                    try
                    {
                        ds.Load(Path.Combine(shortcutOfType, file));
                        DataShortcuts.Add(ds.Guid, ds);
                        // Raised to the largest loaded ID so IDs handed out later do not collide,
                        // e.g. a history value of 10 and a shortcut at 12 leave the counter at 12.
                        if(ds.ModelId > LastModelId)
                        {
                            LastModelId = ds.ModelId;
                        }
                    }
                    catch (Exception Ex)
                    {
                        WDManager.WriteError("Cannot load Data Shortcut from: " + file + "Error: " + Ex.Message);
                    }
                }
            }

            // Has to follow the shortcut loop, because LoadFolders files the loaded shortcuts into
            // folders by matching against them.
            LoadFolders();

            RecheckForDuplicates();
        }

        /// <summary>
        /// Rebuilds modelIdDuplicated by comparing every pair of shortcuts. For A and B with ID 5
        /// and C with ID 7, visiting A adds B and then A itself, giving 5 -&gt; [B, A]; B is then
        /// skipped as already listed, and C gets no entry.
        /// </summary>
        public void RecheckForDuplicates()
        {
            modelIdDuplicated.Clear();
            foreach (var ds1 in DataShortcuts.Values)
            {
                var id1 = ds1.ModelId;

                // Skips shortcuts already recorded, so each group is built once, from its first
                // member.
                if (modelIdDuplicated.ContainsKey(id1) && modelIdDuplicated[id1].Contains(ds1)) continue;

                bool duplicate_found = false;
                foreach (var ds2 in DataShortcuts.Values)
                {
                    int id2 = ds2.ModelId;

                    if(id1 == id2 && ds1 != ds2)
                    {
                        if (! modelIdDuplicated.ContainsKey(id1))
                        {
                            modelIdDuplicated.Add(id1, new List<DataShortcut>());
                        }                        
                        modelIdDuplicated[id1].Add(ds2);

                        duplicate_found = true;
                    }
                }

                if (duplicate_found)
                {
                    modelIdDuplicated[id1].Add(ds1);
                }
            }
        }

        /// <summary>
        /// Gives every shortcut still at model ID 0 an ID and returns whether any ID changed. First
        /// it reuses the ID of a previous shortcut matching by handle or name, provided no current
        /// shortcut already holds that ID; the rest then take ++LastModelId in turn, e.g. with the
        /// counter at 4 two remaining shortcuts get 5 and 6.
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
                            if (DataShortcuts.Values.FirstOrDefault(d => d.ModelId == oldDs.ModelId) == null)
                            {
                                changed |= (ds.ModelId != oldDs.ModelId);
                                ds.ModelId = oldDs.ModelId;
                                // The counter only moves up, so reusing an ID below it leaves
                                // LastModelId unchanged.
                                if (ds.ModelId <= LastModelId) break;
                                LastModelId = ds.ModelId;
                                break;
                            }
                        }
                    }
                }
            }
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

        /// <summary>
        /// Rebuilds the package from scratch: the history file goes in under _Shortcuts, the
        /// folder-tree file at the root if present, and each shortcut's XML file under
        /// _Shortcuts/&lt;Type&gt;, the layout Unpack and Load expect. Only shortcuts in
        /// DataShortcuts are written, so files of removed shortcuts are not carried over.
        /// </summary>
        private void Pack()
        {
            WDManager.WriteLog("DataShortcutProject.Pack:" + (PackageFileName ?? "null"));

            if (PackageFileName == null) return;

            // Deleting first means no part from an earlier pack survives in the new package.
            if (File.Exists(PackageFileName)) File.Delete(PackageFileName);

            using (Package package = Package.Open(PackageFileName, FileMode.OpenOrCreate))
            {
                string xmlFilePath = Path.Combine(Path.Combine(Folder, "_Shortcuts"), "ShortcutsHistory.xml");
                AddFileToZip(package, "_Shortcuts", xmlFilePath);

                //Pack the folders file
                if (File.Exists(FoldersInformationPath))
                {
                    AddFileToZip(package, "", FoldersInformationPath);
                }

                foreach (DataShortcut ds in DataShortcuts.Values)
                {
                    AddFileToZip(package, Path.Combine("_Shortcuts", ds.Type.ToString()), ds.XmlFilename);
                }
            }
        }

        private void AddFileToZip(Package zip, string path, string fileToAdd)
        {
            // CreatePartUri escapes characters such as spaces, which Unpack decodes again with
            // UrlDecode.
            Uri partUri = PackUriHelper.CreatePartUri(new Uri("./" + Path.Combine(path, Path.GetFileName(fileToAdd).Replace("#", "_")), UriKind.Relative));

            if (zip.PartExists(partUri))
                zip.DeletePart(partUri);

            PackagePart packPart = zip.CreatePart(partUri, "", CompressionOption.Normal);

            using (FileStream fr = new FileStream(fileToAdd, FileMode.Open, FileAccess.Read))
            {
                using (Stream dest = packPart.GetStream())
                {
                    CopyStream(fr, dest);
                }
            }
        }
        /// <summary>
        /// Chunk size for copying between files and package parts in both directions.
        /// </summary>
        const long BUFFER_SIZE = 4096;
        /// <summary>
        /// Copies the whole file in chunks of at most BUFFER_SIZE bytes; a shorter file gets a
        /// buffer of its own length, and an empty file copies nothing because a Read of zero bytes
        /// ends the loop at once.
        /// </summary>
        private static void CopyStream(FileStream inputStream, Stream outputStream)
        {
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

        /// <summary>
        /// Writes the project back to the unpacked folder: first the folder-tree XML is brought in
        /// line with the current shortcuts, then each shortcut saves its own file, then LastModelId
        /// is stored on the history's ShortProjectID element. The history file must already exist;
        /// if the element is missing, the counter is not written and the file is left untouched.
        /// </summary>
        public void Save()
        {
            WDManager.WriteLog("DataShortcutProject.Save:" + (PackageFileName ?? "null"));

            UpdateShortcutsInFolders();

            foreach (DataShortcut ds in DataShortcuts.Values)
            {
                ds.Save();
            }

            XmlDocument doc = new XmlDocument();
            doc.Load(ProjectInformationPath);
            XmlElement signleNode = doc.SelectSingleNode("History/ShortProjectID") as XmlElement;
            if (signleNode != null)
            {
                signleNode.SetAttribute(LastModelIdAttrName, LastModelId.ToString());
                doc.Save(ProjectInformationPath);
            }
        }

        /// <summary>
        /// Saves, then clones the project into newFolder under the ID newName-&lt;newId&gt;, so its
        /// Name becomes newName and Clone puts it in a folder of that name; the copied history file
        /// is then given the new ID.
        /// </summary>
        public DataShortcutProject SaveAs(string newFolder, string newName, Guid newId)
        {
            WDManager.WriteLog("DataShortcutProject.SaveAs");

            Save();

            WorkingDirectory workingDirectory = new WorkingDirectory(newFolder);
            string suffixedName = newName + "-" + newId.ToString();
            DataShortcutProject saved = Clone(workingDirectory, suffixedName);
            //Update Project information to use the new name
            XmlDocument doc = new XmlDocument();
            doc.Load(saved.ProjectInformationPath);
            XmlElement signleNode = doc.SelectSingleNode("History/ShortProjectID") as XmlElement;
            if (signleNode != null)
            {
                signleNode.SetAttribute("uuid", suffixedName);
                doc.Save(saved.ProjectInformationPath);
            }
            
            return saved;
        }

        /// <summary>
        /// Direct dictionary lookup; an unknown Guid gives null.
        /// </summary>
        public DataShortcut GetDataShortcut(Guid guid)
        {
            WDManager.WriteLog("DataShortcutProject.GetDataShortcut:" + (PackageFileName ?? "null") + " :" + guid);

            if (DataShortcuts.ContainsKey(guid))
                return DataShortcuts[guid];

            return null;
        }

        /// <summary>
        /// Returns the first shortcut with this model ID; when IDs are duplicated, which one that
        /// is depends on dictionary enumeration order.
        /// </summary>
        public DataShortcut GetDataShortcut(int modelid)
        {
            WDManager.WriteLog("DataShortcutProject.GetDataShortcut:" + (PackageFileName ?? "null") + " :" + modelid);

            foreach (var ds in DataShortcuts.Values)
            {
                if (ds.ModelId == modelid) return ds;
            }

            return null;
        }

        /// <summary>
        /// Compares the reference path exactly, case included, with both the relative DWG path and
        /// the full file name.
        /// </summary>
        public DataShortcut GetDataShortcut(string referencepath)
        {
            WDManager.WriteLog("DataShortcutProject.GetDataShortcut:" + (PackageFileName ?? "null") + " :" + referencepath);

            foreach (DataShortcut ds in DataShortcuts.Values)
            {
                if (ds.DWGRelPath == referencepath || ds.Filename == referencepath) return ds;
            }

            return null;
        }

        /// <summary>
        /// First shortcut with exactly this name, or null; GetDataShortcutsByName returns all of
        /// them.
        /// </summary>
        public DataShortcut GetDataShortcutByName(string datashortcutName)
        {
            WDManager.WriteLog("DataShortcutProject.GetDataShortcut:" + (PackageFileName ?? "null") + " :" + datashortcutName);

            foreach (DataShortcut ds in DataShortcuts.Values)
            {
                if (ds.Name == datashortcutName) return ds;
            }

            return null;
        }

        public List<DataShortcut> GetDataShortcutsByName(string datashortcutName)
        {
            WDManager.WriteLog("DataShortcutProject.GetDataShortcutsByName:" + (PackageFileName ?? "null") + " :" + datashortcutName);    
            List<DataShortcut> ds_result = new List<DataShortcut>();
            foreach (DataShortcut ds in DataShortcuts.Values)
            {
                if (ds.Name == datashortcutName) ds_result.Add(ds);
            }
            return ds_result;
        }

        /// <summary>
        /// Cuts a DMS document path down to its folder and file name by removing everything above
        /// the document's folder, passing over a folder whose name starts with ver as a version
        /// level. For C:\dms\Roads\ver1\a.dwg the parent of ver1 is Roads and its parent C:\dms is
        /// removed, giving \Roads\ver1\a.dwg; C:\dms\Roads\a.dwg gives \Roads\a.dwg. Empty input,
        /// too few levels or any exception give an empty string.
        /// </summary>
        public static string GetFileNameWithDMSFolder(string sFileName)
        {
            try
            {
                if (string.IsNullOrEmpty(sFileName)) return "";

                string sDMSFolder = Path.GetDirectoryName(sFileName);
                if (string.IsNullOrEmpty(sDMSFolder)) return "";

                // Compared in lower case, so Ver2 counts, and so does any other folder name
                // beginning with those letters.
                if (Path.GetFileName(sDMSFolder).ToLower().StartsWith("ver"))
                    sDMSFolder = Path.GetDirectoryName(sDMSFolder);

                sDMSFolder = Path.GetDirectoryName(sDMSFolder);
                if (string.IsNullOrEmpty(sDMSFolder)) return "";

                return Path.GetFullPath(sFileName).Replace(sDMSFolder, "");
            }
            catch
            {
                WDManager.WriteError("GetFileNameWithDMSFolder: the path '" + (sFileName ?? "null") + "' cannot be processed"); 
            }
            return "";
        }

        /// <summary>
        /// Prefixes .. to the folder-and-file part, e.g. \Roads\a.dwg becomes ..\Roads\a.dwg; an
        /// empty result stays empty.
        /// </summary>
        public static string GetRelativePathForDMSDocument(string sFileName)
        {
            string file_name = GetFileNameWithDMSFolder(sFileName);
            if (file_name == "") return "";
            return ".." + file_name;
        }

        /// <summary>
        /// True when both paths reduce to the same non-empty folder-and-file part, ignoring case,
        /// e.g. C:\x\Roads\a.dwg and D:\y\Roads\A.DWG.
        /// </summary>
        public static bool IsSameDmsPath(string localPath1, string localPath2)
        {
            string p1_dms = GetFileNameWithDMSFolder(localPath1);
            if (string.IsNullOrEmpty(p1_dms)) return false;

            string p2_dms = GetFileNameWithDMSFolder(localPath2);
            if (string.IsNullOrEmpty(p2_dms)) return false;

            return p1_dms.Equals(p2_dms, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Grades a path change as DmsUpdates when both paths name the same DMS folder and file and
        /// as CriticalUpdates otherwise, then returns whichever of that and baseResult compares
        /// greater, so a running result can only rise.
        /// </summary>
        private UpdateResult IsUpdateNeeded(string oldPath, string newPath, UpdateResult baseResult)
        {
            UpdateResult res = (IsSameDmsPath(oldPath, newPath) ? UpdateResult.DmsUpdates : UpdateResult.CriticalUpdates);

            return baseResult < res ? res : baseResult;
        }

        /// <summary>
        /// Matches by folder-and-file part, ignoring case, so the same document copied out under a
        /// different local root still matches.
        /// </summary>
        public DataShortcut GetDataShortcutByFileName(string sFileName)
        {
            WDManager.WriteLog("DataShortcutProject.GetDataShortcutByFileName:" + (PackageFileName ?? "null") + " :" + sFileName);

            string SearchedLocalName = GetFileNameWithDMSFolder(sFileName);

            if (string.IsNullOrEmpty(sFileName)) return null;

            foreach (DataShortcut ds in DataShortcuts.Values)
            {
                if (GetFileNameWithDMSFolder(ds.Filename).Equals(SearchedLocalName, StringComparison.CurrentCultureIgnoreCase))
                    return ds;
            }

            return null;
        }

        /// <summary>
        /// Like GetDataShortcutByFileName, but the shortcut name must also match, ignoring case.
        /// </summary>
        public DataShortcut GetDataShortcutByPathAndName(string sFileName, string sName)
        {
            if (string.IsNullOrEmpty(sFileName)) return null;

            string SearchedLocalName = GetFileNameWithDMSFolder(sFileName);

            foreach (DataShortcut ds in DataShortcuts.Values)
            {
                if (GetFileNameWithDMSFolder(ds.Filename).Equals(SearchedLocalName, StringComparison.CurrentCultureIgnoreCase) && ds.Name.Equals(sName, StringComparison.CurrentCultureIgnoreCase))
                    return ds;
            }

            return null;
        }

        /// <summary>
        /// Matches the object handle pair and the bare file name, case-sensitively; shortcuts set
        /// to match by name only are skipped, and a zero handle pair returns null at once.
        /// </summary>
        public DataShortcut GetDataShortcutByHandlesAndFileName(string sFilePath, uint hLow, uint hHigh)
        {
            if (hLow == 0 && hHigh == 0) return null;
            string SearchedFileName = Path.GetFileName(sFilePath);

            foreach (DataShortcut ds in DataShortcuts.Values)
            {
                if (ds.UseToMatch != UseToMatch.NameOnly)
                {
                    if (ds.HandleLow == hLow && ds.HandleHigh == hHigh)
                    {
                        string dsFileName = Path.GetFileName(ds.Filename);
                        if (dsFileName == SearchedFileName)
                            return ds;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Matches trimmed shortcut names exactly and bare file names ignoring case, whatever the
        /// folder; LoadSubFolders uses it as the fallback when handle or name matching fails.
        /// </summary>
        public DataShortcut GetDataShortcutByFileNameAndName(string sFileName, string sName)
        {
            if (string.IsNullOrEmpty(sFileName)) return null;

            string SearchedFileName = Path.GetFileName(sFileName);

            foreach (DataShortcut ds in DataShortcuts.Values)
            {
                if (sName.Trim() != ds.Name.Trim()) continue;

                string dsFileName = Path.GetFileName(ds.Filename);
                if ((dsFileName != null) && (dsFileName.ToLower() == SearchedFileName.ToLower()))
                    return ds;
            }

            return null;
        }

        /// <summary>
        /// Uses the match mode stored on the shortcut being matched.
        /// </summary>
        public DataShortcut GetMatchingDS(DataShortcut toMatch)
        {
            return GetMatchingDS(toMatch, toMatch.UseToMatch);
        }

        /// <summary>
        /// Returns the first shortcut for which IsMatching holds with the given mode, or null.
        /// </summary>
        public DataShortcut GetMatchingDS(DataShortcut toMatch, UseToMatch matchType)
        {
            foreach (DataShortcut ds in DataShortcuts.Values)
            {
                if (ds.IsMatching(toMatch, matchType )) return ds;
            }

            return null;
        }

        /// <summary>
        /// Collects reference information for shortcuts that have a DMS document ID and are not
        /// marked deleted; this list is what gets registered with the DMS for the project.
        /// </summary>
        public IList<DataShortcutRefInfo> GetReferenceInformation()
        {
            IList<DataShortcutRefInfo> refInfo = new List<DataShortcutRefInfo>();

            foreach (DataShortcut ds in DataShortcuts.Values)
            {
                if (ds.ReferenceODMAID != "" && !ds.IsDeleted)
                {
                    refInfo.Add(ds.RefInfo);
                }
            }
            return refInfo;
        }

        /// <summary>
        /// Keys the same list by RefElmID; when two entries share an ID, the first is kept and the
        /// clash is logged.
        /// </summary>
        public IDictionary <UInt64, DataShortcutRefInfo> GetReferenceInformationByElementId()
        {
            Dictionary<UInt64, DataShortcutRefInfo> refInfo = new Dictionary<UInt64, DataShortcutRefInfo>();

            foreach (DataShortcutRefInfo info in GetReferenceInformation())
            {
                if (!refInfo.ContainsKey(info.RefElmID))
                    refInfo.Add(info.RefElmID, info);
                else
                    WDManager.WriteLog("RefElmID is duplicated:" + info.RefElmID);
            }

            return refInfo;
        }


        /// <summary>
        /// Finds a local copy of a shortcut's file: the original path if it exists, otherwise the
        /// same file name in each search path in order, otherwise a file the user picks in a
        /// dialog. A picked file's folder can be added to sSearchPathes, which is the caller's
        /// list, so later shortcuts in the same import are found there without asking. A cancelled
        /// dialog gives an empty string.
        /// </summary>
        public static string GetDSLocalFileName(string sInitialFileName, List<string> sSearchPathes)
        {
            if (File.Exists(sInitialFileName)) return sInitialFileName;

            string SearchedFileName = Path.GetFileName(sInitialFileName);

            foreach (string sPath in sSearchPathes)
            {
                // Joined with a backslash, so each search path is expected without a trailing
                // separator.
                string sFileName = sPath + "\\" + SearchedFileName;
                if (File.Exists(sFileName)) return sFileName;
            }

            OpenFileDialog openFileDlg = new OpenFileDialog();
            openFileDlg.Filter = string.Format(LocalizedStrings.TargetFileFilter, SearchedFileName);
            openFileDlg.FileName = SearchedFileName;
            openFileDlg.CheckFileExists = true;
            if (openFileDlg.ShowDialog() == DialogResult.OK)
            {
                if (!sSearchPathes.Contains(Path.GetDirectoryName(openFileDlg.FileName)) &&
                    MessageBox.Show(string.Format(LocalizedStrings.QuestionAboutSearchPath, Path.GetDirectoryName(openFileDlg.FileName)),
                    LocalizedStrings.PWCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    sSearchPathes.Add(Path.GetDirectoryName(openFileDlg.FileName));
                }
                return openFileDlg.FileName;
            }

            return "";
        }

        /// <summary>
        /// Looks the path up in pathMap as it is, then with Deleted_Prefix removed, so a shortcut
        /// marked deleted still maps to its new location; unmatched, null or empty paths come back
        /// unchanged.
        /// </summary>
        public string UpdatePathByMap(string path, Dictionary<string, string> pathMap)
        {
            if (!string.IsNullOrEmpty(path))
            {
                if (pathMap.ContainsKey(path))
                {
                    return pathMap[path];
                }
                else
                {
                    string pathOr = OriginalPathFromSavedPath(path);
                    if (pathMap.ContainsKey(pathOr))
                    {
                        return pathMap[pathOr];
                    }
                }
            }
            return path;
        }



        /// <summary>
        /// Only clones the project into the new working directory; FinishImportProject later
        /// imports the package and applies the path changes.
        /// </summary>
        public DataShortcutProject StartImportProject(WorkingDirectory newWorkingDirectory)
        {
            DataShortcutProject newProject = Clone(newWorkingDirectory);
            if (newProject == null) return null;
            return newProject;
        }

        /// <summary>
        /// Imports this project's package into the working directory's DMS folder and, if that
        /// yields a document ID, rewrites folder-tree entries whose file paths appear as keys in
        /// changedPaths, saves and repacks. An empty ID returns false before anything is written.
        /// </summary>
        public bool FinishImportProject(Dictionary<string, string> changedPaths)
        {
            //============After project file imported to PW so it gets the new path, we need to update the values============
            string odmaid = WDManager.Dms.ImportDocument(this.WorkingDirectory.DmsFolder, PackageFileName, true, false, false);
            if (odmaid == "") return false;
            ODMAID = odmaid;
            UpdateShortcutsInFolders(changedPaths);
            Save();
            Pack();

            return true;
        }


        /// <summary>
        /// Copies the project into a DMS working directory. The clone's package is imported first
        /// to get its document ID, then each referenced drawing is found locally and imported,
        /// shortcut paths are switched to the DMS copies, and the updated project is saved, packed,
        /// registered and added to the working directory. Returns null if the clone or the package
        /// import fails.
        /// </summary>
        public DataShortcutProject ImportProject(WorkingDirectory newWorkingDirectory)
        {
            DataShortcutProject newProject = Clone(newWorkingDirectory);

            if (newProject == null) return null;

            string odmaid = WDManager.Dms.ImportDocument(newWorkingDirectory.DmsFolder, newProject.PackageFileName, true, false, false);
            if (odmaid == "") return null;
            newProject.ODMAID = odmaid;

            List<string> LocalSearchPathes = new List<string>();
            List<string> NotFoundInitialFilenames = new List<string>();
            // Maps each original drawing path to its DMS path, so several shortcuts on one drawing
            // import it only once.
            Dictionary<string, string> InitialToPW_Dict = new Dictionary<string, string>();
            // DMS folder for all later imports; stays empty until the user accepts the prompt
            // after the first successful import.
            string PWSaveFolder = "";

            //============Importing all the referenced dwg to the PW============
            foreach (DataShortcut ds in newProject.DataShortcuts.Values)
            {
                // Drawing already imported in this run: reuse its DMS path and ID.
                // ImportedDocumentsMap is keyed by the DMS path, which ds.Filename holds after the
                // reassignment above.
                if (InitialToPW_Dict.ContainsKey(ds.Filename))
                {
                    ds.Filename = InitialToPW_Dict[ds.Filename];
                    ds.ReferenceODMAID = newProject.ImportedDocumentsMap[ds.Filename];
                    ds.DWGRelPath = GetRelativePathForDMSDocument(Path.GetFullPath(ds.Filename));
                    continue;
                }

                // Skips drawings already found missing and paths already recorded in
                // ImportedDocumentsMap.
                if (NotFoundInitialFilenames.Contains(ds.Filename)) continue;
                if (newProject.ImportedDocumentsMap.ContainsKey(ds.Filename)) continue;

                string sDSFile = GetDSLocalFileName(ds.Filename, LocalSearchPathes);

                if (sDSFile != "")
                {
                    if (PWSaveFolder == "")
                    {
                        ds.ReferenceODMAID = WDManager.Dms.ImportDocument(sDSFile,  true);
                    }
                    else
                    {
                        ds.ReferenceODMAID = WDManager.Dms.ImportDocument(PWSaveFolder, sDSFile, true, true, true, false);
                    }

                    if (ds.ReferenceODMAID != "")
                    {
                        // GetFilePathByOdmaid gives the local path of the new DMS document, whose
                        // name may differ from the source.
                        InitialToPW_Dict.Add(ds.Filename, WDManager.Dms.GetFilePathByOdmaid(ds.ReferenceODMAID));
                        ds.Filename = InitialToPW_Dict[ds.Filename];
                        ds.DWGRelPath = GetRelativePathForDMSDocument(Path.GetFullPath(ds.Filename));

                        //process qualified grs/mms satellites
                        string sourceFilePath = Path.GetDirectoryName(sDSFile);
                        string sourceFileName = Path.GetFileNameWithoutExtension(sDSFile);
                        // Satellite files named <drawing>_*.grs or <drawing>_*.mms in the source
                        // folder, e.g. Road_1.grs for Road.dwg, are imported along with the
                        // drawing.
                        List<string> satelliteFiles = new List<string>(Directory.GetFiles(sourceFilePath, sourceFileName + "_*.grs", SearchOption.TopDirectoryOnly));
                        satelliteFiles.AddRange(Directory.GetFiles(sourceFilePath, sourceFileName + "_*.mms", SearchOption.TopDirectoryOnly));
                        string pwFileName = Path.GetFileNameWithoutExtension(ds.Filename);
                        if (satelliteFiles.Count > 0)
                        {
                            string pwSatelliteFolder;
                            string odmFolder = WDManager.Dms.GetDmsLocationByFolderPath(ds.Filename, out pwSatelliteFolder);
                            foreach (string satelliteFile in satelliteFiles)
                            {
                                string tempPath = satelliteFile;
                                // If the DMS gave the drawing a different name, each satellite is
                                // copied to the temp folder under the new base name so its prefix
                                // still matches: Road_1.grs with DMS name Road2 becomes
                                // Road2_1.grs.
                                if (sourceFileName != pwFileName)
                                {
                                    int occurenceIndex = satelliteFile.IndexOf(sourceFileName, StringComparison.CurrentCultureIgnoreCase);
                                    if (occurenceIndex == -1)
                                    {
                                        WDManager.WriteError("Could not identify GRS/MMS reference.");
                                        continue;
                                    }
                                    string realName = Path.GetTempPath() + pwFileName + satelliteFile.Substring(occurenceIndex + sourceFileName.Length);
                                    File.Copy(satelliteFile, realName, true);
                                    tempPath = realName;
                                }
                                // Satellites go to the same DMS folder as the drawing and are
                                // linked to it only when their import returns an ID.
                                string satelliteODMAID = WDManager.Dms.ImportDocument(odmFolder, tempPath, true, true, true, false);
                                if (!String.IsNullOrEmpty(satelliteODMAID))
                                    WDManager.Dms.RegisterSatellite(ds.ReferenceODMAID, satelliteODMAID);
                            }
                        }

                        // Asked once, after the first successful import and only when the project
                        // has several shortcuts; Yes makes that drawing's DMS folder the target
                        // for the rest.
                        if (PWSaveFolder == "" && newProject.DataShortcuts.Count > 1)
                        {
                            if (System.Windows.Forms.MessageBox.Show(LocalizedStrings.QuestionAboutSavePath, LocalizedStrings.PWCaption, 
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                            {
                                string PWName;
                                PWSaveFolder = WDManager.Dms.GetDmsLocationByFolderPath(ds.Filename, out PWName);
                            }
                        }
                    }

                    // Recorded even when the import gave an empty ID; empty IDs are skipped when
                    // associations are registered below.
                    if (!newProject.ImportedDocumentsMap.ContainsKey(ds.Filename))
                        newProject.ImportedDocumentsMap.Add(ds.Filename, ds.ReferenceODMAID);
                }
                else
                {
                    // Stops the same missing file from being searched for again for later
                    // shortcuts.
                    NotFoundInitialFilenames.Add(ds.Filename);
                }
            }

            //Update the paths of parent alignments and parent geometry files
            foreach (DataShortcut ds in newProject.DataShortcuts.Values)
            {
                ds.ParentAlignmentPath = UpdatePathByMap(ds.ParentAlignmentPath, InitialToPW_Dict);
                ds.ParentAlignmentGeometryFileName = UpdatePathByMap(ds.ParentAlignmentGeometryFileName, InitialToPW_Dict);
            }

            //============After dwg files are imported, we need to update the values ofdatashortcut xml and base project xml============
            newProject.UpdateShortcutsInFolders(InitialToPW_Dict);
            newProject.Save();
            newProject.Pack();
            // Registration goes through GetReferenceInformation, so only shortcuts that ended with
            // a document ID and are not marked deleted are registered.
            WDManager.Dms.RegisterDataShortcutReference(newProject.ODMAID, newProject.GetReferenceInformation());
            
            foreach (string imported_odmaid in newProject.ImportedDocumentsMap.Values)
            {
                if (!string.IsNullOrEmpty(imported_odmaid))
                {
                    WDManager.Dms.RegisterProjectAssotiation(newProject.ODMAID, imported_odmaid);
                    // Each imported document is associated with the project package and then
                    // unlocked.
                    WDManager.Dms.UnlockDocumentSilent(imported_odmaid);
                }
            }
            
            newWorkingDirectory.Projects.Add(newProject.ID, newProject);

            return newProject;
        }

        /// <summary>
        /// Sends this project's current reference information to the DMS again, under its package's
        /// document ID.
        /// </summary>
        public void UpdateShortcutsRegistration()
        {
            WDManager.WriteLog("DataShortcutProject.UpdateShortcutsRegistration:" + (PackageFileName ?? "null"));

            WDManager.Dms.RegisterDataShortcutReference(this.ODMAID, this.GetReferenceInformation());
        }

        /// <summary>
        /// Creates and returns a new folder in the working directory named
        /// DataShortcuts_&lt;Name&gt;, or DataShortcuts_&lt;Name&gt;_1, _2 and so on, taking the
        /// first name not in use; every call creates a new folder.
        /// </summary>
        private string GetFolderForDataShortcuts()
        {
            string folderForDataShortcuts = Path.Combine(this.WorkingDirectory.Folder, "DataShortcuts_" + Name);
            if (!Directory.Exists(folderForDataShortcuts))
            {
                return Directory.CreateDirectory(folderForDataShortcuts).FullName;
            }
            int index = 1;
            while (true)
            {
                string newFolder = folderForDataShortcuts + "_" + index.ToString();
                if (!Directory.Exists(newFolder))
                {
                    return Directory.CreateDirectory(newFolder).FullName;
                }
                index++;
            }
        }

        /// <summary>
        /// Copies the project into another working directory as plain files: after refreshing paths
        /// from the DMS, each drawing that exists is copied with its .grs and .mms satellites into
        /// a new DataShortcuts_&lt;Name&gt; folder, and each shortcut is pointed at the copy and
        /// saved. The clone is then added to the working directory's projects; unlike
        /// ImportProject, nothing is packed or registered.
        /// </summary>
        public DataShortcutProject ExportProject(WorkingDirectory newWorkingDirectory)
        {
            DataShortcutProject newProject = Clone(newWorkingDirectory);

            if (newProject == null) return null;

            // Runs in the mode that copies documents out of the DMS, so the drawings are present
            // locally before copying; it does nothing for a local project.
            newProject.UpdateAllDataShortcutDWGs();

            string folderForDataShortcuts = newProject.GetFolderForDataShortcuts();

            Dictionary<string, string> orig_to_copied_map = new Dictionary<string, string>();

            foreach (DataShortcut ds in newProject.DataShortcuts.Values)
            {
                string fileToCopy = Path.GetFullPath(ds.Filename);
                if(File.Exists(fileToCopy))
                {
                    // A drawing shared by several shortcuts is copied once; later shortcuts take
                    // the recorded copy and the relative path computed the same way as below.
                    if (orig_to_copied_map.ContainsKey(fileToCopy))
                    {
                        ds.Filename = orig_to_copied_map[fileToCopy];
                        ds.DWGRelPath = ".." + Path.GetFullPath(orig_to_copied_map[fileToCopy]).Remove(0, Path.GetDirectoryName(Path.GetDirectoryName(orig_to_copied_map[fileToCopy])).Length);
                        ds.Save();
                        continue;
                    }

                    string fileNameCopied = Path.Combine(folderForDataShortcuts, Path.GetFileName(fileToCopy));
                    // On a file name clash a further DataShortcuts_<Name>_n folder is created and
                    // used for this drawing and those after it.
                    if(File.Exists(fileNameCopied))
                    {
                        folderForDataShortcuts = newProject.GetFolderForDataShortcuts();
                        fileNameCopied = Path.Combine(folderForDataShortcuts, Path.GetFileName(fileToCopy));
                    }

                    //process qualified grs/mms satellites
                    string sourceFilePath = Path.GetDirectoryName(fileToCopy);
                    List<string> satelliteFiles = new List<string>(Directory.GetFiles(sourceFilePath, Path.GetFileNameWithoutExtension(fileToCopy) + "_*.grs", SearchOption.TopDirectoryOnly));
                    satelliteFiles.AddRange(Directory.GetFiles(sourceFilePath, Path.GetFileNameWithoutExtension(fileToCopy) + "_*.mms", SearchOption.TopDirectoryOnly));
                    foreach (string satelliteFile in satelliteFiles)
                    {
                        string newSatelliteFile = Path.Combine(folderForDataShortcuts, Path.GetFileName(satelliteFile));
                        File.Copy(satelliteFile, newSatelliteFile);
                    }

                    File.Copy(fileToCopy, fileNameCopied);

                    ds.Filename = fileNameCopied;
                    orig_to_copied_map.Add(fileToCopy, fileNameCopied);

                    string cpPath = Path.GetDirectoryName(Path.GetDirectoryName(fileNameCopied));
                    // Path relative to the working directory: for C:\wd\DataShortcuts_Site\a.dwg
                    // the grandparent C:\wd is cut off, giving ..\DataShortcuts_Site\a.dwg.
                    ds.DWGRelPath = ".." + Path.GetFullPath(fileNameCopied).Remove(0, cpPath.Length);
                    ds.Save();
                }
            }

            //Update the paths of parent alignments and parent geometry files
            foreach (DataShortcut ds in newProject.DataShortcuts.Values)
            {
                bool updated = false;

                string newParAlignPath = UpdatePathByMap(ds.ParentAlignmentPath, orig_to_copied_map);
                if (newParAlignPath != ds.ParentAlignmentPath)
                {
                    ds.ParentAlignmentPath = newParAlignPath;
                    updated = true;
                }

                string newParAlignFilePath = UpdatePathByMap(ds.ParentAlignmentGeometryFileName, orig_to_copied_map);
                if (newParAlignFilePath != ds.ParentAlignmentGeometryFileName)
                {
                    ds.ParentAlignmentGeometryFileName = newParAlignFilePath;
                    updated = true;
                }

                if (updated == true) ds.Save();
            }

            //============After dwg files are imported, we need to update the values of datashortcut xml and add this project to working set============
            newProject.UpdateShortcutsInFolders(orig_to_copied_map);
            newWorkingDirectory.Projects.Add(newProject.ID, newProject);

            return newProject;
        }

        internal DataShortcutProject Clone(WorkingDirectory newWorkingDirectory)
        {
            return Clone(newWorkingDirectory, null);
        }

        /// <summary>
        /// Copies the project into another working directory: the folder path has the old working
        /// directory replaced by the new one and its last part replaced by the name from the
        /// (possibly new) ID, every shortcut is cloned with the copy as owner, and the history and
        /// folder-tree files are copied before the folder tree is loaded for the copy. Returns null
        /// if copying those files fails.
        /// </summary>
        internal DataShortcutProject Clone(WorkingDirectory newWorkingDirectory, string newId)
        {
            DataShortcutProject result = new DataShortcutProject()
            {
                LastModelId = LastModelId,
                ID = string.IsNullOrEmpty(newId) ? ID : newId,
                IsLocal = IsLocal,
                ODMAID = ODMAID,
                WorkingDirectory = newWorkingDirectory,
                DataShortcuts = new Dictionary<Guid, DataShortcut>(),
                Folder = Folder.Replace(WorkingDirectory.Folder, newWorkingDirectory.Folder),
                Description = Description
            };

            // tmpName is the folder path with the working directory and all backslashes removed,
            // e.g. C:\new\Old under C:\new gives Old; with ID Site-<guid> it is replaced by Site,
            // giving C:\new\Site.
            string tmpName = result.Folder.Replace(newWorkingDirectory.Folder, "").Replace(@"\","");
            if (tmpName != result.Name)
            {
                result.Folder = result.Folder.Replace(tmpName, result.Name);                
            }

            foreach (DataShortcut ds in DataShortcuts.Values)
            {
                DataShortcut newDS = ds.Clone(result);
                result.DataShortcuts.Add(newDS.Guid, newDS);
            }

            // Creates <Folder>\_Shortcuts so the history file can be copied into it.
            Directory.CreateDirectory(Path.GetDirectoryName(result.ProjectInformationPath));
            try{
              File.Copy(ProjectInformationPath, result.ProjectInformationPath, true);
              if (File.Exists(FoldersInformationPath))
                    File.Copy(FoldersInformationPath, result.FoldersInformationPath, true);
            }catch{
                return null;
            }

            // Files the cloned shortcuts into folders read from the copied folder-tree file.
            result.LoadFolders();

            return result;
        }

        public override string ToString()
        {
            return Name;
        }

        /// <summary>
        /// Puts prefix in front of the file name only, e.g. C:\a\b.dwg with dms_deleted. gives
        /// C:\a\dms_deleted.b.dwg.
        /// </summary>
        public static string GeneratePrefixedName(string pathName, string prefix)
        {
            return Path.GetDirectoryName(pathName) + @"\" + prefix + Path.GetFileName(pathName);
        }

        public UpdateResult UpdateAllDataShortcutDWGs()
        {
            return UpdateAllDataShortcutDWGs(true); //true is default working mode
        }

        /// <summary>
        /// Resolves each shortcut of a non-local project against the DMS and rewrites its file and
        /// relative DWG paths, marking it deleted with Deleted_Prefix when its document is gone. A
        /// second pass repoints parent alignment and geometry file paths at the updated paths, and
        /// the folder-tree file is updated for file names that changed. Returns the highest level
        /// found through IsUpdateNeeded; with allowUpdateFiles false, documents are only located,
        /// not copied out.
        /// </summary>
        public UpdateResult UpdateAllDataShortcutDWGs(bool allowUpdateFiles)
        {
            WDManager.WriteLog("Enter DataShortcutProject.UpdateAllDataShortcutDWGs:" + (PackageFileName ?? "null"));

            if (IsLocal)
            {
                WDManager.WriteLog("Leave DataShortcutProject.UpdateAllDataShortcutDWGs:" + (PackageFileName ?? "null"));
                return UpdateResult.NoUpdates;
            }            

            UpdateResult res = UpdateResult.NoUpdates;

            Dictionary<string, string> odmaid_path_pairs = new Dictionary<string, string>(); //each path is checked only once
            // Maps each shortcut's folder-and-file part, lowercased, to its updated full path; the
            // second pass uses it to find where a parent path now points.
            Dictionary<string, string> filenames_map = new Dictionary<string, string>();
            Dictionary<string, string> pathsChangedInSharedProject = new Dictionary<string, string>();//datashortcuts might have the same path. If a path is found to be changed, record it.

            foreach (DataShortcut ds in DataShortcuts.Values)
            {
                // Asks the project's DMS record which document currently carries this shortcut's
                // model ID.
                string odmaid = WDManager.Dms.GetOdmaidByReferenceId(ODMAID, (ulong)ds.ModelId);

                if (string.IsNullOrEmpty(odmaid))
                {
                    WDManager.WriteError("Datashortcut is not found in project set:" + ds.Name);
                }

                //Update actual file ODMAID if it is different from one present in the actual project
                if (!string.IsNullOrEmpty(odmaid) && odmaid != ds.ReferenceODMAID && !IsModelIdDuplicated(ds.ModelId))
                {
                    // A duplicated model ID cannot tell its shortcuts apart, so in that case the
                    // stored ID is kept.
                    ds.ReferenceODMAID = odmaid;
                }

                if (ds.ReferenceODMAID != "")
                {
                    // Each document ID is resolved once; a cached null, for a document that could
                    // not be found, counts as empty below.
                    string dms_path = odmaid_path_pairs.ContainsKey(ds.ReferenceODMAID) 
                                                               ? odmaid_path_pairs[ds.ReferenceODMAID] 
                                                               : allowUpdateFiles
                                                                   ? WDManager.Dms.CopyOutDocument(ds.ReferenceODMAID) 
                                                                   : WDManager.Dms.GetFilePathByOdmaid(ds.ReferenceODMAID);
                                                                       
                    if (!odmaid_path_pairs.ContainsKey(ds.ReferenceODMAID))
                    {
                        // it is possible, that dms_path is empty as the file in PW was deleted
                        odmaid_path_pairs.Add(ds.ReferenceODMAID, string.IsNullOrEmpty(dms_path) ? null: dms_path);
                    }

                    if (string.IsNullOrEmpty(dms_path))
                    {
                        // A shortcut with no file name is left as it is, keeping its document ID.
                        if (string.IsNullOrEmpty(ds.Filename))
                        {
                            continue;
                        }
                        //Raise dms flag
                        dms_path = ds.IsDeleted ? ds.Filename : GeneratePrefixedName(ds.Filename, Deleted_Prefix);
                        // An already deleted shortcut keeps its path, others get the prefix;
                        // clearing the ID stops the shortcut being looked up or registered again.
                        ds.ReferenceODMAID = "";
                        WDManager.WriteError("Marked as deleted because not found by ODMAID on PW: " + ds.Name);
                    }

                    // Case-only differences are not treated as a change here.
                    if (dms_path.ToLower() != ds.Filename.ToLower())
                    {                        
                        res = IsUpdateNeeded(ds.Filename, dms_path, res);

                        // Only a changed file name, not a changed folder, is recorded for the
                        // folder-tree update, keyed by the old path.
                        if(Path.GetFileName(dms_path).ToLower() != Path.GetFileName(ds.Filename).ToLower())
                        {
                            pathsChangedInSharedProject[ds.Filename] = dms_path;
                        }

                        ds.Filename = dms_path;
                        ds.DWGRelPath = GetRelativePathForDMSDocument(ds.Filename);

                        WDManager.WriteLog("Path updated for:" + ds.Name + " new path is:" + ds.Filename);
                    }

                    // The first shortcut seen for a document sets its entry.
                    string dms_name = GetFileNameWithDMSFolder(ds.Filename).ToLower();
                    if (!filenames_map.ContainsKey(dms_name))
                    {
                        filenames_map.Add(dms_name, ds.Filename);
                    }

                }
                else if (string.IsNullOrEmpty(odmaid) && WDManager.LooksLikeDmsPath(ds.Filename) && !ds.IsDeleted) //the second condition is that the file is missed on dms and did not look like a file in PWProj
                {
                    // Raise dms_deleted flag if the file is in DMS and have lost the odmaid reference
                    ds.Filename = GeneratePrefixedName(ds.Filename, DataShortcutProject.Deleted_Prefix);
                    ds.DWGRelPath = GetRelativePathForDMSDocument(ds.Filename);
                    WDManager.WriteLog("Marked as deleted because source document not found: " + ds.Name + " new path is:" + ds.Filename);
                    res = UpdateResult.DmsUpdates;
                }
            }

            //we need to fix up the "parent alignment path" and "parent alignment geom file" paths
            foreach (DataShortcut ds in DataShortcuts.Values)
            {
                // Alignment shortcut whose file name matches the parent path's file name with
                // Deleted_Prefix removed; the geometry file lookup below reuses it, searching
                // again only when none was found.
                DataShortcut ds_origin_parent_alignment = null;
                try
                {
                    string old_parent_path = ds.ParentAlignmentPath;

                    if (!string.IsNullOrEmpty(old_parent_path))
                    {
                        #region parent_alignment

                        foreach (DataShortcut ds_align in DataShortcuts.Values)
                        {
                            if (ds_align.Type != DataShortcutType.Alignments) continue;
                            if (Path.GetFileName(ds_align.Filename).ToLower() == Path.GetFileName(OriginalPathFromSavedPath(old_parent_path)).ToLower())
                            {
                                ds_origin_parent_alignment = ds_align;
                                break;
                            }
                        }

                        // The map of updated paths is tried first; the match by file name is the
                        // fallback.
                        string parent_dms_name = GetFileNameWithDMSFolder(OriginalPathFromSavedPath(old_parent_path)).ToLower();
                        if (filenames_map.ContainsKey(parent_dms_name))
                        {
                            if (old_parent_path != filenames_map[parent_dms_name])
                            {
                                res = IsUpdateNeeded(old_parent_path, filenames_map[parent_dms_name], res);

                                ds.ParentAlignmentPath = filenames_map[parent_dms_name];
                            }
                        }
                        else if (ds_origin_parent_alignment != null) // if needed fix the path to alignment when the match is by name and handle without xref
                        {
                            res = IsUpdateNeeded(ds.ParentAlignmentPath, ds_origin_parent_alignment.Filename, res);
                            ds.ParentAlignmentPath = ds_origin_parent_alignment.Filename;
                        }

                        #endregion
                    }

                    string old_parent_al_geo_file = ds.ParentAlignmentGeometryFileName;

                    if (!string.IsNullOrEmpty(old_parent_al_geo_file))
                    {
                        #region parent_alignment_geom_file

                        if (ds_origin_parent_alignment == null)
                        {
                            foreach (DataShortcut ds_align in DataShortcuts.Values)
                            {
                                if (ds_align.Type != DataShortcutType.Alignments) continue;
                                if (Path.GetFileName(ds_align.Filename).ToLower() == Path.GetFileName(OriginalPathFromSavedPath(old_parent_al_geo_file)).ToLower())
                                {
                                    ds_origin_parent_alignment = ds_align;
                                    break;
                                }
                            }
                        }

                        string parent_al_geo_file_dms = GetFileNameWithDMSFolder(OriginalPathFromSavedPath(old_parent_al_geo_file)).ToLower();
                        if (filenames_map.ContainsKey(parent_al_geo_file_dms))
                        {
                            if (old_parent_al_geo_file != filenames_map[parent_al_geo_file_dms])
                            {
                                res = IsUpdateNeeded(old_parent_al_geo_file, filenames_map[parent_al_geo_file_dms], res);

                                ds.ParentAlignmentGeometryFileName = filenames_map[parent_al_geo_file_dms];
                            }
                        }
                        else if (ds_origin_parent_alignment != null) // if needed fix the path to alignment when the match is by name and handle without xref
                        {
                            res = IsUpdateNeeded(ds.ParentAlignmentGeometryFileName, ds_origin_parent_alignment.Filename, res);
                            ds.ParentAlignmentGeometryFileName = ds_origin_parent_alignment.Filename;
                        }

                        #endregion
                    }


                    if (ds_origin_parent_alignment != null) // if needed fix the path to alignment when the match is by name and handle without xref
                    {                        
                        // Only case differs: the shortcut takes the alignment's spelling of the
                        // same file, e.g. c:\dms\road.dwg becomes C:\dms\Road.dwg.
                        if (ds.Filename.ToLower() == ds_origin_parent_alignment.Filename.ToLower() && ds.Filename != ds_origin_parent_alignment.Filename)
                        {
                            res = IsUpdateNeeded(ds.Filename, ds_origin_parent_alignment.Filename, res);

                            ds.Filename = ds_origin_parent_alignment.Filename;
                        }

                        if (ds.DWGRelPath.ToLower() == ds_origin_parent_alignment.DWGRelPath.ToLower() && ds.DWGRelPath != ds_origin_parent_alignment.DWGRelPath)
                        {
                            res = IsUpdateNeeded(ds.DWGRelPath, ds_origin_parent_alignment.DWGRelPath, res);

                            ds.DWGRelPath = ds_origin_parent_alignment.DWGRelPath;
                        }
                    }
                    
                }
                catch
                {
                    // A failure for one shortcut is logged and the loop goes on with the next.
                    WDManager.WriteError("DataShortcutProject.UpdateAllDataShortcutDWGs failed to process parent alignment for:" + (ds.Name ?? "null"));
                }

            }

            //Update the nodes in folders xml
            UpdateShortcutsInFolders(pathsChangedInSharedProject);

            WDManager.WriteLog("Leave DataShortcutProject.UpdateAllDataShortcutDWGs:" + (PackageFileName ?? "null"));

            return res;
        }

        /// <summary>
        /// True when no shortcuts are loaded.
        /// </summary>
        public bool IsEmpty { get { return DataShortcuts.Count == 0; } }

        /// <summary>
        /// True as soon as one shortcut's file path passes WDManager.LooksLikeDmsPath.
        /// </summary>
        public bool HaveDmsDatashortcuts()
        {
            foreach (DataShortcut ds in DataShortcuts.Values)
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
        /// Unpacks and reloads, then resolves paths without copying documents out; returns true
        /// only when the result is exactly DmsUpdates. Changes stay in memory, as nothing is saved
        /// or packed here.
        /// </summary>
        public bool LiteRepath()
        {
            WDManager.WriteLog("Enter DataShortcutProject.LiteRepath:" + (PackageFileName ?? "null"));

            // The OdmaidCacheEnabler is disposed when the block ends, on the early return as well.
            using (var odmaidCacheEnabler = new OdmaidCacheEnabler())
            {
                ReloadProject(true);

                if (UpdateResult.DmsUpdates == UpdateAllDataShortcutDWGs(false))
                {
                    WDManager.WriteLog("Leave DataShortcutProject.LiteRepath:" + (PackageFileName ?? "null changed"));
                    return true;
                }
            }

            WDManager.WriteLog("Leave DataShortcutProject.LiteRepath:" + (PackageFileName ?? "null not changed"));
            return false;
        }

        /// <summary>
        /// Unpacks and reloads, resolves paths, and on any change saves to the unpacked folder and
        /// reloads from it without unpacking again, returning true. The package is not rebuilt
        /// here; UpdatePackage does that.
        /// </summary>
        public bool DoRepath(bool allowUpdateFiles)
        {
            WDManager.WriteLog("Enter DataShortcutProject.DoRepath:" + (PackageFileName ?? "null"));

            using (var odmaidCacheEnabler = new OdmaidCacheEnabler())
            {
                ReloadProject(true);
                if (UpdateResult.NoUpdates != UpdateAllDataShortcutDWGs(allowUpdateFiles))
                {
                    Save();
                    // Reloading from the saved files leaves the in-memory state as Save wrote it,
                    // with model IDs carried over through SetMissingModelIds.
                    ReloadProject(false);

                    WDManager.WriteLog("Leave DataShortcutProject.DoRepath:" + (PackageFileName ?? "null changed"));
                    return true;
                }
            }

            WDManager.WriteLog("Leave DataShortcutProject.DoRepath:" + (PackageFileName ?? "null not changed"));
            return false;
        }

        public int DSCount { get { return DataShortcuts.Count; } }

        /// <summary>
        /// Project ID followed by one line per shortcut with its name and file path.
        /// </summary>
        internal string ToStringExtended()
        {
            string res = ID + " :\n";
            foreach (DataShortcut ds in DataShortcuts.Values)
            {
                res += ds.Name + "(" + ds.Filename + ") \n";
            }
            return res;
        }

        /// <summary>
        /// Takes the next counter value; the raised counter reaches the history file on the next
        /// Save.
        /// </summary>
        public void AssignNewModelId(DataShortcut ds)
        {            
            ds.ModelId = ++LastModelId;
        }

        /// <summary>
        /// Root folders read from the folder-tree file, one per RootFolder element; empty when that
        /// file is missing, which makes Add with an explicit folder return null.
        /// </summary>
        public List<ProjectFolder> Folders { get; private set; }

        /// <summary>
        /// Builds the tree below parentFolder from its XML node: Folder elements become subfolders
        /// that inherit the root's types and are read recursively, and Shortcut elements are
        /// matched to loaded shortcuts, which are then filed here with their Folder set to this
        /// folder. A Shortcut element that matches nothing is ignored.
        /// </summary>
        private void LoadSubFolders(ProjectFolder parentFolder, XmlNode parentFolderNode)
        {
            foreach (XmlElement childNode in parentFolderNode.ChildNodes)
            {
                if (childNode.Name == "Folder")
                {
                    ProjectFolder subFolder = new ProjectFolder()
                    {
                        Name = childNode.Attributes["name"].Value,
                        ParentFolder = parentFolder,
                        RootFolderType = parentFolder.RootFolderType,
                        RootFolderAlignmentType = parentFolder.RootFolderAlignmentType
                    };
                    LoadSubFolders(subFolder, childNode);
                    parentFolder.Folders.Add(subFolder);
                }
                else if (childNode.Name == "Shortcut")
                {
                    DataShortcut nodeDS = new DataShortcut(parentFolder.RootFolderType, this);
                    nodeDS.LoadFromShorcutNode(childNode);

                    // Handle or name first; unless the node is limited to handles, the fallback is
                    // file name plus name, with Deleted_Prefix removed from the node's path.
                    DataShortcut matchingDS = GetMatchingDS(nodeDS, UseToMatch.HandleOrName);
                    if (matchingDS == null && nodeDS.UseToMatch != UseToMatch.HandleOnly)
                    {
                        matchingDS = GetDataShortcutByFileNameAndName(OriginalPathFromSavedPath(nodeDS.Filename), nodeDS.Name);
                    }

                    if (matchingDS != null)
                    {
                        parentFolder.DataShortcuts.Add(matchingDS);
                        matchingDS.Folder = parentFolder;
                    }
                }
            }
        }

        /// <summary>
        /// Reads the RootFolder elements, whose entityType and alignType attributes must be
        /// integers, builds each tree, then files any shortcut still without a folder into the root
        /// whose types match it. Subfolder matches run first, so the root only gets shortcuts no
        /// subfolder claimed.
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

            XmlDocument doc = new XmlDocument();
            doc.Load(FoldersInformationPath);
            XmlNode foldersNode = doc.SelectSingleNode("ShortcutFolders");
            if (foldersNode != null)
            {
                foreach (XmlElement rootNode in foldersNode.ChildNodes)
                {
                    if (rootNode.Name != "RootFolder") continue;

                    ProjectFolder rootFolder = new ProjectFolder()
                    {
                        EntityType = int.Parse(rootNode.Attributes["entityType"].Value),
                        AlignType = int.Parse(rootNode.Attributes["alignType"].Value)
                    };
                    LoadSubFolders(rootFolder, rootNode);
                    Folders.Add(rootFolder);

                    foreach (DataShortcut ds in Items)
                    {
                        if (ds.Folder == null && ds.Type == rootFolder.RootFolderType && ds.AlignmentType == rootFolder.RootFolderAlignmentType)
                        {
                            rootFolder.DataShortcuts.Add(ds);
                            ds.Folder = rootFolder;
                        }
                    }
                }
            }

            WDManager.WriteLog("Leave DataShortcutProject.LoadFolders");
        }

        /// <summary>
        /// Rewrites each Shortcut element under this folder from the matching shortcut, after
        /// translating the element's file path through sourcesRenamed. In subfolders, elements
        /// matching no shortcut are removed and shortcuts with no element yet are appended, copied
        /// from the ProjectInfo/Shortcuts/Shortcut node of their own XML file; in root folders only
        /// matched elements are rewritten.
        /// </summary>
        private void UpdateShortcutsInFolderNode(ProjectFolder parentFolder, XmlElement parentFolderNode, Dictionary<string, string> sourcesRenamed)
        {
            // Keyed by name, so a second shortcut whose name was already written counts as present
            // and gets no element of its own.
            Dictionary<string, DataShortcut> updatedShortcuts = new Dictionary<string, DataShortcut>();
            // Removals are collected and done after the loop, because removing children while
            // enumerating ChildNodes would disturb the enumeration.
            List<XmlElement> nodesToRemove = new List<XmlElement>();

            foreach (XmlElement childNode in parentFolderNode.ChildNodes)
            {
                if (childNode.Name == "Folder")
                {
                    foreach (ProjectFolder subFolder in parentFolder.Folders)
                    {
                        // Subfolders are paired with elements by name; an element whose name
                        // matches no folder is left as it is.
                        if (subFolder.Name == childNode.Attributes["name"].Value)
                        {
                            UpdateShortcutsInFolderNode(subFolder, childNode, sourcesRenamed);
                            break;
                        }
                    }
                }
                else if (childNode.Name == "Shortcut")
                {
                    DataShortcut nodeDS = new DataShortcut(parentFolder.RootFolderType, this);
                    nodeDS.LoadFromShorcutNode(childNode);

                    bool notFound = true;
                    foreach (DataShortcut ds in parentFolder.DataShortcuts)
                    {
                        // The rename is applied inside the shortcut loop, so in a folder with no
                        // shortcuts the element is not translated and is marked not found.
                        if (sourcesRenamed != null && sourcesRenamed.ContainsKey(nodeDS.Filename))
                        {
                            nodeDS.Filename = sourcesRenamed[nodeDS.Filename];
                        }

                        if (ds.IsMatching(nodeDS))
                        {
                            if (!updatedShortcuts.ContainsKey(ds.Name))
                            {
                                updatedShortcuts.Add(ds.Name, ds);
                            }
                            ds.SaveToShorcutNode(childNode);
                            notFound = false;
                            break;
                        }
                    }

                    if (notFound)
                    {
                        nodesToRemove.Add(childNode);
                    }
                }
            }

            if (!parentFolder.IsRootFolder)
            {
                foreach (XmlElement node in nodesToRemove)
                {
                    parentFolderNode.RemoveChild(node);
                }

                foreach (DataShortcut ds in parentFolder.DataShortcuts)
                {
                    if (!updatedShortcuts.ContainsKey(ds.Name))
                    {
                        XmlDocument dsDoc = new XmlDocument();
                        dsDoc.Load(ds.XmlFilename);
                        XmlNode shortcutNode = dsDoc.SelectSingleNode("ProjectInfo/Shortcuts/Shortcut");
                        XmlNode importedNode = parentFolderNode.OwnerDocument.ImportNode(shortcutNode, true);
                        parentFolderNode.AppendChild(importedNode);
                    }
                }
            }
        }

        /// <summary>
        /// Loads the folder-tree file, pairs each RootFolder element with the loaded root folder of
        /// the same alignType and entityType, updates it recursively, and writes the file back.
        /// Only logs when the file is missing.
        /// </summary>
        private void UpdateShortcutsInFolders(Dictionary<string, string> sourcesRenamed = null)
        {
            WDManager.WriteLog("Enter DataShortcutProject.UpdateShortcutsInFolders");

            if (!File.Exists(FoldersInformationPath))
            {
                WDManager.WriteError("No folder xml found");
                return;
            }

            XmlDocument doc = new XmlDocument();
            doc.Load(FoldersInformationPath);
            XmlNode foldersNode = doc.SelectSingleNode("ShortcutFolders");
            if (foldersNode != null)
            {
                foreach (XmlElement rootNode in foldersNode.ChildNodes)
                {
                    if (rootNode.Name != "RootFolder") continue;

                    int entityType = int.Parse(rootNode.Attributes["entityType"].Value);
                    int alignType = int.Parse(rootNode.Attributes["alignType"].Value);
                    foreach (ProjectFolder rootFolder in Folders)
                    {
                        if (rootFolder.AlignType == alignType && rootFolder.EntityType == entityType)
                        {
                            UpdateShortcutsInFolderNode(rootFolder, rootNode, sourcesRenamed);
                            break;
                        }
                    }
                }
            }

            // Written back even when nothing changed.
            doc.Save(FoldersInformationPath);

            WDManager.WriteLog("Leave DataShortcutProject.UpdateShortcutsInFolders");
        }
    }
}
