#region Module imports

using System;
using System.Collections.Generic;
using System.Linq;

#endregion

namespace ProjectWise
{
    public partial class Query
    {
        private readonly Datasource ds;

        internal Query(Datasource datasource)
        {
            ds = datasource;
        }

        public object[][] FindItems(SearchContext searchContext)
        {
            return FindItems(searchContext, null);
        }

        public partial class ItemReference
        {
            internal static readonly Guid TypeSystemDBTableGeneric;
            private static readonly Guid TypeSystemDms;

            private readonly Guid _typeSystem;
            internal readonly string typeName;
            internal readonly int typeId;

            internal readonly string relationName;

            public ItemReference(Guid ts)
            {
                _typeSystem = ts;
                typeName = null;
                typeId = 0;
                relationName = null;
            }

            public ItemReference(Buffer.Type id, string relation)
            {
                _typeSystem = TypeSystemDms;
                typeName = null;
                typeId = (int) id;
                relationName = relation;
            }

            public ItemReference(Buffer.Type id)
            {
                _typeSystem = TypeSystemDms;
                typeName = null;
                typeId = (int) id;
                relationName = null;
            }

            public Guid typeSystem
            {
                get { return _typeSystem; }
            }
        }

        public class ItemPropertyReference
        {
            public readonly ItemReference item;
            public readonly string propertyName;
            public readonly int propertyId;
            public readonly int dataType;

            private static readonly ItemReference projectItemRef = new ItemReference(Buffer.Type.Project);
            private static readonly ItemReference documentItemRef = new ItemReference(Buffer.Type.Document);
            private static readonly ItemReference genericItemRef = new ItemReference(ItemReference.TypeSystemDBTableGeneric);

            public ItemPropertyReference(Document.Buffer.Property propertyId)
            {
                item = documentItemRef;
                propertyName = null;
                this.propertyId = (int) propertyId;
                dataType = 0;
            }

            public ItemPropertyReference(Project.Buffer.Property propertyId)
            {
                item = projectItemRef;
                propertyName = null;
                this.propertyId = (int) propertyId;
                dataType = 0;
            }

            public ItemPropertyReference(ItemReference item, int propertyId)
            {
                this.item = item;
                propertyName = null;
                this.propertyId = propertyId;
                dataType = 0;
            }

            public ItemPropertyReference(string propertyName)
            {
                item = genericItemRef;
                this.propertyName = propertyName;
                propertyId = 0;
                dataType = 0;
            }
        }

        public static partial class AuxParameter
        {
            public static readonly Guid PurposeFindProjGuids;
            public static readonly Guid PurposeFindDocGuids;
            public static readonly Guid PurposeFindDocFlags;
            public static readonly Guid PurposeDocsNeedFileAccess;

            public static IAuxParameter Make(IEnumerable<DocumentId> documents)
            {
                return new AuxParameterArrayInternal<Guid>(PurposeFindDocGuids,
                    from d in documents select DocumentId.GetPersistentId(d));
            }

            public static IAuxParameter Make(IEnumerable<ProjectId> projects)
            {
                return new AuxParameterArrayInternal<Guid>(PurposeFindProjGuids,
                    from p in projects select ProjectId.GetPersistentId(p));
            }
            public static IAuxParameter Make(System.Guid purpose, IEnumerable<UInt32> values)
            {
                return new AuxParameterArrayInternal<UInt32>(purpose, values); 
            }
            public static IAuxParameter Make(System.Guid purpose, IEnumerable<Guid> values)
            {
                return new AuxParameterArrayInternal<Guid>(purpose, values);
            }
            public static IAuxParameter Make(System.Guid purpose, IEnumerable<double> values)
            {
                return new AuxParameterArrayInternal<double>(purpose, values);
            }
            public static IAuxParameter Make(System.Guid purpose, IEnumerable<Int32> values)
            {
                return new AuxParameterArrayInternal<Int32>(purpose, values); ;
            }
            public static IAuxParameter Make(System.Guid purpose, UInt32 value)
            {
                return new AuxParameterInternal<UInt32>(purpose, value); ;
            }
            public static IAuxParameter Make(System.Guid purpose, System.Guid value)
            {
                return new AuxParameterInternal<System.Guid>(purpose, value); ;
            }
            public static IAuxParameter Make(System.Guid purpose, string value)
            {
                return new AuxParameterInternal<string>(purpose, value); ;
            }
            public static IAuxParameter Make(System.Guid purpose, double value)
            {
                return new AuxParameterInternal<double>(purpose, value); ;
            }
            public static IAuxParameter Make(System.Guid purpose, Int32 value)
            {
                return new AuxParameterInternal<Int32>(purpose, value); ;
            }

        };

