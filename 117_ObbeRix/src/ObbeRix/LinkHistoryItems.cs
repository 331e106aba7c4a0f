/*
 * Plain data carriers for a design-map store: access entries, node, link and status types, legacy
 * objects, design maps with their nodes and links, node revisions with parameters and conditions,
 * and link history. Almost every member is a property over a private field with no checks, so any
 * value is kept as given, including null or an unknown id. Static MaxLength properties return
 * fixed character limits that the setters do not check. The status and map-type classes hand out
 * fixed string tokens. Objects nest by reference: DesignMapItem holds its links and nodes,
 * NodeRevisionItem holds its parameters, conditions, answers and legacy object, and
 * CompleteNodeRevisionItem pairs a revision with its node.
 */
using System;

namespace ObbeRix
{
    /// <summary>
    ///  Describes an Access Control Item
    /// </summary>
    public class DMAccessItem
    {
        /// <summary>
        /// Every field starts at its type default (enum value 0, null or 0) until assigned, so an
        /// unfilled entry cannot be told apart from one that really holds those values.
        /// </summary>
        private DMAccessObjectType   objectType;
        /// <summary>
        /// The GUID is held as a boxed ValueType, so any struct can be assigned. Reading it back
        /// needs an unboxing cast to the expected type, and an unset value is null.
        /// </summary>
        private ValueType            objectGuid;
        private DMAccessMemberType   memberType;
        private int                  memberID;
        /// <summary>
        /// The mask is stored exactly as assigned; no combining or range check happens here.
        /// </summary>
        private DMAccessRightFlags   mask;
        
        public DMAccessObjectType ObjectType
        {
            get { return objectType; }
            set { objectType = value; }
        }

        public ValueType ObjectGuid
        {
            get { return objectGuid; }
            set { objectGuid = value; }
        }

        public DMAccessMemberType MemberType
        {
            get { return memberType; }
            set { memberType = value; }
        }

        public int MemberID
        {
            get { return memberID; }
            set { memberID = value; }
        }

        public DMAccessRightFlags Mask
        {
            get { return mask; }
            set { mask = value; }
        }
    }

    /// <summary>
    ///  Describes a Default Link Type between two two source/destination Node Types.
    /// </summary>
    public class  DefaulLinkTypeItem
    {
        /// <summary>
        /// All three ids are bare ints that default to 0, so a never-filled item looks like a
        /// mapping from type 0 to type 0 with link type 0.
        /// </summary>
        private int  fromNodeType;
        private int  toNodeType;
        private int  linkTypeID;

        public int FromNodeType
        {
            get { return fromNodeType; }
            set { fromNodeType = value; }
        }

        public int ToNodeType
        {
            get { return toNodeType; }
            set { toNodeType = value; }
        }

        public int LinkTypeID
        {
            get { return linkTypeID; }
            set { linkTypeID = value; }
        }
    };

    /// <summary>
    ///  Describes a LinkType attribute such as vehicle compatibility information.
    /// </summary>
    public class  LinkTypeAttributeItem
    {
        private int     id;
        private int     linkTypeID;
        private string  value;

        /// <summary>
        /// The limit is 200 characters for Value. The setter neither truncates nor checks, so
        /// callers must test Value.Length against it before storing.
        /// </summary>
        public static int ValueMaxLength
        {
            get { return 200; }
        }

        public int ID
		{
            get { return id; }
            set { id = value; }
        }

        public int LinkTypeID
        {
            get { return linkTypeID; }
            set { linkTypeID = value; }
        }

        public string Value
        {
            // In a getter there is no value parameter, so the bare name here reads the field.
            get { return value; }
            // The field shares its name with the setter's implicit value parameter. Without this.,
            // the line would assign the parameter to itself and the field would never change.
            set { this.value = value; }
        }
    };

	/// <summary>
    ///  Describes a NodeStatus which can be attached to a Node.
    /// </summary>
	public class  NodeStatusItem
	{
        private int     id;
        private string  name;
        private string  pictureName;

        /// <summary>
        /// Name and PictureName share a 50-character limit. With a &lt;= check, a 50-character name
        /// fits and a 51-character one does not.
        /// </summary>
        public static int NameMaxLength
        {
            get { return 50; }
        }

        public static int PictureNameMaxLength
        {
            get { return 50; }
        }

        public int ID

