using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

using Bentley.Logging;
using DocGuid = System.Guid;
using Bentley.ECObjects.Schema;
using ECSchema = Bentley.ECObjects.Schema.ECSchema;
using IECSchema = Bentley.ECObjects.Schema.IECSchema;
using Bentley.ECSystem.Repository;
using Bentley.ECObjects.Instance;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Persistence;
using Bentley.Collections;
using DmsUtility;

namespace DMSServerExtension {
    public partial class InstanceBuilder {
#region Class Definitions

        // groups together all information required to fill a particular ECClass's instance from ODS
        public class PropFillInfoList : List<PropFillInfo> {
            private IECClass m_class; // set to null if we're generating one to fill in referenced instances
            private Dictionary<int, PropFillInfoList> m_toRelations = null;
            private Dictionary<int, PropFillInfoList> m_fromRelations = null;
            private Dictionary<int, PropFillInfoList> m_cachedLinkedClasses = null; // used by referenced instances only, caches the list of all properties for each ODS class
            private LoadModifiers m_loadModifiers = null;
            private int m_lockAttribute;
 
            public PropFillInfoList (IECClass aClass, LoadModifiers loadModifiers) {
                m_class = aClass;
                m_loadModifiers = loadModifiers;
                m_lockAttribute = 0;
            }
 
            virtual public Dictionary<int, PropFillInfoList> RelationsTo {
                get { return m_toRelations; }
                set { m_toRelations = value; }
            } //RelationsTo

            virtual public Dictionary<int, PropFillInfoList> RelationsFrom {
                get { return m_fromRelations; }
                set { m_fromRelations = value; }
            } //RelationsFrom

            virtual public IECClass Class {
                get { return m_class; }
            } //Class

            virtual public int LockAttribute {
                get { return m_lockAttribute; }
                set { m_lockAttribute = value; }
            } //LockAttribute
 
            virtual public LoadModifiers LoadModifiers {
                get { return m_loadModifiers; }
            } //LoadModifiers
            
            public PropFillInfoList MakeAllPropArrayForOdsClass(IECSchema pSchema, int classId) {
                if (null == m_cachedLinkedClasses) {
                    m_cachedLinkedClasses = new Dictionary<int, PropFillInfoList>();
                }
                else if (m_cachedLinkedClasses.ContainsKey(classId)) {
                    return m_cachedLinkedClasses[classId];
                }
                string name = ODSApi.GetOdsClassECName(classId);
                if (null == name) {
                    throw new Exception(String.Format("ODS class #{0} not found",classId));
                }
                IECClass ecClass = pSchema.GetClass(name);
                if (null == ecClass) {
                    throw new Exception(String.Format("Could not find ECClass named \"{0}\"",name));
                }
                PropFillInfoList infoList = FillPropNameArray(ecClass,ecClass,LoadModifiers);
                m_cachedLinkedClasses[classId]=infoList;
                return infoList;
            }
        } //class PropFillInfoList

        // used recursively to create tree of data rows to be placed in instances
        public class PropFillInfo {
            public string name;
            public int attrId;
            public IECType type;
            public bool isArray;
            public PropFillInfoList contained; // for nested structures, null if not applicable
        } //class PropFillInfo

        // This class supports fetching addon propeties
        public class OdsClassInfo {
            unsafe public void *odsClass;
            public IECClass ecClass;
        } //class OdsClassInfo

        // This class supports fetching addon propeties
        public class AddonInfo {
            public bool isNeeded;   // Set if we need to refetch this, for one reason or another
            public bool hasStruct;  // Set on the first entry to indicate results are being returned as a structure
            public bool isOnMaster; // Set if this is the one entry that applies to the master itself rather than a linked instance
            public int lAddonKeyId; // ID of the KeyId property within the ECStructure
            public int lAddonClassId; // ID of the ODS Class that this entry applies to
            public int lAddonInstId; // ID of the ODS ClassMember (instance) that this entry applies to.... if zero, then the value applies to the master itself

            public string propertyName; // Name of the ECProperty to assign the data value to
            public IECClass structClass;
            public PropFillInfoList structMembers;
        } //class AddonInfo
#endregion

