using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using System;
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    interface ISnapshotDao
    {
        /// <summary>
        /// Create row snapshots in the inventory table for a given bentleyDms table.
        /// </summary>
        /// <param name="table">Select snapshot from this table.</param>
        /// <param name="maxRows">At most how many rows to serve.</param>
        /// <param name="uniqueContext">Same GUID is used to identify rows belong to a batch.
        ///                             Eliminates the issue of deleting rows that are
        ///                             intended to stay, or leaving some inventory items behind.</param>
        IList<ObjectInventoryItem> CreateRowSnapshots(IScopedConnection connection, HookedTable table, string objectType,
            UInt32 maxRows, Guid uniqueContext, IList<object> ids);
    }
}
