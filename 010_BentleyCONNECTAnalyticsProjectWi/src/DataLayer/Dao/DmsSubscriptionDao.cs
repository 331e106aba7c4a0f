/*
 * Routes every subscription data-access call through a shared logging helper before it reaches a
 * database-specific implementation. The abstract SubscriptionDao holds that implementation and, in
 * every interface method, passes itself, the connection, the reflection info of the running method
 * and a delegate that makes the real call to ConnectionLoggingExtensions.InvokeLoggingErrors.
 * DmsSubscriptionDao selects the Oracle or SQL Server implementation once, in its constructor, and
 * also exposes two static identifiers for the project space object.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;

using System;
using System.Collections.Generic;
using System.Reflection;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    /// <summary>
    /// Each public method has the same shape, so adding a method to ISubscriptionDao means adding a
    /// wrapper that follows the same pattern.
    /// </summary>
    abstract class SubscriptionDao : ISubscriptionDao
    {
        /// <summary>
        /// Supplied by the derived class's constructor and never reassigned; this class does not
        /// check it for null, so a null here fails only on the first call.
        /// </summary>
        private readonly ISubscriptionDao m_impl;
        protected SubscriptionDao(ISubscriptionDao impl)
        {
            m_impl = impl;
        }

        /// <summary>
        /// Public, so code holding a SubscriptionDao can call the implementation directly, and such
        /// calls skip the InvokeLoggingErrors wrapping.
        /// </summary>
        public ISubscriptionDao Impl
        {
            get { return m_impl; }
        }

		public RootSubscriptionEntry FindSubscription(IScopedConnection connection, Guid subscriber)
		{
			// GetCurrentMethod is evaluated here, outside the lambda, so it names this wrapper
			// method such as FindSubscription rather than the compiler-generated lambda.
			return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.FindSubscription(connection, subscriber));
		}

		public List<RootSubscriptionEntry> GetRootSubscribers(IScopedConnection connection)
		{
			return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.GetRootSubscribers(connection));
		}

        public List<RootSubscriptionEntry> GetPublishedSubscribers(IScopedConnection connection)
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.GetPublishedSubscribers(connection));
        }

        public RootSubscriptionEntry EnsureEnabledSubscription(IScopedConnection connection, Guid subscriber, string subscriberName, Guid rootObjectGuid)
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.EnsureEnabledSubscription(connection, subscriber, subscriberName, rootObjectGuid));
        }

        public void EnsureCandidateSubscription(IScopedConnection connection, Guid subscriber, Guid rootObjectGuid)
        {
             // No value is returned, so this uses the form of InvokeLoggingErrors that takes a
             // delegate without a result.
             ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.EnsureCandidateSubscription(connection, subscriber, rootObjectGuid));
        }

        public RootSubscriptionEntry EnsureEnabledSubscription(IScopedConnection connection, Guid subscriber, string subscriberName, Guid rootObjectGuid, out bool gotEnabled)
        {
            // C# lambdas cannot capture an out parameter, so a local is captured instead; it must
            // be set to false first because the compiler cannot prove the lambda runs before the
            // local is read.
            bool gotEnabled_return = false;
            var result = ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.EnsureEnabledSubscription(connection, subscriber, subscriberName, rootObjectGuid, out gotEnabled_return));
            // Copies the value written inside the lambda back to the caller's out parameter; if
            // the delegate never assigned it, the caller gets false.
            gotEnabled = gotEnabled_return;
            return result;
        }

        public RootSubscriptionEntry EnsureUnpublishedSubscription(IScopedConnection connection, Guid subscriber, string subscriberName, Guid rootObjectGuid, out bool gotEnabled)
        {
            // Same capture-and-copy pattern as the enabled variant, because gotEnabled cannot be
            // used inside the lambda directly.
            bool gotEnabled_return = false;
            var result = ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.EnsureUnpublishedSubscription(connection, subscriber, subscriberName, rootObjectGuid, out gotEnabled_return));
            gotEnabled = gotEnabled_return;
            return result;
        }

        public List<RootSubscriptionEntry> SetRootSubscriptionsReady(IScopedConnection connection)
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.SetRootSubscriptionsReady(connection));
        }

        public RootSubscriptionEntry ActivateSubscription(IScopedConnection connection, ulong rowId)
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.ActivateSubscription(connection, rowId));
        }

        public RootSubscriptionEntry ActivateSubscriptionSynchronously(IScopedConnection connection, ulong rowId)
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.ActivateSubscriptionSynchronously(connection, rowId));
        }

        public Guid GetDatasourceGuid(IScopedConnection connection)
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.GetDatasourceGuid(connection));
        }
        
        public RootSubscriptionEntry EnableSubscription(IScopedConnection connection, ulong rowId)
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.EnableSubscription(connection, rowId));
        }

        public RootSubscriptionEntry EnableSubscription(IScopedConnection connection, ulong rowId, string externalId)
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.EnableSubscription(connection, rowId, externalId));
        }

        public void RemoveRootSubscription(IScopedConnection connection, ulong rowId)
        {
             // Like the other void method, this uses the delegate form of InvokeLoggingErrors that
             // returns nothing.
             ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.RemoveRootSubscription(connection, rowId));
        }

        public RootSubscriptionEntry GetSubscription(IScopedConnection connection, ulong rowId)
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.GetSubscription(connection, rowId));
        }

        public RootSubscriptionEntry TouchSubscription(IScopedConnection connection, ulong rowId)
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.TouchSubscription(connection, rowId));
        }

        public RootSubscriptionEntry DisableSubscription(IScopedConnection connection, ulong rowId)
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.DisableSubscription(connection, rowId));
        }

        public List<RootSubscriptionEntry> GetSubscriptionsForMaintenance(IScopedConnection connection)
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.GetSubscriptionsForMaintenance(connection)); 
        }
    }

    /// <summary>
    /// Adds no behaviour of its own; it only picks the implementation and holds the static project
    /// space constants.
    /// </summary>
    class DmsSubscriptionDao : SubscriptionDao
    {
        /// <summary>
        /// Oracle gets the Oracle implementation, and every other DatabaseType value falls through
        /// to the SQL Server one; the cast gives both branches of the conditional a common type.
        /// </summary>
        public DmsSubscriptionDao(DatabaseType databaseType)
            : base(databaseType == DatabaseType.Oracle ? (ISubscriptionDao)new Oracle.DmsSubscriptionDaoImpl() : new SqlServer.DmsSubscriptionDaoImpl())
        {
        }

        // GUID and Attribute Id of the Project Space Object
        public static Guid ProjectSpaceDataGuid => new Guid("{dd2c0aef-4df8-4a4a-a576-8cca385ad3e0}");
        /// <summary>
        /// Both members are static, so they can be read without constructing a DAO or opening a
        /// connection.
        /// </summary>
        public static int ProjectSpaceDataPropId => 4;
    }
}
