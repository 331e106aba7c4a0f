/*
 * Resolves related instances for each row of a DMS result buffer, choosing a strategy from the
 * relationship class name and its direction. Several strategies read an ID from the row, or derive
 * one from it. They then rerun a query against the target class with an instance-ID condition
 * added to the relationship's criteria. That query goes through query handlers cached per class
 * name. Moniker joins do not query at all: they collect GUID entries in the shared request cache
 * and return null. The DMS session is obtained once, from the connection, in the constructor.
 */
using System;
using System.Collections.Generic;

using Bentley.Collections;
using Bentley.ECOM;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using Bentley.EC.Persistence.Query;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;

namespace DMSServerExtension
{
    public partial class RelationshipRequestHandler : IRelationshipRequestHandler
    {
        protected QueryInformation m_requestData;
        protected RepositoryConnection m_connection;
        protected DmsUtility.DMSSession m_dmsSession;  // database connection

        protected IECClass m_parentClassInfo;
        protected SelectCriteria m_selectCriteria;
        protected WhereCriteria m_whereCriteria;

        /// <summary>
        /// Shared across all rows handled by this instance. The moniker join keeps its collected
        /// entries here under a fixed key.
        /// </summary>
        protected IExtendedParameters m_requestCache;

        protected RelatedClassSpecifier m_relatedClass;
        /// <summary>
        /// Keyed only by class name, so the select criteria passed when a handler is first created
        /// for a class are the ones used for every later query on that class.
        /// </summary>
        protected Dictionary<string, IQueryRequestHandler> m_queryHandlersByClass;

        public RelationshipRequestHandler(QueryInformation requestParams, IECClass classInfo, RelatedClassSpecifier relatedClass, SelectCriteria selectCriteria, WhereCriteria whereCriteria, IExtendedParameters requestCache)
        {
            m_requestData = requestParams;

            m_connection = requestParams.Connection;
            m_dmsSession = DMSRepositoryProvider.GetDMSSession(m_connection, true);

            m_relatedClass = relatedClass;
            m_parentClassInfo = classInfo;
            m_selectCriteria = selectCriteria;
            m_whereCriteria = whereCriteria;
            m_requestCache = requestCache;

            m_queryHandlersByClass = new Dictionary<string, IQueryRequestHandler>();
        }

        public virtual RelatedClassSpecifier RelatedClass
        {
            get { return m_relatedClass; }
        }

        /// <summary>
        /// The handler for a class is created once and then reused. A null result from the factory
        /// is cached as well, so later calls for that class return an empty container without
        /// retrying. The total count from the query is discarded.
        /// </summary>
        protected ArrayListDataSupplier ExecuteQuery(IECClass classInfo, SelectCriteria selectCriteria, WhereCriteria whereCriteria)
        {
            IQueryRequestHandler queryHandler = null;
            if (!m_queryHandlersByClass.TryGetValue(classInfo.Name, out queryHandler))
            {
                queryHandler = DmsObjectClassFactory.GetInstance().CreateQueryRequestHandler(ref m_requestData, classInfo, selectCriteria);
                m_queryHandlersByClass[classInfo.Name] = queryHandler;
            }

            if (null == queryHandler)  // Query could not execute DMS server request (e.g. illegal criteria values for the given class)
            {
                return new ArrayListDataSupplier(0);
            }

            int totalCount = 0;
            return queryHandler.ExecuteQuery(whereCriteria, ref totalCount);
        }

