/*
 * Declares queue operations that take a RevisionCapture and a type id instead of separate fields,
 * return DistributionTask objects, and give nullable ids on enqueue.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer
{
  using Connection;
  using Dto;
  using UploadClient;
  using UploadClient.Spi;
  using Tables;

  internal interface IDistributionQueueApi
  {
    DistributionTask GetTopEntry(IScopedConnection connection, ulong? maxSafeOrdinalNo);
    void DeleteEntry(IScopedConnection connection, ulong queueEntryId);
    ulong? EnqueueTriggerCaptureProcessing(IScopedConnection connection, RevisionCapture capture, ulong typeId);
    ulong? EnqueueTriggerCaptureRecord(IScopedConnection connection, RevisionCapture capture, ulong typeId, HookedTable table, string json);
  }
}
