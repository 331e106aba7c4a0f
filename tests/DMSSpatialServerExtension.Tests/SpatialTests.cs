/*
 * Runs the spatial extension against a DataSource built from the assembly that holds
 * SpatialExtension, and checks three paths. The first loads a folder's map definition through
 * MapDefinition.Load. The second locks the DMSMapDefinition instance reached from a folder and
 * retrieves its backing file. The third fills a document's ExtendedData with a spatial location
 * through the RetrieveSpatialLocation operation. Each test opens its own DataSource in a using
 * block, and the assembly attribute makes xUnit run the tests one at a time.
 */
using System;
using System.IO;
using System.Linq;
using Bentley.EC.Persistence;
using Bentley.Collections;
using Bentley.EC.Persistence.FileSystemResource;
using Bentley.EC.Persistence.Operations;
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

        /// <summary>The spatial provider's map definition of a folder, as it loads it through the spatial handlers.</summary>
        private static MapDefinition MapDefinitionOf(DataSource ds, string folderId)
        {
            MapDefinition map = new MapDefinition();
            // Load fills the object from the folder id over the open connection. For a folder with
            // no definition the object still comes back, with IsBasicSpatialMap false, as the test
            // on folder "2" expects.
            map.Load(ds.Connection, folderId);
            return map;
        }

        [Fact]
        public void AFolderWithAMapDefinition_LoadsItFromItsFile()
        {
            using (DataSource ds = Spatial())
            {
                // Folder "1" is Plans, whose definition lives in a document file.
                MapDefinition map = MapDefinitionOf(ds, "1");

                Assert.True(map.IsBasicSpatialMap);
                // The map id is read as a raw attribute of the root element of the loaded XML.
                // This checks that the document itself was parsed from the file, not only the
                // derived properties.
                Assert.Equal("7", map.Document.DocumentElement.GetAttribute(MapDefinition.s_mapIDAttr));
                Assert.Equal("08.11", map.Version);
                Assert.Equal(2, map.LayerCount);
                // Layer 0 is a publisher layer and carries a file extension. Layer 1 is not a
                // publisher layer and carries a URL instead.
                Assert.Equal(new[] { true, false }, new[] { map.GetLayer(0).IsPublisherLayer, map.GetLayer(1).IsPublisherLayer });
                Assert.Equal(".dgn", map.GetLayer(0).DGNFileExt);
                Assert.Equal("roads.dpr", map.GetLayer(1).URL);
            }
        }

        [Fact]
        public void CheckingOutAFoldersMapDefinition_ChecksOutTheDocumentHoldingIt()
        {
            using (DataSource ds = Spatial())
            {
                ECQuery query = QueryHelper.CreateQuery(ds.Schema, "DMSMapDefinition");
                // The definition is found by walking FolderBackground forward from DMSFolder 1.
                // Exactly one instance must match, since Assert.Single fails on zero or several.
                ECQueryHelper.WhereRelatedExpressions(query.WhereClause, ds.Schema, "FolderBackground", RelatedInstanceDirection.Forward, "DMSFolder", new ECInstanceIdExpression("1"));
                IECInstance map;
                using (QueryResults results = ds.Service.ExecuteQuery(ds.Connection, query, -1))
                    map = Assert.Single(results);

                // The found instance is wrapped in a one-item pageable container, so
                // ExecuteOperations runs both listed operations on that same object.
                using (PageableContainer<IECInstance> container = new PageableContainer<IECInstance>(ds.Connection, 1, 1, new ForwardCursorDataSupplier<IECInstance>(new[] { map })))
                    ds.Service.ExecuteOperations(ds.Connection, container, null, new ECOperation[] { new ObtainLockOperation(), new RetrieveBackingFileOperation() },
                        LoadModifiers.None, WriteModifiers.None, new BatchExecutionController<IECInstance>(true), null);

                // The lock state is read back from the ExtendedData of the map object that was
                // passed in, where the lock operation records its descriptor.
                Assert.Equal(LockState.Locked, NamedValueAccessor<LockDescriptor, LockDescriptor>.GetFrom(map.ExtendedData).CurrentState);
                // The check-out shows on document 1_1 in folder 1, whose State becomes "out",
                // because the map definition is held in that document.
                Assert.Equal("out", Assert.Single(ds.InFolder("DMSDocument", "DocumentParent", "1"), d => d.InstanceId == "1_1").GetAsString("State"));
            }
        }

        [Fact]
        public void AFolderWithoutAMapDefinition_LoadsNone()
        {
            using (DataSource ds = Spatial())
                Assert.False(MapDefinitionOf(ds, "2").IsBasicSpatialMap);
        }

        [Fact]
        public void RetrievingTheSpatialLocation_OfADocument()
        {
            using (DataSource ds = Spatial())
            {
                // Only the instance id is set. The operation writes the location into this
                // instance's ExtendedData, which the asserts then read.
                IECInstance site = ds.Schema["DMSDocument"].CreateInstance();
                site.InstanceId = "1_2";
                using (PageableContainer<IECInstance> container = new PageableContainer<IECInstance>(ds.Connection, 1, 1, new ForwardCursorDataSupplier<IECInstance>(new[] { site })))
                    PersistenceServiceFactory.GetService().ExecuteOperations(ds.Connection, container, null, new ECOperation[] { new RetrieveSpatialLocation() },
                        LoadModifiers.None, WriteModifiers.None, new BatchExecutionController<IECInstance>(true), null);

                SpatialLocation location;
                // TryGetFrom returns false when no location was stored, so this fails if the
                // operation left the instance untouched.
                Assert.True(SpatialLocationAccessor.TryGetFrom(site.ExtendedData, out location));
                Assert.Equal(new Guid("5c8e3f7a-0d1e-4f2b-9a60-1b2c3d4e5f60"), location.srsGuid);
                // Under the WKB standard the first byte is the byte order, where 1 means
                // little-endian. 21 bytes is the size of a 2D point: 1 byte of byte order, a
                // 4-byte type and two 8-byte doubles.
                Assert.Equal(21, location.WKB.Length);
                Assert.Equal(1, location.WKB[0]);
            }
        }
    }
}
