using System;
using System.IO;
using System.Linq;
using Bentley.CS.Shared;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Xunit;

namespace Bentley.CS.Client.Tests
{
    /// <summary>
    /// The client plug-in on a copy of the test data source: the DMS server's EC host has loaded the server extension,
    /// the client's EC host the client plug-in, whose providers reach the server's through the remote proxies.
    /// </summary>
    public class ClientTests
    {
        [Fact]
        public void TheClientsConnection_QueriesTheServersDocuments()
        {
            string home = Path.Combine(Path.GetTempPath(), "dmsclient-" + Guid.NewGuid().ToString("N"));
            try
            {
                string root = Path.Combine(home, "ds");
                foreach (string file in Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datasource"), "*", SearchOption.AllDirectories))
                {
                    string target = Path.Combine(root, file.Substring(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datasource").Length + 1));
                    Directory.CreateDirectory(Path.GetDirectoryName(target));
                    File.Copy(file, target);
                }
                Environment.SetEnvironmentVariable("DMS_DATASOURCE", root);
                ExtensionDirectory.LoadIntoServerHost(typeof(DMSServerExtension.DMSPersistenceProvider).Assembly);
                ExtensionDirectory.Load(typeof(PersistenceProvider).Assembly);
                ConnectionInfo info = new ConnectionInfo();
                info.SetField("username", "user");

                RepositoryConnection connection = RepositoryConnectionServiceFactory.GetService().Open(new ECSession(), Constants.PLUGIN_ID, "ds", info, null);

                Assert.Equal(ConnectionState.Open, RepositoryConnectionServiceFactory.GetService().GetState(connection, null));
                PersistenceService service = PersistenceServiceFactory.GetService();
                IECSchema schema = service.LocateSchema(connection, "Bentley_DMS", 1, 0, SchemaMatchType.Exact);
                ECQuery query = QueryHelper.CreateQuery(schema, "DMSDocument");
                query.SelectClause.SelectAllProperties = true;
                ECQueryHelper.WhereRelatedExpressions(query.WhereClause, schema, "DocumentParent", RelatedInstanceDirection.Forward, "DMSFolder", new ECInstanceIdExpression("1"));
                using (QueryResults results = service.ExecuteQuery(connection, query, -1))
                    Assert.Equal(new[] { "road.dgn", "site.dgn" }, results.Select(d => d.GetAsString("FileName")).OrderBy(n => n));
            }
            finally
            {
                Directory.Delete(home, true);
            }
        }
    }
}
