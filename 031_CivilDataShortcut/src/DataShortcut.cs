/*
 * Loads, edits and saves a data shortcut described by an XML file whose Shortcut node holds the
 * referenced object's name, type, handles, parent-alignment links and source drawing. Load reads
 * the file and derives Guid from the file name. Property setters and SetParent change only the
 * in-memory values, and Save reopens the same file, patches the attributes this class manages and
 * writes it back. IsMatching compares shortcuts by type, drawing file name and name or handle.
 * Document-management lookups go through WDManager.Dms, and Clone copies both the object and its
 * XML file into another project's folder.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.IO;
using System.Windows.Forms;

namespace CivilDataShortcut
{
    /// <summary>
    /// Groups the model id and the document id of a shortcut's referenced drawing. The RefInfo
    /// property below fills MasterModelID, RefElmID and ReferenceODMAID but leaves ModelID at 0.
    /// </summary>
    public class DataShortcutRefInfo
    {
        public int MasterModelID { get; set; }
        public int ModelID { get; set; }
        public string ReferenceODMAID { get; set; }
        public ulong RefElmID { get; set; }
    }

    public class DataShortcut
    {
        /// <summary>
        /// Cache behind ReferenceODMAID. An empty value makes the getter query the
        /// document-management service again.
        /// </summary>
        public string _referenceODMAID;

        public DataShortcutProject Project { get; private set; }
        /// <summary>
        /// Not copied by Clone.
        /// </summary>
        public ProjectFolder Folder { get; internal set; }

        /// <summary>
        /// The two-argument constructor leaves ModelId at 0 until LoadFromShorcutNode finds a
        /// ModelId attribute or Clone copies one.
        /// </summary>
        internal DataShortcut(DataShortcutType type, DataShortcutProject prj, int modelId)
        {
            Type = type;
            ModelId = modelId;
            Project = prj;
        }

        internal DataShortcut(DataShortcutType type, DataShortcutProject prj)
        {
            Type = type;
            Project = prj;
        }

        /// <summary>
        /// Path of the shortcut's XML file, set by Load or Clone. Save rewrites this same file, so
        /// it must be set first.
        /// </summary>
        public string XmlFilename { get; private set; }

        /// <summary>
        /// Object attributes name, useName, useHandle, type and the four handle values are
        /// required. A missing one makes the indexer return null and the Value access throw, and
        /// non-numeric handles make uint.Parse throw. DwgRelPath, File, ModelId and the
        /// parent-alignment attributes are optional and leave their properties unchanged when
        /// absent.
        /// </summary>
        internal void LoadFromShorcutNode(XmlNode shortcutNode)
        {
            var objectNode = shortcutNode.SelectSingleNode("Criteria/Object");
            this.Name = objectNode.Attributes["name"].Value;
            // useName is tested first, so a node with both flags "0" reads as HandleOnly. Save
            // writes "-1" for a used flag and "0" for an unused one, matching this decoding.
            if (objectNode.Attributes["useName"].Value == "0") this.UseToMatch = UseToMatch.HandleOnly;
            else if (objectNode.Attributes["useHandle"].Value == "0") this.UseToMatch = UseToMatch.NameOnly;
            else this.UseToMatch = UseToMatch.HandleOrName;

            this.AeccType = objectNode.Attributes["type"].Value;
            this.HandleLow = uint.Parse(objectNode.Attributes["handleLow"].Value);
            this.HandleHigh = uint.Parse(objectNode.Attributes["handleHigh"].Value);
            this.ParentHandleLow = uint.Parse(objectNode.Attributes["parentHandleLow"].Value);
            this.ParentHandleHigh = uint.Parse(objectNode.Attributes["parentHandleHigh"].Value);

            var dwgNode = shortcutNode.SelectSingleNode("DwgRelPath");
            if (dwgNode != null)
                this.DWGRelPath = dwgNode.Attributes["path"].Value;
            //Some data shortcut file may not have "DwgRelPath" node

            var fileNode = shortcutNode.SelectSingleNode("Criteria/File");
            if (fileNode != null)
            {
                this.Filename = fileNode.Attributes["name"].Value;
                // Attributes are scanned rather than indexed so that a missing ModelId keeps the
                // value given to the constructor.
                foreach (XmlAttribute xmlAttribute in fileNode.Attributes)
                {
                    if (xmlAttribute.Name == "ModelId")
                    {
                        this.ModelId = int.Parse(xmlAttribute.Value);
                        break;
                    }
                }
            }

            XmlAttribute parentAlignmentShortcutAttribute = objectNode.Attributes["parentAlignmentShortcutName"];
            if (parentAlignmentShortcutAttribute != null)
            {
                this.ParentAlignmentShortcutName = parentAlignmentShortcutAttribute.Value;
            }

            XmlAttribute parentAlignmentGeometryFileNameAttribute = objectNode.Attributes["parentAlignmentGeometryFileName"];
            if (parentAlignmentGeometryFileNameAttribute != null)
            {
                this.ParentAlignmentGeometryFileName = parentAlignmentGeometryFileNameAttribute.Value;
            }
        }

        public void Load(string xmlFile)
        {
            XmlFilename = xmlFile;
            // The Guid is taken from the text between the last underscore and the last dot. For
            // example, "Road_" followed by 32 hex digits and ".xml" yields those 32 digits. The
            // first Substring needs at least 32 characters after the underscore or it throws, even
            // when the dot-bounded form then replaces it.
            var n = XmlFilename.LastIndexOf("_");
            var n2 = XmlFilename.LastIndexOf(".");
            String gstr;
            if (-1 != n)
            {
                gstr = XmlFilename.Substring(n + 1, 32);
                if (-1 != n2)
                {
                    gstr = XmlFilename.Substring(n + 1, n2-n-1);
                }
                Guid = new System.Guid(gstr);
            }

            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.Load(XmlFilename);
            // Only the first Shortcut node is read. A file without one loads just XmlFilename and
            // Guid.
            XmlNode shortcutNode = xmlDoc.SelectSingleNode("ProjectInfo/Shortcuts/Shortcut");
            if (shortcutNode != null)
            {
                LoadFromShorcutNode(shortcutNode);
            }
        }

        /// <summary>
        /// Writes back only the fields that can change here. Handles, AeccType and Guid are never
        /// written. The Shortcut node's own name becomes "Filename:Name". Object attributes are
        /// assigned through the indexer, so each must already exist in the node.
        /// </summary>
        internal void SaveToShorcutNode(XmlNode shortcutNode)
        {
            shortcutNode.Attributes["name"].Value = this.Filename + ":" + this.Name;
            var dwgNode = shortcutNode.SelectSingleNode("DwgRelPath");
            if (dwgNode != null)
                dwgNode.Attributes["path"].Value = this.DWGRelPath;

            var fileNode = shortcutNode.SelectSingleNode("Criteria/File");
            if (fileNode != null)
            {
                fileNode.Attributes["name"].Value = this.Filename;
                var found = false;
                foreach (XmlAttribute xmlAttribute in fileNode.Attributes)
                {
                    if (xmlAttribute.Name == "ModelId")
                    {
                        xmlAttribute.Value = this.ModelId.ToString();
                        found = true;
                        break;
                    }
                }
                // ModelId is added only when it is nonzero, so a shortcut without a model id keeps
                // a File node without the attribute.
                if (this.ModelId != 0 && !found)
                {
                    ((XmlElement) fileNode).SetAttribute("ModelId", this.ModelId.ToString());
                }
            }

            var objectNode = shortcutNode.SelectSingleNode("Criteria/Object");
            if (objectNode != null)
            {
                // Empty parent names and zero parent handles leave the file's current values in
                // place, so clearing them in memory does not clear them on disk.
                if (!string.IsNullOrEmpty(this.ParentAlignmentShortcutName))
                {
                    objectNode.Attributes["parentAlignmentShortcutName"].Value = this.ParentAlignmentShortcutName;
                }
                if (!string.IsNullOrEmpty(this.ParentAlignmentGeometryFileName))
                {
                    objectNode.Attributes["parentAlignmentGeometryFileName"].Value = this.ParentAlignmentGeometryFileName;
                }
                if (this.ParentHandleLow > 0 || this.ParentHandleHigh > 0)
                {
                    objectNode.Attributes["parentHandleLow"].Value = this.ParentHandleLow.ToString();
                    objectNode.Attributes["parentHandleHigh"].Value = this.ParentHandleHigh.ToString();
                }
                if (this.UseToMatch == UseToMatch.HandleOrName)
                {
                    objectNode.Attributes["useName"].Value = "-1";
                    objectNode.Attributes["useHandle"].Value = "-1";
                }
                else if (this.UseToMatch == UseToMatch.HandleOnly)
                {
                    objectNode.Attributes["useName"].Value = "0";
                    objectNode.Attributes["useHandle"].Value = "-1";
                }
                else if (this.UseToMatch == UseToMatch.NameOnly)
                {
                    objectNode.Attributes["useName"].Value = "-1";
                    objectNode.Attributes["useHandle"].Value = "0";
                }

                objectNode.Attributes["name"].Value = this.Name;
            }
        }

        public void Save()
        {
            // Reloading the file before patching keeps every node and attribute this class does
            // not manage.
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.Load(XmlFilename);
            XmlNode shortcutNode = xmlDoc.SelectSingleNode("ProjectInfo/Shortcuts/Shortcut");
            if (shortcutNode != null)
            {
                SaveToShorcutNode(shortcutNode);
            }
            xmlDoc.Save(XmlFilename);
        }

        public UseToMatch UseToMatch { get; set; }
        public int ModelId { get; internal set; }
        public Guid Guid { get; private set; }

        /// <summary>
        /// Looks up the document id lazily. It first asks by project ODMAID and ModelId, skipping
        /// that lookup when another shortcut in the project shares the ModelId and the id would be
        /// ambiguous. It then falls back to a lookup by Filename. Non-empty results are cached;
        /// empty ones are retried on the next read.
        /// </summary>
        public string ReferenceODMAID
        {
            get
            {
                if (string.IsNullOrEmpty(_referenceODMAID))
                {
                    if (!Project.IsModelIdDuplicated(ModelId))
                    {
                        var modelId = (ulong)(ModelId);
                        _referenceODMAID = WDManager.Dms.GetOdmaidByReferenceId(Project.ODMAID, modelId);
                    }
                }
                if (string.IsNullOrEmpty(_referenceODMAID) && !string.IsNullOrEmpty(Filename))
                {
                    _referenceODMAID = WDManager.Dms.GetOdmaidByFilename(Filename);
                }
                return _referenceODMAID;
            }
            set { _referenceODMAID = value; }
        }

        public DataShortcutType Type { get; internal set; }

        /// <summary>
        /// Maps the stored type string to an alignment kind. Any other string, including null,
        /// gives Undefined.
        /// </summary>
        public AlignmentType AlignmentType
        {
            get
            {
                switch (AeccType)
                {
                    case "AeccDbAlignment": return AlignmentType.Centerline;
                    case "AeccDbAlignmentOffset": return AlignmentType.Offset;
                    case "AeccDbAlignmentCurbReturn": return AlignmentType.CurbReturn;
                    case "AeccDbAlignmentRail": return AlignmentType.Rail;
                    case "AeccDbAlignmentMisc": return AlignmentType.Misc;
                }
                return AlignmentType.Undefined;
            }
        }
        public string AeccType { get; internal set; }
        public string Filename { get; set; }
        public string DWGRelPath { get; set; }
        public string Name { get; set; }
        public uint HandleLow { get; private set; }
        public uint HandleHigh { get; private set; }
        public uint ParentHandleLow { get; private set; }
        public uint ParentHandleHigh { get; private set; }
        public string ParentAlignmentShortcutName { get; private set; }
        public string ParentAlignmentGeometryFileName { get; set; }

        public string ParentAlignmentPath
        {
            get
            {
                //e.g., ParentAlignmentShortcutName = @"pub:Arc 1.sda\pub:Arc 2.sda:Alignment - (2)", then ParentAlignmentPath will return @"pub:Arc 1.sda\pub:Arc 2.sda"
                if (string.IsNullOrEmpty(this.ParentAlignmentShortcutName))
                    return null;
                var parentAlignmentName = this.ParentAlignmentName;
                if (string.IsNullOrEmpty(parentAlignmentName)) return null;
                // The path is the text before the trailing name, minus the one separator character
                // before it. In the example the ':' before "Alignment - (2)" is dropped.
                var idx = this.ParentAlignmentShortcutName.LastIndexOf(parentAlignmentName);
                if (-1 == idx) return null;
                return this.ParentAlignmentShortcutName.Substring(0, idx - 1);
            }
            // Replace changes every occurrence of the current path text. ParentAlignmentPath must
            // be non-empty here or Replace throws, which is why SetParent checks it first.
            set
            {
                //if new value is null, do noting
                if (string.IsNullOrEmpty(value)) return;
                this.ParentAlignmentShortcutName = this.ParentAlignmentShortcutName.Replace(this.ParentAlignmentPath, value);
            }

        }

        /// <summary>
        /// Replaces only the last occurrence of find. If find is absent it returns an empty string,
        /// so a caller assigning the result loses the whole value.
        /// </summary>
        private static string ReplaceLast(string source, string find, string replace)
        {
            var idx = source.LastIndexOf(find);
            if (idx == -1) return string.Empty;
            return source.Remove(idx, find.Length).Insert(idx, replace);
        }
        public string ParentAlignmentName
        {
            get
            {
                //e.g., ParentAlignmentShortcutName = @"pub:Arc 1.sda\pub:Arc 2.sda:Alignment - (2)", then ParentAlignmentName will return @"Alignment - (2)"
                if (string.IsNullOrEmpty(this.ParentAlignmentShortcutName))
                    return null;
                // The directory part is everything before the last separator. Without one the name
                // is null, so a name with no path prefix yields null. In the example, removing
                // "pub:Arc 1.sda" leaves "\pub:Arc 2.sda:Alignment - (2)", and the text after its
                // last ':' is the name.
                var pathName = Path.GetDirectoryName(this.ParentAlignmentShortcutName);
                if (string.IsNullOrEmpty(pathName)) return null;
                var parentAlignmentName = this.ParentAlignmentShortcutName.Remove(0, pathName.Length);
                var idx = parentAlignmentName.LastIndexOf(':');
                if (-1 == idx) return null;
                return parentAlignmentName.Substring(idx + 1);
            }
            set
            {
                //if new value is null, do noting
                if (string.IsNullOrEmpty(value)) return;
                // Only the last occurrence is replaced, so the same text appearing earlier in the
                // path is left alone.
                this.ParentAlignmentShortcutName = ReplaceLast(this.ParentAlignmentShortcutName, ParentAlignmentName, value);
            }
        }
        /// <summary>
        /// Throws when Filename is null.
        /// </summary>
        public bool IsDeleted => Filename.Contains("dms_deleted.");

        /// <summary>
        /// Builds a new object on every read, and each read can trigger the ReferenceODMAID lookup.
        /// RefElmID goes through a uint cast, so a negative ModelId such as -1 becomes 4294967295.
        /// </summary>
        public DataShortcutRefInfo RefInfo =>
            new DataShortcutRefInfo
            {
                MasterModelID = ModelId,
                RefElmID = (uint)(ModelId),
                ReferenceODMAID = ReferenceODMAID
            };


        // Return true to proceed open related document
        internal bool ExportRelatedDocument()
        {
            // The dialog is pre-filled with the current Filename. Cancelling returns false without
            // changing anything.
            SaveFileDialog openRelatedDocDialog = new SaveFileDialog();
            openRelatedDocDialog.FileName = Filename;

            if (openRelatedDocDialog.ShowDialog() != DialogResult.OK)
                return false;

            // On a successful copy, Filename is switched to the chosen local path, so later
            // IsMatching and IsDeleted calls see that path.
            if (WDManager.Dms.CopyOutDocument(ReferenceODMAID, openRelatedDocDialog.FileName))
            {
                Filename = openRelatedDocDialog.FileName;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Uses the other shortcut's UseToMatch, not this one's, so a.IsMatching(b) and
        /// b.IsMatching(a) can differ.
        /// </summary>
        public bool IsMatching(DataShortcut ds)
        {
            return IsMatching(ds, ds.UseToMatch);
        }

        public bool IsMatching(DataShortcut ds, UseToMatch matchType)
        {
            if (ds.Type != this.Type) return false;

            // Only file names are compared, not folders, with a leading "dms_deleted." stripped
            // and case ignored. So @"C:\a\dms_deleted.Road.dwg" and @"D:\b\ROAD.dwg" count as the
            // same file. GetFileName returns null only for a null Filename.
            var tmpFilename = Path.GetFileName(this.Filename);
            if (tmpFilename == null) return false;
            var tmpFilename2 = Path.GetFileName(ds.Filename);
            if (tmpFilename2 == null) return false;

            if (tmpFilename.StartsWith("dms_deleted.")) tmpFilename = tmpFilename.Substring("dms_deleted.".Length);
            if (tmpFilename2.StartsWith("dms_deleted.")) tmpFilename2 = tmpFilename2.Substring("dms_deleted.".Length);

            var sameFile = tmpFilename.Equals(tmpFilename2, StringComparison.InvariantCultureIgnoreCase);
            var sameHandle = this.HandleLow == ds.HandleLow && this.HandleHigh == ds.HandleHigh;

            if (matchType == UseToMatch.HandleOnly)
            {
                return sameFile && sameHandle;
            }
            // Names are compared only after the HandleOnly case returns, so a null Name matters
            // only for the name-based modes. The trimmed comparison is case-sensitive.
            var sameName = (this.Name.Trim()) == (ds.Name.Trim());
            if (matchType == UseToMatch.NameOnly)
            {
                return sameFile && sameName;
            }
            if (matchType == UseToMatch.HandleOrName)
            {
                return sameFile && (sameName || sameHandle);
            }
            // Any other UseToMatch value never matches.
            return false;
        }

        /// <summary>
        /// Copies every loaded field but not the ReferenceODMAID cache or Folder, so the clone
        /// looks up its document id again against newDsp.
        /// </summary>
        public DataShortcut Clone(DataShortcutProject newDsp)
        {
            var newDs = new DataShortcut(this.Type, newDsp);
            newDs.DWGRelPath = this.DWGRelPath;
            newDs.Filename = this.Filename;
            newDs.Guid = this.Guid;
            newDs.Name = this.Name;
            newDs.AeccType = this.AeccType;
            newDs.UseToMatch = this.UseToMatch;
            newDs.ModelId = this.ModelId;
            newDs.HandleLow = this.HandleLow;
            newDs.HandleHigh = this.HandleHigh;
            newDs.ParentHandleLow = this.ParentHandleLow;
            newDs.ParentHandleHigh = this.ParentHandleHigh;
            newDs.ParentAlignmentShortcutName = this.ParentAlignmentShortcutName;
            newDs.ParentAlignmentGeometryFileName = this.ParentAlignmentGeometryFileName;
            // Rebases the XML path by replacing this project's folder text with the new project's
            // folder. The file is then copied there, overwriting any existing copy.
            newDs.XmlFilename = this.XmlFilename.Replace(this.Project.Folder, newDsp.Folder);
            try
            {
                var dir = Path.GetDirectoryName(newDs.XmlFilename);
                Directory.CreateDirectory(dir);
            }
            catch (PathTooLongException pat)
            {
                WDManager.WriteError(@"DataShortcutProject.Clone: PathTooLongException, XmlFilename - " + newDs.XmlFilename + Environment.NewLine + pat.Message);
                // The path error is logged with the target file name before it is rethrown to the
                // caller.
                throw pat;
            }
            File.Copy(this.XmlFilename, newDs.XmlFilename, true);
            return newDs;
        }

        /// <summary>
        /// Each string parent field is redirected to ds only if it is already set, so a shortcut
        /// with no parent text gains none. The handles are always overwritten. If ds has both
        /// handles 0, Save then leaves the file's parent handles unchanged.
        /// </summary>
        public void SetParent(DataShortcut ds)
        {
            if (!String.IsNullOrEmpty(this.ParentAlignmentPath))
                this.ParentAlignmentPath = ds.Filename;
            if (!String.IsNullOrEmpty(this.ParentAlignmentGeometryFileName))
                this.ParentAlignmentGeometryFileName = ds.Filename;
            if (!String.IsNullOrEmpty(this.ParentAlignmentName))
                this.ParentAlignmentName = ds.Name;
            this.ParentHandleLow = ds.HandleLow;
            this.ParentHandleHigh = ds.HandleHigh;
        }
    }
}
