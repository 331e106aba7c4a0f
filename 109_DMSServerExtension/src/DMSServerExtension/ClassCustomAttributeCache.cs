/*
 * Caches, per EC class name, the DMS buffer mapping that schema custom attributes declare: the
 * buffer table id, the key column and whether that key is a GUID, plus per-property column details
 * and the source and target columns of relationship classes. GetCachedClass hands out one shared
 * instance per class name from a static dictionary guarded by a reader-writer lock, and
 * GetCachedRelatedClassColumnId does the same for relationship classes. Instance methods read the
 * class attributes lazily on first use and store the results in fields where -1 means not yet
 * computed. CreateInstanceId then uses the key columns to turn one row of an IDmsBuffer into a
 * string instance id.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Bentley.ECObjects;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.EC.Persistence.Query;
using System.Runtime.InteropServices;
using DmsUtility;

namespace DMSServerExtension
    {
    public class ClassCustomAttributeCache
        {
        /// <summary>
        /// InitializeCache picks the value from the EC primitive type. Unknown (0) is also the
        /// default left in place when a property has no DMS_BUFFERCOLUMNID attribute.
        /// </summary>
        public enum PropertyType : int
            {
            Unknown = 0,
            Boolean = 1,
            Int32 = 2,
            Int64 = 3,
            String = 4,
            Guid = 5,
            DateTime = 6,
            }

        /// <summary>
        /// Holds one EC property's DMS mapping. It is read from the property's custom attributes
        /// once, in the constructor, and is not refreshed afterwards.
        /// </summary>
        public class CachedProperty
            {
            private ClassCustomAttributeCache m_class;
            private IECProperty m_property;
            public string Name;
            public PropertyType Type;
            public int NameColumnId;
            public int DescriptionColumnId;
            public int ColumnId;
            /// <summary>
            /// Null unless DELEGATE_PROPERTYPROVIDER is present. It is read independently of the
            /// column attribute, so a property can have a delegate but no column.
            /// </summary>
            public string DelegateClassName;

            private void InitializeCache ()
                {
                Name = m_property.Name;

                //Now walk to the ECCA
                IECInstance caInstance = m_property.GetCustomAttributes ("DMS_BUFFERCOLUMNID");
                if (null != caInstance)
                    {
                    // Label properties carry two columns in VALUE_ARRAY: index 0 is the name
                    // column and index 1 is the description column. With fewer than two entries
                    // both stay 0, and IsLabel is false.
                    if (m_property.IsDefined ("DMS_LABEL"))
                        {
                        IECArrayValue arrayValue = caInstance.GetPropertyValue ("VALUE_ARRAY") as IECArrayValue;
                        if ((null != arrayValue) && (arrayValue.Count > 1))
                            {
                            NameColumnId = arrayValue[0].IntValue;
                            DescriptionColumnId = arrayValue[1].IntValue;
                            }
                        }

                    IECPropertyValue propertyValue = caInstance.GetPropertyValue ("VALUE");
                    if (null != propertyValue)
                        ColumnId = propertyValue.IntValue;

                    //As GUID's and ASCII strings are expressed using the same DMS type, we need to allow the ECCA to set that type...
                    IECType type = m_property.Type;

                    // Type is only classified when the column attribute exists; otherwise it stays
                    // Unknown. A string property with DMS_GUIDTYPE is read as Guid, and any EC
                    // type not listed maps to Unknown.
                    if (type.Equals (ECObjects.IntegerType))
                        Type = PropertyType.Int32;
                    else if (type.Equals (ECObjects.LongType))
                        Type = PropertyType.Int64;
                    else if (type.Equals (ECObjects.StringType))
                        Type = m_property.IsDefined ("DMS_GUIDTYPE") ? PropertyType.Guid : PropertyType.String;
                    else if (type.Equals (ECObjects.DateTimeType))
                        Type = PropertyType.DateTime;
                    else if (type.Equals (ECObjects.BooleanType))
                        Type = PropertyType.Boolean;
                    else
                        Type = PropertyType.Unknown;
                    }

                //Get the ECCA that identifies how to convert values of CData...
                IECInstance delegateHandler = m_property.GetCustomAttributes ("DELEGATE_PROPERTYPROVIDER");
                if (null != delegateHandler)
                    DelegateClassName = delegateHandler.GetPropertyValue ("ClassName").StringValue;
                }

            public CachedProperty (ClassCustomAttributeCache cachedClass, IECProperty pProp)
                {
                m_class = cachedClass;
                m_property = pProp;
                // ColumnId must be -1 before InitializeCache runs, because InitializeCache only
                // overwrites it when the attribute has a VALUE, so -1 marks a property without a
                // column.
                ColumnId = -1;
                InitializeCache ();
                }

            /// <summary>
            /// True only when a name column above 0 was read. The MarshalAs(U1) return attribute
            /// makes unmanaged callers receive a one-byte boolean.
            /// </summary>
            public bool IsLabel
                {
                [return: MarshalAs (UnmanagedType.U1)]
                get { return NameColumnId > 0; }
                }
            };

        // Lock to manage access to the s_classes dictionary.
        private static ReaderWriterLock s_classesLock = new ReaderWriterLock ();
        /// <summary>
        /// Keyed by class name alone, so classes with the same name share one entry. Entries are
        /// added and never removed.
        /// </summary>
        private static Dictionary<string, ClassCustomAttributeCache> s_classes = new Dictionary<string, ClassCustomAttributeCache> ();
        private static ReaderWriterLock s_relatedClassLock = new ReaderWriterLock ();
        /// <summary>
        /// Keyed by relationship class name. One entry stores both the source and target columns,
        /// so either direction can be answered from it.
        /// </summary>
        private static Dictionary<string, CachedRelatedClass> s_relatedClasses = new Dictionary<string, CachedRelatedClass> ();


        /// <summary>
        /// A column id of 0 means that constraint had no DMS_BUFFERCOLUMNID VALUE.
        /// </summary>
        public struct CachedRelatedClass
            {
            public int SourceColumnId;
            public int TargetColumnId;
            public bool IsGuid;
            };

        /// <summary>
        /// Reads DMS_BUFFERCOLUMNID from the source constraint on pass 0 and from the target
        /// constraint on pass 1, storing each VALUE in the matching column id.
        /// </summary>
        private static CachedRelatedClass CacheRelatedClass (RelatedClassSpecifier relatedClassInfo)
            {
            CachedRelatedClass cachedRel = new CachedRelatedClass ();

            cachedRel.SourceColumnId = 0;
            cachedRel.TargetColumnId = 0;
            cachedRel.IsGuid = false;
            IECRelationshipClass relClass = relatedClassInfo.RelationshipClass;

            for (int i = 0; i <= 1; i += 1)
                {
                bool isSource = (0 == i);
                IECRelationshipConstraint ocInfo;
                if (isSource)
                    ocInfo = relClass.Source;
                else
                    ocInfo = relClass.Target;

                IECInstance caInstance = ocInfo.GetCustomAttributes ("DMS_BUFFERCOLUMNID");

                if (null != caInstance)
                    {
                    IECPropertyValue propertyValue = caInstance["VALUE"];
                    if (null != propertyValue)
                        {
                        if (isSource)
                            cachedRel.SourceColumnId = propertyValue.IntValue;
                        else
                            cachedRel.TargetColumnId = propertyValue.IntValue;

                        // IsGuid is sticky. With a GUID source and a plain target the result is
                        // still true, and a constraint with no attribute or VALUE leaves the flag
                        // unchanged.
                        if (cachedRel.IsGuid || ocInfo.IsDefined ("DMS_GUIDTYPE"))
                           cachedRel.IsGuid = true;
                        else
                            cachedRel.IsGuid = false;
                        }
                    }
                }

            return cachedRel;
            }

        /// <summary>
        /// Private, so instances only come from GetCachedClass. The -1 sentinels tell GetBufferId,
        /// GetColumnId and CreateInstanceId that nothing has been read from the class attributes
        /// yet.
        /// </summary>
        private ClassCustomAttributeCache (Bentley.ECObjects.Schema.IECClass classInfo)
            {
            m_lock = new ReaderWriterLock ();
            m_columnId = -1;
            m_bufferId = -1;
            m_isGuidColumn = false;
            m_classInfo = classInfo;
            Name = classInfo.Name;
            m_properties = new Dictionary<string, CachedProperty> ();
            IsBuiltin = classInfo.IsDefined ("DMS_BUILTIN_CLASS");
            }

        // Lock to manage access to the m_properties dictionary.
        private ReaderWriterLock m_lock;

        private int m_bufferId;
        private int m_columnId;
        private bool m_isGuidColumn;

        private Bentley.ECObjects.Schema.IECClass m_classInfo;

        private Dictionary<string, CachedProperty> m_properties;
        public string Name;
        public bool IsBuiltin;

        /// <summary>
        /// Returns the cached entry for prop and creates it under the writer lock on first request.
        /// When an upgrade happens, *hasWriteLock is set and propLock receives the cookie that
        /// DowngradeFromWriterLock needs to return to the prior lock state. Later calls passing the
        /// same flag skip the upgrade.
        /// </summary>
        private unsafe CachedProperty GetCachedProperty (Bentley.ECObjects.Schema.IECProperty prop, ref LockCookie propLock, bool* hasWriteLock)
            {
            string propName = prop.Name;

            //First check that we have this property cached.  If we don't, then add one flagged as 'The absence of such a thing'

            //We're only reading at this point, but the entire operation should be atomic. 
            if ((false == *hasWriteLock) &&
                (false == m_properties.ContainsKey (propName)))
                {
                if (!*hasWriteLock)
                    propLock = m_lock.UpgradeToWriterLock (Timeout.Infinite);
                *hasWriteLock = true;
                }

            // Checked again after the upgrade, because UpgradeToWriterLock can release the lock
            // while waiting and let another writer add the same name first.
            if (false == m_properties.ContainsKey (propName))
                {
                if (null == prop)
                    m_properties.Add (propName, null);
                else
                    m_properties.Add (propName, new CachedProperty (this, prop));
                }

            return m_properties[propName];
            }

        /// <summary>
        /// Hits need only the reader lock. A miss upgrades and adds one instance for the name, so
        /// every caller asking for the same class name gets the same object.
        /// </summary>
        public static ClassCustomAttributeCache GetCachedClass (Bentley.ECObjects.Schema.IECClass classInfo)
            {
            string strClassName = classInfo.Name;
            bool haveDowngrade = false;
            LockCookie lock_cookie = new LockCookie ();
            s_classesLock.AcquireReaderLock (Timeout.Infinite);
            ClassCustomAttributeCache returnCache;
            try
                {
                if (!s_classes.ContainsKey (strClassName))
                    {
                    lock_cookie = s_classesLock.UpgradeToWriterLock (Timeout.Infinite);
                    haveDowngrade = true;
                    //Another writer may have added this.
                    if (!s_classes.ContainsKey (strClassName))
                        s_classes.Add (strClassName, new ClassCustomAttributeCache (classInfo));
                    }
                returnCache = s_classes[strClassName];
                }
            finally
                {
                // The downgrade has to come before ReleaseReaderLock. It turns the writer lock
                // back into the original reader lock, which is then released, so the thread ends
                // with no lock whether or not it upgraded.
                if (haveDowngrade)
                    s_classesLock.DowngradeFromWriterLock (ref lock_cookie);
                s_classesLock.ReleaseReaderLock ();
                }

            return returnCache;
            }

        /// <summary>
        /// Forward gives SourceColumnId and any other direction gives TargetColumnId. The entry is
        /// built from the relationship class alone, so the first call for a name fixes both columns
        /// for all later calls. If pIsGuid is not null, it receives the shared IsGuid flag, which
        /// does not depend on direction.
        /// </summary>
        public static unsafe int GetCachedRelatedClassColumnId (RelatedClassSpecifier relatedClassInfo, bool* pIsGuid)
            {
            Bentley.ECObjects.Schema.IECRelationshipClass relClass = relatedClassInfo.RelationshipClass;
            string strClassName = relClass.Name;
            bool relClassDirection = (RelatedInstanceDirection.Forward == relatedClassInfo.RelatedDirection);
            s_relatedClassLock.AcquireReaderLock (Timeout.Infinite);
            bool haveDowngrade = false;
            LockCookie lock_cookie = new LockCookie ();
            int retVal;
            try
                {
                if (!s_relatedClasses.ContainsKey (strClassName))
                    {
                    lock_cookie = s_relatedClassLock.UpgradeToWriterLock (Timeout.Infinite);
                    haveDowngrade = true;
                    //Another writer may have added this.
                    if (!s_relatedClasses.ContainsKey (strClassName))
                        {
                        CachedRelatedClass cachedRel = CacheRelatedClass (relatedClassInfo);
                        s_relatedClasses.Add (strClassName, cachedRel);
                        }
                    }
                CachedRelatedClass cached = s_relatedClasses[strClassName];

                if (null != pIsGuid)
                    *pIsGuid = cached.IsGuid;

                if (relClassDirection)
                    retVal = cached.SourceColumnId;
                else
                    retVal = cached.TargetColumnId;
                }
            finally
                {
                if (haveDowngrade)
                    s_relatedClassLock.DowngradeFromWriterLock (ref lock_cookie);
                s_relatedClassLock.ReleaseReaderLock ();
                }

            return retVal;
            }

        /// <summary>
        /// Builds a string id for row iIndex of dmsBuffer. A single key column gives the row's
        /// number or its GUID in braced form. A compound key joins the numeric value of each
        /// VALUE_ARRAY column with underscores. The two classes without a key attribute use fixed
        /// columns, and anything else yields an empty string.
        /// </summary>
        public unsafe string CreateInstanceId (ulong session, IDmsBuffer dmsBuffer, int iIndex)
            {
            // m_columnId is copied once so the fast path tests and uses a single read. It becomes
            // positive only after a single-column key was read here or in GetColumnId.
            int columnId = m_columnId;

            //Does it have a column Id already?
            if (columnId > 0)
                {
                //Create an actual ID.  
                if (m_isGuidColumn)
                    {
                    System.Guid gid = Utilities.ConvertLPCGUIDToGuid (dmsBuffer.GetGuidProperty (columnId, (uint)iIndex));
                    return gid.ToString ("B");
                    }
                else
                    {
                    int val = dmsBuffer.GetNumericProperty (columnId, (uint)iIndex);
                    return Convert.ToString (val);
                    }
                }


            //Get the buffer column Id of this class.  An arrayValue indicates that it has a compound key
            IECInstance testInstance = m_classInfo.GetCustomAttributes ("DMS_BUFFERCOLUMNID");
            if (null != testInstance)
                {
                if (null == testInstance.GetPropertyValue ("VALUE_ARRAY"))
                    {
                    //No array, just a single column Id...  
                    int newColumnId = testInstance.GetPropertyValue ("VALUE").IntValue;
                    m_isGuidColumn = m_classInfo.IsDefined ("DMS_GUIDTYPE");
                    // The barrier keeps the m_isGuidColumn write ahead of the m_columnId write, so
                    // a thread that sees m_columnId above 0 on the fast path also sees the
                    // matching GUID flag.
                    Thread.MemoryBarrier ();
                    m_columnId = newColumnId;

                    if (!m_isGuidColumn)
                        {
                        int val = dmsBuffer.GetNumericProperty (m_columnId, (uint)iIndex);
                        return Convert.ToString (val);
                        }
                    else
                        {
                        System.Guid gid = Utilities.ConvertLPCGUIDToGuid (dmsBuffer.GetGuidProperty (m_columnId, (uint)iIndex));
                        return gid.ToString ("B");
                        }
                    }
                else
                    {
                    //name-value arrays will be the array indices... form a unique entity identifier.  
                    //The query engine doesn't care about the actual semantic of the identifier, but in order
                    //to process 'GetRelatedInstances' requests, it's important that objects have a unique,
                    //related id... so still need to concatenate these guys
                    IECArrayValue tmpArray = testInstance.GetPropertyValue ("VALUE_ARRAY") as IECArrayValue;
                    // For example, VALUE_ARRAY {4, 7} with row values 12 and 3 in those columns
                    // gives "12_3". Compound keys never set m_columnId, so the attribute is read
                    // again on every call.
                    string[] tmpStrArray = new string[tmpArray.Count];
                    for (int i = 0; i < tmpArray.Count; ++i)
                        tmpStrArray[i] = Convert.ToString (dmsBuffer.GetNumericProperty (tmpArray[i].IntValue, (uint)iIndex));
                    return String.Join ("_", tmpStrArray);
                    }
                }
            else
                {
                //The only mapping types which should not have a column ID are CustomFolder + Audit Trail.
                //CustomFolder is identified by object type + key... so we need to compound those columns
                if (Name.Equals ("DMSCustomFolder"))
                    {
                    int nObjectType = dmsBuffer.GetNumericProperty (1, (uint)iIndex);
                    int nObjectKey = dmsBuffer.GetNumericProperty (2, (uint)iIndex);
                    // For example, object type 2 with key 45 gives "P_45", while an object type of
                    // 0 or less gives "G_45".
                    string strClassCode = (nObjectType > 0) ? "P" : "G";
                    return strClassCode + "_" + Convert.ToString (nObjectKey);
                    }

                //AuditTrailRecords actually have a primary key, which is the List_CatalogId + Revision Number + ChangeID.  All three are required.
                if (Name.Equals ("DMSAuditTrailRecord"))
                    {
                    // The parts are joined with underscores in this order: braced list catalog
                    // GUID, revision number, change id. The change id's char array is copied into
                    // a new string.
                    System.Guid gid = Utilities.ConvertLPCGUIDToGuid (dmsBuffer.GetGuidProperty (3, (uint)iIndex));
                    string strListCatalogId = gid.ToString ("B");
                    int nRevNum = dmsBuffer.GetNumericProperty (5, (uint)iIndex);
                    string strChangeId = new string (dmsBuffer.GetStringProperty (6, (uint)iIndex));
                    return strListCatalogId + "_" + Convert.ToString (nRevNum) + "_" + strChangeId;
                    }
                }

            // Reached when there is no key attribute and the name matches neither special class.
            // An empty id is returned rather than an exception.
            return "";
            }

        /// <summary>
        /// Reads DMS_BUFFERTABLEID once and stores the result. 0 means the attribute or its VALUE
        /// is missing, so the -1 sentinel is replaced either way and later calls return at once.
        /// DefaultRequestHandlerFactory treats a result above 0 as a buffer-backed class.
        /// </summary>
        public int GetBufferId ()
            {
            int bufferId = m_bufferId;
            if (bufferId >= 0)
                return bufferId;

            bufferId = 0;

            IECInstance testInstance = m_classInfo.GetCustomAttributes ("DMS_BUFFERTABLEID");
            if (null != testInstance)
                {
                IECPropertyValue propertyValue = testInstance["VALUE"];
                if (null != propertyValue)
                    bufferId = propertyValue.IntValue;
                }

            m_bufferId = bufferId;
            return bufferId;
            }

        /// <summary>
        /// Returns the single key column, or 0 for compound or missing keys; pIsGuid may be null.
        /// The 0 is stored too, so later calls take the first branch and report the GUID flag as
        /// false without reading the attributes again.
        /// </summary>
        public unsafe int GetColumnId (bool* pIsGuid)
            {
            if (m_columnId >= 0)
                {
                if (null != pIsGuid)
                    *pIsGuid = m_isGuidColumn;
                return m_columnId;
                }

            int columnId = 0;

            IECInstance testInstance = m_classInfo.GetCustomAttributes ("DMS_BUFFERCOLUMNID");
            if (null != testInstance)
                {
                if (null == testInstance.GetPropertyValue ("VALUE_ARRAY"))
                    {
                    //No array, just a single column Id...  
                    columnId = testInstance.GetPropertyValue ("VALUE").IntValue;
                    bool isGuid = m_classInfo.IsDefined ("DMS_GUIDTYPE");
                    m_isGuidColumn = isGuid;
                    if (null != pIsGuid)
                        *pIsGuid = isGuid;
                    }
                }
            // As in CreateInstanceId, the barrier publishes m_isGuidColumn before m_columnId,
            // because readers test m_columnId first.
            Thread.MemoryBarrier ();
            m_columnId = columnId;
            return columnId;
            }
        };
    };
