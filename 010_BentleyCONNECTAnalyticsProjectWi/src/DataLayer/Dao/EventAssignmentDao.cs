/*
 * Routes every event-assignment database operation to a vendor-specific implementation chosen
 * once, when the object is built: Oracle for DatabaseType.Oracle and the SQL Server implementation
 * for every other value. Each public method hands its arguments unchanged to the same-named method
 * on Impl. It wraps that call in InvokeLoggingErrors together with the caller's connection and the
 * reflected current method, and returns whatever the wrapper returns. The class keeps no state
 * besides the chosen implementation, so any required call order comes from the callers and the
 * implementations rather than from here.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
	/// <summary>
	/// Data access object for interface to database
	/// </summary>
	internal class EventAssignmentDao : IEventAssignmentDao
	{
		/// <summary>
		/// Set in the constructor and never replaced, so every call on one instance reaches the
		/// same database dialect.
		/// </summary>
		private readonly IEventAssignmentDao m_impl;

		/// <summary>
		/// Any DatabaseType without its own case falls through to the SQL Server implementation, so
		/// supporting another vendor needs an explicit case here.
		/// </summary>
		public EventAssignmentDao(DatabaseType databaseType)
		{
			switch (databaseType)
			{
				case DatabaseType.Oracle:
					m_impl = new Oracle.EventAssignmentDaoImpl();
					break;
				default:
					m_impl = new SqlServer.EventAssignmentDaoImpl();
					break;
			}
		}

		/// <summary>
		/// Exposes the underlying implementation; calling it directly skips the InvokeLoggingErrors
		/// wrapper that every method below goes through.
		/// </summary>
		public IEventAssignmentDao Impl
		{
			get { return m_impl; }
		}

		/// <summary>
		/// MethodBase.GetCurrentMethod is evaluated in this method's body, not inside the lambda,
		/// so it identifies this wrapper; each wrapper follows the same pattern, which gives
		/// InvokeLoggingErrors the exact signature and tells overloads apart.
		/// </summary>
		public ulong RecordEvent(IScopedConnection connection, ulong distRecordId, ulong subscrId, bool ispublished, RevisionRecordOrigin eventorigin, ulong sourcerecord, ulong sourcerevision, UtcDateTime eventtimestamp)
		{
			return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.RecordEvent(connection, distRecordId, subscrId, ispublished, eventorigin, sourcerecord, sourcerevision, eventtimestamp));
		}

		/// <summary>
		/// The nullable result from the implementation is passed through as is; a null is neither
		/// replaced nor turned into an exception here.
		/// </summary>
		public ulong? RecordSubscriptionEvent(IScopedConnection connection, ulong distRecordId, ulong subscrId)
		{
			return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.RecordSubscriptionEvent(connection, distRecordId, subscrId));
		}

		public List<EventAssignmentDaoEntry> SelectAssignments(IScopedConnection connection, ulong distRecordId)
		{
			return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.SelectAssignments(connection, distRecordId));
		}

		public EventAssignmentDaoEntry LoadEntryById(IScopedConnection connection, ulong eventId)
		{
			return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.LoadEntryById(connection, eventId));
		}

		public void DeriveFromSubscriptionChangeTask(IScopedConnection connection, ulong queueEntryId)
		{
			this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.DeriveFromSubscriptionChangeTask(connection, queueEntryId));
		}

		public void DeriveFromSubscriptionChangeTaskOntoSelfAndChildren(IScopedConnection connection, ulong queueEntryId, Guid parentGuid, HierarchyType hierarchyType)
		{
			this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.DeriveFromSubscriptionChangeTaskOntoSelfAndChildren(connection, queueEntryId, parentGuid, hierarchyType));
		}

		public void DeriveFromSubscriptionChangeTaskOntoObject(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType hierarchyType)
		{
			this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.DeriveFromSubscriptionChangeTaskOntoObject(connection, queueEntryId, objectGuid, hierarchyType));
		}

		/// <summary>
		/// This overload takes one subscription hierarchy type, while the next splits it into a sub
		/// and an inheritance hierarchy type; each forwards to the matching overload on Impl.
		/// </summary>
		public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfChildren(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType ownHierarchyType, HierarchyType subscriptionHierarchyType)
		{
			return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.DeriveFromCurrentHierachyOfChildren(connection, queueEntryId, objectGuid, ownHierarchyType, subscriptionHierarchyType));
		}

		public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfChildren(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType ownHierarchyType,	HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
		{
			return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(),
				() => Impl.DeriveFromCurrentHierachyOfChildren(connection, queueEntryId, objectGuid, ownHierarchyType, subHierarchyType, inheritanceHierarchyType));
		}

		/// <summary>
		/// As with the children variants, the two descendants overloads differ only in whether the
		/// subscription side is one hierarchy type or a sub plus an inheritance type.
		/// </summary>
		public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfDescendants(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType ownHierarchyType, HierarchyType subscriptionHierarchyType)
		{
			return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(),
				() => Impl.DeriveFromCurrentHierachyOfDescendants(connection, queueEntryId, objectGuid, ownHierarchyType, subscriptionHierarchyType));
		}

		public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfDescendants(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType ownHierarchyType,
			HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
		{
			return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(),
				() => Impl.DeriveFromCurrentHierachyOfDescendants(connection, queueEntryId, objectGuid,
					ownHierarchyType, subHierarchyType, inheritanceHierarchyType));
		}

		public void DeriveFromCurrentHierachy(IScopedConnection connection, ulong queueEntryId, Guid parentGuid, HierarchyType hierarchyType)
		{
			this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(),
				() => Impl.DeriveFromCurrentHierachy(connection, queueEntryId, parentGuid, hierarchyType));
		}

		public void DeriveFromCurrentHierachy(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
		{
			this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(),
				() => Impl.DeriveFromCurrentHierachy(connection, queueEntryId, objectGuid, subHierarchyType, inheritanceHierarchyType));
		}

		public void DeriveFromUnaffectedCurrentHierachy(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType hierarchyType, Guid oldParentGuid, Guid newParentGuid)
		{
			this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(),
				() => Impl.DeriveFromUnaffectedCurrentHierachy(connection, queueEntryId, objectGuid, hierarchyType, oldParentGuid, newParentGuid));
		}

		public void DeriveFromUnaffectedCurrentHierachy(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid)
		{
			this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(),
				() => Impl.DeriveFromUnaffectedCurrentHierachy(connection, queueEntryId, objectGuid, subHierarchyType, inheritanceHierarchyType, oldParentGuid, newParentGuid));
		}

		/// <summary>
		/// This overload takes no object GUID but a gotLinked flag and a link parent GUID, and the
		/// arguments are forwarded strictly by position, so swapping two Guid or two HierarchyType
		/// parameters would still compile and silently change their meaning.
		/// </summary>
		public void DeriveFromUnaffectedCurrentHierachy(IScopedConnection connection, ulong queueEntryId, HierarchyType subHierarchyType, bool gotLinked, Guid linkParentGuid, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid)
		{
			this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(),
				() => Impl.DeriveFromUnaffectedCurrentHierachy(connection, queueEntryId, subHierarchyType, gotLinked, linkParentGuid, inheritanceHierarchyType, oldParentGuid, newParentGuid));
		}

		public void DeriveFromUnaffectedCurrentHierachyWhenLnkChanges(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
		{
			this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(),
				() => Impl.DeriveFromUnaffectedCurrentHierachyWhenLnkChanges(connection, queueEntryId, objectGuid, subHierarchyType, inheritanceHierarchyType));
		}

		public bool SetPublished(IScopedConnection connection, ulong eventId)
		{
			return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.SetPublished(connection, eventId));
		}

		/// <summary>
		/// maxRecords is handed to the implementation unchecked, so a value of 0 gets whatever
		/// handling the implementation gives it.
		/// </summary>
		public List<EventAssignmentDaoEntry> SelectUnpublishedAssignments(IScopedConnection connection, ulong subscriptionId, uint maxRecords)
		{
			return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.SelectUnpublishedAssignments(connection, subscriptionId, maxRecords));
		}

		/// <summary>
		/// Same positional hazard as above: donor and acceptor GUIDs share a type, and so do the
		/// hierarchy parameters, so their order must match the implementation's signature exactly.
		/// </summary>
		public List<EventAssignmentDaoEntry> IntroduceReferencedObjectToDonorSubscriptions(IScopedConnection connection, ulong queueEntryId, HierarchyType hierarchyType, Guid donorObjGuid, HierarchyType acceptorHierarchy, Guid acceptorObjGuid)
		{
			return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.IntroduceReferencedObjectToDonorSubscriptions(connection, queueEntryId, hierarchyType, donorObjGuid, acceptorHierarchy, acceptorObjGuid));
		}

		public List<EventAssignmentDaoEntry> IntroduceReferencedObjectToDonorSubscriptions(IScopedConnection connection, ulong queueEntryId, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType, Guid donorObjGuid, HierarchyType acceptorHierarchy, Guid acceptorObjGuid)
		{
			return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.IntroduceReferencedObjectToDonorSubscriptions(connection, queueEntryId, subHierarchyType, inheritanceHierarchyType, donorObjGuid, acceptorHierarchy, acceptorObjGuid));
		}

		public void MoveEventsToAnotherSubscription(IScopedConnection connection, ulong fromSubscription, ulong toSubscription)
		{
			this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.MoveEventsToAnotherSubscription(connection, fromSubscription, toSubscription));
		}

		/// <summary>
		/// A lambda cannot capture an out parameter in C#, so the flag is routed through a local
		/// and copied out after the wrapped call returns.
		/// </summary>
		public void PurgePublishedEventsNotInQueue(IScopedConnection connection, ulong distRecordId, out bool noEventsLeft)
		{
			// Starts as false, so if the delegate does not complete and the wrapper still returns,
			// the caller receives false.
			bool noEventsLeft1 = false;
			this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.PurgePublishedEventsNotInQueue(connection, distRecordId, out noEventsLeft1));
			noEventsLeft = noEventsLeft1;
		}
	}
}