        {
            get { return id; }
            set { id = value; }
        }

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        public string PictureName
        {
            get { return pictureName; }
            set { pictureName = value; }
        }
    };

    /// <summary>
    /// Describes the default data for one node type.
    /// </summary>
	public class  NodeTypeItem
	{
        private int     id;
        private string  name;
        /// <summary>
        /// Shape and Feature are opaque ints; this class gives them no meaning or range.
        /// </summary>
        private int     shape;
        private int     feature;
        private string  pictureName;        
        /// <summary>
        /// The allowed statuses are held as one string rather than as an array of NodeStatusItem
        /// ids, so any splitting or parsing is left to whoever reads it.
        /// </summary>
        private string  allowedStatus;      

        /// <summary>
        /// These limits match NodeStatusItem: 50 characters each for Name and PictureName.
        /// </summary>
        public static int NameMaxLength
        {
            get { return 50; }
        }

        public static int PictureNameMaxLength
        {
            get { return 50; }
        }

        public int ID
        {
            get { return id; }
            set { id = value; }
        }

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        public int Shape
        {
            get { return shape; }
            set { shape = value; }
        }

        public int Feature
        {
            get { return feature; }
            set { feature = value; }
        }

        public string PictureName
        {
            get { return pictureName; }
            set { pictureName = value; }
        }

        public string AllowedStatus
        {
            get { return allowedStatus; }
            set { allowedStatus = value; }
        }
	};

    /// <summary>
    /// Describes a NodeTypeParamItem.
    /// </summary>
	public class  NodeDefaultParamItem
	{
        private int     id;
        /// <summary>
        /// The default parameter is tied to a node type by id only. There is no reference to a
        /// NodeTypeItem object.
        /// </summary>
        private int     nodeTypeID;
        private string  name;
        private string  value;
        private string  unit;
        private int flags;

        public static int NameMaxLength
        {
            get { return 50; }
        }

        /// <summary>
        /// Value allows 255 characters, against 50 for Name and Unit. A string that fits as a value
        /// can therefore be too long for a name.
        /// </summary>
        public static int ValueMaxLength
        {
            get { return 255; }
        }

        public static int UnitMaxLength
        {
            get { return 50; }
        }

        public int ID
        {
            get { return id; }
            set { id = value; }
        }

        public int NodeTypeID
        {
            get { return nodeTypeID; }
            set { nodeTypeID = value; }
        }

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        public string Value
        {
            get { return value; }
            // As in LinkTypeAttributeItem, the field is named value, so the setter needs
            // this.value to reach it.
            set { this.value = value; }
        }

        public string Unit
        {
            get { return unit; }
            set { this.unit = value; }
        }

        /// <summary>
        /// Flags is a raw int; this class defines no meaning for its bits.
        /// </summary>
        public int Flags
        {
            get { return flags; }
            set { this.flags = value; }
        }
	};

    /// <summary>
    ///  Describes a LinkType which can be used to link Nodes together.
    /// </summary>
	public class  LinkTypeItem
	{
        private int     id;
        private string  name;
        /// <summary>
        /// IsCritical, TransferParams and Direction are stored as ints rather than bool or enum, so
        /// what each number means is decided by the code that reads them.
        /// </summary>
        private int     isCritical;
        private int     transferParams;
        private int     direction;

        public static int NameMaxLength
        {
            get { return 50; }
        }

        public int ID
        {
            get { return id; }
            set { id = value; }
        }
        
        public string Name
        {
            get { return name; }
            set { name = value; }
        }
        
        public int IsCritical
        {
            get { return isCritical; }
            set { isCritical = value; }
        }
        
        public int TransferParams
        {
            get { return transferParams; }
            set { transferParams = value; }
        }
        
        public int Direction
        {
            get { return direction; }
            set { direction = value; }
        }
	};

    /// <summary>
    ///  Describes the Legacy Object class setup parameters (RowNum & Value pair array).
    /// </summary>
    public class  LegacyObjectSetupItem
    {
        /// <summary>
        /// A setup row is identified by LegacyObjectID plus RowNum. Nothing here prevents two rows
        /// with the same pair.
        /// </summary>
        private int     legacyObjectID;
        private int     rowNum;
        private string  value;
        private string  type;
            
        /// <summary>
        /// The limit is 255 characters for Value, the same as NodeDefaultParamItem.Value.
        /// </summary>
        public static int ValueMaxLength
        {
            get { return 255; }
        }
        
