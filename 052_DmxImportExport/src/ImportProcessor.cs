/*
 * Imports an XML export file into a target project on a worker thread. It reads the sections in a
 * fixed order: BlockTypes, LinkTypes, Statuses, an optional Documents section, then Maps with its
 * MapInfo, Blocks and MapsData parts. Each section fills sorted dictionaries that map exported IDs
 * to target IDs, and later sections use them to resolve their references. Types and statuses are
 * reused when an equivalent exists and created otherwise. Maps become design views that receive
 * blocks, links, groups, views and display properties. Transferred parameters, conditions and
 * conditional looks are then rewritten with the new parameter IDs, and every map is committed.
 * Progress and outcome go to the window in m_hwndBuddy as MSG_OPERATION_* messages, and m_abort is
 * polled inside the loops.
 */
using ObbeRix;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Xml;
using DranoTo;

namespace DmxImportExport
{
    /// <summary>
    /// Runs one import per instance. m_filePath must be set before RunTheTask starts the worker,
    /// because the constructor leaves it empty. The base class supplies the session, the window
    /// handle, the abort flag and the progress record used here.
    /// </summary>
    public class ImportProcessor : OperationProcessor
    {
        /// <summary>
        /// Sent as wParam with MSG_OPERATION_DATA on most failure paths, after the error text is
        /// stored. OnSyncOperation treats a message carrying this wParam as a request to import
        /// m_fileToImport into m_projectToImport.
        /// </summary>
        public const int OPERATION_CREATEPWDOC = 1;

        /// <summary>
        /// Path of the XML export file. The Documents section also looks beside it for companion
        /// files named by appending ".aam" and ".guid" to this path.
        /// </summary>
        public string m_filePath = "";
        /// <summary>
        /// Target root project. Its RepositoryReference is parsed with new Guid, so it must hold
        /// GUID text; it is also the fallback owner for maps whose Path does not resolve to a
        /// subfolder.
        /// </summary>
        public KNProject m_knProject;
        /// <summary>
        /// Project number and file name that OnSyncOperation hands to ImportDocumentFromFile.
        /// </summary>
        private int m_projectToImport = 0;
        private string m_fileToImport = "";

        /// <summary>
        /// When false, the archive import is told not to bring documents. The GUID map is then not
        /// read, Relations elements are skipped, blocks lose their LegacyObject, and the document
        /// progress notification is not sent.
        /// </summary>
        private bool m_importDocuments = true;
        public bool ImportDocuments
        {
            get { return m_importDocuments; }
            set { m_importDocuments = value; }
        } 

        //---
        public ImportProcessor(KNSystem knSystem, KNProject knProject) 
        {
            // Only stores the system and the target project; no file or session work happens until
            // RunTheTask.
            m_knSystem = knSystem;
            m_knProject = knProject;
        }

