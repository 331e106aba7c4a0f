/*
 * Declares a garbage-collector queue whose tasks pair an object GUID with a distribution record
 * id; entries are counted, enqueued, pulled and deleted.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
  using Connection;
  using System;

  internal interface IGarbageCollectorQueueDao
  {
    UInt64 GetEntryCount(IScopedConnection connection);

    UInt64 EnqueueTask(IScopedConnection connection, Guid objGuid, UInt64 distRecordId);

    GarbageCollectorQueueDaoEntry PullTopEntry(IScopedConnection connection);
    void DeleteEntry(IScopedConnection connection, UInt64 queueEntryId);
  }
}
