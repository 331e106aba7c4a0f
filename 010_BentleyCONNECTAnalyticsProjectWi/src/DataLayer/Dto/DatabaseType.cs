/*
 * Names the database engine in use; None is the default zero value.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto
{
    public enum DatabaseType
    {
        None,
        SqlServer,
        Oracle
    }
}
