/*
 * Answers moniker queries by resolving the joins of the where criteria and handing both the
 * criteria and the resolved joins to QueryMonikerInfo. MonikersJoinContext holds a list of items
 * together with the relationship and select criteria they were collected for. The relationship
 * handler keeps one such context in its request cache and appends entries to it while joining
 * moniker relationships. MonikerEntry pairs a numeric ID with a GUID string and a type name.
 */
using System;

using Bentley.ECOM;
using Bentley.ECOM.ProjectWiseProvider;

using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

using Bentley.EC.Persistence.Query;

using Bentley.ECSystem;
using Bentley.ECSystem.Extensibility;
using Bentley.EC.Persistence;

namespace DMSServerExtension
{
    [ECExtension]
    public partial class MonikerRequestHandler : DefaultRequestHandler
    {
        public MonikerRequestHandler(ref QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria)
            : base(ref requestParams, classInfo, selectCriteria)
        {
        }
    
        /// <summary>
        /// pTotalCount is left unchanged by this override.
        /// </summary>
        protected override ArrayListDataSupplier ExecutePreparedQuery(WhereCriteria whereCriteria, ref int pTotalCount)
        {
            return QueryMonikerInfo(whereCriteria, ResolveJoins(whereCriteria));
        }
    }

    class MonikersJoinContext
    {
        /// <summary>
        /// An untyped list that starts empty; the relationship handler appends one entry per joined
        /// result row.
        /// </summary>
        public System.Collections.ArrayList Items;
        public RelatedClassSpecifier RelatedClass;
        public SelectCriteria SelectCriteria;

        public MonikersJoinContext(RelatedClassSpecifier relatedClass, SelectCriteria selectCriteria)
        {
            Items = new System.Collections.ArrayList();
            SelectCriteria = selectCriteria;
            RelatedClass = relatedClass;
        }
    }

    class MonikerEntry
    {
        public int Id;
        public string Guid;
        public string Type;

        public MonikerEntry(int id, string guid, string type)
        { 
            Id = id;
            Guid = guid;
            Type = type;
        }
    }
}