        /// <summary>
        /// Relationships listed here but requested in the other direction return null. Names not
        /// listed go to the generic buffer join. DocumentManager and FolderManager test the
        /// direction inside their own condition, so in Reverse they fall through every other branch
        /// and also reach the generic buffer join at the end.
        /// </summary>
        virtual public ArrayListDataSupplier ExecuteQuery(IDmsBuffer resultSet, int index, IECInstance resultInstance)
        {
            IECRelationshipClass relationship = m_relatedClass.RelationshipClass;
            if (relationship.Name.Equals("DocumentEnvironment"))
            {
                if (m_relatedClass.RelatedDirection == RelatedInstanceDirection.Forward)
                {
                    return SelectEnvironmentJoinData(resultSet, index, resultInstance);
                }
            }
            else if ((relationship.Name.Equals("DocumentManager") || relationship.Name.Equals("FolderManager")) && m_relatedClass.RelatedDirection == RelatedInstanceDirection.Forward)
            {
                return SelectPrincipalJoinData(resultSet, index, resultInstance);
            }
            else if (relationship.Name.Equals("FolderView"))
            {
                if (m_relatedClass.RelatedDirection == RelatedInstanceDirection.Forward)
                {
                    return SelectFolderViewJoinData(resultSet, index, resultInstance);
                }
            }
            else if (relationship.Name.Equals("SQueryView"))
            {
                if (m_relatedClass.RelatedDirection == RelatedInstanceDirection.Forward)
                {
                    return SelectSavedQueryViewJoinData(resultSet, index, resultInstance);
                }
            }
            else if (relationship.Name.Equals("DocumentFileProperties"))
            {
                if (m_relatedClass.RelatedDirection == RelatedInstanceDirection.Forward)
                {
                    return SelectFilePropertyJoinData(resultSet, index, resultInstance);
                }
            }
            else if (relationship.Name.Equals("CustomFolderFolders"))
            {
                if (m_relatedClass.RelatedDirection == RelatedInstanceDirection.Forward)
                {
                    return SelectCustomFolderItemsJoinData(resultSet, index, resultInstance);
                }
            }
            else if (relationship.Name.Equals("MonikerDocument") || relationship.Name.Equals("MonikerFolder"))
            {
                if (m_relatedClass.RelatedDirection == RelatedInstanceDirection.Reverse)
                {
                    return SelectMonikerJoinData(resultSet, index, resultInstance);
                }
            }
            else if (relationship.Name.Equals("DocumentAuditTrail") || relationship.Name.Equals("ProjectAuditTrail"))
            {
                if (m_relatedClass.RelatedDirection == RelatedInstanceDirection.Forward)
                {
                    return SelectAuditTrailJoinData(resultSet, index, resultInstance);
                }
            }
            else
            {
                return SelectDmsBufferJoinData(resultSet, index, resultInstance);
            }

            return null;
        }

        /// <summary>
        /// Starts from the criteria the request's where clause holds for this relationship, or from
        /// an empty set, and appends an instance-ID expression. For example, one existing criterion
        /// gives Count 2, and And is set before index 1. With no existing criteria the ID
        /// expression stands alone.
        /// </summary>
        protected ArrayListDataSupplier ExecuteQueryByAddingId(IECClass newToClass, int instanceId)
        {
            WhereCriteria includeRelatedCriteria = DmsFindDocBuffer.GetRelatedCriteria(m_relatedClass.RelationshipClass, m_whereCriteria);
            if (null == includeRelatedCriteria)
            {
                includeRelatedCriteria = new WhereCriteria();
            }

            String[] idParameters = new String[] { System.Convert.ToString(instanceId) };
            Expression idExpression = new ECInstanceIdExpression(idParameters);
            includeRelatedCriteria.Add(idExpression);

            // And the new criteria to existing ones
            if (includeRelatedCriteria.Count > 1)
                includeRelatedCriteria.SetLogicalOperatorBefore(includeRelatedCriteria.Count - 1, LogicalOperator.And);

            // A null newToClass means the query targets the relationship's own related class.
            IECClass toClass;
            if (null != newToClass)
            {
                toClass = newToClass;
            }
            else
            {
                toClass = m_relatedClass.RelatedClass;
            }
            ArrayListDataSupplier newJoinResults = ExecuteQuery(toClass, m_selectCriteria, includeRelatedCriteria);
            return newJoinResults;
        }