        public int LegacyObjectID
        {
            get { return legacyObjectID; }
            set { legacyObjectID = value; }
        }
        
        public int RowNum
        {
            get { return rowNum; }
            set { rowNum = value; }
        }
        
        public string Value
        {
            get { return value; }
            set { this.value = value; }
        }

        public string Type
        {
            get { return type; }
            set { this.type = value; }
        }
    };

    /// <summary>
    ///  Describes a Legacy Object type which is supported by DM.
    /// </summary>
    public class  LegacyObjectTypeItem
    {
        private int     id;
        private string  type;
        private string  name;
        private string  className;
        private string  originalType;
        private int     flags;
        /// <summary>
        /// Holds the setup rows for this type and is null until assigned.
        /// </summary>
        private LegacyObjectSetupItem[] setupData;
        
        public static int NameMaxLength
        {
            get { return 50; }
        }
        
        /// <summary>
        /// ClassName may have 100 characters, twice the 50 allowed for Name.
        /// </summary>
        public static int ClassNameMaxLength
        {
            get { return 100; }
        }
        
        public int ID
        {
            get { return id; }
            set { id = value; }
        }
        
        public string Type
        {
            get { return type; }
            set { type = value; }
        }
        
        public string Name
        {
            get { return name; }
            set { name = value; }
        }
        
        public string ClassName
        {
            get { return className; }
            set { className = value; }
        }
        
        public string OriginalType
        {
            get { return originalType; }
            set { originalType = value; }
        }
        
        public int Flags
        {
            get { return flags; }
            set { flags = value; }
        }
        
        /// <summary>
        /// Get or set array of legacy item setup values. Position in array
        /// is RowNum property of setup item. 
        /// </summary>
        public LegacyObjectSetupItem[] SetupData
        {
            // The getter returns the stored array itself, not a copy, so changing an element
            // through one holder changes it for every holder of the same item.
            get { return setupData; }
            set { setupData = value; }
        }
    };


    /// <summary>
    ///  Describes a keyword action (add/edit) for specific legacy object type.
    /// </summary>
    public class KeywordActionItem
    {
        /// <summary>
        /// These fields have no access modifier and so are private by default, like the explicit
        /// private fields above.
        /// </summary>
        int keywordId;
        KeywordActionType actionId;
        int legacyObjTypeId;
        string eventType;

        public int KeywordId
        {
            get { return keywordId; }
            set { keywordId = value; }
        }

        /// <summary>
        /// TypeId reads and writes the field actionId. The names differ, so search for both when
        /// tracing uses.
        /// </summary>
        public KeywordActionType TypeId
        {
            get { return actionId; }
            set { actionId = value; }
        }

        public int LegacyObjTypeId
        {
            get { return legacyObjTypeId; }
            set { legacyObjTypeId = value; }
        }

        public string EventType
        {
            get { return eventType; }
            set { eventType = value; }
        }
    }

    /// <summary>
    ///  Describes a keyword action (add/edit) for specific legacy object type.
    ///  Contains some data from legacy object type joint table
    /// </summary>
    public class KeywordActionLegacyItem
    {
        /// <summary>
        /// Repeats KeywordId, LegacyObjTypeId and EventType from KeywordActionItem but has no
        /// action type. The two classes share no base, so converting between them means copying
        /// field by field.
        /// </summary>
        int keywordId;
        int legacyObjTypeId;
        string eventType;

        // legacy object type table fields
        string actionName;
        /// <summary>
        /// ClassName and OriginalType are copies of values that LegacyObjectTypeItem also carries.
        /// They are not linked, so a later change to one does not reach the other.
        /// </summary>
        string className;
        string originalType;

        public int KeywordId
        {
            get { return keywordId; }
            set { keywordId = value; }
        }

        public int LegacyObjTypeId
        {
            get { return legacyObjTypeId; }
            set { legacyObjTypeId = value; }
        }

        public string EventType
        {
            get { return eventType; }
            set { eventType = value; }
        }

        public string ActionName
        {
            get { return actionName; }
            set { actionName = value; }
        }

        public string ClassName
        {
            get { return className; }
            set { className = value; }
        }

        public string OriginalType
        {
            get { return originalType; }
            set { originalType = value; }
        }
    }

