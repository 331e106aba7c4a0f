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
using DMSServerExtension.Tests;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DMSSpatialServerExtension.Tests
{
    /// <summary>
    /// On a copy of this project's data source: Plans (with a map definition whose file is the document sitemap.xml, and
    /// site.dgn with a spatial location) and Specs (without one); the spatial extension is loaded first, so that it
    /// hears the class factory load.
    /// </summary>
    public class SpatialTests
    {
        private static DataSource Spatial() => new DataSource(typeof(SpatialExtension).Assembly);

        /// <summary>The map definitions of a folder, as the spatial handlers answer them.</summary>
        private static IECInstance[] MapDefinitionsOf(DataSource ds, string folderId)
        {
            ECQuery query = QueryHelper.CreateQuery(ds.Schema, "DMSMapDefinition");
            ECQueryHelper.WhereRelatedExpressions(query.WhereClause, ds.Schema, "FolderBackground", RelatedInstanceDirection.Backward, "DMSFolder", new ECInstanceIdExpression(folderId));
            using (QueryResults results = ds.Service.ExecuteQuery(ds.Connection, query, -1))
                return results.ToArray();
        }

        [Fact]
        public void AFolderWithAMapDefinition_GivesItAndItsFile()
        {
            using (DataSource ds = Spatial())
            {
                IECInstance map = Assert.Single(MapDefinitionsOf(ds, "1"));

                Assert.Equal("7", map.InstanceId);
                Assert.Equal("Site map", map.GetAsString("Name"));
                Assert.Equal(7, map.ExtendedData["ID"]);
                Assert.Equal("<MapDefinition version=\"08.11\"><Maps/></MapDefinition>\n", File.ReadAllText(FileOperationHelper.Retrieve(ds.Connection, map)));
            }
        }

        [Fact]
        public void AFolderWithoutAMapDefinition_GivesNone()
        {
            using (DataSource ds = Spatial())
                Assert.Empty(MapDefinitionsOf(ds, "2"));
        }

        [Fact]
        public void RetrievingTheSpatialLocation_OfADocument()
        {
            using (DataSource ds = Spatial())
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
