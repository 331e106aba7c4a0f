/*
 * Builds the data layer for one database type by creating one DAO per data area in the constructor
 * and handing those same instances out through IPrivateDataLayer. Every DAO gets the same
 * DatabaseType, so all of them target one database dialect. The schema helper is chosen by that
 * type too. Nothing is created lazily, so constructing the layer prepares all fifteen DAOs at
 * once, and callers reading a property get the shared instance rather than a new one.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;
using System.Data.Common;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer
{
   internal class DefaultDmsDataLayer : IPrivateDataLayer
   {
      //Dao's:
      private readonly ISubscriptionDao m_subscriptionDao;
      private readonly ICurrentHierarchyDao m_currentHierarchyDao;
      private readonly IRevisionCaptureDao m_revisionCaptureDao;
      private readonly ISnapshotDao m_snapshotDao;
      private readonly IObjectTypesDao m_objectTypesDao;
      private readonly IPushQueueDao m_pushQueueDao;
      private readonly IDistributionRecordDao m_distributionRecordDao;
      private readonly IDistributionQueueDao m_distributionQueueDao;
      private readonly IGarbageCollectorQueueDao m_garbageCollectorQueueDao;
      private readonly IProjectSpaceRecordDao m_projectSpaceRecordDao;
      private readonly IRepositoryInfoDao m_repositoryInfoDao;
      private readonly IObjectInventoryStatusDao m_objectInventoryStatusDao;
      private readonly IDynamicTableDao m_dynamicTableDao;
      private readonly ISubscriptionInheritanceDao m_subscriptionInheritanceDao;
      private readonly IEventAssignmentDao m_eventAssignmentDao;

      /// <summary>
      /// Each DAO receives the databaseType passed here, so a layer never mixes dialects; to target
      /// another database a new layer must be constructed.
      /// </summary>
      internal DefaultDmsDataLayer(DatabaseType databaseType)
      {
         DatabaseType = databaseType;
         // The schema helper comes from the factory for this database type and is exposed
         // alongside the DAOs so callers can get dialect-specific schema knowledge from the same
         // object.
         SchemaWisdom = SchemaWisdomFactory.GetWisdom(databaseType);
         //Demanded dao's:
         m_currentHierarchyDao = new CurrentHierarchyDao(databaseType);
         m_dynamicTableDao = new DmsDynamicTableDao(databaseType);
         m_distributionQueueDao = new DistributionQueueDao(databaseType);
         m_projectSpaceRecordDao = new ProjectSpaceRecordDao(databaseType);
         m_repositoryInfoDao = new RepositoryInfoDao(databaseType);
         m_objectTypesDao = new ObjectTypesDao(databaseType);
         m_revisionCaptureDao = new RevisionCaptureDao(databaseType);
         m_snapshotDao = new SnapshotDao(databaseType);
         // The subscription, dynamic table, subscription inheritance and event assignment DAOs use
         // Dms-prefixed implementations, while the others use the general classes.
         m_subscriptionDao = new DmsSubscriptionDao(databaseType);
         m_distributionRecordDao = new DistributionRecordDao(databaseType);
         m_garbageCollectorQueueDao = new GarbageCollectorQueueDao(databaseType);
         m_pushQueueDao = new PushQueueDao(databaseType);
         m_objectInventoryStatusDao = new ObjectInventoryStatusDao(databaseType);
         m_subscriptionInheritanceDao = new DmsSubscriptionInheritanceDao(databaseType);
         m_eventAssignmentDao = new DmsEventAssignmentDao(databaseType);
      }

      /// <summary>
      /// The DAO properties are explicit interface implementations, so they can be reached only
      /// through an IPrivateDataLayer reference, not through a variable typed as
      /// DefaultDmsDataLayer.
      /// </summary>
      ISubscriptionDao IPrivateDataLayer.SubscriptionDao
      {
         get { return m_subscriptionDao; }
      }

      ICurrentHierarchyDao IPrivateDataLayer.CurrentHierarchyDao
      {
         get { return m_currentHierarchyDao; }
      }

      ISubscriptionInheritanceDao IPrivateDataLayer.SubscriptionInheritanceDao
      {
         get { return m_subscriptionInheritanceDao; }
      }

      IRepositoryInfoDao IPrivateDataLayer.RepositoryInfoDao
      {
         get { return m_repositoryInfoDao; }
      }

      IDynamicTableDao IPrivateDataLayer.DynamicTableDao
      {
         get { return m_dynamicTableDao; }
      }

      IObjectInventoryStatusDao IPrivateDataLayer.ObjectInventoryStatusDao
      {
         get { return m_objectInventoryStatusDao; }
      }

      IRevisionCaptureDao IPrivateDataLayer.RevisionCaptureDao
      {
         get { return m_revisionCaptureDao; }
      }

      IEventAssignmentDao IPrivateDataLayer.EventAssignmentDao
      {
         get { return m_eventAssignmentDao; }
      }

      /// <summary>
      /// Both values are public and, in the shown code, set only in the constructor.
      /// </summary>
      public DatabaseType DatabaseType { get; private set; }
      public ISchemaWisdom SchemaWisdom { get; private set; }

      IDistributionQueueDao IPrivateDataLayer.DistributionQueueDao
      {
         get { return m_distributionQueueDao; }
      }

      IGarbageCollectorQueueDao IPrivateDataLayer.GarbageCollectorQueueDao
      {
         get { return m_garbageCollectorQueueDao; }
      }

      IDistributionRecordDao IPrivateDataLayer.DistributionRecordDao
      {
         get { return m_distributionRecordDao; }
      }

      ISnapshotDao IPrivateDataLayer.SnapshotDao
      {
         get { return m_snapshotDao; }
      }

      IObjectTypesDao IPrivateDataLayer.ObjectTypesDao
      {
         get { return m_objectTypesDao; }
      }

      IPushQueueDao IPrivateDataLayer.PushQueueDao
      {
         get { return m_pushQueueDao; }
      }

      IProjectSpaceRecordDao IPrivateDataLayer.ProjectSpaceRecordDao
      {
         get { return m_projectSpaceRecordDao; }
      }
   }
}
