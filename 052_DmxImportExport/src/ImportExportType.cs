/*
 * Declares an enum of item kinds and a container that holds string-keyed sorted tables of maps,
 * node and link types, statuses, documents and nodes.
 */
using System.Collections.Generic;
using DranoTo;
using System.Windows.Forms;

namespace DmxImportExport {
    /// <summary>
    /// Members number from zero in declared order, so GenericError is 0 and Block is 6; inserting a
    /// member shifts the values of all later ones.
    /// </summary>
    public enum ImpExpInfoType {
        GenericError,
        Document,
        BlockType,
        LinkType,
        Status,
        DependencyMap,
        Block,
    }

    public class MapData {
        public bool skipDocuments;

        public int rootProjectId;
        /// <summary>
        /// Starts empty rather than null, so it can be read before anything is assigned.
        /// </summary>
        public string rootProjectPath = "";
        
        /// <summary>
        /// All tables here enumerate in key order under the default string comparer, not in
        /// insertion order.
        /// </summary>
        public SortedDictionary<string, string> documentPaths = new SortedDictionary<string,string>();
        
        public SortedDictionary<string, KNDesignMap> maps = new SortedDictionary<string,KNDesignMap>();
        public SortedDictionary<string, KNNodeType> nodeTypes = new SortedDictionary<string, KNNodeType>();
        public SortedDictionary<string, KNLinkType> linkTypes = new SortedDictionary<string, KNLinkType>();
        public SortedDictionary<string, KNStatus> statuses = new SortedDictionary<string, KNStatus>();
        public SortedDictionary<string, RepositoryDoc> documents = new SortedDictionary<string, RepositoryDoc>();
        public SortedDictionary<string, KNDesignMapNode> nodes = new SortedDictionary<string, KNDesignMapNode>();
        /// <summary>
        /// Each key holds a list, so one key can be tied to several entries.
        /// </summary>
        public SortedDictionary<string, List<string>> nodesToMaps = new SortedDictionary<string, List<string>>();

        public SortedDictionary<string, string> originalNodeOwners = new SortedDictionary<string,string>();
    }
}
