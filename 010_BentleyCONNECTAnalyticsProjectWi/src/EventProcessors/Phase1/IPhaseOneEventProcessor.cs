/*
 * Declares the phase-one processor. It selects captured revision rows in batches under a context
 * GUID and database time zone, deletes a handled capture row, and runs a whole pass on a
 * connection.
 */
using System;
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1
{
    partial interface IPhaseOneEventProcessor
    {
        // Public to enable unit tests
        List<RevisionCapture> SelectCaptures(IScopedConnection connection,
            UInt32 batchSize, Guid uniqueContext, TimeZoneInfo dbTimeZone);

        // Public to enable unit tests
        void DeleteCaptureRow(IScopedConnection connection, RevisionCapture revisionCapture);

        /// <summary>
        /// Also takes the earliest unprocessed event ordinal and a string-to-UInt64 map, and
        /// signals through outOfJobForNow whether the pass ran out of work.
        /// </summary>
        void RunOnConnection(IScopedConnection connection, UInt32 batchSize,
            UInt64 earliestUnprocessedEventOrdinal, Guid uniqueContext,
            TimeZoneInfo dbTimeZone, IDictionary<string, UInt64> ofJobForNow, out bool outOfJobForNow);
    }
}