        private abstract class AuxParameterInternalBase : IAuxParameterInternal
        {
            protected Guid purpose;
            public abstract object Value{get;}

            public AuxParameterInternalBase(System.Guid purpose)
            {
                this.purpose = purpose;
            }
            public virtual System.Guid Purpose { get { return purpose; } }
        }

        private sealed class AuxParameterInternal<TValue> : AuxParameterInternalBase
        {
            private TValue value;

            public override object Value
            {
                get { return value; }
            }

            public AuxParameterInternal(Guid purpose, TValue value)
                : base(purpose)
            {
                this.value = value;
            }
        }

        private sealed class AuxParameterArrayInternal<TValue> : AuxParameterInternalBase
        {
            private IEnumerable<TValue> values;

            public override object Value
            {
                get { return values; }
            }

            public AuxParameterArrayInternal(Guid purpose, IEnumerable<TValue> values)
                : base(purpose)
            {
                this.values = values;
            }
        }

        public class SearchContext
        {
            public ItemReference fromType;
            public ItemPropertyReference[] resultColumns;
            public List<IAuxParameter> auxParameters;

            public SearchContext(ItemReference fromType, ItemPropertyReference[] columns)
            {
                this.fromType = fromType;
                resultColumns = columns;
                auxParameters = new List<IAuxParameter>();
            }
        }

        public partial class Criteria
        {
            private unsafe void* _Handle;

            internal unsafe void* Handle
            {
                get { return _Handle; }
            }

            public void Add(Int32 lOrGroup, CriteriaGroupType groupType, CriteriaValueType valueType,
                ProjectWise.Document.Buffer.Property prop, Operator lRelationId,
                PropType lFieldType, string table, string column)
            {
                Add(lOrGroup, groupType, valueType, Buffer.Type.Document, (int)prop, lRelationId,
                        lFieldType, Module1.QualifiedColumn(table, column));
            }

            public void Add(Int32 lOrGroup, CriteriaGroupType groupType, CriteriaValueType valueType,
                ProjectWise.Document.Buffer.Property prop, Operator lRelationId,
                PropType lFieldType, string lpctstrFieldValue)
            {
                Add(lOrGroup, groupType, valueType, Buffer.Type.Document, (int)prop, lRelationId,
                        lFieldType, lpctstrFieldValue);
            }

            public void Add(Int32 lOrGroup, CriteriaGroupType groupType, CriteriaValueType valueType,
                ProjectWise.Project.Buffer.Property prop, Operator lRelationId,
                PropType lFieldType, string table, string column)
            {
                Add(lOrGroup, groupType, valueType, Buffer.Type.Project, (int)prop, lRelationId,
                        lFieldType, Module1.QualifiedColumn(table, column));
            }

            public void Add(Int32 lOrGroup, CriteriaGroupType groupType, CriteriaValueType valueType,
                ProjectWise.Project.Buffer.Property prop, Operator lRelationId,
                PropType lFieldType, string lpctstrFieldValue)
            {
                Add(lOrGroup, groupType, valueType, Buffer.Type.Project, (int)prop, lRelationId,
                        lFieldType, lpctstrFieldValue);
            }

            public unsafe Criteria()
            {
                _Handle = null;
            }
        }

        public abstract class ResultInterpreter<TDelegate>
        {
            protected TDelegate callback;
            protected ItemReference fromType;
            protected ItemPropertyReference[] columns;

            protected abstract void ReadColumnsFromNativeResult(object[] row);

            private int OnNewRow(CallbackReason reason, object[] row)
            {
                switch (reason)
                {
                    case CallbackReason.CallbackReasonResult:
                        ReadColumnsFromNativeResult(row);
                        break;
                    case CallbackReason.CallbackReasonFailed:
                        throw new PwException();
                    default:
                        break;
                }
                return 1;
            }

