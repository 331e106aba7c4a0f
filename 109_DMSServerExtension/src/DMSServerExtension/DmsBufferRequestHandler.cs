/*
 * Turns DMS result buffers into EC instances for one class and attaches related instances to them.
 * ExecuteQuery answers single-id lookups from a per-handler cache and otherwise defers to the base
 * query. ExecutePreparedQuery picks a loader by class name, writes the buffer handle for the
 * caller and passes the buffer to BufferToContainerData. That method builds one instance per row
 * up to the request limit and runs SelectJoinData to add relationships, first from the select
 * criteria and then from related where criteria. It finishes with ProcessResults, which resolves
 * any moniker joins left in the shared request cache with one batched query. Static helpers pull
 * instance ids out of where expressions and join results.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using Bentley.Collections;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem;

namespace DMSServerExtension
{
    public partial class DmsBufferRequestHandler : DefaultRequestHandler
    {
        /// <summary>
        /// Stored from the constructor argument; the audit-trail subclass passes 63.
        /// </summary>
        protected int m_bufferID;
        /// <summary>
        /// Per-handler cache keyed by instance id; a null value records an id whose query returned
        /// nothing, so a repeat lookup returns an empty list without querying.
        /// </summary>
        protected Dictionary<string, IECInstance> m_cachedInstances;
        protected int m_columnId;
        protected bool m_idIsGuid;

        public DmsBufferRequestHandler(ref QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria, int bufferID)
            : base(ref requestParams, classInfo, selectCriteria)
        {
            m_bufferID = bufferID;
            m_cachedInstances = new Dictionary<string, IECInstance>();
            m_columnId = -1;
            m_idIsGuid = false;
        }

        /// <summary>
        /// Only a where clause with exactly one criterion that names exactly one instance id uses
        /// the cache; any other shape goes straight to the base query and is never cached. On a
        /// hit, pTotalCount is left untouched and the list holds the cached instance, or nothing
        /// for a remembered miss.
        /// </summary>
        public override ArrayListDataSupplier ExecuteQuery(WhereCriteria whereCriteria, ref int pTotalCount)
        {
            ArrayListDataSupplier results;
            if (null != whereCriteria &&
                1 == whereCriteria.Count)
            {
                string[] instanceId = ExtractInstanceIdsFromExpression(whereCriteria[0]);
                if (null != instanceId &&
                    1 == instanceId.Length)
                {
                    string id = instanceId[0];
                    IECInstance cachedInstance = null;
                    if (m_cachedInstances.TryGetValue(id, out cachedInstance))
                    {
                        ArrayListDataSupplier returnData = new ArrayListDataSupplier(1);
                        if (null != cachedInstance)
                        {
                            returnData.Add(cachedInstance);
                        }
                        return returnData;
                    }
                    else
                    {
                        // On a miss every returned instance is cached under its own InstanceId,
                        // which may differ from the requested id; only an empty or null result
                        // stores null under the requested id. The result, possibly null, is
                        // returned as is.
                        results = base.ExecuteQuery(whereCriteria, ref pTotalCount);
                        if (null != results && 0 != results.Count)
                        {
                            foreach (IECInstance cacheInstance in results)
                            {
                                m_cachedInstances[cacheInstance.InstanceId] = cacheInstance;
                            }
                        }
                        else
                        {
                            m_cachedInstances[id] = null;
                        }
                    }
                    return results;
                }
            }
            return base.ExecuteQuery(whereCriteria, ref pTotalCount);
        }

        /// <summary>
        /// Accepts an expression naming at most one id. A null array or more than one id throws
        /// ArgumentException; an empty array passes the check, and the out-of-range index inside
        /// the try is caught, so it yields defaultValue. Example: ["42"] gives 42, while ["abc"] or
        /// [] gives defaultValue.
        /// </summary>
        static public int GetECInstanceIdExpressionInt32Value(WhereCriterion expression, int defaultValue)
        {
            string[] instanceId = ExtractInstanceIdsFromExpression(expression);
            if (null != instanceId &&
                1 >= instanceId.Length)
            {
                int idValue = defaultValue;
                try
                {
                    idValue = Int32.Parse(instanceId[0]);
                }
                catch (Exception)
                {
                }
                return idValue;
            }
            else
            {
                throw new ArgumentException("expression");
            }
        }

        /// <summary>
        /// Same check as the Int32 variant but without a try, so an empty id array passes the check
        /// and then throws IndexOutOfRangeException on the index.
        /// </summary>
        static public
        string GetECInstanceIdExpressionStringValue(WhereCriterion expression)
        {
            string[] instanceId = ExtractInstanceIdsFromExpression(expression);
            if (null != instanceId &&
                1 >= instanceId.Length)
            {
                return instanceId[0];
            }
            else
            {
                throw new ArgumentException("expression");
            }
        }

        /// <summary>
        /// Joins every id with a pipe, so ["3","8"] gives "3|8" and a single id comes back
        /// unchanged.
        /// </summary>
        public string GetECInstanceIdExpressionArrayValue(WhereCriterion expression)
        {
            string[] instanceId = ExtractInstanceIdsFromExpression(expression);
            return string.Join("|", instanceId);
        }
        /// <summary>
        /// Reads only the first joined instance: a null or empty result gives 0, and an id that
        /// Int32.Parse rejects gives -1, so 0 and -1 tell "no join" apart from a non-numeric id.
        /// Example: a first id of "17" gives 17.
        /// </summary>
        static public int GetJoinInstanceID(ArrayListDataSupplier pJoinResult)
        {
            IECInstance joinInstance;
            if (null != pJoinResult &&
                0 != pJoinResult.Count)
            {
                joinInstance = pJoinResult[0];
            }
            else
            {
                joinInstance = null;
            }
            if (null == joinInstance)
                return 0;
            int instanceId = -1;
            try
            {
                instanceId = Int32.Parse(joinInstance.InstanceId);
            }
            catch (Exception)
            {
            }
            return instanceId;
        }

        /// <summary>
        /// Returns the first joined instance, or null for a null or empty result; any further
        /// instances are ignored.
        /// </summary>
        static public IECInstance GetJoinInstance(ArrayListDataSupplier pJoinResult)
        {
            if (null != pJoinResult &&
                0 != pJoinResult.Count)
            {
                return pJoinResult[0];
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Builds a pipe-separated list of the joined instance ids in result order, mapping each
        /// through cb when one is given. Example: ids "4" and "9" with no callback give "4|9". A
        /// null or empty result gives null rather than an empty string.
        /// </summary>
        static public string GetJoinInstanceArray(ArrayListDataSupplier pJoinResult, TransformIdCallback cb)
        {
            if (null != pJoinResult &&
                0 != pJoinResult.Count)
            {
                string[] instanceArray = new string[pJoinResult.Count];
                for (int i = 0; i < pJoinResult.Count; ++i)
                {
                    string instance;
                    if (null == cb)
                        instance = pJoinResult[i].InstanceId;
                    else
                        instance = cb(pJoinResult[i].InstanceId);
                    instanceArray[i] = instance;
                }
                return string.Join("|", instanceArray);
            }
            else
            {
                return null;
            }
        }

        static public
        string GetJoinInstanceArray(ArrayListDataSupplier pJoinResult)
        {
            return GetJoinInstanceArray(pJoinResult, null);
        }

        /// <summary>
        /// Chooses the loader by class name and writes the loaded buffer to *hResultSet before
        /// converting it. DMSGuiField and DMSGuiFieldValue return their own lists early, so for
        /// them the caller's handle is not written. For DMSState, a null buffer from the state
        /// loader falls back to the general loader.
        /// </summary>
        protected unsafe virtual ArrayListDataSupplier ExecutePreparedQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins, ref int pTotalCount, _DMSBUFFER** hResultSet)
        {
            string className = m_classInfo.Name;
            if (className.Equals("DMSState"))
            {
                *hResultSet = LoadStatesFromQuery(whereCriteria, pResolvedJoins);
                if (null == *hResultSet)
                {
                    *hResultSet = LoadGeneralBufferFromQuery(whereCriteria, pResolvedJoins);
                }
            }
            else if (className.Equals("DMSView"))
            {
                *hResultSet = LoadViewBufferFromQuery(whereCriteria, pResolvedJoins);
            }
            else if (className.Equals("DMSSavedQuery"))
            {
                *hResultSet = LoadSavedQueryBufferFromQuery(whereCriteria, pResolvedJoins);
            }
            else if (className.Equals("DMSCustomLink"))
            {
                *hResultSet = LoadCustomLinkBufferFromQuery(whereCriteria, pResolvedJoins);
            }
            else if (className.Equals("DMSCustomFolder"))
            {
                *hResultSet = LoadCustomFolderBufferFromQuery(whereCriteria, pResolvedJoins);
            }
            else if (className.Equals("DMSGuiField"))
            {
                return LoadGuiFieldFromQuery(whereCriteria, pResolvedJoins);
            }
            else if (className.Equals("DMSGuiFieldValue"))
            {
                // When the extended data carries TriggeredField, the where criteria are ignored
                // and one computed value is returned; missing settings take the defaults given to
                // GetValueAs (null, 0 or false).
                if (m_requestData.QueryExtendedData.ContainsKey("TriggeredField"))
                {
                    string triggeredFieldQName = m_requestData.QueryExtendedData.GetValueAs<string>("TriggeredField", null);
                    System.Collections.IDictionary attributeContext = m_requestData.QueryExtendedData.GetValueAs<System.Collections.IDictionary>("PWAttributeContext", null);
                    string attributeTrigger = m_requestData.QueryExtendedData.GetValueAs<string>("PWAttributeUpdateTemplate", null);
                    int attributeTriggerType = m_requestData.QueryExtendedData.GetValueAs<int>("PWAttributeUpdateTemplateType", 0);
                    bool attributeCodePlaceholder = m_requestData.QueryExtendedData.GetValueAs<bool>("PWAttributeCodePlaceholderField", false);
                    int attributeMaxLength = m_requestData.QueryExtendedData.GetValueAs<int>("PWFieldLength", 0);
                    string updateValue = DMSQueryExecutor.GetTriggeredFieldValue(m_connection, triggeredFieldQName, attributeContext, attributeTriggerType, attributeTrigger, attributeCodePlaceholder, attributeMaxLength);
                    ArrayListDataSupplier returnValue = new ArrayListDataSupplier(1);
                    // A single instance is always returned; a null computed value just leaves its
                    // Value property unset.
                    IECInstance result = this.m_classInfo.CreateInstance();
                    if (null != updateValue)
                    {
                        result["Value"].NativeValue = updateValue;
                    }
                    returnValue.Add(result);
                    return returnValue;
                }
                else
                {
                    return LoadGuiFieldValueListFromQuery(whereCriteria, pResolvedJoins);
                }
            }
            else if (className.Equals("DMSViewer"))
            {
                *hResultSet = LoadWebViewerBufferFromQuery(whereCriteria, pResolvedJoins);
            }
            else if (className.Equals("DMSInterface"))
            {
                *hResultSet = LoadInterfacesBufferFromQuery(whereCriteria, pResolvedJoins);
            }
            else
            {
                *hResultSet = LoadGeneralBufferFromQuery(whereCriteria, pResolvedJoins);
            }
            return BufferToContainerData(whereCriteria, new DmsBuffer(m_dmsSession.Handle, *hResultSet, false), ref pTotalCount);
        }

        /// <summary>
        /// Returns null, not an empty list, for a null buffer or one with no rows. refTotalCount is
        /// written only when the limit cuts rows: with 250 rows and LimitTo 100, refTotalCount
        /// becomes 250 and 100 instances are built. A LimitTo of 0 or less means no cap.
        /// </summary>
        protected ArrayListDataSupplier BufferToContainerData(WhereCriteria whereCriteria, IDmsBuffer resultSet, ref int refTotalCount)
        {
            if (null == resultSet)
            {
                return null;
            }
            int rowCount = (int)resultSet.GetCount();
            if (0 >= rowCount)
            {
                return null;
            }
            // Set a max limit for output rows, and store the total count in refTotalCount
            int maxResults = m_requestData.LimitTo;
            if (maxResults > 0 && rowCount > maxResults)
            {
                refTotalCount = rowCount;
                rowCount = m_requestData.LimitTo;
            }
            ArrayListDataSupplier containerData = new ArrayListDataSupplier(rowCount);
            for (int i = 0; i < rowCount; ++i)
            {
                IECInstance instance = InstanceBuilder.CreateInstance(m_connection, m_dmsSession, resultSet, i, m_classInfo,
                    m_selectCriteria,
                    m_requestData.OperationContextData,
                    m_requestData.Modifiers);
                containerData.Add(instance);
            }
            // A fresh cache per conversion is shared by every join handler created in
            // SelectJoinData and then read by ProcessResults, so whatever the handlers store there
            // lives only for this conversion.
            IExtendedParameters requestCache = ExtendedParameters.Create();
            SelectJoinData(whereCriteria, resultSet, containerData, requestCache);
            return ProcessResults(containerData, requestCache);
        }

        protected unsafe ArrayListDataSupplier BufferToContainerData(WhereCriteria whereCriteria, _DMSBUFFER* hResultSet, ref int refTotalCount)
        {
            return BufferToContainerData(whereCriteria, new DmsBuffer(m_dmsSession.Handle, hResultSet, false), ref refTotalCount);
        }

        /// <summary>
        /// Runs only when the request cache holds a moniker join context. For entries A and B the
        /// clause becomes GuidA, AND TypeA, OR GuidB, AND TypeB; the first entry gets no operator
        /// because nothing precedes it. The list passed in is returned unchanged; the relationships
        /// are added to each entry's own instance.
        /// </summary>
        protected ArrayListDataSupplier ProcessResults(ArrayListDataSupplier resultList, IExtendedParameters requestCache)
        {
            MonikersJoinContext monikerResults = requestCache.GetValueAs<MonikersJoinContext>("DMSServerExtension.MonikersQueryCache", null);
            if (null != monikerResults)
            {
                WhereCriteria whereClause = new WhereCriteria();
                foreach (MonikerJoinEntry entry in monikerResults.Items)
                {
                    whereClause.Add(new Expression(RelationalOperator.OP_EQ, "ObjectGuid", entry.Guid));
                    if (whereClause.Count > 1)
                        whereClause.SetLogicalOperatorBefore(whereClause.Count - 1, LogicalOperator.LOGICAL_OR);
                    whereClause.Add(new Expression(RelationalOperator.OP_EQ, "ObjectType", entry.Type));
                    whereClause.SetLogicalOperatorBefore(whereClause.Count - 1, LogicalOperator.LOGICAL_AND);
                }
                RelatedClassSpecifier relatedClass = monikerResults.RelatedClass;
                ArrayListDataSupplier monikerObjects = ExecuteQuery(relatedClass.RelatedClass, monikerResults.SelectCriteria, whereClause);

                // Results are paired with entries by position, so the query must return one object
                // per entry in entry order; the assertion checks only the count.
                Debug.Assert((monikerObjects.Count == monikerResults.Items.Count));

                for (int i = 0; i < monikerObjects.Count; i++)
                {
                    IECInstance moniker = monikerObjects[i];
                    MonikerJoinEntry entry = monikerResults.Items[i] as MonikerJoinEntry;
                    System.Guid uniqueRelName = System.Guid.NewGuid();
                    entry.Instance.GetRelationshipInstances().Add(relatedClass.RelationshipClass, relatedClass.RelatedDirection, moniker, uniqueRelName.ToString());
                }
            }
            return resultList;
        }

        /// <summary>
        /// Works in two passes. First, every related instance named in the select criteria is
        /// joined onto every row; then every related criterion in the where clause is joined onto
        /// rows that still lack that relationship. A null handler skips that criterion for all
        /// rows. Running the select pass first keeps the where pass from adding a second copy of a
        /// relationship already selected.
        /// </summary>
        protected virtual void SelectJoinData(WhereCriteria whereCriteria, IDmsBuffer resultSet, ArrayListDataSupplier resultInstances, IExtendedParameters requestCache)
        {
            int resultCount = resultInstances.Count;
            int criteriaIndex = 0;
            while (null != m_selectCriteria && criteriaIndex < m_selectCriteria.SelectedRelatedInstances.Count)
            {
                var relatedInstance = m_selectCriteria.SelectedRelatedInstances[criteriaIndex];
                IRelationshipRequestHandler handler = null;
                RelatedClassSpecifier relatedSelectClass = relatedInstance.RelatedClassSpecifier;
                WhereCriteria relatedWhereCriteria = DmsFindDocBuffer.GetRelatedCriteria((relatedInstance.RelatedClassSpecifier as RelatedClassSpecifier).RelationshipClass, whereCriteria);
                handler = DmsObjectClassFactory.GetInstance().CreateRelationshipRequestHandler(ref m_requestData, relatedSelectClass, m_classInfo, relatedInstance, relatedWhereCriteria, requestCache);
                if (null != handler)
                {
                    for (int i = 0; i < resultCount; ++i)
                    {
                        SelectSingleJoinData(handler, relatedSelectClass, relatedInstance, relatedWhereCriteria, resultSet, i, resultInstances[i], requestCache);
                    }
                }
                ++criteriaIndex;
            }

            // Apply the where criteria.
            criteriaIndex = 0;
            while (null != whereCriteria && criteriaIndex < whereCriteria.Count)
            {
                RelatedCriterion relationExpression = whereCriteria[criteriaIndex] as RelatedCriterion;
                if (null != relationExpression)
                {
                    RelatedClassSpecifier relatedClass = relationExpression.RelatedClassSpecifier;
                    SelectCriteria relatedSelect = null;
                    WhereCriteria relatedWhereCriteria = relationExpression.RelatedWhereCriteria;
                    // The where-pass handler gets a null select criteria; only the criterion's own
                    // related where criteria go with it.
                    IRelationshipRequestHandler handler = DmsObjectClassFactory.GetInstance().CreateRelationshipRequestHandler(ref m_requestData, relatedClass, m_classInfo, relatedSelect, relatedWhereCriteria, requestCache);
                    if (null != handler)
                    {
                        for (int i = 0; i < resultCount; ++i)
                        {
                            // Don't overwrite a related result found due to the related instance
                            // selection criteria.
                            IEnumerable<IECRelationshipInstance> relatedResult = resultInstances[i].GetRelationshipInstances().GetRelationshipInstances(relationExpression.RelatedClassSpecifier.RelationshipClass, relationExpression.RelatedClassSpecifier.RelatedDirection, relationExpression.RelatedClassSpecifier.RelatedClass);
                            // A relationship set counts as empty when it is null or its enumerator
                            // yields nothing; only then does the where pass join this row.
                            if ((null == relatedResult) ||
                                (!relatedResult.GetEnumerator().MoveNext()))
                            {
                                SelectSingleJoinData(handler, relatedClass, relatedSelect, relatedWhereCriteria, resultSet, i, resultInstances[i], requestCache);
                            }
                        }
                    }
                }
                ++criteriaIndex;
            }
        }

        /// <summary>
        /// Adds every instance the handler returns for this row as a relationship, each under a
        /// fresh GUID string so names stay distinct; a null result adds nothing. The audit-trail
        /// subclass overrides this to add a deleted-user fallback.
        /// </summary>
        protected virtual void SelectSingleJoinData(IRelationshipRequestHandler handler, RelatedClassSpecifier relatedClass, SelectCriteria selectCriteria,
                                                    WhereCriteria whereCriteria, IDmsBuffer resultSet, int index, IECInstance resultInstance, IExtendedParameters requestCache)
        {
            ArrayListDataSupplier joinResult = handler.ExecuteQuery(resultSet, index, resultInstance);
            if (null != joinResult)
            {
                for (int i = 0; i < joinResult.Count; ++i)
                {
                    IECInstance joiningInstance = joinResult[i];
                    Guid uniqueRelName = System.Guid.NewGuid();
                    resultInstance.GetRelationshipInstances().Add(relatedClass.RelationshipClass, relatedClass.RelatedDirection, joiningInstance, uniqueRelName.ToString());
                }
            }
        }

        /// <summary>
        /// Finds the first related criterion whose relationship name and direction equal
        /// relationId, then reads FolderID and IsGlobal from its expressions; a later match
        /// overwrites an earlier one. The criterion's exact type is compared, so subclasses of
        /// RelatedCriterion are skipped.
        /// </summary>
        protected unsafe bool GetRelatedCustomFolderQueryInstanceId(WhereCriteria whereCriteria, JoinRelationId relationId, bool* pIsGlobal, int* pFolderId)
        {
            bool isGlobal = false;
            bool foundIsGlobal = false;
            int containingFolderId = 0;

            if (null == whereCriteria)
            {
                return false;
            }

            WhereCriteria nestedCriteria = null;
            for (int i = 0; i < whereCriteria.Count; ++i)
            {
                var nestedWhereCriterion = whereCriteria[i];
                if (nestedWhereCriterion.GetType().Equals(typeof(RelatedCriterion)))
                {
                    RelatedCriterion nestedExpression = nestedWhereCriterion as RelatedCriterion;
                    if (new JoinRelationId((nestedExpression.RelatedClassSpecifier as RelatedClassSpecifier).RelationshipClass.Name, (nestedExpression.RelatedClassSpecifier as RelatedClassSpecifier).RelatedDirection).Equals(relationId))
                    {

                        nestedCriteria = nestedExpression.RelatedWhereCriteria;
                        break;
                    }
                }
            }
            if (null == nestedCriteria)
            {
                return false;
            }
            // A value that fails to convert is swallowed and leaves the previous value in place:
            // IsGlobal "true" sets the flag, but "1" makes Convert.ToBoolean throw, so
            // foundIsGlobal stays false.
            for (int i = 0; i < nestedCriteria.Count; ++i)
            {
                var whereCriterion = nestedCriteria[i];
                if (typeof(Expression).IsInstanceOfType(whereCriterion))
                {
                    Expression expression = whereCriterion as Expression;
                    if (expression != null)
                    {
                        try
                        {
                            if (ExpressionEquals(expression.LeftSide, "FolderID"))
                            {
                                containingFolderId = Convert.ToInt32(expression.RightSideString);
                            }
                            else if (ExpressionEquals(expression.LeftSide, "IsGlobal"))
                            {
                                isGlobal = Convert.ToBoolean(expression.RightSideString);
                                foundIsGlobal = true;
                            }
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
            // Both outputs are written only on success: FolderID 12 with IsGlobal true returns
            // true and writes true and 12. A missing IsGlobal, or a FolderID of 0 or less, returns
            // false and leaves the pointers untouched.
            if (foundIsGlobal && containingFolderId > 0)
            {
                *pIsGlobal = isGlobal;
                *pFolderId = containingFolderId;
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Maps one instance id to the text that GetJoinInstanceArray puts in its list.
        /// </summary>
        public delegate string TransformIdCallback(string input);
	}
}
