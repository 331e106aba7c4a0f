/*
 * Base class for query handlers; ExecuteQuery runs three stages in order. First, a query with
 * nothing selected and a single instance-id or key criterion is answered by building bare
 * instances from the ids. Second, a single id criterion with an empty id set returns an empty
 * result. Otherwise the subclass's ExecutePreparedQuery runs. Related criteria are resolved by
 * asking DmsObjectClassFactory for a handler for each related class and running its query, so
 * nested joins recurse through the same pipeline. All handlers created this way share the same
 * QueryInformation.
 */
using System;
using System.Collections.Generic;
using System.Xml.Schema;
using System.Reflection;

using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Repository;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using Bentley.EC.Persistence.Operations;
using Bentley.EC.Persistence;
using Bentley.Logging;
using Bentley.EC.Presentation;

using DmsUtility;

namespace DMSServerExtension
{
    /// <summary>
    /// Default request handler for IQueryProvider::ExecuteQuery calls.
    /// </summary>
    [ECExtension]    
    public abstract partial class DefaultRequestHandler : IQueryRequestHandler
    {                               
        protected QueryInformation m_requestData;
        protected RepositoryConnection m_connection;
        protected DmsUtility.DMSSession m_dmsSession;
        protected IECClass m_classInfo;
        protected SelectCriteria m_selectCriteria;
        /// <summary>
        /// Subclass hook, called only when neither the id shortcut nor the empty-id check produced
        /// a result.
        /// </summary>
        protected abstract ArrayListDataSupplier ExecutePreparedQuery(WhereCriteria whereCriteria, ref int pTotalCount);
        
        /// <summary>
        /// The DMS session is looked up from the request's connection at construction, so each
        /// handler is bound to the connection of the request it was created for.
        /// </summary>
        public DefaultRequestHandler(ref QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria)
        {
            m_requestData = requestParams;            
            m_connection = requestParams.Connection;                       
            m_dmsSession = DMSRepositoryProvider.GetDMSSession(m_connection, true);
            m_classInfo = classInfo;
            m_selectCriteria = selectCriteria;       
        }

        /// <summary>
        /// Runs a query for another class through a handler built by the factory with the same
        /// request data. A null handler gives an empty supplier, and the child's total count is
        /// discarded.
        /// </summary>
        protected ArrayListDataSupplier ExecuteQuery(IECClass classInfo, SelectCriteria selectCriteria, WhereCriteria whereCriteria)
        {
            IQueryRequestHandler handler = DmsObjectClassFactory.GetInstance().CreateQueryRequestHandler(ref (m_requestData), classInfo, selectCriteria);
            if (null == handler)
            {
                return new ArrayListDataSupplier(0);
            }

            int totalCount = 0;
            return handler.ExecuteQuery(whereCriteria, ref totalCount);
        }

        /// <summary>
        /// The shortcut returns null to mean "not handled", which lets control fall through to the
        /// empty-id test and then to the prepared query.
        /// </summary>
        public virtual ArrayListDataSupplier ExecuteQuery(WhereCriteria whereCriteria, ref int pTotalCount)
        {
            ArrayListDataSupplier res = this.ExecuteSimpleQuery(whereCriteria);

            if (null != res)
            {
                return res;
            }
            
            // ExecuteSimpleQuery already returns an empty array for an empty id set when nothing
            // is selected, so this check only takes effect when properties or related instances
            // are selected.
            if (true == this.IsInstanceIdExpressionEmpty(whereCriteria))
            {
                return new ArrayListDataSupplier();
            }
            
            return this.ExecutePreparedQuery(whereCriteria, ref pTotalCount);            
        }

        /// <summary>
        /// lhs may be a property name string or an IECProperty; any other type gives false. The
        /// comparison is ordinal and case-sensitive.
        /// </summary>
        public static bool ExpressionEquals(object lhs, string propertyName)
        {
            string name = DefaultRequestHandler.GetPropertyName(lhs);
            if (null == name)
            {
                return false;
            }

            return name.Equals(propertyName);
        }

        /// <summary>
        /// Returns null, not an exception, for any operand that is neither a string nor an
        /// IECProperty.
        /// </summary>
        public static string GetPropertyName(object lhs)
        {
            if (typeof(string).IsInstanceOfType(lhs))
            {
                return (string)lhs;
            }

            if (typeof(IECProperty).IsInstanceOfType(lhs))
            {
                return ((IECProperty)lhs).Name;
            }

            return null;
        }
    
