using System;
using System.Collections.Generic;
using System.Linq;

namespace ObbeRix
{
    /// <summary>
    /// The DM tables. Their home, the DMS server's database, can't be had here (the native fragment
    /// reached it through aaApi SQL, whose statements are lost), so DMDatabase keeps the tables in
    /// this process: one set shared by every DMDatabase of the session, empty at start.
    /// </summary>
    internal class DMTables
    {
        internal static readonly DMTables Current = new DMTables();

        internal readonly List<DesignMapItem> DesignMaps = new List<DesignMapItem>();
        internal readonly List<DesignMapLinkItem> MapLinks = new List<DesignMapLinkItem>();
        internal readonly List<DesignMapNodeItem> MapNodes = new List<DesignMapNodeItem>();
        internal readonly List<DesignNodeItem> Nodes = new List<DesignNodeItem>();
        internal readonly List<NodeRevisionItem> Revisions = new List<NodeRevisionItem>();
        internal readonly List<NodeStatusItem> NodeStatuses = new List<NodeStatusItem>();
        internal readonly List<NodeTypeItem> NodeTypes = new List<NodeTypeItem>();
        internal readonly List<NodeDefaultParamItem> NodeDefaultParams = new List<NodeDefaultParamItem>();
        internal readonly List<NodeParameterItem> NodeParameters = new List<NodeParameterItem>();
        internal readonly List<LinkTypeItem> LinkTypes = new List<LinkTypeItem>();
        internal readonly List<LinkTypeAttributeItem> LinkTypeAttributes = new List<LinkTypeAttributeItem>();
        internal readonly List<DefaulLinkTypeItem> DefaultLinkTypes = new List<DefaulLinkTypeItem>();
        internal readonly List<LegacyObjectTypeItem> LegacyObjectTypes = new List<LegacyObjectTypeItem>();
        internal readonly List<KeywordActionItem> KeywordActions = new List<KeywordActionItem>();
        internal readonly List<LegacyObjectItem> LegacyObjects = new List<LegacyObjectItem>();
        internal readonly List<LinkHistoryItem> LinkHistory = new List<LinkHistoryItem>();
        internal readonly List<ContainerTreeNodeItem> Containers = new List<ContainerTreeNodeItem>();
        internal readonly List<NamingSchemeItem> NamingSchemes = new List<NamingSchemeItem>();
        internal readonly List<DMAccessItem> Access = new List<DMAccessItem>();

        int m_lastId;

        /// <summary>New ids: one sequence for all tables, as the server's sequence gives them.</summary>
        internal int NextId()
        {
            return ++m_lastId;
        }

        internal static string Now()
        {
            return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
        }
    }
}
