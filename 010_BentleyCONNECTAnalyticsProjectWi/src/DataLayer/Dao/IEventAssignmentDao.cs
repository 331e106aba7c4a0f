namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
  using Connection;
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using UploadClient;

  internal interface IEventAssignmentDao
  {
    /// <summary>
    ///   Creates an event assignment associated with a distribution record and subscription
    /// </summary>
    /// <param name="connection"></param>
    /// <param name="distRecordId"></param>
    /// <param name="subscrId"></param>
    /// <remarks>
    ///   The returned event assignment is published and has a reference to subscription entry. <p/>
    /// </remarks>
    UInt64? RecordSubscriptionEvent(
      IScopedConnection connection,
      UInt64 distRecordId,
      UInt64 subscrId
    );

    /// <summary>
    ///   Gets forthcoming events
    /// </summary>
    /// <param name="connection"></param>
    /// <param name="distRecordId"></param>
    /// <returns>All queued event assignments related to a distribution record</returns>
    /// <remarks>
    ///   Returned events are un-published (forthcoming) and related to active subscriptions. </p>
    /// </remarks>
    List<EventAssignmentDaoEntry> SelectAssignments(
      IScopedConnection connection,
      UInt64 distRecordId
    );

    /// <summary>
    ///   Gets an event assignment by its ID
    /// </summary>
    /// <param name="connection"></param>
    /// <param name="eventId"></param>
    EventAssignmentDaoEntry LoadEntryById(
      IScopedConnection connection,
      UInt64 eventId
    );

    /// <summary>
    ///   Marks an event as published.
    /// </summary>
    /// <param name="connection"></param>
    /// <param name="eventId">The event ID that got published.</param>
    /// <returns>True if a record was altered, false no record was affected.</returns>
    bool SetPublished(IScopedConnection connection, UInt64 eventId);

    /// <summary>
    ///   Selects event assignments (publication requests) that were not yet published
    /// </summary>
    /// <param name="connection"></param>
    /// <param name="subscriptionId"></param>
    /// <param name="maxRecords"></param>
    /// <returns>Unpublished events for a given subscription ID</returns>
    List<EventAssignmentDaoEntry> SelectUnpublishedAssignments(
      IScopedConnection connection,
      UInt64 subscriptionId,
      uint maxRecords
    );

    /// <summary>
    ///   Derives events from current hierachy entry,
    ///   onto all subscriptions that include objects of a given hierarchy type.
    /// </summary>
    /// <param name="connection"></param>
    /// <param name="queueEntryId"></param>
    /// <param name="objectGuid"></param>
    /// <param name="hierarchyType"></param>
    void DeriveFromCurrentHierachy(
      IScopedConnection connection,
      UInt64 queueEntryId,
      Guid objectGuid,
      HierarchyType hierarchyType
    );

    /// <summary>
    ///   Derives events from a hierarchy entry and its linkage of a given type into other hierarchy.
    ///   Only updates subscriptions that are inheriting from hierarchy to which the entry links. 
    /// </summary>
    void DeriveFromCurrentHierachy(
      IScopedConnection connection,
      UInt64 queueEntryId,
      Guid objectGuid,
      HierarchyType subHierarchyType,
      HierarchyType inheritanceHierarchyType
    );

    List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfChildren(
      IScopedConnection connection,
      UInt64 queueEntryId,
      Guid objectGuid,
      HierarchyType ownHierarchyType,
      HierarchyType subscriptionHierarchyType
    );

    List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfChildren(
      IScopedConnection connection,
      UInt64 queueEntryId,
      Guid objectGuid,
      HierarchyType ownHierarchyType,
      HierarchyType subHierarchyType,
      HierarchyType inheritanceHierarchyType
    );

    List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfDescendants(
      IScopedConnection connection,
      UInt64 queueEntryId,
      Guid objectGuid,
      HierarchyType ownHierarchyType,
      HierarchyType subscriptionHierarchyType
    );

    List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfDescendants(
      IScopedConnection connection,
      UInt64 queueEntryId,
      Guid objectGuid,
      HierarchyType ownHierarchyType,
      HierarchyType subHierarchyType,
      HierarchyType inheritanceHierarchyType
    );

    void DeriveFromUnaffectedCurrentHierachy(
      IScopedConnection connection,
      UInt64 queueEntryId,
      Guid objectGuid, 
      HierarchyType hierarchyType,
      Guid oldParentGuid,
      Guid newParentGuid
    );

    void DeriveFromUnaffectedCurrentHierachy(
      IScopedConnection connection,
      UInt64 queueEntryId,
      Guid objectGuid,
      HierarchyType subHierarchyType,
      HierarchyType inheritanceHierarchyType,
      Guid oldParentGuid,
      Guid newParentGuid
    );

    void DeriveFromUnaffectedCurrentHierachyWhenLnkChanges(
      IScopedConnection connection,
      UInt64 queueEntryId,
      Guid objectGuid,
      HierarchyType subHierarchyType,
      HierarchyType inheritanceHierarchyType
    );

    void DeriveFromUnaffectedCurrentHierachy(
      IScopedConnection connection,
      UInt64 queueEntryId,
      HierarchyType subHierarchyType,
      Boolean gotLinked,
      Guid linkParentGuid,
      HierarchyType inheritanceHierarchyType,
      Guid oldParentGuid,
      Guid newParentGuid
    );

    void DeriveFromSubscriptionChangeTask(IScopedConnection connection, UInt64 queueEntryId);

    void DeriveFromSubscriptionChangeTaskOntoSelfAndChildren(
      IScopedConnection connection,
      UInt64 queueEntryId,
      Guid parentGuid,
      HierarchyType hierarchyType
    );

    void DeriveFromSubscriptionChangeTaskOntoObject(
      IScopedConnection connection,
      UInt64 queueEntryId,
      Guid objectGuid,
      HierarchyType hierarchyType
    );

    List<EventAssignmentDaoEntry> IntroduceReferencedObjectToDonorSubscriptions(
      IScopedConnection connection,
      UInt64 queueEntryId,
      HierarchyType hierarchyType,
      Guid donorObjGuid,
      HierarchyType acceptorHierarchy,
      Guid acceptorObjGuid
    );

    List<EventAssignmentDaoEntry> IntroduceReferencedObjectToDonorSubscriptions(
      IScopedConnection connection,
      UInt64 queueEntryId,
      HierarchyType subHierarchyType,
      HierarchyType inheritanceHierarchyType,
      Guid donorObjGuid,
      HierarchyType acceptorHierarchy,
      Guid acceptorObjGuid
    );

    UInt64 RecordEvent(
      IScopedConnection connection,
      UInt64 distRecordId,
      UInt64 subscrId,
      bool ispublished,
      RevisionRecordOrigin eventorigin,
      UInt64 sourcerecord,
      UInt64 sourcerevision,
      UtcDateTime sourcetimestamp
    );

    void MoveEventsToAnotherSubscription(
      IScopedConnection connection,
      UInt64 fromSubscription,
      UInt64 toSubscription
    );

    void PurgePublishedEventsNotInQueue(IScopedConnection connection, UInt64 distRecordId, out Boolean noEventsLeft);
  }
}
