/*
 * Represents one data shortcut kept in its own XML file, holding the drawing file, object name,
 * handles and optional parent alignment. Load takes a Guid from the file name, then reads the
 * first ProjectInfo/Shortcuts/Shortcut node into the properties. Save reopens the same file and
 * writes the properties back into that node's attributes. XmlFilename must be set first by Load or
 * Clone. ReferenceODMAID is looked up through WDManager.Dms on first use and cached in
 * _referenceODMAID, and IsMatching compares two shortcuts by file name plus handle and/or name as
 * UseToMatch chooses.
 */
using System;
using System.Xml;

namespace CivilDataShortcut
{
    /// <summary>
    /// Snapshot built by the RefInfo getter: MasterModelID and RefElmID both come from ModelId, and
    /// ModelID is not set there, so it stays 0.
    /// </summary>
    public class DataShortcutRefInfo
    {
        public int MasterModelID { get; set; }
        public int ModelID { get; set; }
        public string ReferenceODMAID { get; set; }
        public UInt64 RefElmID { get; set; }
    }

    public class DataShortcut
    {
        /// <summary>
        /// Backing field for ReferenceODMAID; it holds the first non-empty lookup result, and the
        /// getter also returns any value assigned through the setter.
        /// </summary>
        public string _referenceODMAID;

        public DataShortcutProject Project { get; private set; }
        public ProjectFolder Folder { get; internal set; }

        internal DataShortcut(DataShortcutType type, DataShortcutProject prj, int modelId)
        {
            Type = type;
            ModelId = modelId;
            Project = prj;
        }

        /// <summary>
        /// ModelId stays 0 until LoadFromShorcutNode or Clone sets it.
        /// </summary>
        internal DataShortcut(DataShortcutType type, DataShortcutProject prj)
        {
            Type = type;
            Project = prj;
        }

        public string XmlFilename { get; private set; }

        /// <summary>
        /// The name, useName, useHandle, type and four handle attributes on Criteria/Object are
        /// required: a missing one makes the indexer return null and .Value throws, and a
        /// non-numeric or negative handle makes uint.Parse throw. A useName of "0" wins over
        /// useHandle, so useName="0" with useHandle="0" still gives HandleOnly.
        /// </summary>
        internal void LoadFromShorcutNode(XmlNode shortcutNode)
        {
            XmlNode nodeObj = shortcutNode.SelectSingleNode("Criteria/Object");
            Name = nodeObj.Attributes["name"].Value;
            if (nodeObj.Attributes["useName"].Value == "0")
            {
                UseToMatch = CivilDataShortcut.UseToMatch.HandleOnly;
            }
            else if (nodeObj.Attributes["useHandle"].Value == "0")
            {
                UseToMatch = CivilDataShortcut.UseToMatch.NameOnly;
            }
            else
            {
                UseToMatch = CivilDataShortcut.UseToMatch.HandleOrName;
            }

            AeccType = nodeObj.Attributes["type"].Value;
            HandleLow = uint.Parse(nodeObj.Attributes["handleLow"].Value);
            HandleHigh = uint.Parse(nodeObj.Attributes["handleHigh"].Value);
            ParentHandleLow = uint.Parse(nodeObj.Attributes["parentHandleLow"].Value);
            ParentHandleHigh = uint.Parse(nodeObj.Attributes["parentHandleHigh"].Value);

            // DwgRelPath, Criteria/File and the parent-alignment attributes are optional; when
            // absent the matching properties keep their current values.
            var dwgRelNode = shortcutNode.SelectSingleNode("DwgRelPath");
            if (dwgRelNode != null)
            {
                DWGRelPath = dwgRelNode.Attributes["path"].Value;
            }

            XmlNode nodFile = shortcutNode.SelectSingleNode("Criteria/File");
            if (nodFile != null)
            {
                Filename = nodFile.Attributes["name"].Value;

                // ModelId is an optional attribute, so it is found by scanning rather than
                // indexed; if it is absent ModelId is left as the constructor set it.
                foreach (XmlAttribute attr in nodFile.Attributes)
                {
                    if (attr.Name == "ModelId")
                    {
                        ModelId = Int32.Parse(attr.Value);
                        break;
                    }
                }
            }

            var acPath = nodeObj.Attributes["parentAlignmentShortcutName"];
            if (acPath != null)
            {
                ParentAlignmentShortcutName = acPath.Value;
            }

            var acFile = nodeObj.Attributes["parentAlignmentGeometryFileName"];
            if (acFile != null)
            {
                ParentAlignmentGeometryFileName = acFile.Value;
            }
        }
        
