/*
 * Plain holder of public fields describing a class taking part in a join: column lookups,
 * relationship and query criteria, a SearchJoinBuffer helper and per-key caches of handlers and
 * instances. Index fields start at -1 and the rest at null until a caller fills them.
 */
namespace DMSServerExtension
{
    using System;
    using System.CodeDom.Compiler;
    using System.Runtime.CompilerServices;
    using System.Collections.Generic;
    using Bentley.ECObjects.Schema;
    using Bentley.ECObjects.Instance;
    using Bentley.EC.Persistence.Query;
    using Bentley.ECOM.ProjectWiseProvider;

    public class JoinedProperties
    {
        public IECClass classInfo = null;
        public int uniqueIdColumnIndex = -1;
        /// <summary>
        /// Sorted by column name, each name mapped to an integer id.
        /// </summary>
        public SortedList<string, int> columnNamesToIds = null;
        public IECRelationshipClass relClass = null;
        public int instanceColumnId = -1;
        public SelectCriteria selectCriteria = null;
        public WhereCriteria whereCriteria = null;
        public SearchJoinBuffer joinPropertyHelper = null;
        public Dictionary<int, string> projectTypeStrings = null;
        public Dictionary<string, IRelationshipRequestHandler> handlers = null;
        public Dictionary<string, IECInstance> cachedInstances = null;
        public Dictionary<string, System.Type> delegateHandlers = null;
    }
}