    /// <summary>
    /// Describes a node in the project explorer 
    /// </summary>
    public class ContainerTreeNodeItem
    {
        int id;
        string projectGuid;
        string name;
        /// <summary>
        /// The tree shape exists only through ParentID values. Nothing here checks for cycles or
        /// for a parent id that matches no node.
        /// </summary>
        int parentId;
        int nodeId;

        /// <summary>
        /// Node ID. Client should use this ID when creating, updating or deleting the node.
        /// </summary>
        public int ID
        {
            get { return id; }
            set { id = value; }
        }

        /// <summary>
        /// The project this node belongs to
        /// </summary>
        public string ProjectGuid
        {
            get { return projectGuid; }
            set { projectGuid = value; }
        }

        /// <summary>
        /// Node name
        /// </summary>
        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        /// <summary>
        /// ID of the parent node
        /// </summary>
        public int ParentID
        {
            get { return parentId; }
            set { parentId = value; }
        }

        /// <summary>
        /// Design Node id joined to this node
        /// </summary>
        public int NodeID
        {
            get { return nodeId; }
            set { nodeId = value; }
        }

    }

    /// <summary>
    /// Builds an in-memory tree over ContainerTreeNodeItem records using public fields instead of
    /// properties.
    /// </summary>
    public class LocalTreeNodeItem
    {
        /// <summary>
        /// The record this tree node wraps; null until assigned.
        /// </summary>
        public ContainerTreeNodeItem    me;
        /// <summary>
        /// Parent and children form a two-way link that nothing here keeps in step. Adding a node
        /// to another node's children does not set its parent, and setting parent does not add it
        /// to children.
        /// </summary>
        public LocalTreeNodeItem        parent;
        /// <summary>
        /// An untyped ArrayList that starts null. It must be created before the first Add, and its
        /// elements come back as object and need a cast.
        /// </summary>
        public System.Collections.ArrayList children;
    
        /// <summary>
        /// Leaves me, parent and children all null.
        /// </summary>
        public LocalTreeNodeItem()
        {
        }
    }

    /// <summary>
    /// Describes a design node
    /// </summary>
    public class DesignNodeItem
    {
        int id;
        int typeId;
        int statusId;
        int masterMapId;
        int nextRevision;
        /// <summary>
        /// The insert time is kept as text, so this class does no date parsing or time-zone
        /// handling.
        /// </summary>
        string insertTime;

        public int ID
        {
            get { return id; }
            set { id = value; }
        }

        public int TypeID
        {
            get { return typeId; }
            set { typeId = value; }
        }

        public int StatusID
        {
            get { return statusId; }
            set { statusId = value; }
        }

        public int MasterMapID
        {
            get { return masterMapId; }
            set { masterMapId = value; }
        }

        public int NextRevision
        {
            get { return nextRevision; }
            set { nextRevision = value; }
        }

        public string InsertTime
        {
            get { return insertTime; }
            set { insertTime = value; }
        }
    }

    /// <summary>
    /// Describes a possible link status
    /// </summary>
    public class DesignMapLinkStatus
    {
        /// <summary>
        /// A private static field exposed only through a getter, so outside code can read the token
        /// but cannot change it.
        /// </summary>
        static string  m_committed = "committed";

        public static string Committed
        {
            get { return m_committed; }
        }
    }

    /// <summary>
    /// Describes a link belonging to a design map. Connects two nodes and defines their relationship.
    /// </summary>
    public class DesignMapLinkItem
    {
        int    fromNodeID;
        int    toNodeID;
        int    typeID;
        int    designMapID;
        /// <summary>
        /// Status is free text. The setter accepts any string, including one that matches no token
        /// defined in the status classes.
        /// </summary>
        string status;

        public int FromNodeID
        {
            get { return fromNodeID; }
            set { fromNodeID = value; }
        }

        public int ToNodeID
        {
            get { return toNodeID; }
            set { toNodeID = value; }
        }

        public int TypeID
        {
            get { return typeID; }
            set { typeID = value; }
        }

        public int DesignMapID
        {
            get { return designMapID; }
            set { designMapID = value; }
        }

        public string Status
        {
            get { return status; }
            set { status = value; }
        }
    }

    /// <summary>
    /// Describes a node links status
    /// </summary>
    public class DesignMapNodeStatus
    {
        /// <summary>
        /// The tokens are compared by exact spelling under default string equality; for example
        /// "outOfDate" does not equal "OutOfDate".
        /// </summary>
        static string  m_committed  = "committed";
        static string  m_outOfDate  = "outOfDate";

