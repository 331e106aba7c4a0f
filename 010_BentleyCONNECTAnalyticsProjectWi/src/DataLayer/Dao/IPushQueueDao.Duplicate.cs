using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    interface IPushQueueDao
    {
        ulong GetEntryCount(IScopedConnection connection);

        /// <summary>
        /// Add a new entry to the push queue.
        /// </summary>
        /// <param name="eventId">The event id for the RevisionCapture record that triggered this event.</param>
        void Enqueue(IScopedConnection connection, ulong subscriber, ulong eventId);

        /// <summary>
        /// Return a maximum of specific number events to the caller.
        /// </summary>
        List<PushQueueDaoJoinedEntry> DequeueJoined(IScopedConnection connection, UInt32 maxCount, ulong? subscriber = null);
        List<PushQueueDaoJoinedEntry> PeekJoined(IScopedConnection connection, UInt32 maxCount, ulong subscriber);

        void Delete(IScopedConnection connection, ulong entryId);
    }
}