            public OnSearchRowDelegate HookupCallback(TDelegate callback)
            {
                this.callback = callback;
                return OnNewRow;
            }
        }

        public interface IAuxParameter
        {
        }

        internal interface IAuxParameterInternal : IAuxParameter
        {
            System.Guid Purpose { get; }
            object Value { get; }
        }

        public enum CallbackReason
        {
            CallbackReasonMoretofollow = 9,
            CallbackReasonStartNextQuery = 8,
            CallbackReasonEnter_idle = 7,
            CallbackReasonWarning = 6,
            CallbackReasonResult = 5,
            CallbackReasonFailed = 4,
            CallbackReasonCancelled = 3,
            CallbackReasonDone = 2,
            CallbackReasonStart = 1
        }

        [Flags]
        public enum CriteriaGroupType
        {
            /// <summary>
            /// A restrictive group type in which each line is 
            /// followed by an AND relationship.
            /// </summary>
            GT_QRY_SPLIT = 6,
            /// <summary>
            /// A restrictive group type where the first restriction can only be a UNION query 
            /// and each criteria after is followed by a UNION ALL relationship.
            /// </summary>
            GT_UNION = 5,
            GT_FREE_TEXT = 4,
            /// <summary>
            /// A restrictive group type where if the query is multiple criteria lines, each line is ANDed unless the 
            /// lOrGroup parameter indicates otherwise.
            /// </summary>
            GT_SUBQUERY = 3,
            GT_ROWSET_ID = 2,
            /// <summary>
            /// A restrictive group type where each line is ANDed.
            /// </summary>
            GT_JOIN = 1,
            /// <summary>
            /// A restrictive group type where each line is ORed.
            /// </summary>
            GT_RESTRICTION = 0
        }

        [Flags]
        public enum CriteriaValueType
        {
            /// <summary>
            /// Used when the lFieldType parameter value is DMS_PROP_BINARY.
            /// </summary>
            VT_VALUE_BLOB = 0x1000,
            VT_PROPERTY_ID = 0x18,
            VT_VALUE_ARRAY = 0x10,
            /// <summary>
            /// Used when the relation comparison of interest does not require a value like 'DGN_PexiBackedUp IS NOT NULL'.
            /// </summary>
            VT_NO_VALUE = 0x8,
            /// <summary>
            /// The value is directly applied against the database like 'DGN_PexiType IN (23, 25)' where lRelation = "IN".
            /// </summary>
            VT_SINGLE_VALUE = 0x0,
        }

