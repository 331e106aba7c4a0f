/*
 * Names the database kinds that a stored dbtype setting can parse to.
 */
namespace Bentley.CONNECT.Analytics.UploadServiceConfig.TransmittalsPlugin
{
    using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;


    public enum DatabaseType
    {
        None,
        SqlServer,
        Oracle
    };
}