        /// <summary>
        /// The Guid is the text between the last '_' and the last '.'. For "...\Align_&lt;32
        /// hex&gt;.xml" that is the 32 hex digits. With no dot the 32 characters after the
        /// underscore are taken. With no underscore Guid stays empty, and text that is not a valid
        /// Guid makes the Guid constructor throw.
        /// </summary>
        public void Load(string xmlFile)
        {
            XmlFilename = xmlFile;
            var dashPos = XmlFilename.LastIndexOf("_");
            var dotPos = XmlFilename.LastIndexOf(".");
            if (-1 != dashPos)
            {
                var guid = XmlFilename.Substring(dashPos + 1, 32);
                if (-1 != dotPos)
                {
                    guid = XmlFilename.Substring(dashPos + 1, dotPos - dashPos - 1);
                }
                Guid = new Guid(guid);
            }
            
            XmlDocument xmlsc = new XmlDocument();
            xmlsc.Load(XmlFilename);
            // Only the first Shortcut node is read; if the file has none, the properties are left
            // unchanged.
            XmlNode rootnode = xmlsc.SelectSingleNode("ProjectInfo/Shortcuts/Shortcut");
            if (rootnode != null)
            {
                LoadFromShorcutNode(rootnode);
            }
        }

        /// <summary>
        /// Writes the properties back into an existing Shortcut node. The node's own name becomes
        /// "file:object", e.g. "Road.dwg:AL-1". All attributes except ModelId are only overwritten,
        /// so each one must already exist in the node.
        /// </summary>
        internal void SaveToShorcutNode(XmlNode shortcutNode)
        {
            shortcutNode.Attributes["name"].Value = Filename + ":" + Name;

            var dwgRelPath = shortcutNode.SelectSingleNode("DwgRelPath");
            if (dwgRelPath != null)
            {
                dwgRelPath.Attributes["path"].Value = DWGRelPath;
            }

            XmlNode nodFile = shortcutNode.SelectSingleNode("Criteria/File");
            if (nodFile != null)
            {
                nodFile.Attributes["name"].Value = Filename;
                bool modelIdFounded = false;
                foreach (XmlAttribute attr in nodFile.Attributes)
                {
                    if (attr.Name == "ModelId")
                    {
                        attr.Value = ModelId.ToString();
                        modelIdFounded = true;
                        break;
                    }
                }
                // The ModelId attribute is created only for a nonzero ModelId, so a shortcut
                // without a model id never gains one. The cast holds because "Criteria/File"
                // selects an element.
                if (ModelId != 0 && !modelIdFounded)
                {
                    XmlElement attr = (XmlElement)nodFile;
                    attr.SetAttribute("ModelId", ModelId.ToString());
                }
            }

            var nodeObj = shortcutNode.SelectSingleNode("Criteria/Object");
            if (nodeObj != null)
            {
                // Empty parent names and zero parent handles are skipped, so the values already in
                // the file stay as they were.
                if (!string.IsNullOrEmpty(ParentAlignmentShortcutName))
                {
                    nodeObj.Attributes["parentAlignmentShortcutName"].Value = ParentAlignmentShortcutName;
                }
                if (!string.IsNullOrEmpty(ParentAlignmentGeometryFileName))
                {
                    nodeObj.Attributes["parentAlignmentGeometryFileName"].Value = ParentAlignmentGeometryFileName;
                }

                if (ParentHandleLow > 0 || ParentHandleHigh > 0)
                {
                    nodeObj.Attributes["parentHandleLow"].Value = ParentHandleLow.ToString();
                    nodeObj.Attributes["parentHandleHigh"].Value = ParentHandleHigh.ToString();
                }

                // Reverses the reading in LoadFromShorcutNode, where "-1" means the criterion is
                // used and "0" means it is not.
                if (UseToMatch==CivilDataShortcut.UseToMatch.HandleOrName)
                {
                    nodeObj.Attributes["useName"].Value = "-1";
                    nodeObj.Attributes["useHandle"].Value = "-1";
                }
                else if (UseToMatch == CivilDataShortcut.UseToMatch.HandleOnly)
                {
                    nodeObj.Attributes["useName"].Value = "0";
                    nodeObj.Attributes["useHandle"].Value = "-1";
                }
                else if (UseToMatch == CivilDataShortcut.UseToMatch.NameOnly)
                {
                    nodeObj.Attributes["useName"].Value = "-1";
                    nodeObj.Attributes["useHandle"].Value = "0";
                }
                nodeObj.Attributes["name"].Value = Name;
            }
        }