        /// <summary>
        /// Two node types count as equal when their Feature matches, they have the same number of
        /// default parameters, and each source parameter pairs with a different destination
        /// parameter of equal name, unit, flags and value. Attribute IDs themselves are never
        /// compared. Example: source {A, A} against destination {A, B}: the first A takes the
        /// destination A, the second A finds it already used and B differs, so the result is false.
        /// </summary>
        private bool BlockTypesMatch(KNNodeType src, KNNodeType dst)
        {
            if (src.Feature != dst.Feature)
                return false;

            // A missing parameter list is an error, not a mismatch. The exception leaves
            // ImportProc through its catch block, which ends the whole import with the exception's
            // message.
            if (src.DefaultParameters == null)
                throw new Exception("src NULL");

            if (dst.DefaultParameters == null)
                throw new Exception("dst NULL");

            // Equal counts plus the one-to-one pairing below mean that every destination parameter
            // is also used exactly once when the method returns true.
            if (src.DefaultParameters.Count != dst.DefaultParameters.Count)
                return false;
                
            // Keys are destination attributeIds already paired. Checking them keeps one
            // destination parameter from matching two source parameters.
            Dictionary<string,string> mappedKeys= new Dictionary<string,string>();
            foreach (KNNodeTypeAttribute srcParam in src.DefaultParameters)
            {
                bool match = false;
                foreach (KNNodeTypeAttribute dstParam in dst.DefaultParameters)
                {
                    if (dstParam.attributeName != srcParam.attributeName 
                        || dstParam.unit != srcParam.unit 
                        || dstParam.flags != srcParam.flags 
                        || dstParam.attributeValue != srcParam.attributeValue 
                        || mappedKeys.ContainsKey(dstParam.attributeId))
                        continue;
                    match = true;
                    mappedKeys[dstParam.attributeId] = srcParam.attributeId;
                    break;
                }
                if (!match)
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Builds "&lt;baseName&gt; (&lt;counter&gt;)" and shortens baseName so the result fits
        /// maxLength. Example: "Pump" with counter 2 and maxLength 6 gives a suffix " (2)" of 4
        /// characters, an overflow of 2, and the result "Pu (2)". maxLength must leave room for the
        /// suffix plus at least zero base characters, or Substring throws.
        /// </summary>
        protected string generateUniqueName(string baseName, int counter, int maxLength)
        {
            string counterString = string.Format(" ({0})", counter);
            int overflow = baseName.Length + counterString.Length - maxLength;
            if (overflow <= 0)
                return baseName + counterString;
            return baseName.Substring(0, baseName.Length - overflow) + counterString;
        }

        /// <summary>
        /// Worker thread body. It returns early, after posting MSG_OPERATION_ABORT, on user abort
        /// or missing admin rights. It sends MSG_OPERATION_ABORT with -1 after file or archive
        /// errors. It sends MSG_OPERATION_DATA with OPERATION_CREATEPWDOC followed by
        /// MSG_OPERATION_DONE when a map cannot be created or loaded, and for any exception. On
        /// normal completion it sends MSG_OPERATION_DONE.
        /// </summary>
        protected void ImportProc()
        {
            // Must run first on this thread; RunTheTask calls GetPWSession on the starting thread
            // before launching it.
            SetPWSession();

            m_currentObjInfo.Reset();
            // This node type collection is used only to save default parameters of newly created
            // types; lookups use the collection fetched inside the BlockTypes section.
            KNNodeTypes knNodeTypes = m_knSystem.GetNodeTypes();
            string documentsPath = "";
            
            // Receives the integer project number for the target's GUID. DoImport and the progress
            // notifications need this number rather than the GUID.
            int projectIdTargetRoot = 0;
            Guid projectGUID = new Guid(m_knProject.RepositoryReference);
            // Fails before the reader exists, so this path has no file to close. The window gets
            // the error data and an abort.
            if (!ImportExport.aaApi_GetProjectIdsByGUIDs(1, ref projectGUID, out projectIdTargetRoot))
            {
                SetLastErrorMsg();
                SendMessage (m_hwndBuddy, MSG_OPERATION_DATA, OPERATION_CREATEPWDOC, 0);
                PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
                return;
            }

            FileInfo fi = new FileInfo(m_filePath);
            // Exported map ID to the design map created for it. Blocks, MapsData and the final
            // passes all look maps up here.
            SortedDictionary<string, KNDesignMap> importedDesignViews = new SortedDictionary<string,KNDesignMap>();
            // Exported block ID to the list of exported map IDs the block appears in. The
            // post-processing pass walks this list.
            SortedDictionary<string, List<string>> importedBlocks = new SortedDictionary<string,List<string>>();
            // Exported block ID to the node ID the block received when first added to a map.
            // Links, groups, views, display properties and map roots resolve through it.
            SortedDictionary<string, string> idsForBlocks = new SortedDictionary<string, string>();
            // Despite its name, this maps exported parameter IDs to the IDs of the corresponding
            // target parameters. It is passed to ReadBlock by ref, filled while blocks are added,
            // and consumed by the transfer and condition rewrites.
            SortedDictionary<string, string> idsForRenamedBlocks = new SortedDictionary<string, string>();
            // Exported block type ID to the ID of the reused or created node type, passed to
            // ReadBlock.
            SortedDictionary<string, string> idsForBlockTypes = new SortedDictionary<string, string>();
            // Exported link type ID to the target link type ID, passed to ReadLink.
            SortedDictionary<string, string> idsForLinkTypes = new SortedDictionary<string, string>();
            // Exported status ID to the target status ID; ReadBlock receives it together with the
            // preset "0" entry.
            SortedDictionary<string, string> idsForStatuses = new SortedDictionary<string, string>();
            idsForStatuses["0"] = "0";  // a block without a status (StatusID 0, not among the exported statuses) stays without one
            // Upper-cased exported document ID to the target document. Entries come from legacy
            // Document elements and from map DocID attributes, and ReadBlock receives the
            // dictionary.
            SortedDictionary<string, KNDocument> idsForDocs = new SortedDictionary<string,KNDocument>();
            // Upper-cased old document ID to upper-cased new ID, as read from the GUID map file
            // after the archive import.
            SortedDictionary<string, string> idsForDocsGuids = new SortedDictionary<string, string>();
            // Exported block ID to its transferred parameters. It is passed to ReadBlock by ref
            // and applied by AddTransferredParam once all maps are loaded.
            SortedDictionary<string, List<KNParameter>> transferredParams = new SortedDictionary<string, List<KNParameter>>();
            // Exported block ID to a pair of condition name and condition text, applied by
            // AddCondition.
            SortedDictionary<string, string[]> conditions = new SortedDictionary<string, string[]>();
            // Exported block ID to its conditional looks, applied by AddCondtionalLooks after the
            // parameter IDs are known.
            SortedDictionary<string, List<KNBlockDynamicLook>> conditionalLookItems = new SortedDictionary<string, List<KNBlockDynamicLook>>();

            // Created before the try, so the finally block closes it on every return inside the
            // try, including every early return.
            DmxXmlReader reader = DmxXmlReader.CreateReader(m_filePath);
            try
            {
                // The file must start with an ExportData element. Otherwise ReadStartElement
                // throws XmlException, and the outer catch reports it.
                reader.ReadStartElement("ExportData");

                // Creating any block type, link type or status requires admin rights. A non-admin
                // user can still import when everything needed already exists, but aborts with
                // wParam 2 as soon as something would have to be created.
                bool isAdmin = ImportExport.aaApi_IsCurrentUserAdmin();
                ImportExport.LPAANOTIFY param = new ImportExport.LPAANOTIFY();
                // Read before ReadStartElement, which moves the reader past the tag. A
                // self-closing <BlockTypes/> has no end tag, so ReadEndElement must then be
                // skipped; the same pattern guards every later section.
                bool isBlockTypesEmpty = reader.IsEmptyElement;
                reader.ReadStartElement("BlockTypes");
                if (!isBlockTypesEmpty)
                {
                    KNNodeTypes nodeTypes = m_knSystem.GetNodeTypes();
                    {

                        // Loops while the reader sits on a BlockType element. No extra read
                        // follows ReadBlockType here, unlike the link type and status loops, so
                        // ReadBlockType itself must leave the reader on the next element.
                        while (!reader.EOF && reader.Name == "BlockType")
                        {
                            m_currentObjInfo.Reset(ImpExpInfoType.BlockType);
                            if (m_abort)
                            {
                                PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
                                return;
                            }
                            KNNodeType nodeType = reader.ReadBlockType();
                            // The exported ID stays the dictionary key. UnassignedId replaces it
                            // so that an Add creates the type with a fresh ID rather than the
                            // exported one.
                            string strId = nodeType.ID;
                            nodeType.ID = m_knSystem.UnassignedId;
                            m_currentObjInfo.objName = nodeType.DisplayName;
                            SendMessage(m_hwndBuddy, MSG_OPERATION_STATUSMSG, 0, 0);

                            // Lookup is by display name. A same-named type is reused only when
                            // BlockTypesMatch confirms it is equivalent.
                            KNNodeType matchingType = nodeTypes.GetNodeTypeByName(nodeType.DisplayName);
                            if (matchingType == null || !this.BlockTypesMatch(nodeType, matchingType))
                            {
                                // match identical or rename to a new NodeType
                                int counter = 1;
                                // Example: "Valve" exists but differs. If "Valve (1)" exists and
                                // matches, it is reused. If "Valve (1)" differs and "Valve (2)" is
                                // free, a new type named "Valve (2)" is created.
                                string renamedNodeTypesName = "";
                                // Runs only when a same-named but different type was found. When
                                // no type of that name exists, it is skipped and the type is
                                // created under its own name.
                                while (matchingType != null)
                                {
                                    renamedNodeTypesName = generateUniqueName(nodeType.DisplayName, counter, ObbeRix.NodeTypeItem.NameMaxLength);
                                    matchingType = nodeTypes.GetNodeTypeByName(renamedNodeTypesName);
                                    if (matchingType != null)
                                    {
                                        if (this.BlockTypesMatch(nodeType, matchingType))
                                            break;
                                        counter++;
                                    }

                                    // A free candidate name is kept as the new type's name; the
                                    // null result also ends the loop.
                                    if (matchingType == null)
                                    {
                                        nodeType.DisplayName = renamedNodeTypesName;
                                    }
                                }

                                // Still null here only when no equivalent type exists under the
                                // original or any numbered name, so a new one has to be created.
                                if (matchingType == null)
                                {
                                    // create a new matching node type name
                                    if (string.IsNullOrEmpty(nodeType.PictureName))
                                        nodeType.PictureName = "Node";       // basically add only the picture "Node"!

                                    if (!isAdmin)
                                    {
                                        // wParam 2 tells the window that admin rights are missing,
                                        // as opposed to 0 for a user abort and -1 for errors.
                                        PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 2, 0);
                                        return;
                                    }
                                    // The returned type supplies the new ID that is stored in the
                                    // mapping and bound to the default parameters.
                                    matchingType = nodeTypes.Add(nodeType, false);

                                    // must add default parameters (required for a FILTER type block to work)

                                    if (nodeType.DefaultParameters != null && nodeType.DefaultParameters.Count > 0)
                                    {
                                        // Drops the exported attribute IDs and points each
                                        // attribute at the new type's ID before handing the list
                                        // to UpdateNodeTypeAttributes.
                                        foreach (KNNodeTypeAttribute ndtAttr in nodeType.DefaultParameters)
                                        {
                                            ndtAttr.attributeId = null;
                                            ndtAttr.nodeTypeId = matchingType.ID;
                                        }
                                        knNodeTypes.UpdateNodeTypeAttributes(nodeType.DefaultParameters);
                                    }

                                    m_currentObjInfo.objName = nodeType.DisplayName;
                                    // MSG_OPERATION_DATA with wParam 0 reports an object that was
                                    // actually created; MSG_OPERATION_STATUSMSG only names the
                                    // object being processed.
                                    SendMessage(m_hwndBuddy, MSG_OPERATION_DATA, 0, 0);
                                }
                            }

                            // Recorded whether the type was reused or created, so ReadBlock can
                            // translate every block's type reference.
                            idsForBlockTypes[strId] = matchingType.ID;
                        }
                    }
                    reader.ReadEndElement();
                }

                bool isLinkTypesEmpty = reader.IsEmptyElement;
                reader.ReadStartElement("LinkTypes");
                if (!isLinkTypesEmpty)
                {
                    KNLinkTypes linkTypes = m_knSystem.GetLinkTypes();
                    {
                        while (!reader.EOF && reader.Name == "LinkType")
                        {
                            m_currentObjInfo.Reset(ImpExpInfoType.LinkType);
                            if (m_abort)
                            {
                                PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
                                return;
                            }
                            KNLinkType linkType = reader.ReadLinkType();
                            string strId = linkType.ID;
                            linkType.ID = m_knSystem.UnassignedId;
                            m_currentObjInfo.objName = linkType.Name;
                            SendMessage(m_hwndBuddy, MSG_OPERATION_STATUSMSG, 0, 0);

                            KNLinkType matchingType = linkTypes.GetLinkTypeByName(linkType.Name);
                            // Link types are equivalent when CriticalPath, AffectAsDirection and
                            // TransferParameter all agree. The renaming search below works like
                            // the block type search, trying "Name (1)", "Name (2)" and so on.
                            if (matchingType == null
                                || matchingType.CriticalPath != linkType.CriticalPath
                                || matchingType.AffectAsDirection != linkType.AffectAsDirection
                                || matchingType.TransferParameter != linkType.TransferParameter)
                            {
                                // match identical or renaming
                                int counter = 1;
                                string renamedLinkTypesName = "";
                                while (matchingType != null)
                                {
                                    renamedLinkTypesName = generateUniqueName(linkType.Name, counter, ObbeRix.LinkTypeItem.NameMaxLength);
                                    matchingType = linkTypes.GetLinkTypeByName(renamedLinkTypesName);
                                    if (matchingType != null)
                                    {
                                        if (matchingType.CriticalPath == linkType.CriticalPath
                                            && matchingType.AffectAsDirection == linkType.AffectAsDirection
                                            && matchingType.TransferParameter == linkType.TransferParameter)
                                            break;
                                        counter++;
                                    }

                                    if (matchingType == null)
                                    {
                                        linkType.Name = renamedLinkTypesName;
                                    }
                                }

                                if (matchingType == null)
                                {
                                    // create a new matching link type name
                                    if (!isAdmin)
                                    {
                                        PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 2, 0);
                                        return;
                                    }

                                    matchingType = linkTypes.Add(linkType, false);
                                    m_currentObjInfo.objName = linkType.Name;
                                    SendMessage(m_hwndBuddy, MSG_OPERATION_DATA, 0, 0);
                                }
                            }

                            // Recorded whether the link type was reused or created, so ReadLink
                            // can translate each link's type.
                            idsForLinkTypes[strId] = matchingType.ID;
                            
                            // Moves past the rest of the LinkType element so the loop condition
                            // sees the next sibling.
                            reader.ReadStartElement();
                        }
                    }
                    reader.ReadEndElement();
                }

                bool isStatusesEmpty = reader.IsEmptyElement;
                reader.ReadStartElement("Statuses");
                if (!isStatusesEmpty)
                {
                    KNStatuses knStatuses = m_knSystem.GetStatuses();
                    {

                        while (!reader.EOF && reader.Name == "Status")
                        {
                            m_currentObjInfo.Reset(ImpExpInfoType.Status);
                            if (m_abort)
                            {
                                PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
                                return;
                            }
                            KNStatus knStatus = reader.ReadStatus();
                            string strId = knStatus.ID;
                            knStatus.ID = m_knSystem.UnassignedId;
                            m_currentObjInfo.objName = knStatus.DisplayName;
                            SendMessage(m_hwndBuddy, MSG_OPERATION_STATUSMSG, 0, 0);

                            // Statuses are matched by display name alone. A status of the same
                            // name is reused as it is, with no property comparison and no
                            // renaming.
                            KNStatus matchingType = knStatuses.GetStatusByName(knStatus.DisplayName);
                            if (matchingType == null)
                            {
                                if (!isAdmin)
                                {
                                    PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 2, 0);
                                    return;
                                }

                                matchingType = knStatuses.Add(knStatus, false);
                                SendMessage(m_hwndBuddy, MSG_OPERATION_DATA, 0, 0);
                            }

                            // Status "0" keeps its preset mapping unless the export itself
                            // contains a status with that ID.
                            idsForStatuses[strId] = matchingType.ID;
                            reader.ReadStartElement();
                        }
                    }
                    reader.ReadEndElement();
                }

                // Optional section, tested by name instead of with ReadStartElement. Older exports
                // without it go straight to Maps.
                if (!reader.EOF && reader.Name == "Documents")
                {
                    //---Import Documents
                    bool isDocsEmpty = reader.IsEmptyElement;
                    // RootDir is kept for GetTargetProject, which places each map under the
                    // subfolder its Path has below this root. When the section is missing,
                    // documentsPath stays empty.
                    documentsPath = reader.GetAttribute("RootDir");
                    
                    reader.ReadStartElement("Documents");

                    var archiveFileName = m_filePath + ".aam";  // should match name in DoExport
                    var guidMapFile = m_filePath + ".guid";     // should match name in DoExport

                    // Non-empty only when an existing GUID map was moved aside, and then it is the
                    // name to restore from after the import.
                    string tempFilename = "";
                    // The archive import runs only when the ".aam" file exists beside the export
                    // file; otherwise only legacy Document elements are processed.
                    if (File.Exists(archiveFileName))
                    {
                        // move an existing GUID map aside, it is restored once the archive has been imported
                        if (File.Exists(guidMapFile))
                        {
                            // A random GUID name in the same directory keeps the backup from
                            // colliding with other files, and a move within one directory stays
                            // cheap.
                            tempFilename = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(guidMapFile), string.Format("{0}.bak", Guid.NewGuid()));
                            try
                            {
                                File.Move(guidMapFile, tempFilename);
                            }
                            catch (UnauthorizedAccessException e)
                            {
                                // The localized text receives the directory as its format
                                // argument. The abort is sent synchronously, and the finally block
                                // then closes the reader.
                                string s = string.Format(m_parentForm.LocalizedResourceManager.GetLocalizedString("txtErrorFileWriteRequired"), System.IO.Path.GetDirectoryName(guidMapFile));
                                SetLastErrorMsg(s);
                                // notify use to add read/write permission to the directory or report the error message.
                                SendMessage(m_hwndBuddy, MSG_OPERATION_ABORT, -1, 0);
                                return;
                            }
                        }
                        else
                        {
                            // verify that the GUID map file can be written to the directory
                            try
                            {
                                // The GUID map is read from this path after DoImport. Creating and
                                // deleting an empty file first proves that the directory is
                                // writable before the long import starts.
                                using (var s = File.Create(guidMapFile))
                                {
                                    // nothing to do here, just creating file
                                }
                                File.Delete(guidMapFile);
                            }
                            catch (UnauthorizedAccessException e)
                            {
                                string s = string.Format(m_parentForm.LocalizedResourceManager.GetLocalizedString("txtErrorFileWriteRequired"), System.IO.Path.GetDirectoryName(guidMapFile));
                                SetLastErrorMsg(s);
                                // notify use to either select an alternative directory (with write permission) or add read/write permission to the directory
                                SendMessage(m_hwndBuddy, MSG_OPERATION_ABORT, -1, 0);
                                return;
                            }
                        }


                        // Imports the archive into the target project's number and storage,
                        // forwarding the ImportDocuments flag. On failure the repository's own
                        // error text is shown.
                        if (!m_knSystem.Repository.DoImport(archiveFileName, projectIdTargetRoot , m_knProject.StorageId, ImportDocuments))
                        {
                            var s = m_knSystem.Repository.GetLastImpExpError();
                            SetLastErrorMsg(s);
                            // notify use to add read/write permission to the directory or report the error message.
                            SendMessage(m_hwndBuddy, MSG_OPERATION_ABORT, -1, 0);
                            return;
                        }

                        // read ID map
                        if(ImportDocuments && File.Exists(guidMapFile))
                            ReadGuidMap(guidMapFile, idsForDocsGuids);

                        // restore filename
                        try
                        {
                            // Removes the map produced by this import and moves any backup back
                            // into place. Exceptions here are swallowed, so cleanup never ends the
                            // import.
                            File.Delete(guidMapFile);
                            if (!string.IsNullOrEmpty(tempFilename))
                                File.Move(tempFilename, guidMapFile);
                        }
                        catch (Exception e)
                        {
                        }

                    }

                    // legacy pre-6.1 documents assigned to maps
                    if (!isDocsEmpty)
                    {
                        // Each Document element carries an ID and an optional Relations child. It
                        // is translated into a target document through the GUID map.
                        while (!reader.EOF && reader.Name == "Document")
                        {
                            m_currentObjInfo.Reset(ImpExpInfoType.Document);
                            if (m_abort)
                            {
                                PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
                                return;
                            }
                            // Upper-cased to match the upper-cased keys written by ReadGuidMap and
                            // by the map DocID handling.
                            string docId = reader.GetAttribute("ID").ToUpper();

                            reader.ReadStartElement();

                            string xRelations = null;
                            if (!reader.EOF && reader.Name == "Relations")
                            {
                                if (ImportDocuments == false)
                                {
                                    // Skip consumes the whole Relations element, leaving the
                                    // reader where the else branch also ends up after its own
                                    // ReadEndElement.
                                    reader.Skip();
                                }
                                else
                                {
                                    XmlReader relationsReader;
                                    // The subtree reader captures the inner XML of Relations as a
                                    // string. After it closes, the main reader sits on
                                    // </Relations>, which the next ReadEndElement consumes.
                                    relationsReader = reader.ReadSubtree();
                                    try
                                    {
                                        relationsReader.Read(); // Read the start tag.
                                        xRelations = relationsReader.ReadInnerXml(); //Reads all child connection elements
                                        relationsReader.Close();
                                    }
                                    finally
                                    {
                                        relationsReader.Dispose();
                                    }
                                    reader.ReadEndElement();
                                }

                                // In both branches this closes the enclosing Document element.
                                reader.ReadEndElement();
                            }

                            if (ImportDocuments)
                            {
                                SendMessage(m_hwndBuddy, MSG_OPERATION_STATUSMSG, 0, 0);
                                // A document already mapped, for example one seen earlier in the
                                // file, is not processed again.
                                if (!idsForDocs.ContainsKey(docId))
                                {
                                    // With an archive and a non-empty GUID map, a document missing
                                    // from the map is skipped. In every other case the import
                                    // aborts with errScriptFileNotFound.
                                    if (!idsForDocsGuids.ContainsKey(docId))
                                    {
                                        // if the internal script file was run we could not determine the mapping file, so we search for
                                        // the non-GUIDed yet renamed artefacts
                                        if (File.Exists(archiveFileName) && idsForDocsGuids.Count != 0)
                                            continue;

                                        // verify error state so that a user may pick another
                                        SetLastErrorMsg(m_parentForm.LocalizedResourceManager.GetLocalizedString("errScriptFileNotFound"));
                                        SendMessage(m_hwndBuddy, MSG_OPERATION_ABORT, -1, 0);
                                        return;
                                    }

                                    // Only the new GUID is known at this point; the name is taken
                                    // from the repository document resolved from it.
                                    KNDocument doc = new KNDocument();
                                    doc.ID = idsForDocsGuids[docId];

                                    var repoDoc = m_knSystem.Repository.RepositoryDocFromKNDocument(doc);
                                    // Relations are rewritten with the old-to-new GUID map so they
                                    // point at imported documents. xRelations is null when the
                                    // Document had no Relations element.
                                    repoDoc.UpdateRelations(xRelations, idsForDocsGuids);

                                    m_currentObjInfo.objName = repoDoc.Name;
                                    doc.Name = repoDoc.Name;
                                    // Stored so that ReadBlock can attach blocks to this document.
                                    idsForDocs[docId] = doc;
                                    SendMessage(m_hwndBuddy, MSG_OPERATION_DATA, 0, 0);
                                }
                            }
                        }

                        reader.ReadEndElement();

                        // finish off progress
                        if (ImportDocuments)
                        {
                            param.ulCode = 5; // AANOTIFY_FILEPERCENTAGE
                            param.lParentNo = projectIdTargetRoot;
                            param.lItemNo = 0;
                            ImportExport.aaApi_SendNotifyMessage(ref param);
                        }
                    }
                }