        /// <summary>
        /// Specifiers match when the relationship class and related class agree by schema name and
        /// class name and the direction is the same; the class objects themselves are not compared
        /// by reference.
        /// </summary>
        public static bool RelatedClassSpecifiersEqual(QueryRelatedClassSpecifier lhs, QueryRelatedClassSpecifier rhs)
        {
            if (lhs.RelationshipClass.Schema.Name.Equals(rhs.RelationshipClass.Schema.Name)
                && lhs.RelationshipClass.Name.Equals(rhs.RelationshipClass.Name)
                && lhs.RelatedDirection == rhs.RelatedDirection
                && lhs.RelatedClass.Schema.Name.Equals(rhs.RelatedClass.Schema.Name)
                && lhs.RelatedClass.Name.Equals(rhs.RelatedClass.Name))
            {                
                return true;
            }
            return false;
        }

        /// <summary>
        /// Both plain instance-id expressions and key expressions count as id expressions.
        /// </summary>
        public static bool IsInstanceIdExpression(WhereCriterion expression)
        {      
            if(!(typeof(ECInstanceIdExpression).IsInstanceOfType(expression) || typeof(ECKeyExpression).IsInstanceOfType(expression)))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// For a key expression only the InstanceId of each key is kept, in the same order; three
        /// keys give an array of three ids. Any other criterion gives null, which callers use as
        /// "not an id expression".
        /// </summary>
        public static string[] ExtractInstanceIdsFromExpression(WhereCriterion expression)
        {
            if (typeof(ECInstanceIdExpression).IsInstanceOfType(expression))
            {
                return (expression as ECInstanceIdExpression).InstanceIdSet;
            }
            else if (typeof(ECKeyExpression).IsInstanceOfType(expression))
            {
                ECKeyExpression keyExpression = (expression as ECKeyExpression);
                string[] ids = new string[keyExpression.ECKeySet.Length];
                for (int idIndex = 0; idIndex < keyExpression.ECKeySet.Length; idIndex++)
                {
                    ids[idIndex] = keyExpression.ECKeySet[idIndex].InstanceId;
                }
                return ids;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// The shortcut applies only when select criteria are absent or name neither properties nor
        /// related instances, and there is exactly one where criterion. Each id becomes a new
        /// instance of m_classInfo with only its InstanceId set, with no DMS lookup, so ids are not
        /// checked for existence. For example, an id set of "a" and "b" yields two blank instances
        /// with those ids.
        /// </summary>
        protected virtual ArrayListDataSupplier ExecuteSimpleQuery(WhereCriteria whereCriteria)
        {
            //
            // check for simple queries that dont need DMS's sophisticated search capabilities
            //
            if ((null == m_selectCriteria || 
                 ((null == m_selectCriteria.SelectedProperties || m_selectCriteria.SelectedProperties.Count == 0)
                   && (null == m_selectCriteria.SelectedRelatedInstances || m_selectCriteria.SelectedRelatedInstances.Count == 0)))
                && whereCriteria != null && whereCriteria.Count == 1)
                {
                // handle the case of the following expression:
                // SELECT instance FROM class WHERE instance.ECInstanceId = <instanceId>
                string[] instanceIds = ExtractInstanceIdsFromExpression(whereCriteria[0]);
                
                // A null array means the single criterion was not an id or key expression, so the
                // method returns null and the full query path runs.
                if (instanceIds != null)
                {
                    ArrayListDataSupplier array = new ArrayListDataSupplier(instanceIds.Length);
                    for (int i = 0; i < instanceIds.Length; ++i)
                    {
                        IECInstance newInstance = m_classInfo.CreateInstance();
                        newInstance.InstanceId = instanceIds[i];
                        array.Add(newInstance);
                    }
                    return array;
                }
            }

            return null;
        }

        /// <summary>
        /// True only for exactly one criterion that is an id expression with zero ids or a key
        /// expression with zero keys; a null or multi-criterion where clause gives false.
        /// </summary>
        protected virtual bool IsInstanceIdExpressionEmpty(WhereCriteria whereCriteria)
        {
            if ( (null != whereCriteria) && 
                 (whereCriteria.Count == 1) &&                          
                 ((typeof(ECInstanceIdExpression).IsInstanceOfType(whereCriteria[0]))) &&
                 (((ECInstanceIdExpression)(whereCriteria[0])).InstanceIdSet.Length == 0)
               )                     
            {
                return true;
            }

            if ( (null != whereCriteria) && 
                 (whereCriteria.Count == 1) &&                          
                 ((typeof(ECKeyExpression).IsInstanceOfType(whereCriteria[0]))) &&
                 (((ECKeyExpression)(whereCriteria[0])).ECKeySet.Length == 0)
               )                     
            {
                return true;
            }

            return false;
        }


        /// <summary>
        /// Only criteria whose runtime type is exactly RelatedCriterion are joined, so derived
        /// types are skipped. A result is kept only if it holds instances or flags. The key uses
        /// the relationship class name and direction without the schema, so a later criterion with
        /// the same key replaces an earlier result.
        /// </summary>
        protected virtual Dictionary<JoinRelationId, ArrayListDataSupplier> ResolveJoins(WhereCriteria whereCriteria)
        {
            // The parameter names in these exceptions are "connection" and "query", not the field
            // names.
            if (null == m_connection)
            {
                throw new ArgumentNullException("connection");
            }
                                 
            if (null == m_classInfo)
            {
                throw new ArgumentNullException("query");
            }                        
            
            // initialize the returned result map
            Dictionary<JoinRelationId, ArrayListDataSupplier> relatedInstances = new Dictionary<JoinRelationId, ArrayListDataSupplier>();                        
            // With no where criteria there are no joins, and an empty map is returned.
            if (null == whereCriteria)
            {
                // we can quit early if no where criteria exists
                return relatedInstances;
            }

            // loop over all search criteria
            for (int i=0; i < whereCriteria.Count; ++i)
            {                                                
                WhereCriterion expression = whereCriteria[i];
                if (expression.GetType().Equals(typeof(RelatedCriterion)))
                {
                    RelatedCriterion join = (expression as RelatedCriterion);                                        

                    // the join query need special handling                                                     
                    ArrayListDataSupplier result = ResolveSingleJoin(join);
                    // add the current result set to the output map if it holds instances or flags
                    if (result != null && ((result.Count > 0) || (result.Flags.Count > 0)))
                    {
                        JoinRelationId relMapKey = new JoinRelationId(join.RelatedClassSpecifier.RelationshipClass.Name, join.RelatedClassSpecifier.RelatedDirection);
                        relatedInstances[relMapKey] = result;
                    }
                }
            }
            return relatedInstances;
        }

        /// <summary>
        /// Looks for a related select criterion whose specifier matches the join; if none matches,
        /// null select criteria are passed on, which in the child handler makes the id-only
        /// shortcut possible.
        /// </summary>
        protected virtual ArrayListDataSupplier ResolveSingleJoin(RelatedCriterion relatedCriterion)
        {
            // lookup select criterion, if any
            SelectCriteria selectCriteria = m_selectCriteria;
            RelatedInstanceSelectCriteria relatedSelectCriteria = null;
            for (int selectCriteriaIndex = 0; null != selectCriteria && selectCriteriaIndex < selectCriteria.SelectedRelatedInstances.Count; ++selectCriteriaIndex)
            {
                RelatedInstanceSelectCriteria current = m_selectCriteria.SelectedRelatedInstances[selectCriteriaIndex];
                if (DefaultRequestHandler.RelatedClassSpecifiersEqual(relatedCriterion.RelatedClassSpecifier, current.RelatedClassSpecifier))
                {
                    relatedSelectCriteria = current;
                    break;
                }                
                selectCriteria = m_selectCriteria;
            }                                                                         
                          
            WhereCriteria relatedWhereCriteria = relatedCriterion.RelatedWhereCriteria;
           
            IECClass relatedClass = relatedCriterion.RelatedClassSpecifier.RelatedClass;                                    

            // create handler for related class & execute query 
            IQueryRequestHandler handler = DmsObjectClassFactory.GetInstance().CreateQueryRequestHandler( ref m_requestData, relatedClass, relatedSelectCriteria);
            if (null == handler)
            {
                return new ArrayListDataSupplier( 0);
            }

            int totalCount = 0;
            return handler.ExecuteQuery(relatedWhereCriteria, ref totalCount);
        }

        /// <summary>
        /// Searches only the top level of the given criteria and returns the first matching related
        /// criterion, or null. whereCriteria must not be null because its Count is read directly.
        /// </summary>
        protected RelatedCriterion FindRelatedWhereCriteria( WhereCriteria whereCriteria, QueryRelatedClassSpecifier specifier)
        {
            // loop over all search criteria at this level looking for the specified specifier
            for (int index = 0; index < whereCriteria.Count; ++index)
            {
                WhereCriterion expression = whereCriteria[index];
                if (expression.GetType().Equals(typeof(RelatedCriterion)))
                {
                    RelatedCriterion relatedCriterion = (expression as RelatedCriterion);                    
                    if (RelatedClassSpecifiersEqual(relatedCriterion.RelatedClassSpecifier, specifier))
                    {
                        // found a match
                        return relatedCriterion;
                    }
                }
            }

            // didnt find a match
            return null;
        }
       
       
    }
}
