/*
 * Data layer fixed to SQL Server. Each DAO is created once per instance when the fields are
 * initialized and shared by every later call. Most DAOs get DatabaseType.SqlServer, but the
 * subscription and dynamic table DAOs use Tms variants that return empty results or throw. The
 * DAOs are exposed through explicit IPrivateDataLayer members, so they can be reached only through
 * that interface, while DatabaseType and SchemaWisdom are public.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer
{
    class DefaultTmsDataLayer : IPrivateDataLayer
    {
        /// <summary>
        /// Tms variant: its maintenance list is empty and its datasource GUID is Guid.Empty.
        /// </summary>
        private readonly ISubscriptionDao m_subscriptionDao = new TmsSubscriptionDao();
        /// <summary>
        /// The remaining DAOs are built with SqlServer, which DatabaseType below also reports.
        /// </summary>
        private readonly ICurrentHierarchyDao m_currentHierarchyDao = new CurrentHierarchyDao(DatabaseType.SqlServer);
        private readonly ISubscriptionInheritanceDao m_subscriptionInheritanceDao = new SubscriptionInheritanceDao(DatabaseType.SqlServer);
        private readonly IRevisionCaptureDao m_revisionCaptureDao = new RevisionCaptureDao(DatabaseType.SqlServer);
        private readonly IEventAssignmentDao m_eventAssignmentDao = new EventAssignmentDao(DatabaseType.SqlServer);
        private readonly ISnapshotDao m_snapshotDao = new SnapshotDao(DatabaseType.SqlServer);
        private readonly IObjectTypesDao m_objectTypesDao = new ObjectTypesDao(DatabaseType.SqlServer);
        private readonly IPushQueueDao m_pushQueueDao = new PushQueueDao(DatabaseType.SqlServer);
        private readonly IDistributionRecordDao m_distributionRecordDao = new DistributionRecordDao(DatabaseType.SqlServer);
        private readonly IDistributionQueueDao m_distributionQueueDao = new DistributionQueueDao(DatabaseType.SqlServer);
        private readonly IGarbageCollectorQueueDao m_garbageCollectorQueueDao = new GarbageCollectorQueueDao(DatabaseType.SqlServer);
        private readonly IProjectSpaceRecordDao m_projectSpaceRecordDao = new ProjectSpaceRecordDao(DatabaseType.SqlServer);
        private readonly IRepositoryInfoDao m_repositoryInfoDao = new RepositoryInfoDao(DatabaseType.SqlServer);
        /// <summary>
        /// Reports no dynamic tables and throws on verify or create.
        /// </summary>
        private readonly IDynamicTableDao m_dynamicTableDao = new TmsDynamicTableDao();
        private readonly IObjectInventoryStatusDao m_objectInventoryStatusDao = new ObjectInventoryStatusDao(DatabaseType.SqlServer);

        public DefaultTmsDataLayer()
        {
            // Schema helper picked for SQL Server once per instance, before any caller reads
            // SchemaWisdom.
            SchemaWisdom = Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils.SchemaWisdomFactory.GetWisdom(DatabaseType.SqlServer);
        }

        /// <summary>
        /// Explicit interface implementation: callers must hold an IPrivateDataLayer reference to
        /// reach this DAO.
        /// </summary>
        ISubscriptionDao IPrivateDataLayer.SubscriptionDao { get { return m_subscriptionDao; } }

        ICurrentHierarchyDao IPrivateDataLayer.CurrentHierarchyDao { get { return m_currentHierarchyDao; } }

        ISubscriptionInheritanceDao IPrivateDataLayer.SubscriptionInheritanceDao { get { return m_subscriptionInheritanceDao; } }

        IRepositoryInfoDao IPrivateDataLayer.RepositoryInfoDao { get { return m_repositoryInfoDao; } }

        IDynamicTableDao IPrivateDataLayer.DynamicTableDao { get { return m_dynamicTableDao; } }

        IObjectInventoryStatusDao IPrivateDataLayer.ObjectInventoryStatusDao { get { return m_objectInventoryStatusDao; } }

        IRevisionCaptureDao IPrivateDataLayer.RevisionCaptureDao { get { return m_revisionCaptureDao; } }

        IEventAssignmentDao IPrivateDataLayer.EventAssignmentDao { get { return m_eventAssignmentDao; } }

        /// <summary>
        /// Constant for this class, so it matches the type every DAO above was built for.
        /// </summary>
        public DatabaseType DatabaseType { get { return DatabaseType.SqlServer; } }

        /// <summary>
        /// The private setter means only the constructor assigns it.
        /// </summary>
        public Tables.SchemaUtils.ISchemaWisdom SchemaWisdom { get; private set; }

        IDistributionQueueDao IPrivateDataLayer.DistributionQueueDao { get { return m_distributionQueueDao; } }

        IGarbageCollectorQueueDao IPrivateDataLayer.GarbageCollectorQueueDao { get { return m_garbageCollectorQueueDao; } }

        IDistributionRecordDao IPrivateDataLayer.DistributionRecordDao { get { return m_distributionRecordDao; } }

        ISnapshotDao IPrivateDataLayer.SnapshotDao { get { return m_snapshotDao; } }

        IObjectTypesDao IPrivateDataLayer.ObjectTypesDao { get { return m_objectTypesDao; } }

        IPushQueueDao IPrivateDataLayer.PushQueueDao { get { return m_pushQueueDao; } }

        IProjectSpaceRecordDao IPrivateDataLayer.ProjectSpaceRecordDao { get { return m_projectSpaceRecordDao; } }
    }
}
