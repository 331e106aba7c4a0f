/*
 * Extends IDataLayer with the database type, a schema helper and one accessor per DAO, so code
 * holding this interface reaches every DAO through a single object.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer
{
  using Connection;
  using Dao;
  using Dto;
  using Logging;
  using UploadClient.Spi;

  internal interface IPrivateDataLayer : IDataLayer
  {
    DatabaseType DatabaseType { get; }

    /// <summary>
    /// The Tables namespace is not imported in this file, so the full path is written here.
    /// </summary>
    Tables.SchemaUtils.ISchemaWisdom SchemaWisdom { get; }
    IDistributionQueueDao DistributionQueueDao { get; }
    IGarbageCollectorQueueDao GarbageCollectorQueueDao { get; }
    IDistributionRecordDao DistributionRecordDao { get; }
    IObjectTypesDao ObjectTypesDao { get; }
    IPushQueueDao PushQueueDao { get; }
    IRevisionCaptureDao RevisionCaptureDao { get; }
    ISnapshotDao SnapshotDao { get; }
    IEventAssignmentDao EventAssignmentDao { get; }
    ISubscriptionDao SubscriptionDao { get; }
    ICurrentHierarchyDao CurrentHierarchyDao { get; }
    ISubscriptionInheritanceDao SubscriptionInheritanceDao { get; }
    IRepositoryInfoDao RepositoryInfoDao { get; }
    IDynamicTableDao DynamicTableDao { get; }
    IObjectInventoryStatusDao ObjectInventoryStatusDao { get; }
    IProjectSpaceRecordDao ProjectSpaceRecordDao { get; }
  }
}