        public static string Committed
        {
            get { return m_committed; }
        }

        public static string OutOfDate
        {

            get { return m_outOfDate; }
        }
    }

    /// <summary>
    /// Describes a design map node
    /// </summary>
    public class DesignMapNodeItem
    {
        int   nodeID;
        int   designMapID;
        int   nodeRevision;
        string status;
        /// <summary>
        /// Kept as text, like DesignNodeItem.InsertTime.
        /// </summary>
        string insertTime;

        public int NodeID
        {
            get { return nodeID; }
            set { nodeID = value; }
        }

        public int DesignMapID
        {
            get { return designMapID; }
            set { designMapID = value; }
        }

        public int NodeRevision
        {
            get { return nodeRevision; }
            set { nodeRevision = value; }
        }

        public string Status
        {
            get { return status; }
            set { status = value; }
        }

        public string InsertTime
        {
            get { return insertTime; }
            set { insertTime = value; }
        }
    }

    /// <summary>
    /// Describes a map type
    /// </summary>
    public class DesignMapType
    {
        /// <summary>
        /// The Container property returns "containerMap", so the property name and the stored text
        /// differ.
        /// </summary>
        static string m_designMap       = "designMap";
        static string m_containerMap    = "containerMap";
        static string m_component       = "component";

        public static string DesignMap
        {
            get { return m_designMap; }
        }

        public static string Container
        {
            get { return m_containerMap; }
        }

        public static string Component
        {
            get { return m_component; }
        }
    }

    /// <summary>
    /// Describes a design map
    /// </summary>
    public class DesignMapItem
    {
        int    id;
        string type;
        string name;
        string guidId;
        string revisionScheme;
        /// <summary>
        /// automaticRoot is an int, not a bool.
        /// </summary>
        int    automaticRoot;
        string projectGuid;
        /// <summary>
        /// Links and nodes are separate arrays. A link's FromNodeID and ToNodeID are not checked
        /// against the ids in nodes.
        /// </summary>
        DesignMapLinkItem[]   links;
        DesignMapNodeItem[]   nodes;

        public int ID
        {
            get { return id; }
            set { id = value; }
        }

        public string Type
        {
            get { return type; }
            set { type = value; }
        }

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        public string GuidID
        {
            get { return guidId; }
            set { guidId = value; }
        }

        public string RevisionScheme
        {
            get { return revisionScheme; }
            set { revisionScheme = value; }
        }

        public int AutomaticRoot
        {
            get { return automaticRoot; }
            set { automaticRoot = value; }
        }

        public string ProjectGuid
        {
            get { return projectGuid; }
            set { projectGuid = value; }
        }

        public DesignMapLinkItem[] Links
        {
            get { return links; }
            set { links = value; }
        }

        /// <summary>
        /// Both array getters return the stored arrays themselves. A value that was never set is
        /// null, which callers must tell apart from an empty array.
        /// </summary>
        public DesignMapNodeItem[] Nodes
        {
            get { return nodes; }
            set { nodes = value; }
        }

    }

    /// <summary>
    /// Describes possible link status values
    /// </summary>
    public class LegacyObjLinkStatus
    {
        /// <summary>
        /// The tokens are camelCase strings in private statics, and the four properties below are
        /// the only access to them.
        /// </summary>
        static string m_linked = "linked";
        static string m_breakPending = "breakPending";
        static string m_deletePending = "deletePending";
        static string m_broken = "broken";

        /// <summary>
        /// LO has a normal link to at least one node
        /// </summary>
        public static string Linked
        {
            get { return m_linked; }
        }

        /// <summary>
        /// LO is linked to at least one node, but break is pending until all other links are also
        /// scheduled to break or are already broken.
        /// </summary>
        public static string BreakPending
        {
            get { return m_breakPending; }
        }

        /// <summary>
        /// LO is scheduled for deletion, but link to at least one node still remains.
        /// Delete is pending until all other links are also scheduled for break or delete, or are
        /// already broken or deleted.
        /// </summary>
        public static string DeletePending
        {
            get { return m_deletePending; }
        }

        /// <summary>
        /// LO is no longer linked to any node (but still exists in the database).
        /// </summary>
        public static string Broken
        {
            get { return m_broken; }
        }

    }

