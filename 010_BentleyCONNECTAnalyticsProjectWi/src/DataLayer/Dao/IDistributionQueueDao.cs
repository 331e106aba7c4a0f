/*
 * Declares data access for a distribution work queue. Tasks are enqueued with a task type, origin,
 * revision, timestamp and ordinal number, then taken from the top, peeked in batches and deleted
 * by entry id. EnqueueTask references an existing distribution record id.
 * EnqueueTriggerCaptureRecord instead takes raw capture data plus its source table and row, and
 * returns a nullable id.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
  using Connection;
  using System;
  using System.Collections.Generic;
  using System.Data.Common;
  using UploadClient;
  using Tables;

  internal interface IDistributionQueueDao
  {
    UInt64 GetEntryCount(IScopedConnection connection);

    UInt64 EnqueueTask(
      IScopedConnection connection, 
      DistributionQueueTaskType distributionQueueTaskType,
      UInt64 distrRecordId, 
      RevisionRecordOrigin eventOrigin, 
      UInt64 revision, 
      UtcDateTime timestampUtc, 
      UInt64 ordinalNo, 
      UInt64? subscription, 
      UInt64 srcRecordId
    );

    DistributionQueueDaoEntry GetTopEntry(
      IScopedConnection connection,
      UInt64? maxSafeOrdinalNo
    );

    void DeleteEntry(IScopedConnection connection, UInt64 queueEntryId);

    List<DistributionQueueDaoEntry> PeekEntries(
      IScopedConnection connection,
      uint maxCount
    );

    UInt64? EnqueueTriggerCaptureRecord(
      IScopedConnection connection,
      UInt64 typeid,
      Guid objGuid,
      ulong revisionId,
      UtcDateTime timestampUtc,
      ulong ordinalNo,
      string json,
      DistributionQueueTaskType distributionQueueTaskType,
      RevisionRecordOrigin eventOrigin,
      HookedTable table,
      ulong recordRowId
    );

  }

  /// <summary>
  /// None is the first member with no explicit value, so it is zero and the enum's default.
  /// </summary>
  internal enum DistributionQueueTaskType
  {
    None,
    TriggerCaptureProcessing,
    SubscriptionChange,
    SubscriptionActivation,
  }
}
