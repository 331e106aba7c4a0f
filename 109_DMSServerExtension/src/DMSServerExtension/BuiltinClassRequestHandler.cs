/*
 * Answers queries on a few built-in DMS classes by first resolving related-instance joins through
 * the base handler and then choosing a branch by class name. The two settings classes share
 * QuerySettings, connection info goes to QueryConnectionInfo, and any other class name yields an
 * empty result instead of an error.
 */
using System;
using System.Collections.Generic;
using System.Xml.Schema;

using Bentley.ECSystem.Extensibility;
using Bentley.ECObjects.Schema;
using Bentley.EC.Persistence.Query;
using DmsUtility;
using Bentley.ECOM.ProjectWiseProvider;
namespace DMSServerExtension
{
    /// <summary>
    /// Default request handler for IQueryProvider::ExecuteQuery calls dispatched to instances of built-in classes in the DMS database.
    /// </summary>    
    [ECExtension]
    public partial class BuiltinClassRequestHandler : DefaultRequestHandler
    {
        public BuiltinClassRequestHandler(ref QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria)
            : base(ref requestParams, classInfo, selectCriteria)
        {                        
        }             

        /// <summary>
        /// Reached only after the base ExecuteQuery found neither the id-only shortcut nor an empty
        /// id set. Joins are resolved before the name test so each branch receives the
        /// related-instance map keyed by relationship name and direction; pTotalCount is left
        /// untouched here.
        /// </summary>
        protected override ArrayListDataSupplier ExecutePreparedQuery(WhereCriteria whereCriteria, ref int pTotalCount)
        {
            Dictionary<JoinRelationId, ArrayListDataSupplier> relatedInstances = ResolveJoins(whereCriteria);
            
            // Exact, case-sensitive name comparison, so a differently cased class name falls
            // through to the empty result.
            if (m_classInfo.Name.Equals("DMSUserSettings") || m_classInfo.Name.Equals("DMSDatasourceSettings"))
            {
                return QuerySettings(relatedInstances);
            }                
            
            if (m_classInfo.Name.Equals("DMSConnectionInfo"))
            {
                return QueryConnectionInfo(relatedInstances);
            }
            return new ArrayListDataSupplier(0);
        }    
    }
}