        public enum Operator
        {
            /// <summary>
            /// Used in PwDmsQueryEnterSubAndGroup command to join criteria with AND.
            /// </summary>
            DMS_RELATION_SUBANDGROUP = 0x1B5C, /* 0x1B5C --> Applys an AND relationship between the item(s) in the compare value list  */
            /// <summary>
            /// Used in PwDmsQueryEnterSubOrGroup command to join criteria with OR. (MicroStation only)
            /// </summary>
            DMS_RELATION_SUBORGROUP = 0x1B5B, /* 0x1B5B --> Applys an OR relationship between the item(s) in the compare value list  */
            DMS_RELATION_UNION_ALL = 0x1772, /* 0x1772 --> Used in PwDmsQueryRelUnionAll command for joins with UNION ALL. ODBC only. */
            DMS_RELATION_SUBQUERY_COLUMN = 0x1771, /* 0x1771 --> Used in PwDmsQuerySubquery command as a subquery of a subquery. */
            DMS_RELATION_INCL_NONEOFWORDS = 0x138B, /* 0x138B --> NOT CONTAIN - 5003  */
            DMS_RELATION_INCL_ALLWORDS = 0x138A, /* 0x138A --> CONTAIN ALL WORDS */
            DMS_RELATION_INCL_ANYWORD = 0x1389, /* 0x1389 --> CONTAIN ANY WORD */
            DMS_RELATION_INCL_PHRASE = 0x1388, /* 0x1388 --> CONTAIN THE EXACT PHRASE */
            DMS_RELATION_EXPRESSION = 0x400, /* 0x400 --> Used when the criteria contains a complete SQL expression */
            DMS_RELATION_DERIVED_TYPE = 0x13, /* 0x13 --> Used in DMS_QRY_RELATION_NODE command.  */
            DMS_RELATION_NODE_OR_SUBNODE = 0x12, /* 0x12 --> Used in DMS_QRY_RELATION_NODE command.  */
            DMS_RELATION_NOTBETWEEN = 0x11, /* 0x11 --> */
            DMS_RELATION_ISNOTLIKE = 0x10, /* 0x10 --> */
            DMS_RELATION_RIGHTOUTERJOIN = 0x0F, /* 0xF --> Used in a DMS_QRY_RELATION_OUTER_JOIN command for outer joins.  */
            DMS_RELATION_LEFTOUTERJOIN = 0x0E, /* 0xE --> Used in a DMS_QRY_RELATION_OUTER_JOIN command for outer joins.  */
            DMS_RELATION_INNERJOIN = 0x0D, /* 0xD --> Used in a DMS_QRY_RELATION_INNER_JOIN command for inner joins. */
            DMS_RELATION_NOTIN = 0x0C, /* 0xC --> NOT IN - */
            DMS_RELATION_IN = 0x0B, /* 0xB --> IN */
            DMS_RELATION_ISLIKE = 0x0A, /* 0xA --> IS LIKE */
            DMS_RELATION_ISNOTNULL = 0x09, /* 0x9 --> IS NOT NULL - No value required. */
            DMS_RELATION_ISNULL = 0x08, /* 0x8 --> IS NULL - No value required. */
            DMS_RELATION_BETWEEN = 0x07, /* 0x7 --> */
            DMS_RELATION_LESSOREQUAL = 0x06, /* 0x6 --> <= */
            DMS_RELATION_GREATEROREQUAL = 0x05, /* 0x5 --> >= */
            DMS_RELATION_GREATERTHAN = 0x04, /* 0x4 --> > */
            DMS_RELATION_LESSTHAN = 0x03, /* 0x3 --> < */
            DMS_RELATION_NOTEQUAL = 0x02, /* 0x2 --> <> */
            DMS_RELATION_EQUAL = 0x01, /* 0x1 --> Applys an EQUAL relationship between the item(s) in the compare value list  */
            DMS_RELATION_NONE = 0x0000 /* 0x0 --> Used to indicate no relation in a join.  */
        }

        public enum PropType
        {
            /// <summary>
            /// The lpctstrFieldValue points to a time span {"day hour:min:sec.ssss") string value. 
            /// </summary>
            TIMESPAN = 0x000C,
            /// <summary>
            /// The lpctstrFieldValue points to an unsigned big integer value. 
            /// </summary>
            UBIGINT = 0x000B,
            /// <summary>
            /// The lpctstrFieldValue points to a big integer value. 
            /// </summary>
            BIGINT = 0x000A,
            /// <summary>
            /// The lpctstrFieldValue points to an {"mm/dd/yyyy hh:mm:ss"} date string value. 
            /// </summary>
            STRING_AS_DATE_TO_SEC = 0x0008,
            /// <summary>
            /// The lpctstrFieldValue points to an {"mm/dd/yyyy") string value. 
            /// </summary>
            STRING_AS_DATE_TO_DAY = 0x0007,
            /// <summary>
            /// The lpctstrFieldValue points to a Julian date value as a string value.  
            /// </summary>
            DATE_TO_SEC = 0x0006,
            /// <summary>
            /// The lpctstrFieldValue points to a Julian date value as a string value.  
            /// </summary>
            DATE_TO_DAY = 0x0005,
            /// <summary>
            /// The lpctstrFieldValue points to a string value including "text", * (wildcard) 
            /// and _ (underscore) syntax with the relId being DMS_RELATION_ISLIKE.
            /// </summary>
            STRING = 0x0001,
            /// <summary>
            /// The lpctstrFieldValue points to a GUID string value with relId being relation type.
            /// </summary>
            GUID = 0x0009,
            /// <summary>
            /// The lpctstrFieldValue points to a float value.
            /// </summary>
            FLOAT = 0x0004,
            /// <summary>
            /// The lpctstrFieldValue points to a unsigned integer value. 
            /// </summary>
            UINT = 0x0003,
            /// <summary>
            /// The lpctstrFieldValue points to an interger value. 
            /// </summary>
            INT = 0x0002,
        }

        // Function callback for each row returned from a search query
        public delegate Int32 OnSearchRowDelegate(CallbackReason reason, object[] resultRow);
    }

}
