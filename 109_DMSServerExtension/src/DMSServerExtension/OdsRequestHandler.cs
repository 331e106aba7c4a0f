/*
 * Runs queries on ODS-backed classes through the DefaultRequestHandler pipeline. It changes only
 * the last step, which sends the prepared where criteria to ExecuteODSQuery.
 */
using System;
using System.Runtime.InteropServices;

using DocGuid = System.Guid;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using ECProperty = Bentley.ECObjects.Schema.ECProperty;
using ECClass = Bentley.ECObjects.Schema.ECClass;
using DmsUtility;

namespace DMSServerExtension
{
    /// <summary>
    /// Handles all queries on ODS.
    /// </summary>
    public partial class OdsRequestHandler : DefaultRequestHandler
    {
        public OdsRequestHandler(ref QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria)
            : base(ref requestParams, classInfo, selectCriteria)
        {
        }

        /// <summary>
        /// Only the where criteria reach ExecuteODSQuery. The total count passed by reference is
        /// left as the caller set it.
        /// </summary>
        override protected ArrayListDataSupplier ExecutePreparedQuery(WhereCriteria whereCriteria, ref int pTotalCount)
        {
            // send request to ODS for data
            return ExecuteODSQuery(whereCriteria);
        }
    }
}
