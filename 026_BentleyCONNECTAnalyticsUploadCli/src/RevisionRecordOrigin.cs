namespace Bentley.CONNECT.Analytics.UploadClient
{
    /// <summary>
    /// What made a revision. The ones stored in the databases have their one-letter codes in
    /// the upload plug-in's RevisionRecordOriginExtensions.
    /// </summary>
    public enum RevisionRecordOrigin
    {
        None = 0,
        Delete,
        Insert,
        Empty,
        Snapshot,
        Update,
        Add,
        Remove,
        Replace,
        Hierarchy,
        Ownership,
        Assignment,
        Attributes,
        Created,
        CrossRegionRelay,
        CrossRegionRelayReplicated,
        Deleted,
        Distribution,
        GetReferenced,
        Inheritance,
        Inheritance_GetReferenced,
        Inheritance_SubAdded,
        Inheritance_SubRemoved,
        InsertOperation,
        Insertion,
        Modification,
        Modified,
        Orphaning,
        Permissions,
        Propagation,
        Reconciliation,
        ReferencedFromObject,
        Replaced,
        Repopulate,
        Source,
        SubscriberUpgrade,
        SubscriptionChange,
        SubscriptionExpand,
        SubscriptionHierarchyParentChangedMinus,
        SubscriptionHierarchyParentChangedPlus,
        Synthetic,
        Trigger,
    }

    /// <summary>
    /// Origins of revisions of the transmittals objects.
    /// </summary>
    public static class TransmittalsRevisionRecordOrigin
    {
        /// <summary>
        /// A project advertisement was released to the project's owner.
        /// </summary>
        public const RevisionRecordOrigin ProjectAdReleased = RevisionRecordOrigin.Ownership;
    }
}
