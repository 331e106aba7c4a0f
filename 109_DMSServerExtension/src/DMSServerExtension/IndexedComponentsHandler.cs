using System;

using DocGuid = System.Guid;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Persistence;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using DmsUtility;
using System.Collections.Generic;
using Bentley.Exceptions;

namespace DMSServerExtension
{
    public partial class IndexedComponentsHandler : RelationshipRequestHandler
    {
        #region class definitions
        /// <summary>
        /// This class is used to store some information about the Component Classes
        /// This information is valid for this specific query execution only
        /// m_classHandlings is a dictionary of "ODSClass Id,ClassHandling"
        /// </summary>
        class OdsClassHandling
        {
            public bool isToBeIgnored;                      // TRUE: Ignore component.. not instantiable
            public IECClass compClass;                      // If isToBeIgont false, then the IECClass of this component
            public InstanceBuilder.PropFillInfoList propFillInfo;/* If isToBeIgnored false, then this is the list of PropFillInfo to be used to set the values */
        }
        #endregion class definitions
        
		#region members

        IECSchema m_pSchema;
        Dictionary<int, OdsClassHandling> m_classHandlings;
			
		#endregion


        /// <summary>
        /// Initializes the Query Provider for Provider Framework on ODS
        /// </summary>
		public IndexedComponentsHandler(QueryInformation requestParams, IECClass classInfo,
            RelatedClassSpecifier relatedClass, SelectCriteria selectCriteria, WhereCriteria whereCriteria, Bentley.Collections.IExtendedParameters requestCache)
            : base(requestParams, classInfo, relatedClass,  selectCriteria, whereCriteria, requestCache)
        {
            ODSApi.Initialize(m_connection);
            // Initialize known structures... Initialization of ODSQuery structures
            // for queries at this level and ODSConstraint structures for lookups below here.
            m_classHandlings = new Dictionary<int, OdsClassHandling>();
            object schemaContext = PersistenceServiceFactory.GetService().GetSchemaContext(requestParams.Connection);
            // No need to create the schema it has been already created.
            m_pSchema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS_Dynamic", 1, 0, SchemaMatchType.Exact, null, schemaContext);
        }

        /// <summary>
        /// Returns the indexed components of a document when following the forward document to component relationship.
        /// </summary>
        public override ArrayListDataSupplier ExecuteQuery(IDmsBuffer resultSet, int index, IECInstance resultInstance)
        {
            // this is the default "component" behavior... 
            bool isForward = m_relatedClass.RelatedDirection == RelatedInstanceDirection.Forward;
            if ((m_relatedClass.RelationshipClass.Name == "DocumentIndexedComponents") &&
                isForward)
            {
                return SelectComponentJoinData(resultSet, index, resultInstance);
            }
            else
            {
                return null;
            }
        } //ExecuteQuery
        
        public unsafe ArrayListDataSupplier SelectComponentJoinData(IDmsBuffer resultSet, int index, IECInstance resultInstance)
        {
//          this code is based on the understanding that for version 1 we only retrieve components for documents..
//            because that is all the user can create (and versioning would get to be more complicated)
//            if we ever want to get the components of a design, we need to allow to fetch the same component multiple times 
//            because it is possible it could be reused..
            if (((IECNamed)m_parentClassInfo).Name != "DMSDocument")
            {
                return null;
            }
            if (((IECNamed)m_relatedClass.RelationshipClass).Name != "DocumentIndexedComponents")
            {
                return null;
            }
            
            _GUID* docGuid = resultSet.GetGuidProperty(47, (uint)index);
            if (null == docGuid)
            {
                return null;
            }
            return GetDocumentComponents(docGuid);
        }
    }
}
