/*
 * Exports a set of selected design maps in two background stages that share one MapData object.
 * RunPrepareData starts ReadingProc, which walks each selected map and collects maps, nodes, node
 * types, statuses, link types and linked repository documents. It also queues further maps that
 * the collected ones depend on. RunTheTask then starts ExportProc, which checks that every
 * collected folder path lies under the root project and asks the repository to write a ".aam"
 * package. It then writes the map data as XML to the target file. Both stages report progress,
 * prompts and aborts as messages to m_hwndBuddy and stop when the shared m_abort flag is set.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using DranoTo;

namespace DmxImportExport
{
    /// <summary>
    /// Holds the selection passed in at construction and the MapData built from it; RunPrepareData
    /// must complete before RunTheTask, because ExportProc only reads what ReadingProc collected.
    /// </summary>
    public class ExportProcessor : OperationProcessor
    {
        #region Protected data

        /// <summary>
        /// An empty array makes ReadingProc abort at once with Result.EmptyData.
        /// </summary>
        protected KNDocument[] m_documents; // input data of the selected documents
        protected KNProject m_rootProject; // input data of the selected project

        #endregion

        #region Private data

        /// <summary>
        /// Replaced with a fresh instance at the start of each ReadingProc run;
        /// CheckExportDataStatus later removes out-of-root documents from it before ExportProc
        /// exports.
        /// </summary>
        private MapData m_mapsData = new MapData();
        /// <summary>
        /// ExportProc writes the XML here and the repository package to this same path with ".aam"
        /// appended.
        /// </summary>
        public string m_strTargetFilename = "";

        /// <summary>
        /// When true, maps that own nodes of a selected map are queued and collected too; when
        /// false, those nodes are re-owned by a selected map instead.
        /// </summary>
        private bool m_appendMapList = true;
        /// <summary>
        /// When false, ReadingProc skips legacy documents and ExportProc exports only the maps' own
        /// documents.
        /// </summary>
        private bool m_exportDocuments = true;

        #endregion

        #region Construction

        public ExportProcessor(KNSystem knSystem, KNProject rootProject, KNDocument[] documents)
        {
            m_knSystem = knSystem;
            m_rootProject = rootProject;
            m_documents = documents;
        }

        #endregion

        #region Overrides
        #region Public properties

        /// <summary>
        /// True only when no abort was requested and ReadingProc stored at least one map.
        /// </summary>
        public bool DataIsCollected
        {
            get
            {
                return !m_abort && m_mapsData != null && m_mapsData.maps != null && m_mapsData.maps.Count > 0;
            }

        }

        public bool AppendMapList
        {
            get
            {
                return m_appendMapList;
            }
            set
            {
                m_appendMapList = value;
            }
        }

        public bool ExportDocuments
        {
            get
            {
                return m_exportDocuments;
            }
            set
            {
                m_exportDocuments = value;
            }
        }

        #endregion Public properties

        #region Data filling stage

        /// <summary>
        /// Runs on the worker thread started by RunPrepareData; each exit path posts an abort, or
        /// sends MSG_OPERATION_DONE once all queued maps are read.
        /// </summary>
        private void ReadingProc()
        {
            if (m_documents.Length == 0)
            {
                PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, (int)Result.EmptyData, 0);
                return;
            }

            // Pairs with GetPWSession, which RunPrepareData calls on the starting thread before
            // this method runs on the new one.
            SetPWSession();

            m_mapsData = new MapData();
            m_mapsData.skipDocuments = !ExportDocuments;

            // Fetched once so node statuses can be looked up by name inside the node loop.
            KNStatuses statuses = m_knSystem.GetStatuses();

            // first we need to locate all the other maps
            List<KNDocument> docs = new List<KNDocument>();
            // Maps the ID of an owner map outside the list to the first selected map that met one
            // of its nodes. For example, if nodes n1 and n2 of selected map A are owned by
            // unlisted map X, the entry becomes X→A and both nodes are re-owned by A.
            SortedDictionary<string, string> topMapsNodeOwners = new SortedDictionary<string, string>();
            // ID of the first container map met; later container-owned nodes are all moved under
            // this one map.
            string dummyMapId = null;
            bool missingLegacyDocument = false;
            // The same constant is passed as the buffer length to aaApi_GetProjectNamePath2, so
            // the path is limited to the buffer's capacity.
            StringBuilder pathNameBuffer = new StringBuilder(WM_USER);
            int rootProjectId = 0;
            if (m_rootProject == null)
            {
                PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, (int)Result.ProjectNotFound, 0); // root project
                return;
            }

            // Each of the three root project lookups (null project, GUID-to-ID, ID-to-path) aborts
            // with ProjectNotFound if it fails.
            Guid guid = new Guid(m_rootProject.ID);
            if (!ImportExport.aaApi_GetProjectIdsByGUIDs(1, ref guid, out rootProjectId))
            {
                PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, (int)Result.ProjectNotFound, 0); // root project
                return;
            }
            bool pathFound = ImportExport.aaApi_GetProjectNamePath2(rootProjectId, false, '\\', pathNameBuffer, WM_USER);
            if (!pathFound)
            {
                PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, (int)Result.ProjectNotFound, 0); // root project
                return;
            }
            m_mapsData.rootProjectPath = pathNameBuffer.ToString();
            m_mapsData.rootProjectId = rootProjectId;

            // Copied into a List because maps discovered below are appended while it is being
            // walked.
            foreach (KNDocument doc in m_documents)
            {
                docs.Add(doc);
            }
            // An index loop is used instead of foreach because docs grows during the loop, and
            // changing a List under a foreach enumerator throws; appended maps are reached by
            // later iterations.
            for (int i = 0; i < docs.Count; i++)
            {
                KNDocument doc = docs[i];
                if (m_abort)
                {
                    PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, (int)Result.Ok, 0);
                    return;
                }

                m_currentObjInfo.Reset(ImpExpInfoType.DependencyMap);
                m_currentObjInfo.objName = doc.Name;
                SendMessage(m_hwndBuddy, MSG_OPERATION_STATUSMSG, 0, 0);

                KNDesignMap currentMap = new KNDesignMap();
                // The latest version is fetched before loading; a map that fails the load test is
                // reported and skipped, while the read goes on.
                m_knSystem.Repository.GetLatestVersion(doc, true);
                if (currentMap.LoadAntTestStatus(doc) != KNDesignMapLoadStatus.Valid)
                {
                    SetLastErrorMsg(m_parentForm.LocalizedResourceManager.GetLocalizedString("InvalidMap"));
                    SendMessage(m_hwndBuddy, MSG_OPERATION_DATA, (int)Result.DataAcquisitionFailure, 0);
                    continue;
                }
                // Keyed by map ID, so a map reached twice keeps one entry.
                m_mapsData.maps[currentMap.ID] = currentMap;
                if (currentMap.Document != null)
                {
                    RepositoryDoc repDoc = m_knSystem.Repository.RepositoryDocFromKNDocument(currentMap.Document);
                    if (repDoc == null)
                    {
                        PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, (int)Result.DocumentNotFound, 0);
                        return;
                    }
                    string folderPath = repDoc.FolderPath;
                    if (string.IsNullOrEmpty(folderPath))
                    {
                        PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, (int)Result.DocumentNotFound, 0);
                        return;
                    }
                    // documentPaths mixes map IDs and document GUID strings as keys;
                    // CheckExportDataStatus tells them apart by looking in documents first and
                    // then in maps.
                    m_mapsData.documentPaths[currentMap.ID] = folderPath;
                }

                foreach (KNDesignMapNode node in currentMap.Nodes)
                {
                    if (m_abort)
                    {
                        PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, (int)Result.Ok, 0);
                        return;
                    }

                    if (node.KNNode != null)
                    {
                        KNClient client = m_knSystem.GetClient();
                        if (node.KNNode.OwnerID != currentMap.ID)
                        {
                            // go check the owner of the node, most likely a map.
                            KNDesignMap ownerMap = client.GetDesignMapByID(node.KNNode.OwnerID);
                            if (ownerMap != null)
                            {
                                // The first container met becomes the dummy map, and its nodes
                                // already carry its ID. Nodes of any later container are
                                // re-pointed to it, so all container-owned nodes end up under one
                                // map.
                                if (ownerMap.IsContainer)
                                {
                                    // this is the system map, shouldn't be imported independently,
                                    // but should import in the context of the node/rule inheritance
                                    if (string.IsNullOrEmpty(dummyMapId))
                                    {
                                        dummyMapId = ownerMap.ID;
                                        ownerMap.Name = "_SystemMap.dmx"; // trick to by pass the checking of ".dmx" so that we can import a dummy map
                                        m_mapsData.maps[ownerMap.ID] = ownerMap;
                                    }
                                    else
                                    {
                                        node.KNNode.OwnerID = dummyMapId;
                                    }
                                }
                                else if (ownerMap.Document != null && !MapInList(docs, ownerMap.Document.ID))
                                {
                                    // A queued map gets its own pass of the outer loop, so its
                                    // nodes and links are collected as well.
                                    if (AppendMapList)
                                    {
                                        // the map not captured on the list yet, add this one so that it can be processed.
                                        docs.Add(ownerMap.Document);
                                    }
                                    else
                                    {
                                        if (!topMapsNodeOwners.ContainsKey(node.KNNode.OwnerID))
                                        {
                                            // this to make sure multiple nodes adopt the maps that are
                                            // no in the map list all get adopted by the same top map. 
                                            topMapsNodeOwners[node.KNNode.OwnerID] = currentMap.ID;
                                        }
                                        // adopt the top map's owning all the nodes whose owner map is not in the
                                        // item list
                                        if (!m_mapsData.originalNodeOwners.ContainsKey(node.KNNode.ID))
                                        {
                                            m_mapsData.originalNodeOwners[node.KNNode.ID] = node.KNNode.OwnerID;
                                        }
                                        node.KNNode.OwnerID = topMapsNodeOwners[node.KNNode.OwnerID];
                                    }
                                }
                            }
                        }
                        // Each node type is stored once, together with every status it allows, so
                        // the export carries statuses that no node currently uses.
                        if (!m_mapsData.nodeTypes.ContainsKey(node.KNNode.NodeType.ID))
                        {
                            KNNodeType nodeType = node.KNNode.NodeType;
                            m_mapsData.nodeTypes[node.KNNode.NodeType.ID] = node.KNNode.NodeType;
                            foreach (KNStatus status1 in nodeType.AllowedStatusList)
                            {
                                if (!m_mapsData.statuses.ContainsKey(status1.ID))
                                {
                                    m_mapsData.statuses[status1.ID] = status1;
                                }
                            }
                        }
                        if (!string.IsNullOrEmpty(node.KNNode.Status))
                        {
                            // The status is looked up by name; a name with no match yields null
                            // and is skipped.
                            KNStatus status = statuses[node.KNNode.Status];
                            if (status != null && !m_mapsData.statuses.ContainsKey(status.ID))
                            {
                                m_mapsData.statuses[status.ID] = status;
                            }
                        }

                        if (ExportDocuments && node.LegacyObject != null)
                        {
                            if (node.LegacyObject.Document == null)
                            {
                                // The read continues; the user is asked once, after all maps are
                                // read, whether to go on without these documents.
                                missingLegacyDocument = true;
                            }
                            else if("DesignMap" == node.LegacyObject.Document.DocumentType )
                            {
                                // need to check the doc id and see if this node has the owning map, if the map is not in the doc list, add the doc
                                if (!MapInList(docs, node.LegacyObject.Document.ID))
                                {
                                    // A design map document linked from a node is queued like an
                                    // owner map, even when AppendMapList is false.
                                    docs.Add(node.LegacyObject.Document);
                                }
                            }
                            else
                            { 
                                // Upper-cased so the key has the same form as referenced document
                                // IDs, which are upper-cased below before lookup.
                                string docGuidString = node.LegacyObject.Document.GuidID.ToString().ToUpper();
                                if (!m_currentObjInfo.documents.ContainsKey(docGuidString))
                                {
                                    m_currentObjInfo.documents[docGuidString] = node.LegacyObject.Document.DisplayName;
                                }
                                // Each document is resolved once; a document the repository cannot
                                // resolve aborts the whole read with DocumentNotFound.
                                if (!m_mapsData.documents.ContainsKey(docGuidString))
                                {
                                    RepositoryDoc reposDoc = m_knSystem.Repository.RepositoryDocFromKNDocument(node.LegacyObject.Document);
                                    if (reposDoc == null)
                                    {
                                        PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, (int)Result.DocumentNotFound, 0);
                                        return;
                                    }
                                    m_mapsData.documents[docGuidString] = reposDoc;
                                    if (!m_mapsData.documentPaths.ContainsKey(docGuidString))
                                    {
                                        m_mapsData.documentPaths[docGuidString] = reposDoc.FolderPath;
                                    }

                                    // Only direct references are added: a referenced document's
                                    // own references are not walked.
                                    ArrayList refDocs = reposDoc.ReferencedRepositoryDocs;
                                    if (refDocs != null)
                                    {
                                        for (int refIdx = 0; refIdx < refDocs.Count; refIdx++)
                                        {
                                            string refDocId = ((RepositoryDoc)refDocs[refIdx]).ID.ToUpper();
                                            if (!m_mapsData.documents.ContainsKey(refDocId))
                                            {
                                                RepositoryDoc refDoc = ((RepositoryDoc)refDocs[refIdx]);
                                                m_mapsData.documents[refDocId] = refDoc;
                                                m_currentObjInfo.documents[refDocId] = refDoc.Name;
                                                if (!m_mapsData.documentPaths.ContainsKey(refDocId))
                                                {
                                                    m_mapsData.documentPaths[refDocId] = refDoc.FolderPath;
                                                }
                                            }
                                        }
                                    }
                                }
                            } 
                        }

                        // A node seen first in a non-owning map is stored, but the copy from its
                        // owning map replaces it when that map is read.
                        if (!m_mapsData.nodes.ContainsKey(node.KNNode.ID) || node.KNNode.OwnerID == currentMap.ID)
                        {
                            m_mapsData.nodes[node.KNNode.ID] = node;
                        }

                        // add to node to the maps it belongs to
                        List<string> mapIdsByNode;
                        // The list starts with the node's owner ID and then gets each non-owning
                        // map it appears in. For example, a node owned by A that shows on B and C
                        // gives [A, B, C], and A's own pass adds nothing.
                        if (!m_mapsData.nodesToMaps.ContainsKey(node.KNNode.ID))
                        {
                            mapIdsByNode = new List<string>();
                            mapIdsByNode.Add(node.KNNode.OwnerID);
                            m_mapsData.nodesToMaps[node.KNNode.ID] = mapIdsByNode;
                        }
                        else
                        {
                            mapIdsByNode = m_mapsData.nodesToMaps[node.KNNode.ID];
                        }
                        if (node.KNNode.OwnerID != currentMap.ID)
                        {
                            mapIdsByNode.Add(currentMap.ID);
                        }
                        // Counts only nodes that have a KNNode; the link loop counts links the
                        // same way.
                        m_currentObjInfo.blockCount++;
                    }
                }

                foreach (KNLink link in currentMap.Links)
                {
                    if (m_abort)
                    {
                        PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, (int)Result.Ok, 0);
                        return;
                    }
                    // Link types are stored once per ID; links themselves are not copied into
                    // MapData here.
                    if (!m_mapsData.linkTypes.ContainsKey(link.LinkType.ID))
                    {
                        m_mapsData.linkTypes[link.LinkType.ID] = link.LinkType;
                    }
                    m_currentObjInfo.linkCount++;
                }
                // Sent once per map, after its nodes and links are processed.
                SendMessage(m_hwndBuddy, MSG_OPERATION_DATA, 0, 0);
            }
            SendMessage(m_hwndBuddy, MSG_OPERATION_DONE, 0, 0);

            if (missingLegacyDocument)
            {
                SetLastErrorMsg(m_parentForm.LocalizedResourceManager.GetLocalizedString("MissingDocuments"));
                // Any answer other than Yes sets m_abort, which the check below turns into an
                // abort message.
                int result = SendMessage(m_hwndBuddy, MSG_OPERATION_SHOW_MSG, (int)MessageBoxButtons.YesNo, 0);
                if (result != (int)DialogResult.Yes)
                {
                    m_abort = true;
                }
            }
            if (m_abort)
            {
                PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, (int)Result.Ok, 0);
                return;
            }
        }

        /// <summary>
        /// Linear search by document ID; it keeps maps from being queued twice while docs grows.
        /// </summary>
        bool MapInList(List<KNDocument> maps, string id)
        {
            foreach (KNDocument doc in maps)
            {
                if (doc.ID == id)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// GetPWSession runs on the calling thread before ReadingProc starts on a new thread.
        /// </summary>
        public override void RunPrepareData()
        {
            GetPWSession();

            m_currentThread = new Thread(ReadingProc);
            m_currentThread.Start();
        }

        /// <summary>
        /// Returns 0 when every collected path starts with the root project path. Otherwise it
        /// returns the buddy's answer to the shown message. Out-of-root documents are dropped from
        /// documents, while out-of-root maps are only listed.
        /// </summary>
        int CheckExportDataStatus()
        {
            string invalidDocPaths = "";
            string invalidMapPaths = "";
            foreach (string docId in m_mapsData.documentPaths.Keys)
            {
                string docFolderPath = m_mapsData.documentPaths[docId];
                // A plain prefix test against the root path: with root "Proj\\A", a folder
                // "Proj\\A\\Sub" passes and "Proj\\B" is flagged.
                if (!docFolderPath.StartsWith(m_mapsData.rootProjectPath))
                {
                    if (m_mapsData.documents.ContainsKey(docId))
                    {
                        RepositoryDoc doc = m_mapsData.documents[docId];
                        if (!string.IsNullOrEmpty(invalidDocPaths)) invalidDocPaths += ",\r\n";
                        invalidDocPaths += string.Format("{0} ({1})", doc.Name, docFolderPath);
                        m_mapsData.documents.Remove(docId);
                    }
                    else if (m_mapsData.maps.ContainsKey(docId))
                    {
                        KNDesignMap map = m_mapsData.maps[docId];
                        if (!string.IsNullOrEmpty(invalidMapPaths)) invalidMapPaths += ",\r\n";
                        invalidMapPaths += string.Format("{0} ({1})", map.Name, docFolderPath);
                    }
                }
            }
            // Map problems are checked first and shown with only an OK button, so ExportProc goes
            // on only if the buddy's answer equals DialogResult.Yes.
            if (!string.IsNullOrEmpty(invalidMapPaths))
            {
                SetLastErrorMsg(string.Format(m_parentForm.LocalizedResourceManager.GetLocalizedString("InvalidMapPaths"), invalidMapPaths));
                int result = SendMessage(m_hwndBuddy, MSG_OPERATION_SHOW_MSG, (int)MessageBoxButtons.OK, 0);
                return result;
            }

            if (!string.IsNullOrEmpty(invalidDocPaths))
            {
                // Document problems get a Yes/No choice; Yes exports without the removed
                // documents.
                SetLastErrorMsg(string.Format(m_parentForm.LocalizedResourceManager.GetLocalizedString("IvalidDocumentPaths"), invalidDocPaths));
                int result = SendMessage(m_hwndBuddy, MSG_OPERATION_SHOW_MSG, (int)MessageBoxButtons.YesNo, 0);
                return result;
            }
            return 0;
        }

        #endregion

        #region Data export stage

        public void ExportProc()
        {
            SetPWSession();
            int status = CheckExportDataStatus();
            // Export goes on only for 0 (nothing flagged) or a Yes answer.
            if (status != 0 && (int)DialogResult.Yes != status)
            {
                PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, (int)Result.Ok, 0);
                return;
            }

            FileInfo fileInfo = new FileInfo(m_strTargetFilename);
            string fileExt = fileInfo.Extension;
            string fileName = fileInfo.Name.Substring(0, fileInfo.Name.Length - fileExt.Length);

            string directoryName = fileInfo.DirectoryName;
            // Counted after CheckExportDataStatus, so removed out-of-root documents are excluded.
            int totalDocuments = m_mapsData.documents.Count;
            //this export will have both aam and dmm
            string fileName4Aam = m_strTargetFilename + ".aam";
            // Used as a sorted set of folder IDs; only the keys are passed on, and the value 0
            // carries nothing.
            SortedDictionary<int, int> Folders = new SortedDictionary<int, int>();
            ArrayList allFiles = new ArrayList();

            // need to add individual map documents
            foreach (KNDesignMap map in m_mapsData.maps.Values)
            {
                // Map documents are always added, whatever ExportDocuments says, so every
                // collected map can be packaged.
                RepositoryDoc mapFile = (RepositoryDoc)m_knSystem.Repository.RepositoryDocFromKNDocument(map.Document);
                if (mapFile != null)
                {
                    AddIDs(mapFile, ref allFiles, ref Folders);
                }
            }

            // add non-map documents
            if (ExportDocuments && totalDocuments > 0)
            {
                foreach (RepositoryDoc doc in m_mapsData.documents.Values)
                {
                    // A failure on one document is reported and the loop moves on to the next one.
                    try
                    {
                        if (m_abort)
                        {
                            PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, (int)Result.Ok, 0);
                            return;
                        }

                        m_currentObjInfo.Reset(ImpExpInfoType.Document);
                        m_currentObjInfo.objName = doc.Name;
                        SendMessage(m_hwndBuddy, MSG_OPERATION_STATUSMSG, 0, 0);

                        AddIDs(doc, ref allFiles, ref Folders);
                    }
                    catch (Exception ex)
                    {
                        SetLastErrorMsg(ex.Message);
                        SendMessage(m_hwndBuddy, MSG_OPERATION_DATA, (int)Result.DataAcquisitionFailure, 0);
                    }
                }
            }

            //Create the Export file.
            if (!m_knSystem.Repository.DoExport(allFiles, Folders.Keys, m_mapsData.rootProjectId, fileName4Aam))
            {
                string lastExpError = m_knSystem.Repository.GetLastImpExpError();
                SetLastErrorMsg(lastExpError);

                SendMessage(m_hwndBuddy, MSG_OPERATION_ABORT, (int)Result.FileWriteFailure, 0);
                return;
            }

            m_currentObjInfo.Reset(ImpExpInfoType.Document);
            m_currentObjInfo.objName = fileInfo.Name;
            SendMessage(m_hwndBuddy, MSG_OPERATION_STATUSMSG, 0, 0);

            try
            {
                // The XML is written only after the package succeeds; an XML failure is reported
                // and shown, yet MSG_OPERATION_DONE is still sent below.
                DmxXmlWriter writer = DmxXmlWriter.CreateWriter(m_strTargetFilename);
                writer.WriteStartDocument();
                writer.WriteStartElement("ExportData");
                writer.WriteExportData(m_mapsData);
                writer.WriteEndElement();
                writer.Close();
                SendMessage(m_hwndBuddy, MSG_OPERATION_DATA, (int)Result.Ok, 0);
            }
            catch (Exception ex)
            {
                SetLastErrorMsg(ex.Message);
                SendMessage(m_hwndBuddy, MSG_OPERATION_DATA, (int)Result.DataAcquisitionFailure, 0);
                SendMessage(m_hwndBuddy, MSG_OPERATION_SHOW_MSG, (int)MessageBoxButtons.OK, 0);
            }

            SendMessage(m_hwndBuddy, MSG_OPERATION_DONE, 0, 0);
            if (m_abort)
            {
                PostMessage(m_hwndBuddy, MSG_OPERATION_ABORT, (int)Result.Ok, 0);
                return;
            }
        }

        /// <summary>
        /// Adds the document only when the repository can resolve a folder chain from the root to
        /// its folder. Each folder on that chain, except the root itself, is recorded once as a key
        /// of subFolderIds.
        /// </summary>
        private void AddIDs(RepositoryDoc repDoc, ref ArrayList repDocs, ref SortedDictionary<int, int> subFolderIds)
        {
            KNProject[] folders = m_knSystem.Repository.FindProjectChain(m_mapsData.rootProjectId, repDoc.FolderID);
            if (folders == null)
            {
                // Leaving here drops the document from the export without any message.
                return;
            }

            repDocs.Add(repDoc);
            foreach (KNProject folder in folders)
            {
                if (folder.FolderId != m_mapsData.rootProjectId && !subFolderIds.ContainsKey(folder.FolderId))
                {
                    subFolderIds.Add(folder.FolderId, 0);
                }
            }
        }

        /// <summary>
        /// Same pattern as RunPrepareData: GetPWSession runs here, then ExportProc runs on a new
        /// thread.
        /// </summary>
        public override void RunTheTask()
        {
            GetPWSession();

            m_currentThread = new Thread(ExportProc);
            m_currentThread.Start();
        }
        #endregion
        #endregion // Overrides
    }
}
