using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using System;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
  /// <summary>
  /// The object for handling access to the project space record
  /// </summary>
  internal interface IProjectSpaceRecordDao
  {
    /// <summary>
    /// Makes sure a project space record is present and returns it.
    /// </summary>
    /// <param name="connection"></param>
    /// <param name="spaceId"></param>
    ProjectSpaceRecordEntry EnsureProjectSpaceRecord(IScopedConnection connection, Guid spaceId);
  }
}
