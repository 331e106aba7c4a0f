using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace DMSServerExtension.Tests
{
    /// <summary>
    /// A copy of a test project's data source (here: folders Plans {site.dgn, road.dgn, Details {node.dgn}} and Specs
    /// {spec.txt}; Plans in the environment Drawings, site.dgn a set of road.dgn, a saved query of road.dgn, Specs' view
    /// of two columns), served by the DMS server API stand-in, with the extensions given and then the server extension
    /// loaded as the EC framework loads them, and a connection open on it.
    /// </summary>
    public sealed class DataSource : IDisposable
    {
        private readonly string m_home = Path.Combine(Path.GetTempPath(), "dmssrv-" + Guid.NewGuid().ToString("N"));

        public DataSource(params Assembly[] extensions)
        {
            Root = Path.Combine(m_home, "ds");
            Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datasource"), Root);
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", Root);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", Path.Combine(m_home, "work"));
            foreach (Assembly extension in extensions)
                ExtensionDirectory.Load(extension);
            ExtensionDirectory.Load(typeof(DMSPersistenceProvider).Assembly);
            Connection = RepositoryConnectionServiceFactory.GetService().Open(new ECSession(),
                new DMSRepositoryProviderInt().GetECPluginIdentifier(null).ECPluginID, "ds", Credentials(), null);
            Schema = Service.LocateSchema(Connection, "Bentley_DMS", 1, 0, SchemaMatchType.Exact);
        }

        public string Root { get; }
        public RepositoryConnection Connection { get; }
        public IECSchema Schema { get; }
        public PersistenceService Service => PersistenceServiceFactory.GetService();

        private static ConnectionInfo Credentials()
        {
            ConnectionInfo info = new ConnectionInfo();
            info.SetField("username", "user");
            return info;
        }

        private static void Copy(string from, string to)
        {
            Directory.CreateDirectory(to);
            foreach (string file in Directory.GetFiles(from))
                File.Copy(file, Path.Combine(to, Path.GetFileName(file)));
            foreach (string folder in Directory.GetDirectories(from))
                Copy(folder, Path.Combine(to, Path.GetFileName(folder)));
        }

        /// <summary>The instances of a class related forward through a relationship to a folder, with all their properties.</summary>
        public List<IECInstance> InFolder(string className, string relationship, string folderId)
        {
            ECQuery query = QueryHelper.CreateQuery(Schema, className);
            query.SelectClause.SelectAllProperties = true;
            ECQueryHelper.WhereRelatedExpressions(query.WhereClause, Schema, relationship, RelatedInstanceDirection.Forward, "DMSFolder", new ECInstanceIdExpression(folderId));
            using (QueryResults results = Service.ExecuteQuery(Connection, query, -1))
                return results.OrderBy(i => i.InstanceId).ToList();
        }

        public void Dispose()
        {
            Directory.Delete(m_home, true);
        }
    }
}
