using System;
using System.IO;
using System.Linq;
using ProjectWise;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ProjectWise.Tests
{
    /// <summary>
    /// The managed DMS client API over the native stand-in (libdmscli.so, LD_LIBRARY_PATH=build/native) and a
    /// folder-tree data source: project "Site" (id 3) with Plan.dwg (id 7), sub-project "Site/Roads" (id 4).
    /// </summary>
    public sealed class DmsApiTests : IDisposable
    {
        /// <summary>
        /// dir is the temporary root deleted by Dispose; root is the data source folder, whose name
        /// is the data source name passed to Login; work is where downloads land.
        /// </summary>
        private readonly string dir, root, work;

        public DmsApiTests()
        {
            dir = Path.Combine(Path.GetTempPath(), "dms-" + Guid.NewGuid().ToString("N"));
            root = Path.Combine(dir, "Survey");
            work = Path.Combine(dir, "work");
            string site = Path.Combine(root, "Site");
            Directory.CreateDirectory(Path.Combine(site, ".docs"));
            Directory.CreateDirectory(Path.Combine(site, "Roads"));
            File.WriteAllText(Path.Combine(site, ".project"), "id=3\nname=Site\ndescription=The site\n");
            // Roads' ".project" has only an id; the tests expect its name to come from the folder
            // name.
            File.WriteAllText(Path.Combine(site, "Roads", ".project"), "id=4\n");
            File.WriteAllText(Path.Combine(site, "Plan.dwg"), "plan v1");
            File.WriteAllText(Path.Combine(site, ".docs", "Plan.dwg.props"), "id=7\nstate=in\ndescription=Ground floor\n");
            System.Environment.SetEnvironmentVariable("DMS_DATASOURCE", root);
            System.Environment.SetEnvironmentVariable("DMS_WORKDIR", work);
            // Login passes its own user name, and the tests expect that signed-in user, not this
            // variable, as the user who has documents out.
            System.Environment.SetEnvironmentVariable("DMS_USER", "user");
        }

        public void Dispose()
        {
            Directory.Delete(dir, true);
        }

        /// <summary>
        /// Initializes the API and logs in to the named data source; a name with no matching folder
        /// throws PwException.
        /// </summary>
        private static Datasource Login(string name = "Survey", string user = "alice")
        {
            Api.Initialize();
            Datasource ds = new Datasource();
            ds.Login(name, user, "secret");   // DatasourceExtension: no schema
            return ds;
        }

        [Fact]
        public void SignedInUserBrowsesProjectsAndChecksOutADocument()
        {
            using (Datasource ds = Login())
            {
                // SelectChilds without a parent lists only the top-level projects, here Site
                // alone.
                Project.Properties site = ds.Projects.SelectChilds().Single();
                Assert.Equal("Site", site.Name);
                Assert.Equal("The site", site.Description);
                // GetLocalId maps the project's id back to the number in its ".project" file.
                Assert.Equal(3, ds.Projects.GetLocalId(site.Id));
                Assert.Equal("Roads", ds.Projects.SelectChilds(site.Id).Single().Name);
                // The recursive listing holds both Site and Roads.
                Assert.Equal(2, ds.Projects.SelectChilds(recursive: true).Length);

                Document.Properties plan = ds.Documents.Select(site.Id).Single();
                Assert.Equal("Plan.dwg", plan.FileName);
                Assert.Equal("Ground floor", plan.Description);

                string local = ds.Documents.Download(plan.Id);
                Assert.Equal(Path.Combine(work, "Site", "Plan.dwg"), local);
                Assert.Equal("plan v1", File.ReadAllText(local));
                string props = File.ReadAllText(Path.Combine(root, "Site", ".docs", "Plan.dwg.props"));
                Assert.Contains("state=out", props);
                Assert.Contains("outuser=alice", props);
            }
        }

        [Fact]
        public void DocumentsAreCreatedChangedVersionedMovedAndDeleted()
        {
            string source = Path.Combine(dir, "memo.txt");
            File.WriteAllText(source, "memo v1");
            using (Datasource ds = Login())
            {
                ProjectId site = ds.Projects.SelectChilds().Single().Id;
                // The new project is expected as a folder with its own ".project" file directly
                // under the data source root.
                ProjectId archive = ds.Projects.Create(Project.Type.Normal, 0, "Archive", description: "Old things");
                Assert.True(File.Exists(Path.Combine(root, "Archive", ".project")));

                // The source file is copied into the project folder under the file name given, and
                // the description is stored with the document.
                DocumentId memo = ds.Documents.Create(site, "Memo", source, "memo.txt", "First memo");
                Assert.Equal("memo v1", File.ReadAllText(Path.Combine(root, "Site", "memo.txt")));
                Assert.Equal("First memo", ds.Documents.Select(memo).Description);

                File.WriteAllText(source, "memo v2");
                // ChangeFile replaces the stored file's content with the current content of the
                // source.
                ds.Documents.ChangeFile(memo, source);
                Assert.Equal("memo v2", File.ReadAllText(Path.Combine(root, "Site", "memo.txt")));

                ds.Documents.Modify(memo, description: "Second memo");
                Assert.Equal("Second memo", ds.Documents.Select(memo).Description);

                // Writes one record for the document's persistent id with the given comment; the
                // trailing arguments are passed empty.
                ds.AuditTrail.CreateAuditTrailRecord(Audit.AuditTrailType.Document, memo.PersistentId,
                    Audit.AuditTrailActions.VLT_MODIFY, "description changed", 0, 0, null, null);
                // After its first field, a record holds the user, the trail type as a number, the
                // persistent id, the action as a number and the comment.
                string[] record = File.ReadAllLines(Path.Combine(root, ".audittrail")).Single().Split('\t');
                Assert.Equal(new[] { "alice", "2", memo.PersistentId.ToString(), "2", "description changed" },
                             record.Skip(1).Take(5));

                // NewVersion returns a persistent id of its own, different from the document's.
                Guid version = ds.Documents.NewVersion(memo, "reissued");
                Assert.NotEqual(memo.PersistentId, version);
                // the version's comment is an entry of its audit trail, not its description
                Assert.Equal(new[] { version.ToString(), "1015", "reissued" }, File.ReadAllLines(Path.Combine(root, ".audittrail")).Last().Split('\t').Skip(3).Take(3));
                Assert.NotEqual("reissued", ds.Documents.Select(new DocumentId(version)).Description);
                // the version is in the document's version chain, not listed as a document of its own
                Assert.Single(ds.Documents.Select(site), d => d.Name == "Memo");

                // MoveRename moves the file to the Archive folder under the new name, and the old
                // file is removed.
                ds.Documents.MoveRename(memo, archive, "memo-old.txt");
                Assert.True(File.Exists(Path.Combine(root, "Archive", "memo-old.txt")));
                Assert.False(File.Exists(Path.Combine(root, "Site", "memo.txt")));
                // found again by the id its caller holds, with its version beside it
                Assert.Equal("memo-old.txt", ds.Documents.Select(memo).FileName);
                // No file starting with "memo" is left in Site, so the version's file moved too.
                Assert.Empty(Directory.GetFiles(Path.Combine(root, "Site"), "memo*"));

                Document.Properties moved = ds.Documents.Select(archive).Single();
                // Deleting leaves the project empty, and only files whose names start with a dot
                // remain in its folder.
                ds.Documents.Delete(moved.Id);
                Assert.Empty(ds.Documents.Select(archive));
                Assert.Empty(Directory.GetFiles(Path.Combine(root, "Archive")).Where(f => !Path.GetFileName(f).StartsWith(".")));
            }
        }

        [Fact]
        public void ADownloadTellsWhereTheCopyWentAndAMovedDocumentIsFoundByItsId()
        {
            using (Datasource ds = Login())
            {
                ProjectId site = ds.Projects.SelectChilds().Single().Id;
                DocumentId plan = ds.Documents.Select(site).Single().Id;
                ProjectId roads = ds.Projects.SelectChilds(site).Single().Id;

                // This overload also reports where the copy went: one location, marked CheckedOut,
                // for this document.
                string local = ds.Documents.Download(plan, out var locations);

                CheckOutLocation.Properties location = locations.Single();
                Assert.Equal(Path.Combine(work, "Site"), location.LocalDirectory);
                Assert.Equal("Plan.dwg", location.LocalFileName);
                Assert.Equal(local, Path.Combine(location.LocalDirectory, location.LocalFileName));
                Assert.Equal(CheckOutLocation.Type.CheckedOut, location.CheckoutType);
                Assert.Equal(plan.PersistentId, location.Document.PersistentId);

                // A null name keeps the file name, and the description moves with the document.
                ds.Documents.MoveRename(plan, roads, null);
                Assert.Equal("Ground floor", ds.Documents.Select(plan).Description);
                // Roads is a folder inside Site on disk, so the moved file ends up under
                // Site/Roads.
                Assert.True(File.Exists(Path.Combine(root, "Site", "Roads", "Plan.dwg")));
            }
        }

        [Fact]
        public void RefusalsCarryTheDataSourcesErrorAndGoToTheErrorLog()
        {
            string log = Path.Combine(dir, "errors.log");
            // DMS_ERROR_LOG names the error log file, and Api.Log.FileName is expected to return
            // that path.
            System.Environment.SetEnvironmentVariable("DMS_ERROR_LOG", log);
            Assert.Equal(log, Api.Log.FileName);
            // Logging is enabled for this thread only around the failing login, then turned off
            // again.
            Api.Log.CurrentThreadEnabled = true;
            PwException noSuch = Assert.Throws<PwException>(() => Login("Elsewhere"));
            Assert.Equal(ErrorCode.NOT_FOUND, noSuch.ErrorId);
            // The log entry is expected to begin with a numeric code followed by a space.
            Assert.StartsWith("50000 ", File.ReadAllText(log));
            Api.Log.CurrentThreadEnabled = false;

            // Marks Plan.dwg as out to another user, so downloading it must fail with
            // DMS_ERR_ALREADY_IN_USE.
            File.WriteAllText(Path.Combine(root, "Site", ".docs", "Plan.dwg.props"), "id=7\nstate=out\noutuser=bob\n");
            using (Datasource ds = Login())
            {
                ProjectId site = ds.Projects.SelectChilds().Single().Id;
                DocumentId plan = ds.Documents.Select(site).Single().Id;
                PwException taken = Assert.Throws<PwException>(() => ds.Documents.Download(plan));
                Assert.Equal(ErrorCode.DMS_ERR_ALREADY_IN_USE, taken.ErrorId);
                // Creating a top-level project whose name is already taken throws.
                Assert.Throws<PwException>(() => ds.Projects.Create(Project.Type.Normal, 0, "Site"));
            }
        }

        [Fact]
        public void SearchFindsTheNamedDocumentsThatMeetTheCriteria()
        {
            // Notes.txt has no props file, yet it is still listed as a document: the unfiltered
            // search finds two.
            File.WriteAllText(Path.Combine(root, "Site", "Notes.txt"), "notes");
            using (Datasource ds = Login())
            {
                ProjectId site = ds.Projects.SelectChilds().Single().Id;
                Document.Properties[] docs = ds.Documents.Select(site);
                // The search covers documents and selects two columns, so each row is [DocGuid,
                // FileName].
                var context = new Query.SearchContext(new Query.ItemReference(ProjectWise.Buffer.Type.Document),
                    new[] { new Query.ItemPropertyReference(ProjectWise.Document.Buffer.Property.DocGuid),
                            new Query.ItemPropertyReference(ProjectWise.Document.Buffer.Property.FileName) });

                Assert.Equal(2, ds.Query.FindItems(context).Length);

                var criteria = new Query.Criteria();
                // ISLIKE uses "%" as a wildcard, so only names ending in ".dwg" match.
                criteria.Add(0, Query.CriteriaGroupType.GT_RESTRICTION, 0, ProjectWise.Document.Buffer.Property.FileName,
                    Query.Operator.DMS_RELATION_ISLIKE, 0, "%.dwg");
                object[][] rows = ds.Query.FindItems(context, criteria);
                Assert.Equal("Plan.dwg", rows.Single()[1]);

                // An auxiliary parameter made of document ids limits the search to those
                // documents.
                context.auxParameters.Add(Query.AuxParameter.Make(docs.Where(d => d.FileName == "Notes.txt").Select(d => d.Id)));
                rows = ds.Query.FindItems(context);
                Assert.Equal("Notes.txt", rows.Single()[1]);
                Assert.Equal(docs.Single(d => d.FileName == "Notes.txt").Id.PersistentId, rows.Single()[0]);
            }
        }
    
        [Fact]
        public void MonikersNameDocumentsAndLeadBackToThem()
        {
            using (Datasource ds = Login())
            {
                Project.Properties site = ds.Projects.SelectChilds().Single();
                DocumentId plan = ds.Documents.Select(site.Id).Single().Id;
                string path = Path.Combine(root, "Site", "Plan.dwg");

                // A document's moniker prints as the full path of its file in the data source.
                Assert.Equal(path, new Moniker(ds, plan).ToString());
                // CreateFrom maps a path back to the document it names.
                Assert.Equal(plan, Moniker.CreateFrom(new[] { path }).Single().Document);
                // Expanding a project's moniker yields the paths of its documents.
                Assert.Equal(new[] { path }, new Moniker(ds, site.Id).Expand(Moniker.ResourceType.FullDocument));
                // A path with no document behind it throws instead of yielding an empty moniker.
                Assert.Throws<PwException>(() => Moniker.CreateFrom(new[] { Path.Combine(root, "Site", "Missing.dwg") }));
            }
        }
    
        [Fact]
        public void DocumentAttributesAreReadAsARecordOfTheAttributeTable()
        {
            // Each "attr.<name>=value" line is one attribute column of the document.
            File.WriteAllText(Path.Combine(root, "Site", ".docs", "Plan.dwg.props"), "id=7\nstate=in\nattr.Title=Ground floor\n");
            File.WriteAllText(Path.Combine(root, "Site", "Notes.txt"), "notes");
            File.WriteAllText(Path.Combine(root, "Site", ".docs", "Notes.txt.props"), "id=8\nstate=in\nattr.Scale=1:50\n");
            using (Datasource ds = Login())
            {
                Document.Properties[] docs = ds.Documents.Select(ds.Projects.SelectChilds().Single().Id);
                DocumentId plan = docs.Single(d => d.FileName == "Plan.dwg").Id;

                // Table 1's columns are the attribute names found across the documents: Title from
                // Plan and Scale from Notes.
                Assert.Equal(new[] { "Scale", "Title" }, ds.LinkTables.Select(1).Select(c => c.Name));

                EnvAttr.Attribute attribute = EnvAttr.Attribute.Select(ds, plan, 1);
                Assert.Equal("Ground floor", attribute.Properties["Title"]);
                // A column the document has no line for reads as an empty string.
                Assert.Equal("", attribute.Properties["Scale"]);
                Assert.Equal(plan, attribute.Properties.Document);

                EnvAttr.Attribute fresh = EnvAttr.Attribute.Create(ds, plan, 1);
                Assert.Equal(new[] { "Scale", "Title" }, fresh.Properties.Columns.Select(c => c.Name));
                // A fresh record created by Create holds null in every column.
                Assert.Null(fresh.Properties["Title"]);

                File.WriteAllText(Path.Combine(root, "Site", ".docs", "Plan.dwg.props"), "id=7\nstate=in\n");
                // A document with no "attr." lines has no record, so Select returns null.
                Assert.Null(EnvAttr.Attribute.Select(ds, plan, 1));
            }
        }
    
        [Fact]
        public void UsersAreTheSignedInOneAndThoseWhoHaveDocumentsOut()
        {
            File.WriteAllText(Path.Combine(root, "Site", ".docs", "Plan.dwg.props"), "id=7\nstate=out\noutuser=bob\n");
            using (Datasource ds = Login())
            {
                // Users are the signed-in user plus each user named as out user in a props file.
                Assert.Equal(new[] { "alice", "bob" }, ds.Users.Select().Select(u => u.Name));
                Assert.Equal("alice", ds.Users.Select(ds.Users.Current.Id).Name);
                // An id that belongs to no user returns null.
                Assert.Null(ds.Users.Select(ds.Users.Current.Id + 1));
            }
        }
    }
}