    /// <summary>
    /// Describes a LegacyObject
    /// </summary>
    public class LegacyObjectItem
    {
        int id;
        int typeID;
        string reference;
        /// <summary>
        /// The GUID is kept as a string and is neither parsed nor validated here.
        /// </summary>
        string documentGuid;
        /// <summary>
        /// Accepts any string; the setter does not compare it with the LegacyObjLinkStatus tokens.
        /// </summary>
        string linkStatus;

        public int ID
        {
            get { return id; }
            set { id = value; }
        }

        public int TypeID
        {
            get { return typeID; }
            set { typeID = value; }
        }

        public string Reference
        {
            get { return reference; }
            set { reference = value; }
        }

        public string DocumentGuid
        {
            get { return documentGuid; }
            set { documentGuid = value; }
        }

        public string LinkStatus
        {
            get { return linkStatus; }
            set { linkStatus = value; }
        }
    }

    /// <summary>
    /// Describes a LegacyObject along with its Class Name and Name
    /// </summary>
    public class LegacyObjectComplItem
    {
        /// <summary>
        /// Starts with the same five fields as LegacyObjectItem but does not derive from it, so it
        /// cannot be passed where a LegacyObjectItem is expected.
        /// </summary>
        int id;
        int typeID;
        string reference;
        string documentGuid;
        string linkStatus;

        /// <summary>
        /// The added class name, name, original type and flags are copied in rather than referenced
        /// from a LegacyObjectTypeItem.
        /// </summary>
        string legObjClassName;
        string legObjName;
        string legObjOrigType;
        int flags;


        public int ID
        {
            get { return id; }
            set { id = value; }
        }

        public int TypeID
        {
            get { return typeID; }
            set { typeID = value; }
        }

        public string Reference
        {
            get { return reference; }
            set { reference = value; }
        }

        public string DocumentGuid
        {
            get { return documentGuid; }
            set { documentGuid = value; }
        }

        public string LinkStatus
        {
            get { return linkStatus; }
            set { linkStatus = value; }
        }

        public string LegObjClassName
        {
            get { return legObjClassName; }
            set { legObjClassName = value; }
        }

        public string LegObjName
        {
            get { return legObjName; }
            set { legObjName = value; }
        }

        public string LegObjOrigType
        {
            get { return legObjOrigType; }
            set { legObjOrigType = value; }
        }

        public int Flags
        {
            get { return flags; }
            set { flags = value; }
        }
    }

    /// <summary>
    /// Describes a node parameter
    /// </summary>
    public class NodeParameterItem
    {
        private int id;
        private string name;

        public int ID
        {
            get { return id; }
            set { id = value; }
        }

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        /// <summary>
        /// The limit is 50 characters for Name.
        /// </summary>
        public static int NameMaxLength
        {
            get { return 50; }
        }
    }

    /// <summary>
    /// Describes scheme value for a specific object (e.g. Map or Struct)
    /// </summary>
    public class NamingSchemeItem
    {
        /// <summary>
        /// Both members are strings; the object GUID is not parsed here.
        /// </summary>
        string objectGuid;
        string scheme;

        public string ObjectGuid
        {
            get { return objectGuid; }
            set { objectGuid = value; }
        }

        public string Scheme
        {
            get { return scheme; }
            set { scheme = value; }
        }
    }

    /// <summary>
    /// Describes an action like create, update, delete etc..
    /// </summary>
    public class ActionRecordItem
    {
        int logId;
        /// <summary>
        /// TypeID is a public field, unlike the other members, so reflection over properties does
        /// not list it.
        /// </summary>
        public ActionRecordType TypeID;
        int rowNum;
        int legacyObjectTypeId;
        string value;

        public int LogID
        {
            get { return logId; }
            set { logId = value; }
        }

        public int RowNum
        {
            get { return rowNum; }
            set { rowNum = value; }
        }

        public int LegacyObjectTypeID
        {
            get { return legacyObjectTypeId; }
            set { legacyObjectTypeId = value; }
        }

        public string Value
        {
            get { return value; }
            set { this.value = value; }
        }
    }

    /// <summary>
    /// Describes event default answer collection
    /// </summary>
    public class ActionEventAnswers
    {
        int legacyObjectTypeId;
        /// <summary>
        /// One string array per legacy object type. It is null until set, and the getter returns
        /// the array itself.
        /// </summary>
        string[] values;

