using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.FileSystemResource;
using Bentley.EC.Persistence.Operations;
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
    /// <summary>
    /// Most queries here go through DataSource.InFolder, which returns instances ordered by
    /// InstanceId.
    /// </summary>
    public class QueryTests
    {
        [Fact]
        public void DocumentsOfAFolder_AreItsFilesWithTheirProperties()
        {
            using (DataSource ds = new DataSource())
            {
                // The documents of folder 1 are those related forward to it through
                // DocumentParent.
                List<IECInstance> documents = ds.InFolder("DMSDocument", "DocumentParent", "1");

                Assert.Equal(new[] { "1_1", "1_2" }, documents.Select(d => d.InstanceId));
                Assert.Equal(new[] { "Site", "Road" }, documents.Select(d => d.GetAsString("Name")));
                Assert.Equal(new[] { "site.dgn", "road.dgn" }, documents.Select(d => d.GetAsString("FileName")));
                Assert.Equal("Site layout", documents[0].GetAsString("Description"));
                // ProjectID holds the number of the document's folder.
                Assert.Equal(1, documents[0]["ProjectID"].IntValue);
                Assert.NotNull(documents[0].GetAsString("DocGuid"));
            }
        }

        [Fact]
        public void SubfoldersOfAFolder_AndTheTopFolders()
        {
            using (DataSource ds = new DataSource())
            {
                // Folder 1 has exactly one subfolder, Details (id 2), whose ParentID points back
                // to folder 1.
                IECInstance details = Assert.Single(ds.InFolder("DMSFolder", "FolderParent", "1"));
                Assert.Equal("2", details.InstanceId);
                Assert.Equal("Details", details.GetAsString("Name"));
                Assert.Equal(1, details["ParentID"].IntValue);
                // Folder id "-1" lists the folders at the top of the data source.
                Assert.Equal(new[] { "Plans", "Specs" }, ds.InFolder("DMSFolder", "FolderParent", "-1").Select(f => f.GetAsString("Name")));
            }
        }

        [Fact]
        public void AFolderThatIsNotThere_HoldsNothing_AndTakesNoNewDocument_AndFolderMinusOneIsANewFoldersTemplate()
        {
            using (DataSource ds = new DataSource())
            {
                // A folder that does not exist gives an empty result, not an error.
                Assert.Empty(ds.InFolder("DMSDocument", "DocumentParent", "99"));

                // A folder that does not exist refuses a new document, while folder 1 accepts one.
                Assert.False(Insertable(ds, "99"));
                Assert.True(Insertable(ds, "1"));

                // what a client tells a template by, that it takes for no folder of the data source
                ECQuery folder = QueryHelper.CreateQuery(ds.Schema, "DMSFolder");
                folder.SelectClause.SelectAllProperties = true;
                // Querying id "-1" returns one instance, flagged in its ExtendedData as a
                // template.
                folder.WhereClause.Add(new ECInstanceIdExpression("-1"));
                using (QueryResults results = ds.Service.ExecuteQuery(ds.Connection, folder, -1))
                    Assert.True(Assert.Single(results).ExtendedData.GetValueAs<bool>("PWTemplateInstance", false));
            }
        }

        [Fact]
        public void ASavedQuery_HasItsName_Description_AndFolders_AsStored()
        {
            using (DataSource ds = new DataSource())
            {
                ECQuery query = QueryHelper.CreateQuery(ds.Schema, "DMSSavedQuery");
                query.SelectClause.SelectAllProperties = true;
                query.WhereClause.Add(new ECInstanceIdExpression("1"));
                using (QueryResults results = ds.Service.ExecuteQuery(ds.Connection, query, -1))
                {
                    IECInstance saved = Assert.Single(results);
                    // Folders is read back as the string "1".
                    Assert.Equal(new[] { "The road", "Road documents", "1" }, new[] { "Name", "Description", "Folders" }.Select(saved.GetAsString));
                }
            }
        }

        [Fact]
        public void CustomFolders_AreSelectedByTheirIds_EachInItsOwnScope_AndAnIdOfAnotherFormSelectsNone()
        {
            using (DataSource ds = new DataSource())
            {
                // a personal and a global custom folder, both of number 1
                Assert.Equal(new[] { "P_1 Road works", "G_1 Standards" }, CustomFolders(ds, "P_1", "G_1"));
                // P_2 matches no folder, so only G_1 is returned.
                Assert.Equal(new[] { "G_1 Standards" }, CustomFolders(ds, "G_1", "P_2"));
                // Ids that lack a "P_" or "G_" prefix with a number, or that name no folder,
                // select nothing.
                Assert.Empty(CustomFolders(ds, "X_1", "P1", "G_2"));
            }
        }

        [Fact]
        public void AnOdsSavedSearchOfNamesJoinedByOr_FindsTheSavedSearchesOfItsFolderOnly()
        {
            using (DataSource ds = new DataSource())
            {
                // the user's setting 123: the folder of the saved searches, here Plans (site.dgn, road.dgn); spec.txt is in Specs
                File.AppendAllText(Path.Combine(ds.Root, ".usersettings"), "123=1\n");
                // A saved search is found by name, but only within the folder given by the user
                // setting added above.
                ECQuery query = QueryHelper.CreateQuery(ds.Schema, "OdsSavedQuery");
                query.SelectClause.SelectAllProperties = true;
                query.WhereClause.Add(new Expression(RelationalOperator.EQ, "Name", "Site"));
                query.WhereClause.Add(new Expression(RelationalOperator.EQ, "Name", "Spec"));
                // Index 1 puts Or between the first and second conditions, in place of the default
                // join.
                query.WhereClause.SetLogicalOperatorBefore(1, LogicalOperator.Or);

                using (QueryResults results = ds.Service.ExecuteQuery(ds.Connection, query, -1))
                    Assert.Equal(new[] { "Site" }, results.Select(s => s.GetAsString("Name")));
            }
        }

        [Fact]
        public void AnOdsSavedSearchOfAListOfNames_FindsTheSavedSearchesOfThoseNames()
        {
            using (DataSource ds = new DataSource())
            {
                // The same folder setting as the test above, so only Site can match.
                File.AppendAllText(Path.Combine(ds.Root, ".usersettings"), "123=1\n");
                ECQuery query = QueryHelper.CreateQuery(ds.Schema, "OdsSavedQuery");
                query.SelectClause.SelectAllProperties = true;
                // One condition with a list of names behaves like the Or of one condition per
                // name.
                query.WhereClause.Add(new Expression("Name", new[] { "Site", "Spec" }));

                using (QueryResults results = ds.Service.ExecuteQuery(ds.Connection, query, -1))
                    Assert.Equal(new[] { "Site" }, results.Select(s => s.GetAsString("Name")));
            }
        }

        /// <summary>
        /// Returns each selected custom folder as "&lt;id&gt; &lt;name&gt;", in the order the
        /// provider gives them.
        /// </summary>
        private static string[] CustomFolders(DataSource ds, params string[] ids)
        {
            ECQuery query = QueryHelper.CreateQuery(ds.Schema, "DMSCustomFolder");
            query.SelectClause.SelectAllProperties = true;
            query.WhereClause.Add(new ECInstanceIdExpression(ids));
            using (QueryResults results = ds.Service.ExecuteQuery(ds.Connection, query, -1))
                return results.Select(f => f.InstanceId + " " + f.GetAsString("Name")).ToArray();
        }

        /// <summary>Whether the provider lets a new document be inserted into the folder.</summary>
        private static bool Insertable(DataSource ds, string folderId)
        {
            // Builds unsaved folder and document instances; the document's id "<folder>_-1" marks
            // a document not yet stored.
            IECInstance folder = ds.Schema["DMSFolder"].CreateInstance();
            folder.InstanceId = folderId;
            IECInstance document = ds.Schema["DMSDocument"].CreateInstance();
            document.InstanceId = folderId + "_-1";
            ((ECInstance)document).AddRelatedInstance(ds.Schema["DocumentParent"] as IECRelationshipClass, RelatedInstanceDirection.Forward, folder);
            PersistenceServicePolicy policy = new PersistenceServicePolicy();
            // Only the Insertable assertion is asked for, and its Supported flag is the result.
            new DMSPersistenceProvider().GetInstancePolicy(policy, ds.Connection, document, new[] { PersistenceServicePolicy.PolicyAssertionNames.Insertable }, null);
            return policy.GetAssertionValue(PersistenceServicePolicy.PolicyAssertionNames.Insertable).Supported;
        }
    }

    /// <summary>
    /// Operations run through Execute, which reports the errors the provider raises for one
    /// instance.
    /// </summary>
    public class ExecuteTests
    {
        [Fact]
        public void RetrievingADocument_CopiesItsFileToTheWorkingDirectory()
        {
            using (DataSource ds = new DataSource())
            {
                IECInstance site = ds.InFolder("DMSDocument", "DocumentParent", "1")[0];

                // Retrieve returns the path of the local copy, which is expected under
                // DMS_WORKDIR.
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
                // Every result the controller reports is collected; the test expects none.
                controller.ExecutionResultAvailable += (s, e) => errors.Add(e.Result.Error);

                using (PageableContainer<IECInstance> container = new PageableContainer<IECInstance>(ds.Connection, 1, 1, new ForwardCursorDataSupplier<IECInstance>(new[] { site })))
                    ds.Service.ExecuteOperations(ds.Connection, container, null, new ECOperation[] { new NewVersionOperation("B") },
                        LoadModifiers.None, WriteModifiers.None, controller, null);

                Assert.Empty(errors);
                // The new version's file sits beside the original, with " (1)" before the
                // extension and the original's content.
                Assert.Equal("site plan v1\n", File.ReadAllText(Path.Combine(ds.Root, "Plans", "site (1).dgn")));
                // The operation stores the new version's instance id in the original instance's
                // ExtendedData under "PWNewVersion".
                IECInstance version = Assert.Single(ds.InFolder("DMSDocument", "DocumentParent", "1"), d => d.InstanceId == (string)site.ExtendedData["PWNewVersion"]);
                // OriginalNo points back to document 1; VersionNo is 1 and VersionString is the
                // string given to the operation.
                Assert.Equal(1, version["OriginalNo"].IntValue);
                Assert.Equal(1, version["VersionNo"].IntValue);
                Assert.Equal("B", version.GetAsString("VersionString"));
            }
        }

        [Fact]
        public void ADocumentExportedWithItsLock_IsCheckedInFromTheExportedCopy()
        {
            using (DataSource ds = new DataSource())
            {
                // The export folder sits beside the copied data source, under the same temporary
                // home, so Dispose removes it too.
                string export = Path.Combine(ds.Root, "..", "export");
                Directory.CreateDirectory(export);

                // The lock is obtained first and the file then exported, in one call, leaving the
                // document out.
                Assert.Empty(Execute(ds, Document(ds, "1_1"), new ObtainLockOperation(), new ExportBackingFileOperation(export)));
                Assert.Equal("out", Document(ds, "1_1").GetAsString("State"));
                File.WriteAllText(Path.Combine(export, "site.dgn"), "site plan v2\n");
                // The exported copy is changed before this call; the test expects it to be checked
                // in, which replaces the stored file and sets the state back to in.
                Assert.Empty(Execute(ds, Document(ds, "1_1"), new ManageLockOperation(true, true)));

                Assert.Equal("site plan v2\n", File.ReadAllText(Path.Combine(ds.Root, "Plans", "site.dgn")));
                Assert.Equal("in", Document(ds, "1_1").GetAsString("State"));
            }
        }

        [Fact]
        public void ADocumentCode_IsGeneratedIntoTheDocumentsAttributes_AndCleared()
        {
            using (DataSource ds = new DataSource())
            {
                IECInstance site = Document(ds, "1_1");

                // The generated code is placed both in the instance's ExtendedData and in the
                // DocumentCode attribute of the Drawings sheet.
                Assert.Empty(Execute(ds, site, new GenerateCodeOperation()));
                Assert.Equal(site.ExtendedData["DocumentCode"], Attributes(ds, "1_1").GetAsString("DocumentCode"));
                Assert.Empty(Execute(ds, site, new ClearDocumentCode()));
                // After clearing, the code reads as empty or null, while the other attribute,
                // Title, keeps its value.
                Assert.Equal("", Attributes(ds, "1_1").GetAsString("DocumentCode") ?? "");
                Assert.Equal("Site plan", Attributes(ds, "1_1").GetAsString("Title"));
            }
        }

        [Fact]
        public void ThePassword_IsChangedOnlyWithTheOldOne()
        {
            using (DataSource ds = new DataSource())
            {
                // Only the id matters, and it matches the user name that DataSource logs in with.
                IECInstance user = ds.Schema["DMSUser"].CreateInstance();
                user.InstanceId = "user";

                // An empty old password is accepted first; after that a wrong old password yields
                // exactly one error, and the right one is accepted.
                Assert.Empty(Execute(ds, user, new ChangePasswordOperation("", "secret")));
                Assert.Single(Execute(ds, user, new ChangePasswordOperation("wrong", "other")));
                Assert.Empty(Execute(ds, user, new ChangePasswordOperation("secret", "other")));
            }
        }

        [Fact]
        public void AChangeSet_InsertsUpdatesAndDeletesADocument()
        {
            using (DataSource ds = new DataSource())
            {
                IECInstance folder = ds.Schema["DMSFolder"].CreateInstance();
                folder.InstanceId = "3";
                IECInstance notes = ds.Schema["DMSDocument"].CreateInstance();
                // "3_-1" marks a document that is still to be created in folder 3.
                notes.InstanceId = "3_-1";
                notes.SetAsString("Name", "Notes");
                notes.SetAsString("FileName", "notes.txt");
                ((ECInstance)notes).AddRelatedInstance(ds.Schema["DocumentParent"] as IECRelationshipClass, RelatedInstanceDirection.Forward, folder);

                // The insert is expected to give notes the id of the stored document, which the
                // comparison below checks.
                Commit(ds, notes, ChangeSetElementState.Inserted);
                IECInstance inserted = Assert.Single(ds.InFolder("DMSDocument", "DocumentParent", "3"), d => d.GetAsString("Name") == "Notes");
                Assert.Equal(notes.InstanceId, inserted.InstanceId);
                inserted.SetAsString("Description", "Minutes");
                // Committing as Modified writes the changed description back to the stored
                // document.
                Commit(ds, inserted, ChangeSetElementState.Modified);
                Assert.Equal("Minutes", Document(ds, notes.InstanceId).GetAsString("Description"));
                Commit(ds, inserted, ChangeSetElementState.Deleted);

                // Document uses SingleOrDefault, so a deleted document reads as null.
                Assert.Null(Document(ds, notes.InstanceId));
            }
        }

        [Fact]
        public void TheMembersOfASet_AreTheDocumentsItNames_AndADocumentThatIsNoSetHasNone()
        {
            using (DataSource ds = new DataSource())
            {
                // Document 1_1 is a set whose only member is 1_2; 1_2 is no set, so it has no
                // members.
                Assert.Equal(new[] { "1_2" }, Members(ds, "1_1"));
                Assert.Empty(Members(ds, "1_2"));
            }
        }

        /// <summary>The documents that are members of a set document, as its references are asked for.</summary>
        private static string[] Members(DataSource ds, string set)
        {
            // The query walks backward from the set through MasterChildren to its DMSSetMember
            // entries, then backward through MemberDocument to the member documents.
            ECQuery members = QueryHelper.CreateQuery(ds.Schema, "DMSDocument");
            members.WhereClause.WhereRelatedAccessorExpressions(ds.Schema, RelatedClassSpecifier.FormatString("MemberDocument", RelatedInstanceDirection.Backward, "DMSSetMember") + "."
                + RelatedClassSpecifier.FormatString("MasterChildren", RelatedInstanceDirection.Backward, "DMSDocument"), new ECInstanceIdExpression(set));
            using (QueryResults results = ds.Service.ExecuteQuery(ds.Connection, members, -1))
                return results.Select(d => d.InstanceId).ToArray();
        }

        private static IECInstance Document(DataSource ds, string key)
        {
            ECQuery query = QueryHelper.CreateQuery(ds.Schema, "DMSDocument");
            query.SelectClause.SelectAllProperties = true;
            query.WhereClause.Add(new ECInstanceIdExpression(key));
            // Null when no document has the key; SingleOrDefault throws if more than one does.
            using (QueryResults results = ds.Service.ExecuteQuery(ds.Connection, query, -1))
                return results.SingleOrDefault();
        }

        /// <summary>The document's attribute sheet of its folder's environment (Drawings).</summary>
        private static IECInstance Attributes(DataSource ds, string key)
        {
            // The attribute sheet class, Drawings, comes from the separate dynamic schema, not
            // from Bentley_DMS.
            IECClass drawings = ds.Service.LocateSchema(ds.Connection, "Bentley_DMS_Dynamic", 1, 0, SchemaMatchType.Exact)["Drawings"];
            ECQuery query = QueryHelper.CreateQuery(ds.Schema, "DMSDocument");
            query.WhereClause.Add(new ECInstanceIdExpression(key));
            // Selects the document's related Drawings instance forward through
            // DocumentEnvironment; the single relationship's target is the sheet.
            query.SelectClause.SelectedRelatedInstances.Add(new RelatedInstanceSelectCriteria(new QueryRelatedClassSpecifier(ds.Schema["DocumentEnvironment"] as IECRelationshipClass, RelatedInstanceDirection.Forward, drawings), true));
            using (QueryResults results = ds.Service.ExecuteQuery(ds.Connection, query, -1))
                return results.Single().GetRelationshipInstances().Single().Target;
        }

        /// <summary>The errors that the provider reports for the operations on the instance.</summary>
        private static List<Exception> Execute(DataSource ds, IECInstance instance, params ECOperation[] operations)
        {
            List<Exception> errors = new List<Exception>();
            // Unlike the new-version test, this controller is built with false.
            BatchExecutionController<IECInstance> controller = new BatchExecutionController<IECInstance>(false);
            controller.ExecutionResultAvailable += (s, e) => errors.Add(e.Result.Error);
            using (PageableContainer<IECInstance> container = new PageableContainer<IECInstance>(ds.Connection, 1, 1, new ForwardCursorDataSupplier<IECInstance>(new[] { instance })))
                ds.Service.ExecuteOperations(ds.Connection, container, null, operations, LoadModifiers.None, WriteModifiers.None, controller, null);
            return errors;
        }

        private static void Commit(DataSource ds, IECInstance instance, ChangeSetElementState state)
        {
            ChangeSet changes = new ChangeSet();
            changes.Add(instance, state);
            // The change set carries one instance in the given state; no other options are passed.
            ds.Service.CommitChangeSet(ds.Connection, changes, null, WriteModifiers.None, null, null, new BatchExecutionController<IECInstance>(true), null);
        }
    }
}
