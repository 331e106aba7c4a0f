/*
 * SubscriptionDaoImpl variant whose two overrides skip the database entirely: maintenance gets an
 * empty list, and the datasource GUID is Guid.Empty.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    class TmsSubscriptionDaoImpl : SubscriptionDaoImpl
    {
        public override List<Dto.RootSubscriptionEntry> GetSubscriptionsForMaintenance(Connection.IScopedConnection connection)
        {
            return new List<Dto.RootSubscriptionEntry>();
        }

        public override Guid GetDatasourceGuid(Connection.IScopedConnection connection)
        {
            return new Guid();
        }
    }
}
