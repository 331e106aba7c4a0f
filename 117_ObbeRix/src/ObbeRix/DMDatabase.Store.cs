using System;
using System.Collections.Generic;
using System.Linq;

namespace ObbeRix
{
    /// <summary>
    /// The members of DMDatabase whose bodies were native (SQL through the DMS client API) and are
    /// missing from the fragment, written over the session's DM tables (DMTables).
    /// </summary>
    public partial class DMDatabase
    {
        static DMTables T
        {
            get { return DMTables.Current; }
        }

        /// <summary>0 when the DM schema is present: with an active datasource the session's tables are; without one there is none (1).</summary>
        public unsafe int CheckSchema()
        {
            return null == m_hDatasource ? 1 : 0;
        }

        #region Containers

        /// <summary>A new top folder named <paramref name="name"/> in the project.</summary>
        public ContainerTreeNodeItem CreateContainer(string projectGuid, string name)
        {
            ContainerTreeNodeItem item = new ContainerTreeNodeItem();
            item.ProjectGuid = projectGuid;
            item.Name = name;
            InsertContainerNode(item);
            return item;
        }

        public void InsertContainerNode(ContainerTreeNodeItem item)
        {
            using (DMTables.Change())
            {
                item.ID = T.NextId();
                if (null == item.ProjectGuid && 0 != item.ParentID)
                {
                    ContainerTreeNodeItem parent = SelectContainerContentByID(item.ParentID);
                    if (null != parent) item.ProjectGuid = parent.ProjectGuid;
                }
                T.Containers.Add(item);
            }
        }

        public void UpdateContainerNode(ContainerTreeNodeItem item)
        {
            using (DMTables.Change())
            {
                ContainerTreeNodeItem row = SelectContainerContentByID(item.ID);
                if (null == row) return;
                row.Name = item.Name;
                row.ParentID = item.ParentID;
            }
        }

        /// <summary>Removes the entry and everything below it.</summary>
        public void DeleteContainerNode(ContainerTreeNodeItem item)
        {
            using (DMTables.Change())
            {
                foreach (ContainerTreeNodeItem child in T.Containers.Where(c => c.ParentID == item.ID).ToArray())
                    DeleteContainerNode(child);
                T.Containers.RemoveAll(c => c.ID == item.ID);
            }
        }

        public void DeleteContainer(string projectGuid, string name)
        {
            using (DMTables.Change())
            {
                foreach (ContainerTreeNodeItem top in T.Containers.Where(c => c.ProjectGuid == projectGuid && 0 == c.ParentID && c.Name == name).ToArray())
                    DeleteContainerNode(top);
            }
        }

        public ContainerTreeNodeItem SelectContainerContentByID(int id)
        {
            return T.Containers.FirstOrDefault(c => c.ID == id);
        }

        /// <summary>The entries that hold the node.</summary>
        public ContainerTreeNodeItem[] SelectContainerContentForNode(int nodeID)
        {
            return T.Containers.Where(c => c.NodeID == nodeID).ToArray();
        }

        /// <summary>Everything directly in the folder at <paramref name="path"/> (folder names split by '\' or '/'; empty: the project's top).</summary>
        public ContainerTreeNodeItem[] SelectContainerContent(string projectGuid, string path)
        {
            int parentID;
            if (!FindContainerPath(projectGuid, path, out parentID)) return new ContainerTreeNodeItem[0];
            return T.Containers.Where(c => c.ParentID == parentID && (0 != parentID || c.ProjectGuid == projectGuid)).ToArray();
        }

        /// <summary>The folders (entries that hold no node) directly in the folder at <paramref name="path"/>.</summary>
        public ContainerTreeNodeItem[] SelectContainerFolders(string projectGuid, string path)
        {
            return SelectContainerContent(projectGuid, path).Where(c => 0 == c.NodeID).ToArray();
        }

