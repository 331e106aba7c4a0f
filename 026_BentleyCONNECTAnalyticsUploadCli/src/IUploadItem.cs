namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System.Collections.Generic;

    /// <summary>
    /// An item of an upload.
    /// </summary>
    public interface IUploadItem
    {
        /// <summary>
        /// Returns the number of records the item holds.
        /// </summary>
        int GetCount();
    }

    /// <summary>
    /// An item of an upload that holds audit-trail records.
    /// </summary>
    public interface IAuditUploadItem : IUploadItem
    {
    }

    /// <summary>
    /// What is uploaded to one blob, serialized as JSON.
    /// </summary>
    public interface IUploadContainer
    {
    }

    /// <summary>
    /// Container of the revision records of subscriptions and of the audit trail.
    /// </summary>
    public class UploadContainer : IUploadContainer
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public UploadContainer(IList<IUploadItem> items, IList<IAuditUploadItem> auditItems)
        {
            ContainerVersion = "1.0";
            Items = items;
            AuditItems = auditItems;
        }

        /// <summary>
        /// Version of the container format.
        /// </summary>
        public string ContainerVersion { get; private set; }

        /// <summary>
        /// Subscription records.
        /// </summary>
        public IList<IUploadItem> Items { get; private set; }

        /// <summary>
        /// Audit-trail records, or null.
        /// </summary>
        public IList<IAuditUploadItem> AuditItems { get; private set; }
    }

    /// <summary>
    /// The revision records of one subscription.
    /// </summary>
    public class SubscriptionRecords : IUploadItem
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public SubscriptionRecords(string rootObjectGuid, string subscriptionId, IList<RevisionRecord> revisionRecords)
        {
            RootObjectGuid = rootObjectGuid;
            SubscriptionId = subscriptionId;
            RevisionRecords = revisionRecords;
        }

        /// <summary>
        /// Root object of the subscription.
        /// </summary>
        public string RootObjectGuid { get; private set; }

        /// <summary>
        /// Subscription.
        /// </summary>
        public string SubscriptionId { get; private set; }

        /// <summary>
        /// The records.
        /// </summary>
        public IList<RevisionRecord> RevisionRecords { get; private set; }

        /// <summary>
        /// Returns number of records.
        /// </summary>
        public int GetCount()
        {
            return RevisionRecords == null ? 0 : RevisionRecords.Count;
        }
    }
}