        /// <summary>
        /// Loads the XML again instead of keeping the document from Load, so content this class
        /// does not model is kept when the file is overwritten.
        /// </summary>
        public void Save()
        {
            XmlDocument xmlsc = new XmlDocument();
            xmlsc.Load(XmlFilename);
            XmlNode rootnode = xmlsc.SelectSingleNode("ProjectInfo/Shortcuts/Shortcut");
            if (rootnode != null)
            {
                SaveToShorcutNode(rootnode);
            }
            xmlsc.Save(XmlFilename);
        }

        public UseToMatch UseToMatch { get; set; }
        public int ModelId { get; internal set; }
        public Guid Guid { get; private set; }

        /// <summary>
        /// First asks the document store by project ODMAID and model id, but only when
        /// Project.IsModelIdDuplicated returns false for this id. If that lookup gives nothing, it
        /// falls back to a lookup by Filename. An empty result is not cached, so each later get
        /// tries again.
        /// </summary>
        public string ReferenceODMAID {
            get
            {
                if (string.IsNullOrEmpty(_referenceODMAID) && !Project.IsModelIdDuplicated(ModelId))
                {
                    ulong modelId = (ulong)ModelId;
                    _referenceODMAID = WDManager.Dms.GetOdmaidByReferenceId(Project.ODMAID, modelId);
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
        /// Maps the exact, case-sensitive AeccType string read from the XML; null or any other text
        /// gives Undefined.
        /// </summary>
        public AlignmentType AlignmentType
        {
            get
            {
                switch (AeccType)
                {
                    case "AeccDbAlignment":
                        return AlignmentType.Centerline;
                    case "AeccDbAlignmentOffset":
                        return AlignmentType.Offset;
                    case "AeccDbAlignmentCurbReturn":
                        return AlignmentType.CurbReturn;
                    case "AeccDbAlignmentRail":
                        return AlignmentType.Rail;
                    case "AeccDbAlignmentMisc":
                        return AlignmentType.Misc;
                    default:
                        return AlignmentType.Undefined;
                }                
            }
        }
        public string AeccType { get; internal set; }
        public string Filename { get; set; }
        public string DWGRelPath { get; set; }
        public string Name { get; set; }
        public UInt32 HandleLow { get; private set; }
        public UInt32 HandleHigh { get; private set; }
        public UInt32 ParentHandleLow { get; private set; }
        public UInt32 ParentHandleHigh { get; private set; }

        public string ParentAlignmentShortcutName { get; private set; }

        public string ParentAlignmentGeometryFileName { get; set; }

        /// <summary>
        /// The part of ParentAlignmentShortcutName before the separator that precedes the parent
        /// name. For "C:\Proj\Road.dwg:AL-1", ParentAlignmentName is "AL-1", its last index is just
        /// past ':', and Substring(0, ind - 1) gives "C:\Proj\Road.dwg".
        /// </summary>
        public string ParentAlignmentPath
        {
            get
            {
                if (string.IsNullOrEmpty(ParentAlignmentShortcutName))
                {
                    return null;
                }
                var objName = ParentAlignmentName;
                if (string.IsNullOrEmpty(objName))
                {
                    return null;
                }
                var ind = ParentAlignmentShortcutName.LastIndexOf(objName);
                if (-1 == ind)
                {
                    return null;
                }
                return ParentAlignmentShortcutName.Substring(0, ind - 1);
            }
            // Swaps the old path text for the new one with string.Replace, which changes every
            // occurrence; an empty value is ignored.
            set
            {
                if (String.IsNullOrEmpty(value))
                {
                    return;
                }
                ParentAlignmentShortcutName = ParentAlignmentShortcutName.Replace(ParentAlignmentPath, value);
            }
        }

        /// <summary>
        /// Replaces only the last occurrence: ("a:AL-1", "AL-1", "AL-2") gives "a:AL-2". When find
        /// is absent the result is an empty string, not the source.
        /// </summary>
        private static string ReplaceLast(string source, string find, string replace)
        {
            int place = source.LastIndexOf(find);
            if (place == -1)
            {
                return string.Empty;
            }
            return source.Remove(place, find.Length).Insert(place, replace);
        }

        /// <summary>
        /// Drops the directory part, then takes the text after the last ':'. It returns null when
        /// the name is empty, has no directory part, or has no ':' after the directory.
        /// </summary>
        public string ParentAlignmentName
        {
            get
            {
                if (string.IsNullOrEmpty(ParentAlignmentShortcutName))
                {
                    return null;
                }
                var dirName = System.IO.Path.GetDirectoryName(ParentAlignmentShortcutName);
                if (string.IsNullOrEmpty(dirName))
                {
                    return null;
                }
                var objName = ParentAlignmentShortcutName.Remove(0, dirName.Length);
                var ind = objName.LastIndexOf(':');
                if (-1 == ind)
                {
                    return null;
                }
                return objName.Substring(ind + 1);
            }
            set
            {
                if (String.IsNullOrEmpty(value))
                {
                    return;
                }
                ParentAlignmentShortcutName = ReplaceLast(ParentAlignmentShortcutName, ParentAlignmentName, value);
            }
        }

        /// <summary>
        /// True when "dms_deleted." appears anywhere in Filename, not only as a prefix.
        /// </summary>
        public bool IsDeleted
        {
            get
            {
                return Filename.Contains("dms_deleted.");
            }
        }

        /// <summary>
        /// Builds a new object on each get, and reading ReferenceODMAID here may trigger the store
        /// lookups. The (UInt32) cast wraps a negative ModelId, e.g. -1 becomes 4294967295.
        /// </summary>
        public DataShortcutRefInfo RefInfo
        {
            get
            {
                return new DataShortcutRefInfo()
                {
                    MasterModelID = this.ModelId,
                    RefElmID = (UInt32)this.ModelId,
                    ReferenceODMAID = this.ReferenceODMAID,
                };
            }
        }


        /// <summary>
        /// Returns false on a cancelled dialog or a failed copy. Only after a successful copy is
        /// Filename replaced by the full path the user picked.
        /// </summary>
        internal bool ExportRelatedDocument()
        {
            System.Windows.Forms.SaveFileDialog dialog = new System.Windows.Forms.SaveFileDialog();
            dialog.FileName = Filename;
            if (System.Windows.Forms.DialogResult.OK != dialog.ShowDialog())
            {
                return false;
            }
            if (WDManager.Dms.CopyOutDocument(ReferenceODMAID, dialog.FileName))
            {
                Filename = dialog.FileName;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Uses the other shortcut's UseToMatch, not this one's.
        /// </summary>
        public bool IsMatching(DataShortcut ds)
        {
            return IsMatching(ds, ds.UseToMatch);
        }

        /// <summary>
        /// Both shortcuts must have the same Type and the same bare file name, compared ignoring
        /// case and without a leading "dms_deleted.". So "C:\a\dms_deleted.Road.dwg" matches
        /// "D:\b\ROAD.dwg". Names are compared after Trim and are case-sensitive. A matchType
        /// outside the three handled values gives false.
        /// </summary>
        public bool IsMatching(DataShortcut ds, UseToMatch matchType)
        {

            if (ds.Type != this.Type)
            {
                return false;
            }
            var objFilename = System.IO.Path.GetFileName(Filename);
            if (objFilename == null)
            {
                return false;
            }
            var dsFilename = System.IO.Path.GetFileName(ds.Filename);
            if (dsFilename == null)
            {
                return false;
            }
            if (objFilename.StartsWith("dms_deleted."))
            {
                objFilename = objFilename.Substring("dms_deleted.".Length);
            }
            if (dsFilename.StartsWith("dms_deleted."))
            {
                dsFilename = dsFilename.Substring("dms_deleted.".Length);
            }
            var sameFilename = objFilename.Equals(dsFilename, StringComparison.InvariantCultureIgnoreCase);
            var sameHandle = (HandleLow == ds.HandleLow && HandleHigh == ds.HandleHigh);

            if (matchType==CivilDataShortcut.UseToMatch.HandleOnly)
            {
                return (sameFilename && sameHandle);                
            }

            var sameObjectName = Name.Trim() == ds.Name.Trim();
            if (matchType == CivilDataShortcut.UseToMatch.NameOnly)
            {
                return (sameFilename && sameObjectName);
            }

            if (matchType == CivilDataShortcut.UseToMatch.HandleOrName)
            {
                return (sameFilename && (sameObjectName || sameHandle));
            }
            return false;            
        }

        /// <summary>
        /// Copies every loaded property into a shortcut owned by newDsp. Folder and the cached
        /// ODMAID are not copied, so the copy looks its ODMAID up again. The XML path is moved by
        /// replacing the old project's Folder text with the new one. The target directory is
        /// created first, and the file copy overwrites any existing file.
        /// </summary>
        public DataShortcut Clone(DataShortcutProject newDsp)
        {
            DataShortcut ds = new DataShortcut(Type, newDsp);
            ds.DWGRelPath = DWGRelPath;
            ds.Filename = Filename;
            ds.AeccType = AeccType;
            ds.Guid = Guid;
            ds.Name = Name;
            ds.UseToMatch = UseToMatch;
            ds.ModelId = ModelId;
            ds.HandleLow = HandleLow;
            ds.HandleHigh = HandleHigh;
            ds.ParentHandleLow = ParentHandleLow;
            ds.ParentHandleHigh = ParentHandleHigh;
            ds.ParentAlignmentShortcutName = ParentAlignmentShortcutName;
            ds.ParentAlignmentGeometryFileName = ParentAlignmentGeometryFileName;
            ds.XmlFilename = XmlFilename.Replace(Project.Folder, newDsp.Folder);
            try
            {
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(ds.XmlFilename));
            }
            catch (System.IO.PathTooLongException ex)
            {
                // The path is logged because PathTooLongException alone does not say which path
                // was too long; the exception is then rethrown unchanged.
                WDManager.WriteError("DataShortcutProject.Clone: PathTooLongException, XmlFilename - "
                        + ds.XmlFilename + Environment.NewLine + ex.Message);
                throw;
            }
            System.IO.File.Copy(XmlFilename, ds.XmlFilename, true);
            return ds;
        }


        /// <summary>
        /// Only the parent path, geometry file and name parts that are already present are
        /// rewritten; the parent handles are always taken from ds. The path is replaced before the
        /// name, so ReplaceLast then runs on the already updated shortcut name.
        /// </summary>
        public void SetParent(DataShortcut ds)
        {
            if (!String.IsNullOrEmpty(ParentAlignmentPath))
            {
                ParentAlignmentPath = ds.Filename;
            }
            if (!String.IsNullOrEmpty(ParentAlignmentGeometryFileName))
            {
                ParentAlignmentGeometryFileName = ds.Filename;
            }
            if (!String.IsNullOrEmpty(ParentAlignmentName))
            {
                ParentAlignmentName = ds.Name;
            }
            ParentHandleLow = ds.HandleLow;
            ParentHandleHigh = ds.HandleHigh;
        }
    }
}