        static bool FindContainerPath(string projectGuid, string path, out int id)
        {
            id = 0;
            foreach (string part in (path ?? "").Split(new char[] { '\\', '/' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int parent = id;
                ContainerTreeNodeItem folder = T.Containers.FirstOrDefault(c => c.ParentID == parent && c.Name == part && 0 == c.NodeID
                    && (0 != parent || c.ProjectGuid == projectGuid));
                if (null == folder) return false;
                id = folder.ID;
            }
            return true;
        }

        #endregion

        #region Design maps

        public void InsertDesignMap(DesignMapItem item)
        {
            using (DMTables.Change())
            {
                item.ID = T.NextId();
                T.DesignMaps.Add(item);
            }
        }

        public void UpdateDesignMap(DesignMapItem item)
        {
            using (DMTables.Change())
            {
                DesignMapItem row = T.DesignMaps.FirstOrDefault(m => m.ID == item.ID);
                if (null == row) return;
                row.GuidID = item.GuidID;
                row.Name = item.Name;
                row.ProjectGuid = item.ProjectGuid;
                row.Type = item.Type;
            }
        }

        /// <summary>Removes the map with its links and its node entries.</summary>
        public void DeleteDesignMap(DesignMapItem item)
        {
            using (DMTables.Change())
            {
                T.DesignMaps.RemoveAll(m => m.ID == item.ID);
                T.MapLinks.RemoveAll(l => l.DesignMapID == item.ID);
                T.MapNodes.RemoveAll(n => n.DesignMapID == item.ID);
            }
        }

        public void UpdateDesignMapAutoRoot(int designMapID, int nodeID)
        {
            using (DMTables.Change())
            {
                foreach (DesignMapItem row in T.DesignMaps.Where(m => m.ID == designMapID))
                    row.AutomaticRoot = nodeID;
            }
        }

        /// <summary>Stores the map's name and type and replaces its links and node entries with the item's.</summary>
        public void CommitDesignMapChanges(DesignMapItem item)
        {
            using (DMTables.Change())
            {
                DesignMapItem row = T.DesignMaps.FirstOrDefault(m => m.ID == item.ID);
                if (null == row)
                {
                    row = new DesignMapItem();
                    row.ID = item.ID;
                    T.DesignMaps.Add(row);
                }
                row.Name = item.Name;
                row.GuidID = item.GuidID;
                row.ProjectGuid = item.ProjectGuid;
                row.Type = item.Type;
                T.MapLinks.RemoveAll(l => l.DesignMapID == row.ID);
                T.MapNodes.RemoveAll(n => n.DesignMapID == row.ID);
                foreach (DesignMapLinkItem link in item.Links ?? new DesignMapLinkItem[0])
                {
                    link.DesignMapID = row.ID;
                    if (null == link.Status) link.Status = DesignMapLinkStatus.Committed;
                    T.MapLinks.Add(link);
                }
                foreach (DesignMapNodeItem node in item.Nodes ?? new DesignMapNodeItem[0])
                {
                    node.DesignMapID = row.ID;
                    if (null == node.Status) node.Status = DesignMapNodeStatus.Committed;
                    if (null == node.InsertTime) node.InsertTime = DMTables.Now();
                    T.MapNodes.Add(node);
                }
            }
        }

        public DesignMapItem[] SelectDesignMapsById(int id)
        {
            return T.DesignMaps.Where(m => m.ID == id).ToArray();
        }

        /// <summary>Maps with the guid; a project guid, when given, narrows the search to that project.</summary>
        public DesignMapItem[] SelectDesignMapsByGuidId(string projectGuid, string guid)
        {
            return T.DesignMaps.Where(m => m.GuidID == guid && (null == projectGuid || m.ProjectGuid == projectGuid)).ToArray();
        }

        /// <summary>The maps of the projects; a type, when given, keeps only maps of that type.</summary>
        public DesignMapItem[] SelectDesignMapsForProjectArray(string[] projectGuids, string type)
        {
            if (null == projectGuids) return null;
            return T.DesignMaps.Where(m => projectGuids.Contains(m.ProjectGuid) && (null == type || m.Type == type)).ToArray();
        }

        public DesignMapItem SelectProjectContainerDesignMap(string projectGuid)
        {
            return T.DesignMaps.FirstOrDefault(m => m.ProjectGuid == projectGuid && m.Type == DesignMapType.Container);
        }

        /// <summary>The maps that hold the node; a type, when given, keeps only maps of that type.</summary>
        public DesignMapItem[] SelectDesignMapsForNode(int nodeID, string type)
        {
            HashSet<int> mapIDs = new HashSet<int>(T.MapNodes.Where(n => n.NodeID == nodeID).Select(n => n.DesignMapID));
            return T.DesignMaps.Where(m => mapIDs.Contains(m.ID) && (null == type || m.Type == type)).ToArray();
        }

        /// <summary>Other maps holding a node that a link from a node of this map points to.</summary>
        public DesignMapItem[] SelectDesignMapsAffectedByMap(string designMapGuid)
        {
            return SelectLinkedMaps(designMapGuid, true);
        }

        /// <summary>Other maps holding a node whose link points to a node of this map.</summary>
        public DesignMapItem[] SelectDesignMapsWhoAffectMap(string designMapGuid)
        {
            return SelectLinkedMaps(designMapGuid, false);
        }

        static DesignMapItem[] SelectLinkedMaps(string designMapGuid, bool forward)
        {
            DesignMapItem map = T.DesignMaps.FirstOrDefault(m => m.GuidID == designMapGuid);
            if (null == map) return new DesignMapItem[0];
            HashSet<int> own = new HashSet<int>(T.MapNodes.Where(n => n.DesignMapID == map.ID).Select(n => n.NodeID));
            HashSet<int> others = new HashSet<int>(T.MapLinks
                .Where(l => own.Contains(forward ? l.FromNodeID : l.ToNodeID))
                .Select(l => forward ? l.ToNodeID : l.FromNodeID)
                .Where(n => !own.Contains(n)));
            HashSet<int> mapIDs = new HashSet<int>(T.MapNodes.Where(n => others.Contains(n.NodeID) && n.DesignMapID != map.ID).Select(n => n.DesignMapID));
            return T.DesignMaps.Where(m => mapIDs.Contains(m.ID)).ToArray();
        }

        public int[] MapGuidsToIds(string[] mapGuids)
        {
            if (null == mapGuids) return new int[0];
            return T.DesignMaps.Where(m => mapGuids.Contains(m.GuidID)).Select(m => m.ID).ToArray();
        }

        /// <summary>False when a node that one of the maps owns still stands in a map that is not being deleted.</summary>
        public bool ValidateDeleteMaps(int[] mapIDs)
        {
            if (null == mapIDs) return true;
            HashSet<int> owned = new HashSet<int>(T.Nodes.Where(n => mapIDs.Contains(n.MasterMapID)).Select(n => n.ID));
            return !T.MapNodes.Any(n => owned.Contains(n.NodeID) && !mapIDs.Contains(n.DesignMapID));
        }

        /// <summary>
        /// Deletes the maps and the nodes they own, and returns the legacy objects that those nodes
        /// were linked to.
        /// </summary>
        public LegacyObjectComplItem[] RemoveMapsGetAffectedLegacyObjets(int[] mapIDs)
        {
            if (null == mapIDs) return new LegacyObjectComplItem[0];
            DesignNodeItem[] owned = T.Nodes.Where(n => mapIDs.Contains(n.MasterMapID)).ToArray();
            HashSet<int> ownedIDs = new HashSet<int>(owned.Select(n => n.ID));
            HashSet<int> legacyIDs = new HashSet<int>(T.Revisions.Where(r => ownedIDs.Contains(r.NodeID) && 0 != r.LegacyObjectID).Select(r => r.LegacyObjectID));
            LegacyObjectComplItem[] affected = T.LegacyObjects.Where(o => legacyIDs.Contains(o.ID)).Select(MakeComplItem).ToArray();
            foreach (int id in mapIDs)
            {
                DesignMapItem map = new DesignMapItem();
                map.ID = id;
                DeleteDesignMap(map);
            }
            foreach (DesignNodeItem node in owned)
                DeleteDesignNode(node);
            return affected;
        }

        public DesignMapLinkItem[] SelectDesignMapLinks(int designMapID)
        {
            return T.MapLinks.Where(l => l.DesignMapID == designMapID).ToArray();
        }

        public void InsertDesignMapLink(DesignMapLinkItem item)
        {
            using (DMTables.Change())
            {
                T.MapLinks.Add(item);
            }
        }

        public void DeleteDesignMapLink(DesignMapLinkItem item)
        {
            using (DMTables.Change())
            {
                T.MapLinks.RemoveAll(l => l.DesignMapID == item.DesignMapID && l.FromNodeID == item.FromNodeID && l.ToNodeID == item.ToNodeID && l.TypeID == item.TypeID);
            }
        }

        public DesignMapNodeItem[] SelectDesignMapNode(int designMapID, int nodeID)
        {
            return T.MapNodes.Where(n => n.DesignMapID == designMapID && n.NodeID == nodeID).ToArray();
        }

        public DesignMapNodeItem[] SelectDesignMapNodes(int designMapID)
        {
            return T.MapNodes.Where(n => n.DesignMapID == designMapID).ToArray();
        }

        public void InsertDesignMapNode(DesignMapNodeItem item)
        {
            using (DMTables.Change())
            {
                if (null == item.InsertTime) item.InsertTime = DMTables.Now();
                T.MapNodes.Add(item);
            }
        }

        public void DeleteDesignMapNode(DesignMapNodeItem item)
        {
            using (DMTables.Change())
            {
                T.MapNodes.RemoveAll(n => n.DesignMapID == item.DesignMapID && n.NodeID == item.NodeID);
                T.MapLinks.RemoveAll(l => l.DesignMapID == item.DesignMapID && (l.FromNodeID == item.NodeID || l.ToNodeID == item.NodeID));
            }
        }

        /// <summary>
        /// The nodes reached from <paramref name="nodes"/> over at most <paramref name="depth"/> links
        /// (-1: no limit) in the closure's direction, and the links used. Filters, when given, are the
        /// link types that may be followed.
        /// </summary>
        public DesignMapItem GetRelatedNodes(int[] nodes, int depth, int[] filters, ClosureType closure)
        {
            if (null == nodes) return null;
            HashSet<int> reached = new HashSet<int>(nodes);
            List<DesignMapLinkItem> usedLinks = new List<DesignMapLinkItem>();
            List<int> front = nodes.ToList();
            for (int level = 0; front.Count > 0 && (depth < 0 || level < depth); level++)
            {
                List<int> next = new List<int>();
                foreach (DesignMapLinkItem link in T.MapLinks)
                {
                    if (null != filters && filters.Length > 0 && !filters.Contains(link.TypeID)) continue;
                    int other = 0;
                    if (ClosureType.Affecting != closure && front.Contains(link.FromNodeID)) other = link.ToNodeID;
                    else if (ClosureType.AffectedBy != closure && front.Contains(link.ToNodeID)) other = link.FromNodeID;
                    else continue;
                    if (!usedLinks.Any(l => l.FromNodeID == link.FromNodeID && l.ToNodeID == link.ToNodeID && l.TypeID == link.TypeID))
                        usedLinks.Add(link);
                    if (reached.Add(other)) next.Add(other);
                }
                front = next;
            }
            DesignMapItem result = new DesignMapItem();
            result.Type = DesignMapType.DesignMap;
            result.Links = usedLinks.ToArray();
            result.Nodes = reached.Select(id =>
            {
                DesignMapNodeItem item = new DesignMapNodeItem();
                item.NodeID = id;
                NodeRevisionItem latest = LatestRevision(id);
                item.NodeRevision = null == latest ? 0 : latest.Revision;
                item.Status = DesignMapNodeStatus.Committed;
                return item;
            }).ToArray();
            return result;
        }

        #endregion

        #region Nodes and revisions

        /// <summary>A new node, with no revision written yet (NextRevision 1).</summary>
        public void InsertDesignNode(DesignNodeItem item)
        {
            using (DMTables.Change())
            {
                item.ID = T.NextId();
                if (null == item.InsertTime) item.InsertTime = DMTables.Now();
                T.Nodes.Add(item);
            }
        }

        /// <summary>Removes the node, its revisions, its entries in maps and containers, and its links.</summary>
        public void DeleteDesignNode(DesignNodeItem item)
        {
            using (DMTables.Change())
            {
                T.Nodes.RemoveAll(n => n.ID == item.ID);
                T.Revisions.RemoveAll(r => r.NodeID == item.ID);
                T.MapNodes.RemoveAll(n => n.NodeID == item.ID);
                T.MapLinks.RemoveAll(l => l.FromNodeID == item.ID || l.ToNodeID == item.ID);
                T.Containers.RemoveAll(c => c.NodeID == item.ID);
            }
        }

        public DesignNodeItem[] SelectDesignNodesByID(int nodeID)
        {
            return T.Nodes.Where(n => n.ID == nodeID).ToArray();
        }

        public void UpdateDesignNodeRevision(int nodeID, int revision)
        {
            using (DMTables.Change())
            {
                foreach (DesignNodeItem node in T.Nodes.Where(n => n.ID == nodeID)) node.NextRevision = revision;
            }
        }

        public void UpdateDesignNodeType(int nodeID, int typeID)
        {
            using (DMTables.Change())
            {
                foreach (DesignNodeItem node in T.Nodes.Where(n => n.ID == nodeID)) node.TypeID = typeID;
            }
        }

        public void UpdateDesignNodeMaster(int nodeID, int designMapID)
        {
            using (DMTables.Change())
            {
                foreach (DesignNodeItem node in T.Nodes.Where(n => n.ID == nodeID)) node.MasterMapID = designMapID;
            }
        }

        /// <summary>
        /// Stores a revision of a node: it becomes the node's latest one, the node takes the status
        /// and its next revision number follows it. The server numbers it: while the node's latest
        /// revision is not committed (active), it is written again; else it is the node's next one. A
        /// legacy object that the revision carries is stored (as linked) when it is new. The latest
        /// revision's row holds its own number as the latest and the node's active (committed) one's, 0 for none.
        /// </summary>
        public void InsertNodeRevision(NodeRevisionItem item, int statusID)
        {
            using (DMTables.Change())
            {
                item.ID = T.NextId();
                if (null == item.ChangeTime) item.ChangeTime = DMTables.Now();
                NodeRevisionItem latest = LatestRevision(item.NodeID);
                item.ActiveRevision = null == latest ? 0 : latest.ActiveRevision;
                if (null != latest && latest.Revision != latest.ActiveRevision)
                {
                    item.Revision = latest.Revision;
                    T.Revisions.Remove(latest);
                }
                else
                {
                    foreach (DesignNodeItem node in T.Nodes.Where(n => n.ID == item.NodeID))
                        item.Revision = Math.Max(node.NextRevision, 1);
                }
                if (null != item.LegacyObj)
                {
                    LegacyObjectItem legacy = T.LegacyObjects.FirstOrDefault(o => o.ID == item.LegacyObj.ID && 0 != o.ID);
                    if (null == legacy)
                    {
                        legacy = item.LegacyObj;
                        legacy.ID = T.NextId();
                        if (null == legacy.LinkStatus) legacy.LinkStatus = LegacyObjLinkStatus.Linked;
                        T.LegacyObjects.Add(legacy);
                    }
                    item.LegacyObjectID = legacy.ID;
                }
                foreach (NodeRevisionItem older in T.Revisions.Where(r => r.NodeID == item.NodeID)) older.LatestRevision = 0;
                item.LatestRevision = item.Revision;
                T.Revisions.Add(item);
                foreach (DesignNodeItem node in T.Nodes.Where(n => n.ID == item.NodeID))
                {
                    node.StatusID = statusID;
                    if (node.NextRevision <= item.Revision) node.NextRevision = item.Revision + 1;
                }
            }
        }

        /// <summary>The latest revision of each node becomes its active one: its row holds its own number, the others 0.</summary>
        public void CommitLatestRevisions(int[] nodeIDs)
        {
            using (DMTables.Change())
            {
                foreach (int id in nodeIDs ?? new int[0])
                {
                    NodeRevisionItem latest = LatestRevision(id);
                    if (null == latest) continue;
                    foreach (NodeRevisionItem rev in T.Revisions.Where(r => r.NodeID == id)) rev.ActiveRevision = 0;
                    latest.ActiveRevision = latest.Revision;
                }
            }
        }

        public void UpdateReviosionRTF(int nodeID, int revision, string rtf)
        {
            using (DMTables.Change())
            {
                foreach (NodeRevisionItem rev in T.Revisions.Where(r => r.NodeID == nodeID && r.Revision == revision)) rev.FormatedText = rtf;
            }
        }

        public CompleteNodeRevisionItem[] SelectNodeRevision(int nodeID, int revision)
        {
            return Complete(T.Revisions.Where(r => r.NodeID == nodeID && r.Revision == revision));
        }

        public CompleteNodeRevisionItem[] SelectNodeHistory(int nodeID)
        {
            return Complete(T.Revisions.Where(r => r.NodeID == nodeID).OrderBy(r => r.Revision));
        }

        /// <summary>The nodes' committed revisions; a node with none is read as it was last written (autocommit).</summary>
        public CompleteNodeRevisionItem[] SelectActiveNodesForSet(int[] nodeIDs)
        {
            if (null == nodeIDs) return null;
            return Complete(nodeIDs.Select(id => T.Revisions.FirstOrDefault(r => r.NodeID == id && r.Revision == r.ActiveRevision) ?? NodeRevision(id))
                .Where(r => null != r));
        }

        public CompleteNodeRevisionItem[] SelectLatestNodesForSet(int[] nodeIDs)
        {
            if (null == nodeIDs) return null;
            return Complete(nodeIDs.Select(NodeRevision).Where(r => null != r));
        }

        /// <summary>The node's latest revision; a node with none written yet is read unsaved (revision 0, not stored).</summary>
        static NodeRevisionItem NodeRevision(int nodeID)
        {
            DesignNodeItem node = T.Nodes.FirstOrDefault(n => n.ID == nodeID);
            NodeRevisionItem latest = LatestRevision(nodeID);
            if (null != latest || null == node) return latest;
            NodeRevisionItem unsaved = new NodeRevisionItem();
            unsaved.NodeID = nodeID;
            unsaved.ChangeTime = node.InsertTime;
            return unsaved;
        }

        /// <summary>The latest revisions that hold the legacy object.</summary>
        public CompleteNodeRevisionItem[] SelectNodesForLegacyObj(int legacyObjectID)
        {
            return Complete(T.Revisions.Where(r => r.LegacyObjectID == legacyObjectID && r.Revision == r.LatestRevision));
        }

        static NodeRevisionItem LatestRevision(int nodeID)
        {
            return T.Revisions.Where(r => r.NodeID == nodeID).OrderByDescending(r => r.Revision).FirstOrDefault();
        }

        static CompleteNodeRevisionItem[] Complete(IEnumerable<NodeRevisionItem> revisions)
        {
            return revisions.Select(r =>
            {
                CompleteNodeRevisionItem item = new CompleteNodeRevisionItem();
                item.RevisionItem = r;
                item.NodeItem = T.Nodes.FirstOrDefault(n => n.ID == r.NodeID);
                if (0 != r.LegacyObjectID) r.LegacyObj = T.LegacyObjects.FirstOrDefault(o => o.ID == r.LegacyObjectID);
                return item;
            }).ToArray();
        }

        public void InsertNodeParameter(NodeParameterItem item)
        {
            using (DMTables.Change())
            {
                item.ID = T.NextId();
                T.NodeParameters.Add(item);
            }
        }

        public void UpdateNodeParameter(NodeParameterItem item)
        {
            using (DMTables.Change())
            {
                foreach (NodeParameterItem row in T.NodeParameters.Where(p => p.ID == item.ID)) row.Name = item.Name;
            }
        }

        #endregion

        #region Statuses, node types, link types

        public void InsertNodeStatus(NodeStatusItem item)
        {
            using (DMTables.Change())
            {
                item.ID = T.NextId();
                T.NodeStatuses.Add(item);
            }
        }

        public void UpdateNodeStatus(NodeStatusItem item)
        {
            using (DMTables.Change())
            {
                foreach (NodeStatusItem row in T.NodeStatuses.Where(s => s.ID == item.ID))
                {
                    row.Name = item.Name;
                    row.PictureName = item.PictureName;
                }
            }
        }

        public void DeleteNodeStatus(int id)
        {
            using (DMTables.Change())
            {
                T.NodeStatuses.RemoveAll(s => s.ID == id);
            }
        }

        public NodeStatusItem[] SelectNodeStatuses()
        {
            return T.NodeStatuses.ToArray();
        }

        public bool IsNodeStatusUsed(int id)
        {
            return T.Nodes.Any(n => n.StatusID == id);
        }

        public void InsertNodeType(NodeTypeItem item)
        {
            using (DMTables.Change())
            {
                item.ID = T.NextId();
                T.NodeTypes.Add(item);
            }
        }

        public void UpdateNodeType(NodeTypeItem item)
        {
            using (DMTables.Change())
            {
                int i = T.NodeTypes.FindIndex(t => t.ID == item.ID);
                if (i >= 0) T.NodeTypes[i] = item;
            }
        }

        /// <summary>Removes the type with its default parameters.</summary>
        public void DeleteNodeType(int id)
        {
            using (DMTables.Change())
            {
                T.NodeTypes.RemoveAll(t => t.ID == id);
                T.NodeDefaultParams.RemoveAll(p => p.NodeTypeID == id);
            }
        }

        public NodeTypeItem[] SelectNodeTypes()
        {
            return T.NodeTypes.ToArray();
        }

        public bool IsNodeTypeUsed(int id)
        {
            return T.Nodes.Any(n => n.TypeID == id);
        }

        public bool NodeTypeHasParamaters(int id)
        {
            return T.NodeDefaultParams.Any(p => p.NodeTypeID == id);
        }

        public NodeDefaultParamItem[] SelectNodeDefaultParams(int nodeTypeID)
        {
            return T.NodeDefaultParams.Where(p => p.NodeTypeID == nodeTypeID).ToArray();
        }

        /// <summary>Stores each parameter: a new one (id 0) gets an id, a known one is replaced.</summary>
        public void SetNodeDefaultParams(NodeDefaultParamItem[] items)
        {
            using (DMTables.Change())
            {
                foreach (NodeDefaultParamItem item in items ?? new NodeDefaultParamItem[0])
                {
                    int i = T.NodeDefaultParams.FindIndex(p => p.ID == item.ID && 0 != item.ID);
                    if (i >= 0)
                    {
                        T.NodeDefaultParams[i] = item;
                    }
                    else
                    {
                        item.ID = T.NextId();
                        T.NodeDefaultParams.Add(item);
                    }
                }
            }
        }

        public void DeleteNodeDefaultParams(NodeDefaultParamItem[] items)
        {
            using (DMTables.Change())
            {
                foreach (NodeDefaultParamItem item in items ?? new NodeDefaultParamItem[0])
                    T.NodeDefaultParams.RemoveAll(p => p.ID == item.ID);
            }
        }

        public void InsertLinkType(LinkTypeItem item)
        {
            using (DMTables.Change())
            {
                item.ID = T.NextId();
                T.LinkTypes.Add(item);
            }
        }

        public void UpdateLinkType(LinkTypeItem item)
        {
            using (DMTables.Change())
            {
                int i = T.LinkTypes.FindIndex(t => t.ID == item.ID);
                if (i >= 0) T.LinkTypes[i] = item;
            }
        }

        /// <summary>Removes the type with its attributes and the default link types that name it.</summary>
        public void DeleteLinkType(LinkTypeItem item)
        {
            using (DMTables.Change())
            {
                T.LinkTypes.RemoveAll(t => t.ID == item.ID);
                T.LinkTypeAttributes.RemoveAll(a => a.LinkTypeID == item.ID);
                T.DefaultLinkTypes.RemoveAll(d => d.LinkTypeID == item.ID);
            }
        }

        public LinkTypeItem[] SelectLinkTypes()
        {
            return T.LinkTypes.ToArray();
        }

        public bool IsLinkTypeUsed(int id)
        {
            return T.MapLinks.Any(l => l.TypeID == id);
        }

        public LinkTypeAttributeItem[] SelectLinkTypeAttributes(int linkTypeID)
        {
            return T.LinkTypeAttributes.Where(a => a.LinkTypeID == linkTypeID).ToArray();
        }

        /// <summary>Stores each attribute: a new one (id 0) gets an id, a known one is replaced.</summary>
        public void SetLinkTypeAttributes(LinkTypeAttributeItem[] items)
        {
            using (DMTables.Change())
            {
                foreach (LinkTypeAttributeItem item in items ?? new LinkTypeAttributeItem[0])
                {
                    int i = T.LinkTypeAttributes.FindIndex(a => a.ID == item.ID && 0 != item.ID);
                    if (i >= 0)
                    {
                        T.LinkTypeAttributes[i] = item;
                    }
                    else
                    {
                        item.ID = T.NextId();
                        T.LinkTypeAttributes.Add(item);
                    }
                }
            }
        }

        public void DeleteLinkTypeAttributes(LinkTypeAttributeItem[] items)
        {
            using (DMTables.Change())
            {
                foreach (LinkTypeAttributeItem item in items ?? new LinkTypeAttributeItem[0])
                    T.LinkTypeAttributes.RemoveAll(a => a.ID == item.ID);
            }
        }

        /// <summary>The link type for links between the two node types; an earlier one for the pair is replaced.</summary>
        public void InsertDefaultLinkType(int fromNodeType, int toNodeType, int linkTypeID)
        {
            using (DMTables.Change())
            {
                DeleteDefaultLinkType(fromNodeType, toNodeType);
                DefaulLinkTypeItem item = new DefaulLinkTypeItem();
                item.FromNodeType = fromNodeType;
                item.ToNodeType = toNodeType;
                item.LinkTypeID = linkTypeID;
                T.DefaultLinkTypes.Add(item);
            }
        }

        public void DeleteDefaultLinkType(int fromNodeType, int toNodeType)
        {
            using (DMTables.Change())
            {
                T.DefaultLinkTypes.RemoveAll(d => d.FromNodeType == fromNodeType && d.ToNodeType == toNodeType);
            }
        }

        public DefaulLinkTypeItem[] SelectDefaultLinkTypes()
        {
            return T.DefaultLinkTypes.ToArray();
        }

        #endregion

        #region Legacy objects and their types

        public void InsertLegacyObjectType(LegacyObjectTypeItem item)
        {
            using (DMTables.Change())
            {
                item.ID = T.NextId();
                T.LegacyObjectTypes.Add(item);
                SetLegacyObjectSetup(item.ID, item.SetupData);
            }
        }

        public void UpdateLegacyObjectType(LegacyObjectTypeItem item)
        {
            using (DMTables.Change())
            {
                int i = T.LegacyObjectTypes.FindIndex(t => t.ID == item.ID);
                if (i < 0) return;
                T.LegacyObjectTypes[i] = item;
                SetLegacyObjectSetup(item.ID, item.SetupData);
            }
        }

        /// <summary>Removes the type and the keyword actions that use it.</summary>
        public void DeleteLegacyObjectType(int id)
        {
            using (DMTables.Change())
            {
                T.LegacyObjectTypes.RemoveAll(t => t.ID == id);
                T.KeywordActions.RemoveAll(a => a.LegacyObjTypeId == id);
            }
        }

        public LegacyObjectTypeItem SelectLegacyObjectType(int id)
        {
            return T.LegacyObjectTypes.FirstOrDefault(t => t.ID == id);
        }

        public LegacyObjectTypeItem SelectLegacyObjectType(string type, string name)
        {
            return T.LegacyObjectTypes.FirstOrDefault(t => t.Type == type && t.Name == name);
        }

        public LegacyObjectTypeItem[] SelectLegacyObjectTypes()
        {
            return T.LegacyObjectTypes.ToArray();
        }

        /// <summary>Replaces the setup rows of the type; each row is numbered and tied to the type.</summary>
        public void SetLegacyObjectSetup(int legacyObjectTypeID, LegacyObjectSetupItem[] items)
        {
            using (DMTables.Change())
            {
                LegacyObjectTypeItem type = SelectLegacyObjectType(legacyObjectTypeID);
                if (null == type) return;
                LegacyObjectSetupItem[] rows = items ?? new LegacyObjectSetupItem[0];
                for (int i = 0; i < rows.Length; i++)
                {
                    rows[i].LegacyObjectID = legacyObjectTypeID;
                    rows[i].RowNum = i;
                }
                type.SetupData = rows;
            }
        }

        public void InsertKeywordAction(KeywordActionItem item)
        {
            using (DMTables.Change())
            {
                DeleteKeywordAction(item);
                T.KeywordActions.Add(item);
            }
        }

        public void DeleteKeywordAction(KeywordActionItem item)
        {
            using (DMTables.Change())
            {
                T.KeywordActions.RemoveAll(a => a.KeywordId == item.KeywordId && a.TypeId == item.TypeId && a.LegacyObjTypeId == item.LegacyObjTypeId && a.EventType == item.EventType);
            }
        }

        /// <summary>The actions set on a block type, link type or status, each with its legacy object type.</summary>
        public KeywordActionLegacyItem[] SelectKeywordLegacyActions(int keywordID, KeywordActionType type)
        {
            return T.KeywordActions.Where(a => a.KeywordId == keywordID && a.TypeId == type).Select(a =>
            {
                LegacyObjectTypeItem legacyType = SelectLegacyObjectType(a.LegacyObjTypeId);
                KeywordActionLegacyItem item = new KeywordActionLegacyItem();
                item.KeywordId = a.KeywordId;
                item.LegacyObjTypeId = a.LegacyObjTypeId;
                item.EventType = a.EventType;
                if (null != legacyType)
                {
                    item.ActionName = legacyType.Name;
                    item.ClassName = legacyType.ClassName;
                    item.OriginalType = legacyType.OriginalType;
                }
                return item;
            }).ToArray();
        }

        /// <summary>The document's legacy objects; a reference, when given, keeps only the object with it.</summary>
        public LegacyObjectComplItem[] SelectComplLegacyObjectsForDocument(string documentGuid, string reference)
        {
            return T.LegacyObjects.Where(o => o.DocumentGuid == documentGuid && (null == reference || o.Reference == reference)).Select(MakeComplItem).ToArray();
        }

        /// <summary>The document's legacy objects whose link is no longer intact.</summary>
        public LegacyObjectComplItem[] SelectInvalidComplLegacyObjectsForDocument(string documentGuid)
        {
            return T.LegacyObjects.Where(o => o.DocumentGuid == documentGuid && o.LinkStatus != LegacyObjLinkStatus.Linked).Select(MakeComplItem).ToArray();
        }

        public LegacyObjectComplItem[] SelectComplLegacyObject(int id)
        {
            return T.LegacyObjects.Where(o => o.ID == id).Select(MakeComplItem).ToArray();
        }

        /// <summary>Removes the legacy object; revisions that held it no longer do.</summary>
        public void DeleteLegacyObject(int id)
        {
            using (DMTables.Change())
            {
                T.LegacyObjects.RemoveAll(o => o.ID == id);
                foreach (NodeRevisionItem rev in T.Revisions.Where(r => r.LegacyObjectID == id))
                {
                    rev.LegacyObjectID = 0;
                    rev.LegacyObj = null;
                }
            }
        }

        public void SetLegacyObjectLinkStatus(int id, string status)
        {
            using (DMTables.Change())
            {
                foreach (LegacyObjectItem row in T.LegacyObjects.Where(o => o.ID == id)) row.LinkStatus = status;
            }
        }

        static LegacyObjectComplItem MakeComplItem(LegacyObjectItem o)
        {
            LegacyObjectComplItem item = new LegacyObjectComplItem();
            item.ID = o.ID;
            item.TypeID = o.TypeID;
            item.Reference = o.Reference;
            item.DocumentGuid = o.DocumentGuid;
            item.LinkStatus = o.LinkStatus;
            LegacyObjectTypeItem type = T.LegacyObjectTypes.FirstOrDefault(t => t.ID == o.TypeID);
            if (null != type)
            {
                item.LegObjClassName = type.ClassName;
                item.LegObjName = type.Name;
                item.LegObjOrigType = type.OriginalType;
                item.Flags = type.Flags;
            }
            return item;
        }

        #endregion

        #region Link history, naming, access

        public void InsertLinkHistory(LinkHistoryItem item)
        {
            using (DMTables.Change())
            {
                item.ID = T.NextId();
                if (null == item.ActionTime) item.ActionTime = DMTables.Now();
                T.LinkHistory.Add(item);
            }
        }

        public LinkHistoryItem[] SelectLinkHistoryForNode(int nodeID)
        {
            return T.LinkHistory.Where(h => h.FromNodeID == nodeID || h.ToNodeID == nodeID).ToArray();
        }

        public LinkHistoryItem[] SelectLinkHistory(int fromNodeID, int toNodeID)
        {
            return T.LinkHistory.Where(h => h.FromNodeID == fromNodeID && h.ToNodeID == toNodeID).ToArray();
        }

        public void SetNamingScheme(string objectGuid, string scheme)
        {
            using (DMTables.Change())
            {
                T.NamingSchemes.RemoveAll(n => n.ObjectGuid == objectGuid);
                NamingSchemeItem item = new NamingSchemeItem();
                item.ObjectGuid = objectGuid;
                item.Scheme = scheme;
                T.NamingSchemes.Add(item);
            }
        }

        public string GetNamingScheme(string objectGuid)
        {
            NamingSchemeItem item = T.NamingSchemes.FirstOrDefault(n => n.ObjectGuid == objectGuid);
            return null == item ? null : item.Scheme;
        }

        /// <summary>
        /// The access entries of the object. With <paramref name="allowInherited"/>, a design map
        /// without entries of its own takes those of its project.
        /// </summary>
        public DMAccessItem[] SelectAccessByID(DMAccessObjectType objectType, ValueType objectGuid, bool allowInherited)
        {
            DMAccessItem[] own = T.Access.Where(a => a.ObjectType == objectType && Equals(a.ObjectGuid, objectGuid)).ToArray();
            if (own.Length > 0 || !allowInherited || DMAccessObjectType.dmObjDesignMap != objectType) return own;
            DesignMapItem map = T.DesignMaps.FirstOrDefault(m => GuidEquals(m.GuidID, objectGuid));
            if (null == map) return own;
            return T.Access.Where(a => a.ObjectType == DMAccessObjectType.dmObjProject && GuidEquals(map.ProjectGuid, a.ObjectGuid)).ToArray();
        }

        /// <summary>The rights the user's own entries give on the object (inherited as in SelectAccessByID).</summary>
        public DMAccessRightFlags SelectAccessMaskByUser(int userID, DMAccessObjectType objectType, ValueType objectGuid)
        {
            DMAccessRightFlags mask = DMAccessRightFlags.dmNone;
            foreach (DMAccessItem item in SelectAccessByID(objectType, objectGuid, true))
                if (DMAccessMemberType.dmMemberUser == item.MemberType && item.MemberID == userID) mask |= item.Mask;
            return mask;
        }

        /// <summary>
        /// Stores the entries, each replacing the one for the same object and member. Recursively, an
        /// entry on a project also goes to the project's design maps.
        /// </summary>
        public void SetAccessMask(DMAccessItem[] items, bool applyRecursively)
        {
            using (DMTables.Change())
            {
                foreach (DMAccessItem item in items ?? new DMAccessItem[0])
                {
                    StoreAccess(item);
                    if (!applyRecursively || DMAccessObjectType.dmObjProject != item.ObjectType) continue;
                    foreach (DesignMapItem map in T.DesignMaps.Where(m => GuidEquals(m.ProjectGuid, item.ObjectGuid)))
                    {
                        Guid mapGuid;
                        if (!Guid.TryParse(map.GuidID, out mapGuid)) continue;
                        DMAccessItem copy = new DMAccessItem();
                        copy.ObjectType = DMAccessObjectType.dmObjDesignMap;
                        copy.ObjectGuid = mapGuid;
                        copy.MemberType = item.MemberType;
                        copy.MemberID = item.MemberID;
                        copy.Mask = item.Mask;
                        StoreAccess(copy);
                    }
                }
            }
        }

        /// <summary>Removes the object's entries; recursively, on a project, also those of its design maps.</summary>
        public void DeleteAccessMaskByObject(DMAccessObjectType objectType, ValueType objectGuid, bool applyRecursively)
        {
            using (DMTables.Change())
            {
                T.Access.RemoveAll(a => a.ObjectType == objectType && Equals(a.ObjectGuid, objectGuid));
                if (!applyRecursively || DMAccessObjectType.dmObjProject != objectType) return;
                foreach (DesignMapItem map in T.DesignMaps.Where(m => GuidEquals(m.ProjectGuid, objectGuid)))
                    T.Access.RemoveAll(a => a.ObjectType == DMAccessObjectType.dmObjDesignMap && GuidEquals(map.GuidID, a.ObjectGuid));
            }
        }

        static void StoreAccess(DMAccessItem item)
        {
            T.Access.RemoveAll(a => a.ObjectType == item.ObjectType && Equals(a.ObjectGuid, item.ObjectGuid) && a.MemberType == item.MemberType && a.MemberID == item.MemberID);
            T.Access.Add(item);
        }

        static bool GuidEquals(string text, ValueType guid)
        {
            Guid parsed;
            return null != text && Guid.TryParse(text, out parsed) && Equals(parsed, guid);
        }

        #endregion
    }
}