        public int LegacyObjectTypeID
        {
            get { return legacyObjectTypeId; }
            set { legacyObjectTypeId = value; }
        }

        public string[] Values
        {
            get { return values; }
            set { values = value; }
        }
    }

    /// <summary>
    /// Describes a link history record (e.g. object created etc.). 
    /// </summary>
    public class LinkHistoryItem
    {
        int id;
        int fromNodeID;
        int fromNodeRevision;
        int toNodeID;
        int toNodeRevision;
        int linkTypeID;
        int userId;
        /// <summary>
        /// The action time is kept as text.
        /// </summary>
        string actionTime;
        /// <summary>
        /// The action is a raw int with no enum attached in this class.
        /// </summary>
        int action;
        /// <summary>
        /// Answers grouped per legacy object type, held by reference and null until set.
        /// </summary>
        ActionEventAnswers[] eventAnswers;

        public int ID
        {
            get { return id; }
            set { id = value; }
        }

        public int FromNodeID
        {
            get { return fromNodeID; }
            set { fromNodeID = value; }
        }

        public int FromNodeRevision
        {
            get { return fromNodeRevision; }
            set { fromNodeRevision = value; }
        }

        public int ToNodeID
        {
            get { return toNodeID; }
            set { toNodeID = value; }
        }

        public int ToNodeRevision
        {
            get { return toNodeRevision; }
            set { toNodeRevision = value; }
        }

        public int LinkTypeID
        {
            get { return linkTypeID; }
            set { linkTypeID = value; }
        }

        public int UserID
        {
            get { return userId; }
            set { userId = value; }
        }

        public string ActionTime
        {
            get { return actionTime; }
            set { actionTime = value; }
        }

        public int Action
        {
            get { return action; }
            set { action = value; }
        }

        public ActionEventAnswers[] EventAnswers
        {
            get { return eventAnswers; }
            set { eventAnswers = value; }
        }
    }


    public class ConditionItem
    {
        int id;
        int nodeRevisionID;
        /// <summary>
        /// TypeID uses the ConditionType enum, while the ids beside it are plain ints.
        /// </summary>
        ConditionType typeId;
        string name;
        /// <summary>
        /// The colour is kept as a single int; this class does not define how its channels are
        /// packed.
        /// </summary>
        int colorRGB;
        /// <summary>
        /// The parameter is named twice, by this id and by the ConditionParamRef text below.
        /// Nothing keeps the two in agreement.
        /// </summary>
        int conditionParamId;
        /// <summary>
        /// The condition is free text with no parsing here.
        /// </summary>
        string condition;
               
        public int ID
        {
            get { return id; }
            set { id = value; }
        }

        public int NodeRevisionID
        {
            get { return nodeRevisionID; }
            set { nodeRevisionID = value; }
        }

        public ConditionType TypeID
        {
            get { return typeId; }
            set { typeId = value; }
        }

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        public int ColorRGB
        {
            get { return colorRGB; }
            set { colorRGB = value; }
        }

        public int ConditionParamId
        {
            get { return conditionParamId; }
            set { conditionParamId = value; }
        }

        /// <summary>Reference (name) of the parameter the condition is about, beside its ID.</summary>
        public string ConditionParamRef { get; set; }

        public string Condition
        {
            get { return condition; }
            set { condition = value; }
        }
    }

    public class NodeRevisionParamItem
    {
        /// <summary>
        /// RevisionID and RowNum place the row within a revision, and DefaultParamRefID points to a
        /// default parameter by id only. All default to 0.
        /// </summary>
        int revisionId;
        int rowNum;
        int paramId;
        int defaultParamRefId;
        string name;
        string value;
        string unit;
        /// <summary>
        /// Direction here is text, unlike the int Direction of LinkTypeItem.
        /// </summary>
        string direction;
        string reference;


        public int RevisionID
        {
            get { return revisionId; }
            set { revisionId = value; }
        }

        public int RowNum
        {
            get { return rowNum; }
            set { rowNum = value; }
        }

        public int ParamID
        {
            get { return paramId; }
            set { paramId = value; }
        }

        public int DefaultParamRefID
        {
            get { return defaultParamRefId; }
            set { defaultParamRefId = value; }
        }

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        public string Value
        {
            get { return value; }
            set { this.value = value; }
        }

        public string Unit
        {
            get { return unit; }
            set { unit = value; }
        }

