/*
 * Runs one inventory pass on a caller-supplied connection. It handles up to batchSize items under
 * a context GUID, using a string-to-id object type map, and reports through the out flag whether
 * inventory is complete.
 */
using System;
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase0
{
    public interface IObjectInventoryProcessor
    {
        void RunOnConnection(
            IScopedConnection connection,
            UInt32 batchSize,
            Guid uniqueContext,
            IDictionary<string, UInt64> objectTypeMap,
            out bool inventoryComplete);
    }
}