        public unsafe static PropFillInfoList FillPropNameArray (IECClass classInfo, SelectCriteria selectCriteria, LoadModifiers loadModifiers, [MarshalAs(UnmanagedType.U1)] bool includeRelatedInstances)
        {
            if (null == selectCriteria) {
                throw new ArgumentNullException("selectCriteria");
            }
            // place the properties from the main or linking class into the Master's list of properties to retrieve
            List<IECProperty> selectedProps;
            if (selectCriteria.SelectAllProperties) {
                selectedProps = new List<IECProperty>(classInfo);
            } else {
                selectedProps = selectCriteria.SelectedProperties;
            }
            PropFillInfoList propList = FillPropNameArray(classInfo, selectedProps, loadModifiers);
            if (!includeRelatedInstances) {
                return propList;
            }

            // add in any what should be in the "struct" - this is how we support return of addon information
            // Note that because (historically) Addon information has always been automatically loaded, we must do the same
            //   even if not required, to ensure backward compatibility with existing stored queries and with other code (e.g., online help)
            //   that expects the Addon data in the correct format.  
            int idx;
            for (idx = 0; idx < selectCriteria.SelectedRelatedInstances.Count; ++idx) {
                RelatedInstanceSelectCriteria relatedInstanceSelectCriteria = selectCriteria.SelectedRelatedInstances[idx];
                RelatedInstanceDirection direction = relatedInstanceSelectCriteria.RelatedClassSpecifier.RelatedDirection;
                bool isRelatedPolyMorphic = relatedInstanceSelectCriteria.RelatedClassSpecifier.IsRelatedPolyMorphic;
                bool isRelationshipPolyMorphic = relatedInstanceSelectCriteria.RelatedClassSpecifier.IsRelationshipPolyMorphic;
                
                List<OdsClassInfo> linkClassList = new List<OdsClassInfo>();
                OdsClassInfo linkClassInfo = new OdsClassInfo();
                linkClassInfo.ecClass = relatedInstanceSelectCriteria.RelatedClassSpecifier.RelationshipClass;
                linkClassInfo.odsClass = ODSApi.GetOdsClassByECName(linkClassInfo.ecClass.Name);
                if (IntPtr.Zero == (IntPtr)linkClassInfo.odsClass) {
                    throw new Exception( String.Format( "ODS Link class {0} not found", linkClassInfo.ecClass.Name));
                }
                linkClassList.Add(linkClassInfo);
                if (isRelationshipPolyMorphic) {
                    linkClassList.AddRange(getDerivedClasses(linkClassInfo.odsClass, linkClassInfo.ecClass.Schema));
                }

                List<OdsClassInfo> linkedClassList = new List<OdsClassInfo>();
                OdsClassInfo linkedClassInfo = new OdsClassInfo();
                linkedClassInfo.ecClass = relatedInstanceSelectCriteria.RelatedClassSpecifier.RelatedClass;
                linkedClassInfo.odsClass = ODSApi.GetOdsClassByECName(linkedClassInfo.ecClass.Name);
                if (IntPtr.Zero == (IntPtr)linkedClassInfo.odsClass) {
                    throw new Exception( String.Format( "ODS Linked class {0} not found", linkedClassInfo.ecClass.Name));
                }
                linkedClassList.Add(linkedClassInfo);
                if (isRelatedPolyMorphic) {
                    linkedClassList.AddRange(getDerivedClasses(linkedClassInfo.odsClass, linkedClassInfo.ecClass.Schema));
                }

                // find out if a specific set of properties has been specified within the "link" class
                IList<IECProperty> linkProps = null;
                if ((null != relatedInstanceSelectCriteria.RelationshipInstanceSelectClause) && (null != relatedInstanceSelectCriteria.RelationshipInstanceSelectClause.SelectedProperties)) {
                    linkProps = relatedInstanceSelectCriteria.RelationshipInstanceSelectClause.SelectedProperties;
                }
               Dictionary<int, PropFillInfoList> linkArray = getLinkArrayByDirection(propList, direction );
                foreach (OdsClassInfo currLinkClassInfo in linkClassList) {
                    void* pOdsLinkClass = currLinkClassInfo.odsClass;
                    IECClass linkClass = currLinkClassInfo.ecClass;

                    PropFillInfoList linkProp;
                    if (null != linkProps) {
                        linkProp = FillPropNameArray((IECClass)linkClass, linkProps,loadModifiers);
                    } else {
                        linkProp = new PropFillInfoList(linkClass,loadModifiers);
                    }
                    linkArray[ODSApi.aaOApi_GetClassId(pOdsLinkClass)] = linkProp;

                    foreach (OdsClassInfo currLinkedClassInfo in linkedClassList) {
                        IECClass linkedClass = currLinkedClassInfo.ecClass;
                        void* pOdsLinkedClass = currLinkedClassInfo.odsClass;
                        PropFillInfoList linkedProp = FillPropNameArray((IECClass)linkedClass,(SelectCriteria) relatedInstanceSelectCriteria,loadModifiers,true);

                        Dictionary<int,PropFillInfoList> linkedArray = getLinkArrayByDirection(linkProp, direction );
                        linkedArray[ODSApi.aaOApi_GetClassId(pOdsLinkedClass)] = linkedProp;
                    }
                }
            }

            return propList;
        }