                // Maps is read without an emptiness check, so it must have children and an end
                // tag. It holds MapInfo entries, then Blocks, then MapsData.
                reader.ReadStartElement("Maps");
                {
                    // Nodes are re-read from this cache after each change, so every map node
                    // reflects the saved state.
                    KNNodeCache nodeCache = m_knSystem.GetNodeCache();

                    while (!reader.EOF && reader.Name == "MapInfo")
                    {
                        m_currentObjInfo.Reset(ImpExpInfoType.DependencyMap);
                        if (m_abort)
                        {
                            PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
                            return;
                        }
                        string strMapName = reader.GetAttribute("Name");
                        string strMapId = reader.GetAttribute("ID");
                        string strMapDocId = reader.GetAttribute("DocID");
                        // Upper-cased so that it matches the legacy document keys in idsForDocs.
                        if (strMapDocId != null && strMapDocId.Length > 0)
                            strMapDocId = strMapDocId.ToUpper();
                        string path = reader.GetAttribute("Path");
                        // Example: RootDir "\Root" and Path "\Root\A\B" place the map in subfolder
                        // B under A below the target project, creating either one when missing. A
                        // null result falls back to the target project.
                        KNProject targetProject = GetTargetProject(m_knSystem, m_knProject, documentsPath, path);
                        if (targetProject == null)
                            targetProject = m_knProject;

                        m_currentObjInfo.objName = strMapName;
                        SendMessage(m_hwndBuddy, MSG_OPERATION_STATUSMSG, 0, 0);
                        // The design view gets the map name as its name and "designview\<name>" as
                        // its second argument, in the target project's repository.
                        KNDesignMap map = targetProject.AddDesignView(strMapName
                            , string.Format(@"designview\{0}", strMapName)
                            , targetProject.RepositoryReference);

                        // A map that cannot be created or loaded ends the import with
                        // MSG_OPERATION_DONE rather than an abort, after the error data is sent.
                        if (map == null)
                        {
                            SetLastErrorMsg();
                            SendMessage(m_hwndBuddy, MSG_OPERATION_DATA, OPERATION_CREATEPWDOC, 0);
                            SendMessage(m_hwndBuddy, MSG_OPERATION_DONE, 0, 0);
                            return;
                        }

                        KNDocument doc = map.Document;
                        // The document's project is pointed at the target project's repository
                        // before Load reads it.
                        map.Document.Project.RepositoryReference = targetProject.RepositoryReference;

                        if (!map.Load(doc))
                        {
                            SetLastErrorMsg();
                            SendMessage(m_hwndBuddy, MSG_OPERATION_DATA, OPERATION_CREATEPWDOC, 0);
                            SendMessage(m_hwndBuddy, MSG_OPERATION_DONE, 0, 0);
                            return;
                        }

                        // Keyed by the exported map ID, which is the ID Block elements and Map
                        // elements refer to.
                        importedDesignViews[strMapId] = map;
                        if (!string.IsNullOrEmpty(strMapDocId))
                            idsForDocs[strMapDocId] = map.Document;

                        reader.ReadStartElement();
                    }
                    reader.ReadEndElement();

                    bool isBlocksEmpty = reader.IsEmptyElement;
                    reader.ReadStartElement("Blocks");
                    if (!isBlocksEmpty)
                    {
                        KNNodeTypes blockNodeTypes = m_knSystem.GetNodeTypes();
                        ApplicationLinkers applicationLinkers = m_knSystem.GetApplicationLinkers();
                        while (!reader.EOF && reader.Name == "Block")
                        {
                            m_currentObjInfo.Reset(ImpExpInfoType.Block);
                            if (m_abort)
                            {
                                PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
                                return;
                            }
                            List<KNBlockDynamicLook> blockConditionLooks = null;
                            KNParameters blockTransferParams = null;
                            List<string> mapList = null;
                            bool duplicateBlock;
                            string condition = "";
                            string conditionName = "";
                            // ReadBlock translates type, status and document references through
                            // the dictionaries. It returns by ref the condition, the conditional
                            // looks, the list of exported map IDs, the transfer parameters and
                            // whether the block is a duplicate.
                            KNNode block = reader.ReadBlock(blockNodeTypes, idsForBlockTypes, idsForStatuses,
                                ref idsForRenamedBlocks, ref transferredParams, ref conditionName, ref condition, ImportDocuments, idsForDocs,
                                ref blockConditionLooks, ref mapList, ref blockTransferParams, out duplicateBlock);
                            m_currentObjInfo.objName = block.ShortText;
                            SendMessage(m_hwndBuddy, MSG_OPERATION_STATUSMSG, 0, 0);
                            // OwnerID held an exported map ID and is turned into the new map's ID.
                            // An owner that was not imported is cleared rather than left dangling.
                            if (!string.IsNullOrEmpty(block.OwnerID))
                            {
                                if (importedDesignViews.ContainsKey(block.OwnerID))
                                    block.OwnerID = importedDesignViews[block.OwnerID].ID;
                                else
                                    block.OwnerID = "";
                            }

                            if (!ImportDocuments)
                                block.LegacyObject = null;

                            if (block.LegacyObject != null)
                            {
                                // The legacy object's type is resolved by name against the target
                                // system's application linkers.
                                var type = applicationLinkers.GetLegacyTypeForLinker(block.LegacyObject.LegacyObjectType.Name);
                                block.LegacyObject.LegacyObjectType = type;
                            }

                            string blockId = block.ID;
                            // The exported ID is captured before the block's ID is replaced,
                            // because every dictionary uses exported IDs as keys.
                            importedBlocks[blockId] = mapList;

                            // True when this exported ID already received a target node ID, so the
                            // block is added under that ID; otherwise ResetID lets the first
                            // AddNode assign one.
                            bool isNewId = false;
                            if (idsForBlocks.ContainsKey(block.ID))
                            {
                                isNewId = true;
                                block.ID = idsForBlocks[block.ID];
                            }
                            else
                            {
                                block.ResetID();
                            }
                            if (block != null)
                            {
                                // Adds the block to every map it belongs to. Each ID must come
                                // from a MapInfo entry, or the lookup throws KeyNotFoundException
                                // and the outer catch reports it.
                                foreach (string id in mapList)
                                {
                                    m_currentObjInfo.Reset(ImpExpInfoType.Block);
                                    if (m_abort)
                                    {
                                        PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
                                        return;
                                    }
                                    KNDesignMap map = importedDesignViews[id];
                                    // AddNode returns an index that is used straight away to fetch
                                    // the created map node.
                                    int nodeInputId = map.Nodes.AddNode(block);
                                    KNDesignMapNode node = map.Nodes[nodeInputId];
                                    node.Duplicated = duplicateBlock;
                                    // Group blocks also get an empty node group under the same ID.
                                    // The Groups part of MapsData later fills it with members.
                                    if (node.KNNode.NodeType.IsGroup)
                                    {
                                        KNDesignMapNodeGroup group = new KNDesignMapNodeGroup(map);
                                        group.ID = node.KNNode.ID;
                                        map.NodeGroups.Add(ref group);
                                    }
                                    // The first map records the new node ID. Later maps reuse it
                                    // through block.ID, so a block shared by several maps keeps a
                                    // single ID.
                                    if (isNewId == false)
                                    {
                                        idsForBlocks[blockId] = node.KNNode.ID;
                                        block.ID = node.KNNode.ID;
                                        isNewId = true;
                                    }
                                    // Stored once per exported block and applied later through
                                    // AddCondition; later maps overwrite it with the same pair.
                                    if (!string.IsNullOrEmpty(condition))
                                        conditions[blockId] = new string[] { conditionName, condition };

                                    // include, update param id
                                    if (blockTransferParams != null && blockTransferParams.Count > 0)
                                    {
                                        foreach (KNParameter tranferredParam in blockTransferParams)
                                        {
                                            // match the KNParameter
                                            foreach (KNParameter parm in node.KNNode.Parameters)
                                            {
                                                // Only default parameters with the same name as the
                                                // transferred one qualify. The first match records
                                                // the old-to-new parameter ID for later rewrites,
                                                // and its value is copied unless it is read-only.
                                                if (!parm.IsDefault || parm.Name != tranferredParam.Name)
                                                    continue;

                                                idsForRenamedBlocks[tranferredParam.ID] = parm.ID;
                                                if (parm.IsReadOnly)
                                                    break;

                                                parm.Value = tranferredParam.Value;
                                                break;
                                            }
                                        }
                                        // Saves the node with the copied parameter values before
                                        // the cache refresh below.
                                        node.KNNode.CreateNewVersion(false, new ArrayList());
                                    }

                                    // Replaces the map node's data with the node as re-read from
                                    // the cache.
                                    node.Update(nodeCache.GetNode(node.KNNode.ID, false, true), true);
                                    if (blockConditionLooks != null)
                                    {
                                        if (!conditionalLookItems.ContainsKey(node.KNNode.ID))
                                            conditionalLookItems[blockId] = blockConditionLooks;
                                    }
                                }
                            }
                            // Counts Block elements, not map placements, for the progress record.
                            m_currentObjInfo.blockCount++;
                        }
                        reader.ReadEndElement();
                    }

                    bool isMapsDataEmpty = reader.IsEmptyElement;
                    reader.ReadStartElement("MapsData");
                    if (!isMapsDataEmpty)
                    {
                        while (!reader.EOF && reader.Name == "Map")
                        {
                            m_currentObjInfo.Reset(ImpExpInfoType.DependencyMap);
                            if (m_abort)
                            {
                                PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
                                return;
                            }
                            // Each Map element must name a map created from MapInfo, or the lookup
                            // throws and the outer catch reports it.
                            string strMapId = reader.GetAttribute("ID");
                            KNDesignMap map = importedDesignViews[strMapId];
                            string rootID = reader.GetAttribute("Root");
                            // Root holds an exported block ID. It is translated only when that
                            // block was imported; otherwise AutomaticRoot keeps its value.
                            if (!string.IsNullOrEmpty(rootID) && idsForBlocks.ContainsKey(rootID))
                            {
                                map.AutomaticRoot = idsForBlocks[rootID];
                            }
                            m_currentObjInfo.objName = map.Name;
                            SendMessage(m_hwndBuddy, MSG_OPERATION_STATUSMSG, 0, 0);

                            bool isEmpty = reader.IsEmptyElement;
                            reader.ReadStartElement("Map");
                            if (!isEmpty)
                            {
                                bool isLinksEmpty = reader.IsEmptyElement;
                                reader.ReadStartElement("Links");
                                if (!isLinksEmpty)
                                {
                                    KNLinkTypes linkTypes = m_knSystem.GetLinkTypes();
                                    while (!reader.EOF && reader.Name == "Link")
                                    {
                                        if (m_abort)
                                        {
                                            PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
                                            return;
                                        }
                                        // ReadLink translates the link type. Both endpoint IDs are
                                        // then replaced with the node IDs assigned in the Blocks
                                        // section, so a link to a block that was not imported
                                        // throws.
                                        KNLink link = reader.ReadLink(linkTypes, idsForLinkTypes);
                                        link.ToNodeID = idsForBlocks[link.ToNodeID];
                                        link.FromNodeID = idsForBlocks[link.FromNodeID];
                                        map.Links.Add(link, false, false);
                                        m_currentObjInfo.linkCount++;
                                        reader.ReadStartElement();
                                    }
                                    reader.ReadEndElement();
                                }

                                bool isGroupsEmpty = reader.IsEmptyElement;
                                reader.ReadStartElement("Groups");
                                if (!isGroupsEmpty)
                                {
                                    while (!reader.EOF && reader.Name == "Group")
                                    {
                                        if (m_abort)
                                        {
                                            PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
                                            return;
                                        }
                                        string strId=null;
                                        List<string> nodeList;
                                        List<KeyValuePair<string,string>> linkList;
                                        reader.ReadGroup(ref strId, out nodeList, out linkList);
                                        // Links must be in the map before groups are read, because
                                        // group membership looks links up by their translated
                                        // endpoints. The group object itself was created when the
                                        // group block was added.
                                        KNDesignMapNode groupNode = map.Nodes[idsForBlocks[strId]];
                                        KNDesignMapNodeGroup group = map.NodeGroups[idsForBlocks[strId]];
                                        KNComponent component = null;
                                        // Component groups receive each member node and link
                                        // twice, once in the component and once in the plain
                                        // group.
                                        if (groupNode.KNNode.NodeType.IsComponent)
                                        {
                                            component = map.GetComponent(idsForBlocks[strId]);
                                        }

                                        foreach (string str in nodeList)
                                        {
                                            KNDesignMapNode node = map.Nodes[idsForBlocks[str]];
                                            if (component != null)
                                            {
                                                component.AddNode(node);
                                            }

                                            group.AddNode(node);
                                        }
                                        foreach (KeyValuePair<string, string> pair in linkList)
                                        {
                                            KNLink link = map.Links[idsForBlocks[pair.Key], idsForBlocks[pair.Value]];
                                            if (component != null)
                                            {
                                                component.AddLink(link);
                                            }
                                            group.AddLink(link);
                                        }
                                    }
                                    reader.ReadEndElement();
                                }

                                bool isViewsEmpty = reader.IsEmptyElement;
                                reader.ReadStartElement("Views");
                                if (!isViewsEmpty)
                                {
                                    while (!reader.EOF && reader.Name == "View")
                                    {
                                        if (m_abort)
                                        {
                                            PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
                                            return;
                                        }
                                        // ReadView receives idsForBlocks so that the view's node
                                        // references point at the new node IDs.
                                        KNDesignMapView view = reader.ReadView(map, idsForBlocks);
                                        map.Views.Add(view);
                                    }
                                    reader.ReadEndElement();
                                }

                                bool isDisplayPropertiesEmpty = reader.IsEmptyElement;
                                reader.ReadStartElement("DisplayProperties");
                                if (!isDisplayPropertiesEmpty)
                                {
                                    while (!reader.EOF && reader.Name == "BlockDisplayProperties")
                                    {
                                        if (m_abort)
                                        {
                                            PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
                                            return;
                                        }
                                        KNNodeDisplayProperty displayProperty = null;
                                        // Properties are copied field by field onto a new object
                                        // bound to the target node. An element without properties
                                        // or without a block ID changes nothing.
                                        string blockDisplayPropertyID = reader.ReadBlockDisplayProperties(ref displayProperty);
                                        if (displayProperty != null && !string.IsNullOrEmpty(blockDisplayPropertyID))
                                        {
                                            KNDesignMapNode node = map.Nodes[idsForBlocks[blockDisplayPropertyID]];
                                            KNNodeDisplayProperty displayProperty2 = new KNNodeDisplayProperty(node);
                                            displayProperty2.BorderColor = displayProperty.BorderColor;
                                            displayProperty2.BorderDashStyle = displayProperty.BorderDashStyle;
                                            displayProperty2.BorderWidth = displayProperty.BorderWidth;
                                            displayProperty2.BlockColor = displayProperty.BlockColor;
                                            displayProperty2.GradientColor = displayProperty.GradientColor;
                                            displayProperty2.GradientMode = displayProperty.GradientMode;
                                            displayProperty2.ShowGradient = displayProperty.ShowGradient;
                                            displayProperty2.Font = displayProperty.Font;
                                            displayProperty2.TextColor = displayProperty.TextColor;

                                            node.DisplayProperty = displayProperty2;
                                        }
                                    }
                                    reader.ReadEndElement();
                                }
                            }
                            reader.ReadEndElement();

                            // After each map, the progress record holds the map's node count and
                            // each legacy document's GUID and display name once, then
                            // MSG_OPERATION_DATA reports them.
                            m_currentObjInfo.blockCount = map.Nodes.Count;
                            foreach (KNDesignMapNode node in map.Nodes)
                            {
                                if (m_abort)
                                {
                                    PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
                                    return;
                                }

                                // Only nodes whose legacy object has a document with a display
                                // name are listed; documents already listed are skipped.
                                if (node.LegacyObject == null || node.LegacyObject.Document == null)
                                    continue;

                                if (node.LegacyObject.Document.DisplayName == null)
                                    continue;

                                if (m_currentObjInfo.documents.Contains(node.LegacyObject.Document.GuidID))
                                    continue;

                                m_currentObjInfo.documents.Add(node.LegacyObject.Document.GuidID, node.LegacyObject.Document.DisplayName);
                            }
                            SendMessage(m_hwndBuddy, MSG_OPERATION_DATA, 0, 0);
                        }

                        reader.ReadEndElement();
                    }
                    reader.ReadEndElement();

                    //---Transfer parameters
                    //---Update transfer parameters and conditions used for transfer 
                    foreach (string blockId in importedBlocks.Keys)
                    {
                        // Transfer parameters, conditions and looks can refer to parameters of
                        // other blocks. They are applied only now, when every map is loaded and
                        // idsForRenamedBlocks is complete.
                        List<string> ids = importedBlocks[blockId];
                        for (int i = 0; i < ids.Count; i++)
                        {
                            string id = ids[i];
                            KNDesignMap map = importedDesignViews[id];
                            KNDesignMapNode block = map.Nodes[idsForBlocks[blockId]];
                            // A block missing from one of its maps ends the import with data and
                            // done messages, as in the map creation failures.
                            if(block == null)
                            {
                                SendMessage(m_hwndBuddy, MSG_OPERATION_DATA, OPERATION_CREATEPWDOC, 0);
                                SendMessage(m_hwndBuddy, MSG_OPERATION_DONE, 0, 0);
                                return;
                            }
                            // The additions are made once, through the first map the block was
                            // added to. In its other maps the node only accepts the change.
                            if (i == 0)
                            {
                                if (transferredParams.ContainsKey(blockId))
                                {
                                    AddTransferredParam(map, block, blockId, transferredParams, idsForRenamedBlocks);
                                }
                                if (conditions.ContainsKey(blockId))
                                    AddCondition(block, blockId, idsForRenamedBlocks, conditions);
                                if (conditionalLookItems.ContainsKey(blockId))
                                    AddCondtionalLooks(block, blockId, idsForRenamedBlocks, conditionalLookItems);

                                // Saves the block with its added parameters, condition and looks,
                                // then refreshes the map node from the cache.
                                block.KNNode.CreateNewVersion(false, new ArrayList());
                                block.Update(nodeCache.GetNode(block.KNNode.ID, false, true), true);
                            }
                            else
                            {
                                block.AcceptNodeChange();
                            }
                        }
                    }

                    //---commit changes
                    foreach (KNDesignMap map in importedDesignViews.Values)
                    {
                        foreach (KNDesignMapNode node in map.Nodes)
                        {
                            node.KNNode.RevisionUpdateOnImport();
                            node.AcceptNodeChange();
                        }
                        map.Commit();

                        // must force server to remove local file copies for the document associated with the map so that next time the document is opened
                        // the data will be loaded from the database
                        if (map.Document != null)
                        {
                            var docId = map.Document.GuidID;
                            // Asks the server to delete local file copies of the map's document,
                            // using its GUID.
                            ImportExport.aaApi_GUIDPushDocumentToServer(ImportExport.DocPushFlags.AADMS_DOCPUSH_DELETE_FILES, ref docId, null);

                            ImportExport.AaDocItem item = default(ImportExport.AaDocItem);
                            ImportExport.aaApi_GetDocumentIdsByGUIDs(1, ref docId, ref item);
                        }
                    }

                    //---Finish progress bar
                    param.ulCode = 5; // AANOTIFY_FILEPERCENTAGE
                    param.lParentNo = projectIdTargetRoot;
                    param.lItemNo = 0;
                    ImportExport.aaApi_SendNotifyMessage(ref param);
                }
            }
            catch (Exception ex)
            {
                SetLastErrorMsg(ex.Message);
                SendMessage(m_hwndBuddy, MSG_OPERATION_DATA, OPERATION_CREATEPWDOC, 0);
                SendMessage(m_hwndBuddy, MSG_OPERATION_DONE, 0, 0);
                return;
            }
            finally
            {
                // Runs on every exit from the try, including the early returns after aborts.
                reader.Close();
            }
            // Sent after a successful run. An abort flagged after the last loop check still yields
            // a final MSG_OPERATION_ABORT.
            SendMessage(m_hwndBuddy, MSG_OPERATION_DONE, 0, 0);
            if(m_abort)
                PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
        }

        /// <summary>
        /// Walks the part of targetProjectNamePath that follows rootProjectNamePath, one
        /// backslash-separated folder at a time below rootProject. Each missing folder is created
        /// as it goes, and the deepest folder is returned. Returns null when the root text is not
        /// found in the target path or when no folder names follow it.
        /// </summary>
        KNProject GetTargetProject(KNSystem system, KNProject rootProject, string rootProjectNamePath, string targetProjectNamePath)
        {
            KNProject knProject = null;
            // An empty root path is found at index 0, so the whole target path is then split into
            // folders below rootProject.
            int pno = targetProjectNamePath.IndexOf(rootProjectNamePath);
            if (pno < 0)
                return knProject;

            string subFolderPath = targetProjectNamePath.Substring(rootProjectNamePath.Length);
            // RemoveEmptyEntries drops the leading separator and any doubled ones, so "\A\\B"
            // yields A and B.
            string[] subfolders = subFolderPath.Split(new char[] { '\\' }, StringSplitOptions.RemoveEmptyEntries);
            
            int repoId;
            
            int userId = ImportExport.aaApi_GetCurrentUserId();
            KNProject knParentFolder = rootProject;
            foreach (string subfolder in subfolders)
            {
                knProject = system.Repository.FindProjectSubFolderByName(knParentFolder, subfolder);
                if (knProject == null)
                {
                    // Creating a folder needs the parent's integer project number, derived from
                    // its GUID ID. The new folder uses the subfolder name for both name arguments,
                    // and is found again by name afterwards to obtain its project object.
                    Guid guid = new Guid(knParentFolder.ID);
                    int projIdParent;
                    ImportExport.aaApi_GetProjectIdsByGUIDs(1, ref guid, out projIdParent);
                    if (ImportExport.aaApi_CreateProject(out repoId, projIdParent, knParentFolder.StorageId, userId, 0, 0, 0, 0, subfolder, subfolder))
                    {
                        knProject = system.Repository.FindProjectSubFolderByName(knParentFolder, subfolder);
                    }
                }
                knParentFolder = knProject;
            }
            return knProject;
        }

        #region "TRANSFER PARAMS/CONDITIONING"
        /// <summary>
        /// Adds one parameter to the block for each exported transferred parameter whose new ID is
        /// known and present among the map's parameters. Each added parameter is a writable clone
        /// of the source parameter, without a default reference, taking Direction and Reference
        /// from the export. It is renamed to its TransferName when RenameParameterForTransfer
        /// returns true.
        /// </summary>
        void AddTransferredParam(KNDesignMap map, KNDesignMapNode block, string blockOldId, SortedDictionary<string, List<KNParameter>> transferredParams, SortedDictionary<string, string> parmIDs)
        {
            KNParameters allMapParms = map.GetAllParameters();
            foreach (KNParameter param in transferredParams[blockOldId])
            {
                if (!parmIDs.ContainsKey(param.ID))
                    continue;

                KNParameter parm = allMapParms[parmIDs[param.ID]];
                if (parm == null)
                    continue;

                KNParameter newParm = parm.Clone();
                newParm.DefaultIDRef = null;
                newParm.IsReadOnly = false;
                newParm.Direction = param.Direction;
                newParm.Reference = param.Reference;
                if (block.KNNode.RenameParameterForTransfer(map, newParm))
                    newParm.Name = newParm.TransferName;
                block.KNNode.Parameters.Add(newParm);
            }
        }

        void AddCondition(KNDesignMapNode block, string conditionNodeId, SortedDictionary<string, string> parmIDs, SortedDictionary<string, string[]> conditions)
        {
            // The pair holds the condition name first and the condition text second, as stored
            // while reading blocks.
            string[] condition = conditions[conditionNodeId];
            block.KNNode.ConditionName = condition[0];
            
            // transfer params in condition must be updated
            KNCondition newCondition = new KNCondition(condition[1], block.KNNode.Parameters);
            KNConditionSections sections = newCondition.ConditionSections;
            foreach (KNConditionSection section in sections)
            {
                if (m_abort)
                {
                    PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, 0, 0);
                    return;
                }
                // Each operand that references a parameter as "$id" gets the new ID. Assigning the
                // sections back rebuilds the condition text that is stored on the node.
                section.Operand1 = ReplaceParamID(section.Operand1, parmIDs);
                section.Operand2 = ReplaceParamID(section.Operand2, parmIDs);
            }
            newCondition.ConditionSections = sections;
            block.KNNode.Condition = newCondition.Condition;
        }

        void AddCondtionalLooks(KNDesignMapNode block, string condLookNodeId, SortedDictionary<string, string> parmIDs, SortedDictionary<string, List<KNBlockDynamicLook>> conditionalLookItems)
        {
            // Each stored look is recreated on the new node with its condition's parameter IDs
            // rewritten and its block color copied.
            List<KNBlockDynamicLook> conditionalLooks = conditionalLookItems[condLookNodeId];
            foreach (KNBlockDynamicLook conditionalLook in conditionalLooks)
            {
                KNBlockDynamicLook newCL = new KNBlockDynamicLook(block.KNNode);
                newCL.Condition = ReplaceParamIDInCondition(conditionalLook.Condition, parmIDs);
                newCL.BlockColor = conditionalLook.BlockColor;
                block.KNNode.ConditionalLooks.Add(newCL);
            }
        }

        //---
        static string ReplaceParamID(string text, SortedDictionary<string, string> parmIDs)
        {
            // Handles only operands that consist entirely of "$" plus an ID. Example: with 12
            // mapped to 40, "$12" becomes "$40", while "$99" without a mapping and "abc" come back
            // unchanged.
            string replacedString = text;
            if(text.StartsWith("$"))
            {
                string attrId = text.Substring(1);
                if(parmIDs.ContainsKey(attrId))
                {
                    replacedString = string.Format("${0}", parmIDs[attrId]);
                }
            }
            return replacedString;
        }

        //---
        static string ReplaceParamIDInCondition(string text, SortedDictionary<string, string> parmIDs)
        {
            // Replaces every "$id" that is followed by ")" with the mapped ID. Example: with 5
            // mapped to 9, "(($5) > 3)" becomes "(($9) > 3)". Text before each "$" never changes,
            // so earlier indices stay valid while the string grows or shrinks. Searching resumes
            // after the current "$", and the first "$" without a later ")" ends the loop.
            string replacedString = text;
            int dollarIndex = text.IndexOf("$");
            while(dollarIndex >= 0)
            {
                int endIndex = replacedString.IndexOf(")", dollarIndex);
                if (endIndex < 0)
                    break;
                string attrId = replacedString.Substring(dollarIndex + 1, endIndex - dollarIndex - 1);
                if (parmIDs.ContainsKey(attrId))
                    replacedString = string.Format("{0}{1}{2}", replacedString.Substring(0, dollarIndex + 1), parmIDs[attrId], replacedString.Substring(endIndex));
                dollarIndex = replacedString.IndexOf("$", dollarIndex + 1);
            }
            return replacedString;
        }
        #endregion