        public string Direction
        {
            get { return direction; }
            set { direction = value; }
        }

        public string Reference
        {
            get { return reference; }
            set { reference = value; }
        }
    }

    public class NodeRevisionStatus
    {
        static string m_active = "active";
        static string m_pending = "pending";
        /// <summary>
        /// ActivePending is a token of its own, not a combination of the Active and Pending
        /// strings.
        /// </summary>
        static string m_activePending = "activePending";
        static string m_inactive = "inactive";

        /// <summary>
        /// This revision is active
        /// </summary>
        public static string Active
        {
            get { return m_active; }
        }

        /// <summary>
        /// This revision is not the active one
        /// </summary>
        public static string Pending
        {
            get { return m_pending; }
        }

        /// <summary>
        /// This revision is both active and pending
        /// </summary>
        public static string ActivePending
        {
            get { return m_activePending; }
        }

        /// <summary>
        /// This revision cannot be or become active
        /// </summary>
        public static string Inactive
        {
            get { return m_inactive; }
        }
    }

    /// <summary>
    /// Describes a NodeRevision
    /// </summary>
    public class NodeRevisionItem
    {
        int    id;
        int    nodeID;
        int    revision;
        string shortText;
        string changeTime;
        int    userID;
        string revisionStatus;
        /// <summary>
        /// The legacy object is carried twice, as this id and as the full LegacyObj below. Setting
        /// one does not update the other.
        /// </summary>
        int    legacyObjectID;
        string text;
        /// <summary>
        /// Text and FormatedText are separate strings; neither is derived from the other in this
        /// class.
        /// </summary>
        string formatedText;
        /// <summary>
        /// activeRevision and latestRevision are stored beside Revision as separate ints. Nothing
        /// here works them out from other revisions.
        /// </summary>
        int activeRevision;
        int latestRevision;

        /// <summary>
        /// The child collections are arrays held by reference and are null until set.
        /// </summary>
        NodeRevisionParamItem[] parameters;
        ConditionItem[] conditions;
        ActionEventAnswers[] eventAnswers;
        LegacyObjectItem legacyObj;

        public int ID
        {
            get { return id; }
            set { id = value; }
        }

        public int NodeID
        {
            get { return nodeID; }
            set { nodeID = value; }
        }

        public int Revision
        {
            get { return revision; }
            set { revision = value; }
        }

        public string ShortText
        {
            get { return shortText; }
            set { shortText = value; }
        }

        public string ChangeTime
        {
            get { return changeTime; }
            set { changeTime = value; }
        }

        public int UserID
        {
            get { return userID; }
            set { userID = value; }
        }

        public string RevisionStatus
        {
            get { return revisionStatus; }
            set { revisionStatus = value; }
        }

        public int LegacyObjectID
        {
            get { return legacyObjectID; }
            set { legacyObjectID = value; }
        }

        public string Text
        {
            get { return text; }
            set { text = value; }
        }

        public string FormatedText
        {
            get { return formatedText; }
            set { formatedText = value; }
        }

        public int ActiveRevision
        {
            get { return activeRevision; }
            set { activeRevision = value; }
        }

        public int LatestRevision
        {
            get { return latestRevision; }
            set { latestRevision = value; }
        }

        public NodeRevisionParamItem[] Parameters
        {
            get { return parameters; }
            set { parameters = value; }
        }

        public ConditionItem[] Conditions
        {
            get { return conditions; }
            set { conditions = value; }
        }

        public ActionEventAnswers[] EventAnswers
        {
            get { return eventAnswers; }
            set { eventAnswers = value; }
        }

        public LegacyObjectItem LegacyObj
        {
            get { return legacyObj; }
            set { legacyObj = value; }
        }
        
    }

    /// <summary>
    ///  Generic item containing both node and revision data
    /// </summary>
    public class CompleteNodeRevisionItem
    {
        /// <summary>
        /// Pairs a revision with its node by reference. Nothing checks that RevisionItem.NodeID
        /// equals NodeItem.ID.
        /// </summary>
        NodeRevisionItem revisionItem;
        DesignNodeItem nodeItem;

        public NodeRevisionItem RevisionItem
        {
            get { return revisionItem; }
            set { revisionItem = value; }
        }

        public DesignNodeItem NodeItem
        {
            get { return nodeItem; }
            set { nodeItem = value; }
        }
    }
}
