/*
 * Declares storage operations for root subscriptions, keyed by a subscriber GUID or by a row id
 * and run on a caller-supplied scoped connection. The Ensure methods bring a subscription for a
 * subscriber and root object into a wanted state, and two of them report through an out flag
 * whether it got enabled. Row-id methods such as activate, enable, disable and touch return the
 * resulting entry. The list methods return groups such as root, published and maintenance-due
 * subscriptions.
 */
using System;
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    interface ISubscriptionDao
    {
        RootSubscriptionEntry EnsureEnabledSubscription(IScopedConnection connection, Guid subscriber, string subscriberName, Guid rootObjectGuid);
        RootSubscriptionEntry EnsureEnabledSubscription(IScopedConnection connection, Guid subscriber, string subscriberName, Guid rootObjectGuid, out bool gotEnabled);
        RootSubscriptionEntry EnsureUnpublishedSubscription(IScopedConnection connection, Guid subscriber, string subscriberName, Guid rootObjectGuid, out bool gotEnabled);
        void EnsureCandidateSubscription(IScopedConnection connection, Guid subscriber, Guid rootObjectGuid);
        void RemoveRootSubscription(IScopedConnection connection, ulong rowId);

        RootSubscriptionEntry FindSubscription(IScopedConnection connection, Guid subscriber);

        List<RootSubscriptionEntry> GetRootSubscribers(IScopedConnection connection);

        List<RootSubscriptionEntry> GetPublishedSubscribers(IScopedConnection connection);

        List<RootSubscriptionEntry> SetRootSubscriptionsReady(IScopedConnection connection);

        /// <summary>
        /// Tell the caller if the subscription is previously ready for activation.
        /// </summary>
        RootSubscriptionEntry ActivateSubscription(IScopedConnection connection, ulong rowId);
        /// <summary>
        /// Synchronous counterpart of ActivateSubscription, with the same parameters and return
        /// type.
        /// </summary>
        RootSubscriptionEntry ActivateSubscriptionSynchronously(IScopedConnection connection, ulong rowId);

        /// <summary>
        /// Get all the rows that being ready, but not taken in by any other processes or
        /// the current process.
        /// </summary>
        List<RootSubscriptionEntry> GetSubscriptionsForMaintenance(IScopedConnection connection);

        Guid GetDatasourceGuid(IScopedConnection connection);

        RootSubscriptionEntry EnableSubscription(IScopedConnection connection, ulong rowId);
        RootSubscriptionEntry DisableSubscription(IScopedConnection connection, ulong rowId);

        RootSubscriptionEntry GetSubscription(IScopedConnection connection, ulong rowId);
        RootSubscriptionEntry TouchSubscription(IScopedConnection connection, ulong rowId);

        /// <summary>
        /// Overload of EnableSubscription that also takes an external id string alongside the row
        /// id.
        /// </summary>
        RootSubscriptionEntry EnableSubscription(IScopedConnection connection, ulong rowId, string externalId);
    }

}
