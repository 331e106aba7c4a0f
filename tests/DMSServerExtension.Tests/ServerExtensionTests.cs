using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.FileSystemResource;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using DMSServerExtension;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DMSServerExtension.Tests
{
    public class QueryTests
    {
        [Fact]
        public void DocumentsOfAFolder_AreItsFilesWithTheirProperties()
        {
            using (DataSource ds = new DataSource())
            {
                List<IECInstance> documents = ds.InFolder("DMSDocument", "DocumentParent", "1");

                Assert.Equal(new[] { "1_1", "1_2" }, documents.Select(d => d.InstanceId));
                Assert.Equal(new[] { "Site", "Road" }, documents.Select(d => d.GetAsString("Name")));
                Assert.Equal(new[] { "site.dgn", "road.dgn" }, documents.Select(d => d.GetAsString("FileName")));
                Assert.Equal("Site layout", documents[0].GetAsString("Description"));
                Assert.Equal(1, documents[0]["ProjectID"].IntValue);
                Assert.NotNull(documents[0].GetAsString("DocGuid"));
            }
        }

        [Fact]
        public void SubfoldersOfAFolder_AndTheTopFolders()
        {
            using (DataSource ds = new DataSource())
            {
                IECInstance details = Assert.Single(ds.InFolder("DMSFolder", "FolderParent", "1"));
                Assert.Equal("2", details.InstanceId);
                Assert.Equal("Details", details.GetAsString("Name"));
                Assert.Equal(1, details["ParentID"].IntValue);
                Assert.Equal(new[] { "Plans", "Specs" }, ds.InFolder("DMSFolder", "FolderParent", "-1").Select(f => f.GetAsString("Name")));
            }
        }

        [Fact]
        public void AFolderThatIsNotThere_HoldsNothing_AndTakesNoNewDocument()
        {
            using (DataSource ds = new DataSource())
            {
                Assert.Empty(ds.InFolder("DMSDocument", "DocumentParent", "99"));

                Assert.False(Insertable(ds, "99"));
                Assert.True(Insertable(ds, "1"));
            }
        }

        /// <summary>Whether the provider lets a new document be inserted into the folder.</summary>
        private static bool Insertable(DataSource ds, string folderId)
        {
            IECInstance folder = ds.Schema["DMSFolder"].CreateInstance();
            folder.InstanceId = folderId;
            IECInstance document = ds.Schema["DMSDocument"].CreateInstance();
            document.InstanceId = folderId + "_-1";
            ((ECInstance)document).AddRelatedInstance(ds.Schema["DocumentParent"] as IECRelationshipClass, RelatedInstanceDirection.Forward, folder);
            PersistenceServicePolicy policy = new PersistenceServicePolicy();
            new DMSPersistenceProvider().GetInstancePolicy(policy, ds.Connection, document, new[] { PersistenceServicePolicy.PolicyAssertionNames.Insertable }, null);
            return policy.GetAssertionValue(PersistenceServicePolicy.PolicyAssertionNames.Insertable).Supported;
        }
    }

    public class ExecuteTests
    {
        [Fact]
        public void RetrievingADocument_CopiesItsFileToTheWorkingDirectory()
        {
            using (DataSource ds = new DataSource())
            {
                IECInstance site = ds.InFolder("DMSDocument", "DocumentParent", "1")[0];

                string local = FileOperationHelper.Retrieve(ds.Connection, site);

                Assert.Equal("site plan v1\n", File.ReadAllText(local));
                Assert.StartsWith(Environment.GetEnvironmentVariable("DMS_WORKDIR"), local);
            }
        }

        [Fact]
        public void ANewVersion_IsANewDocumentOfTheFolder_WithTheOriginalsFile()
        {
            using (DataSource ds = new DataSource())
            {
                IECInstance site = ds.InFolder("DMSDocument", "DocumentParent", "1")[0];
                List<Exception> errors = new List<Exception>();
                BatchExecutionController<IECInstance> controller = new BatchExecutionController<IECInstance>(true);
                controller.ExecutionResultAvailable += (s, e) => errors.Add(e.Result.Error);

                using (PageableContainer<IECInstance> container = new PageableContainer<IECInstance>(ds.Connection, 1, 1, new ForwardCursorDataSupplier<IECInstance>(new[] { site })))
                    ds.Service.ExecuteOperations(ds.Connection, container, null, new ECOperation[] { new NewVersionOperation("B") },
                        LoadModifiers.None, WriteModifiers.None, controller, null);

                Assert.Empty(errors);
                Assert.Equal("site plan v1\n", File.ReadAllText(Path.Combine(ds.Root, "Plans", "site (1).dgn")));
                IECInstance version = Assert.Single(ds.InFolder("DMSDocument", "DocumentParent", "1"), d => d.InstanceId == (string)site.ExtendedData["PWNewVersion"]);
                Assert.Equal(1, version["OriginalNo"].IntValue);
                Assert.Equal(1, version["VersionNo"].IntValue);
                Assert.Equal("B", version.GetAsString("VersionString"));
            }
        }
    }
}
