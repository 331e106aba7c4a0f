/*
 * SubscriptionDao wired to TmsSubscriptionDaoImpl, whose maintenance and datasource queries return
 * empty values.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    class TmsSubscriptionDao : SubscriptionDao
    {
        public TmsSubscriptionDao()
            : base(new SqlServer.TmsSubscriptionDaoImpl())
        {
        }
    }
}
