/*
 * Declares repository-level data access through a caller-supplied scoped connection: reading the
 * repository info, ensuring a source entry exists for a GUID and name, and getting or setting the
 * last uploader.
 */
using System;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    interface IRepositoryInfoDao
    {
        RepositoryInfo GetRepositoryInfo(IScopedConnection connection);

        void EnsureSourceRepositoryEntry(IScopedConnection connection, Guid sourceId, string name);

        string GetLastUploader(IScopedConnection connection);

        void SetLastUploader(IScopedConnection connection, string uploader);
    }
}
