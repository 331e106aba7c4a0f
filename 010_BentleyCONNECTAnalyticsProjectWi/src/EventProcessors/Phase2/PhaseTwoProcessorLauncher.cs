/*
 * Drains the distribution queue in batches. Each iteration runs in its own transaction: it takes
 * the top task, finds the hooked table entry for the task's object type, builds that entry's
 * phase-two processor and dispatches on the task type. It then deletes the queue entry and
 * enqueues a garbage-collector task for the object. An empty queue ends the batch and sets
 * outOfJobForNow, while a full batch instead checks the remaining backlog.
 */
using System;
using Bentley.Logging;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2
{
    internal class PhaseTwoProcessorLauncher
    {
        public IDistributionQueueApi DistributionQueueApi { get; private set; }
        public IDistributionQueueDao DistributionQueueDao { get; private set; }
        public IGarbageCollectorQueueDao GarbageCollectorQueueDao { get; private set; }
        public IPrivateDataLayer PrivateDataLayer { get; private set; }
        /// <summary>
        /// Maps an object type string to the hooked table entry that supplies that type's phase-two
        /// processor and its optional unique-context provider.
        /// </summary>
        private readonly Func<string, HookedTableEntry> m_tableEntryLookup;

        public PhaseTwoProcessorLauncher(
                IPrivateDataLayer privateDataLayer,
                Func<string, HookedTableEntry> tableEntryLookup)
        {
            this.PrivateDataLayer = privateDataLayer;
            this.DistributionQueueApi = new DistributionQueueApi(privateDataLayer);
            this.DistributionQueueDao = privateDataLayer.DistributionQueueDao;
            this.GarbageCollectorQueueDao = privateDataLayer.GarbageCollectorQueueDao;
            m_tableEntryLookup = tableEntryLookup;
        }

        public void RunOnConnection(IScopedConnection connection, uint batchSize, RepositoryInfo repoInfo,
                ulong? maxSafeOrdinalNo, out bool outOfJobForNow)
        {
            // Created once per call and passed to every trigger-capture and subscription-change
            // handler in the batch.
            EventProcessors.Phase1.ObjectTypeCache objectTypeCache =
                    new EventProcessors.Phase1.ObjectTypeCache(this.PrivateDataLayer);

            ILogger log = Bentley.CONNECT.Analytics.UploadClient.LoggingExtensions.GetLogger(
                    this, System.Reflection.MethodBase.GetCurrentMethod());

            outOfJobForNow = false;
            // At most batchSize tasks are handled. A batchSize of zero handles none, leaves
            // outOfJobForNow false and still runs the backlog check.
            for (uint x = 0; x < batchSize; ++x)
            {
                // The delegate returns true only when no task was available, which ends the loop.
                bool doneNow = ScopedTransaction.Process(connection, delegate (IScopedConnection trConnection, ScopedTransaction.TransactionClosure tc)
                {
                    DistributionTask task = this.DistributionQueueApi.GetTopEntry(trConnection, maxSafeOrdinalNo);
                    if (task == null)
                    {
                        return true; // done with all we have for now
                    }

                    string objType = task.Object.Record.Header.ObjectType;
                    HookedTableEntry hookedTableEntry = m_tableEntryLookup(objType);
                    IPhaseTwoEventProcessor ep = hookedTableEntry.CreatePhaseTwoProcessor(this.PrivateDataLayer);

                    log.trace("Processing distr record of {0} as {1}", objType, task.TaskType);
                    // A table entry may supply its own context; without one, the repository id is
                    // used.
                    Guid uniqueContext = hookedTableEntry.GetUniqueContext != null ? hookedTableEntry.GetUniqueContext() : repoInfo.RepositoryId;

                    if (task.TaskType == DistributionQueueTaskType.TriggerCaptureProcessing)
                    {
                        ep.ProcessTriggerCapture(trConnection, task, uniqueContext, objectTypeCache);
                    }
                    else if (task.TaskType == DistributionQueueTaskType.SubscriptionChange)
                    {
                        ep.ProcessSubscriptionChange(trConnection, task, uniqueContext, objectTypeCache);
                    }
                    else if (task.TaskType == DistributionQueueTaskType.SubscriptionActivation)
                    {
                        ep.ProcessSubscriptionActivation(trConnection, task, uniqueContext);
                    }
                    else
                    {
                        // An unknown task type throws before the entry is deleted or a GC task is
                        // enqueued.
                        throw new System.Collections.Generic.KeyNotFoundException("TaskType");
                    }

                    // We're done until further notice
                    this.DistributionQueueApi.DeleteEntry(trConnection, task.QueueEntryId);

                    // Enqueue a GC task for the distribution record of the object under consideration
                    // There are some innocuous cases when there may be no actual object record around,
                    // of which the most frequent is that there is an uprev entry for an object that has since been deleted.
                    // GC will check for that.
                    this.GarbageCollectorQueueDao.EnqueueTask(trConnection, task.Object.ObjectId, 0);

                    // False means one task was handled, so the loop may take another.
                    return false;
                });

                if (doneNow)
                {
                    outOfJobForNow = true;
                    break;
                }
            }

            // The backlog is counted only after a full batch. For example, 501 waiting entries log
            // an info line with the database name, while 500 do not.
            if (!outOfJobForNow)
            {
                ulong waiting = this.DistributionQueueDao.GetEntryCount(connection);
                if (waiting > 500)
                {
                    log.info("[{0}] Change processing queue has backlog of {1} items", connection.GetDbName(), waiting);
                }
            }
        }
    }
}
