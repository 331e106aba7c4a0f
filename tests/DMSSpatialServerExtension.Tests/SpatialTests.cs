using System;
using System.IO;
using System.Linq;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.FileSystemResource;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECOM.ProjectWiseProvider.Spatial;
using Bentley.ECSystem;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using DMSServerExtension;
using DMSSpatialServerExtension;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DMSSpatialServerExtension.Tests
{
    /// <summary>
    /// A copy of the test data source: Plans (with a map definition whose file is the document sitemap.xml, and site.dgn
    /// with a spatial location) and Specs (without one); the server extension and the spatial extension loaded as the
    /// EC framework loads them, the spatial one first so that it hears the class factory load.
    /// </summary>
    public sealed class SpatialDataSource : IDisposable
    {
        private readonly string m_home = Path.Combine(Path.GetTempPath(), "dmsspatial-" + Guid.NewGuid().ToString("N"));

        public SpatialDataSource()
        {
            string root = Path.Combine(m_home, "ds");
            Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datasource"), root);
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", root);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", Path.Combine(m_home, "work"));
            ExtensionDirectory.Load(typeof(SpatialExtension).Assembly);
            ExtensionDirectory.Load(typeof(DMSPersistenceProvider).Assembly);
            ConnectionInfo info = new ConnectionInfo();
            info.SetField("username", "user");
            Connection = RepositoryConnectionServiceFactory.GetService().Open(new ECSession(), new DMSRepositoryProviderInt().GetECPluginIdentifier(null).ECPluginID, "ds", info, null);
            Schema = PersistenceServiceFactory.GetService().LocateSchema(Connection, "Bentley_DMS", 1, 0, SchemaMatchType.Exact);
        }

        public RepositoryConnection Connection { get; }
        public IECSchema Schema { get; }

        private static void Copy(string from, string to)
        {
            Directory.CreateDirectory(to);
            foreach (string file in Directory.GetFiles(from))
                File.Copy(file, Path.Combine(to, Path.GetFileName(file)));
            foreach (string folder in Directory.GetDirectories(from))
                Copy(folder, Path.Combine(to, Path.GetFileName(folder)));
        }

        /// <summary>The map definitions of a folder, as the spatial handlers answer them.</summary>
        public IECInstance[] MapDefinitionsOf(string folderId)
        {
            ECQuery query = QueryHelper.CreateQuery(Schema, "DMSMapDefinition");
            ECQueryHelper.WhereRelatedExpressions(query.WhereClause, Schema, "FolderBackground", RelatedInstanceDirection.Backward, "DMSFolder", new ECInstanceIdExpression(folderId));
            using (QueryResults results = PersistenceServiceFactory.GetService().ExecuteQuery(Connection, query, -1))
                return results.ToArray();
        }

        public void Dispose()
        {
            Directory.Delete(m_home, true);
        }
    }

    public class SpatialTests
    {
        [Fact]
        public void AFolderWithAMapDefinition_GivesItAndItsFile()
        {
            using (SpatialDataSource ds = new SpatialDataSource())
            {
                IECInstance map = Assert.Single(ds.MapDefinitionsOf("1"));

                Assert.Equal("7", map.InstanceId);
                Assert.Equal("Site map", map.GetAsString("Name"));
                Assert.Equal(7, map.ExtendedData["ID"]);
                Assert.Equal("<MapDefinition version=\"08.11\"><Maps/></MapDefinition>\n", File.ReadAllText(FileOperationHelper.Retrieve(ds.Connection, map)));
            }
        }

        [Fact]
        public void AFolderWithoutAMapDefinition_GivesNone()
        {
            using (SpatialDataSource ds = new SpatialDataSource())
                Assert.Empty(ds.MapDefinitionsOf("2"));
        }

        [Fact]
        public void RetrievingTheSpatialLocation_OfADocument()
        {
            using (SpatialDataSource ds = new SpatialDataSource())
            {
                IECInstance site = ds.Schema["DMSDocument"].CreateInstance();
                site.InstanceId = "1_2";
                using (PageableContainer<IECInstance> container = new PageableContainer<IECInstance>(ds.Connection, 1, 1, new ForwardCursorDataSupplier<IECInstance>(new[] { site })))
                    PersistenceServiceFactory.GetService().ExecuteOperations(ds.Connection, container, null, new ECOperation[] { new RetrieveSpatialLocation() },
                        LoadModifiers.None, WriteModifiers.None, new BatchExecutionController<IECInstance>(true), null);

                SpatialLocation location;
                Assert.True(SpatialLocationAccessor.TryGetFrom(site.ExtendedData, out location));
                Assert.Equal(new Guid("5c8e3f7a-0d1e-4f2b-9a60-1b2c3d4e5f60"), location.srsGuid);
                Assert.Equal(21, location.WKB.Length);
                Assert.Equal(1, location.WKB[0]);
            }
        }
    }
}