        unsafe public static IECInstance CreateInstance(RepositoryConnection connection,
            DMSSession dmsSession,
            _DMSBUFFER* hBuffer,
            int iIndex,
            IECClass classInfo,
            SelectCriteria selectCriteria,
            IExtendedParameters operationContextData,
            LoadModifiers modifiers)
        {
            return CreateInstance(connection, dmsSession, new DmsBuffer(dmsSession.Handle, hBuffer, false), iIndex, classInfo, selectCriteria, operationContextData, modifiers);
        }

        /// <summary>
        /// Gets a list of all derived classes (i.e., children) of hpParent that are members of pSchema
        /// </summary>
        /// <param name="lpParent">ODS query class member (hierarchy) pointer</param>
        /// <param name="pSchema">Schema within which derived classes must be found</param>
        /// <remarks>
        /// In ODS, the "parent" class of a child class may be "one of its own", the terminology is a bit confusing
        /// All of these are really refering to hierarchical relationships between classes within ODS
        /// </remarks>
        unsafe public static List<OdsClassInfo> getDerivedClasses(void* lpParent, IECSchema pSchema) 
        {
            List<OdsClassInfo> listClasses = new List<OdsClassInfo>();

            void* lpChild = ODSApi.aaOApi_HrchyGetFirstChildPtr(lpParent);
            if (IntPtr.Zero != (IntPtr)lpChild) {
                do {
                    string className = ODSApi.GetOdsClassECName(lpChild);
                    if (null != className) {
                        IECClass pChildClass = pSchema.GetClass(className);
                        if (null != pChildClass) {
                            OdsClassInfo classInfo = new OdsClassInfo();
                            classInfo.odsClass = lpChild;
                            classInfo.ecClass = pChildClass;
                            listClasses.Add(classInfo);
                            listClasses.AddRange(getDerivedClasses(lpChild, pSchema));
                        }
                    }
                    lpChild = ODSApi.aaOApi_HrchyGetNextSiblingPtr(lpChild);
                } while (IntPtr.Zero != (IntPtr)lpChild);
            }
            
            return listClasses;
        }

        /// <summary>
        /// Helper method to determine the Ods link class add on for the given fillInfoList 
        /// </summary>
        /// <param name="fillInfoList">List of prop field info to obtain the linkarray</param>
        /// <param name="direction">Direction of the instance props related to the QueriedClass</param>
        /// <remarks>
        /// This method determines the ODS class that we an use it to filter data based on its conections
        /// when doing lookup for the add on. For instance if we have an EC Query with Type EC Type to be
        /// looked based on relationhis with direction backward, we will determine the classes that are connected
        /// with that EC Type as source. Sicne, we need the full query to be percolated down in order to
        /// fetch all possibilities. This will be use to fecth the add ons only based on those ODS classes and
        /// not all the possible EC classes in the ODS classes we have in our query result.
        /// </remarks>
        static public Dictionary<int, PropFillInfoList> getLinkArrayByDirection(PropFillInfoList fillInfoList, RelatedInstanceDirection direction)
        {
            Dictionary<int, PropFillInfoList> linkArray;
            if (RelatedInstanceDirection.Forward == direction)
            {
                linkArray = fillInfoList.RelationsTo;
                if (null == linkArray)
                {
                    linkArray = new Dictionary<int, PropFillInfoList>();
                    fillInfoList.RelationsTo = linkArray;
                }
            }
            else
            {
                linkArray = fillInfoList.RelationsFrom;
                if (null == linkArray)
                {
                    linkArray = new Dictionary<int, PropFillInfoList>();
                    fillInfoList.RelationsFrom = linkArray;
                }
            }

            return linkArray;
        }
    }
}