        /// <summary>
        /// Reads column IDs from the DMS_BUFFERCOLUMNID attribute on the source constraint
        /// (Forward) or the target constraint (Reverse). The first column gives the manager ID and
        /// the second gives the manager type. For example, manager 12 with type 2 queries DMSGroup
        /// for ID 12.
        /// </summary>
        protected ArrayListDataSupplier SelectPrincipalJoinData(IDmsBuffer resultSet, int index, IECInstance resultInstance)
        {
            IECRelationshipClass relationship = m_relatedClass.RelationshipClass;

            IECRelationshipConstraint constraint = null;
            if (m_relatedClass.RelatedDirection == RelatedInstanceDirection.Forward)
            {
                constraint = relationship.Source;
            }
            else if (m_relatedClass.RelatedDirection == RelatedInstanceDirection.Reverse)
            {
                constraint = relationship.Target;
            }

            IECInstance ca = constraint.GetCustomAttributes("DMS_BUFFERCOLUMNID");
            if (null == ca)
            {
                return null;
            }

            IECArrayValue columnArray = ca["VALUE_ARRAY"] as IECArrayValue;
            if (null == columnArray)
            {
                return null;
            }
            // Both columns are needed, so an array with fewer than two entries yields null.
            if (2 > columnArray.Count)
            {
                return null;
            }

            int colID = columnArray[0].IntValue;
            int manager = resultSet.GetNumericProperty(colID, (uint)index);
            colID = columnArray[1].IntValue;
            int managerType = resultSet.GetNumericProperty(colID, (uint)index);

            if (0 < manager && 0 < managerType)
            {
                IECClass newToClass = null;
                // Only types 1, 2 and 3 map to a class; any other positive type leaves newToClass
                // null, and the method returns null.
                switch (managerType)
                {
                    case 1:
                        newToClass = m_relatedClass.RelatedClass.Schema.GetClass("DMSUser");
                        break;
                    case 2:
                        newToClass = m_relatedClass.RelatedClass.Schema.GetClass("DMSGroup");
                        break;
                    case 3:
                        newToClass = m_relatedClass.RelatedClass.Schema.GetClass("DMSUserList");
                        break;
                }

                if (null == newToClass)
                {
                    return null;
                }

                return ExecuteQueryByAddingId(newToClass, manager);
            }

            return null;
        }

        /// <summary>
        /// Parses the row instance's ID as the saved query ID. A non-numeric ID throws, the
        /// exception is swallowed, and -1 is passed on. A view ID of 0 or less yields null;
        /// otherwise the related class is queried for that view ID.
        /// </summary>
        protected ArrayListDataSupplier SelectSavedQueryViewJoinData(IDmsBuffer resultSet, int index, IECInstance resultInstance)
        {
            int savedQueryId = -1;
            try
            {
                savedQueryId = int.Parse(resultInstance.InstanceId);
            }
            catch (Exception) { }

            int viewItemId = DmsBufferRequestHandler.GetSavedQueryViewID(m_dmsSession, savedQueryId);

            if (viewItemId <= 0)
            {
                return null;
            }

            return ExecuteQueryByAddingId(null, viewItemId);
        }

        /// <summary>
        /// The context is created on the first row for this request cache, using this handler's
        /// relationship and select criteria, and is reused for later rows. Each row adds one entry
        /// with ID 0 and the parent class name. The method returns null, so the row gets no related
        /// instances at this point.
        /// </summary>
        unsafe protected ArrayListDataSupplier SelectMonikerJoinData(IDmsBuffer resultSet, int index, IECInstance resultInstance)
        {
            MonikersJoinContext monikersCache = m_requestCache.GetValueAs<MonikersJoinContext>("DMSServerExtension.MonikersQueryCache", null);
            if (null == monikersCache)
            {
                monikersCache = new MonikersJoinContext(m_relatedClass, m_selectCriteria);
                m_requestCache["DMSServerExtension.MonikersQueryCache"] = monikersCache;
            }

            string guid;
            // The GUID column index depends only on the parent class: 47 for DMSDocument and 25
            // for any other class.
            int colIndex;
            if (m_parentClassInfo.Name.Equals("DMSDocument"))
            {
                colIndex = 47;
            }
            else
            {
                colIndex = 25;
            }
            guid = DmsUtility.Utilities.ConvertLPCGUIDToGuid(resultSet.GetGuidProperty(colIndex, (uint)index)).ToString();

            monikersCache.Items.Add(new MonikerJoinEntry(resultInstance, 0, guid, m_parentClassInfo.Name));
            return null;
        }
    }
}