#region DOCS IMPORT RELATED
        // ReadGuidMap will read an ID mapping file created by the scripting engine when saving a dependency.
        // documentGuids may NOT contain items when the script is unable to be read by the engine.
        static void ReadGuidMap(string guidMapFName, SortedDictionary<string, string> documentGuids)
        {
            // Reads an INI-style file. Lines before an exact "[Documents]" line are ignored. After
            // it, each "old=new" line with exactly one "=" is stored with both sides upper-cased,
            // for example "ab=cd" as AB to CD. Other lines are skipped, and the first blank line
            // ends the section.
            string[] lines = File.ReadAllLines(guidMapFName);
            bool found = false;
            char[] deliminators = { '=' };
            string[] splits;

            foreach (var line in lines)
            {
                if (@"[Documents]" == line)
                {
                    found = true;
                    continue;
                }

                if (!found)
                    continue;

                if (string.IsNullOrEmpty(line.Trim()))
                    return;

                splits = line.Split(deliminators);
                if (splits != null && splits.Length == 2)
                {
                    documentGuids[splits[0].ToUpper()] = splits[1].ToUpper();
                }
            }   
        }
#endregion
        //---
        public override void RunTheTask()
        {
            // The session is taken on the calling thread before the worker starts, and ImportProc
            // restores it first. The method returns at once; results arrive as window messages.
            GetPWSession();
            m_currentThread = new Thread(new ThreadStart (ImportProc));			
			m_currentThread.Start ();
        }

        //---
        public override void OnSyncOperation(ref System.Windows.Forms.Message msg)
        {
            // Runs on the thread that handles the synchronous message. Only the
            // OPERATION_CREATEPWDOC request is answered, with ImportDocumentFromFile's result
            // placed in msg.Result for the sender.
            if (OPERATION_CREATEPWDOC == msg.WParam.ToInt32())
            {
                msg.Result = (IntPtr)m_knSystem.Repository.ImportDocumentFromFile(m_projectToImport, m_fileToImport);
            }
        }
    }
}
