/*
 * DataSourceFixture builds a data source tree in a fresh temporary folder: a project folder Proj
 * with a .project file, plus plan.txt and a .props entry holding its id, version and check-out
 * state. It then sets the DMS_DATASOURCE, DMS_WORKDIR and DMS_USER environment variables and loads
 * the provider from idodma_mgd.dll beside the test assembly. DocumentStorageTests open, create,
 * lock, update and close documents through Provider.Storage. Each test checks the result both on
 * the DmsDocument objects and in the server files and .props text. The assembly attribute turns
 * off parallel runs, because every fixture sets the same process-wide environment variables.
 */
using System;
using System.IO;
using DmsApi;
using DmsApi.Interfaces;
using DmsApi.Storage;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DmsApi.Tests
{
    /// <summary>
    /// A data source of the DMS provider stand-in: project "Proj" (id 1) holding plan.txt (id 5)
    /// </summary>
    public sealed class DataSourceFixture : IDisposable
    {
        public string Root { get; private set; }
        public string WorkDir { get; private set; }
        public IDmsProvider Provider { get; private set; }
        public string ProjectDir { get { return Path.Combine(Root, "Proj"); } }

        public DataSourceFixture(string user = "alice")
        {
            string baseDir = Path.Combine(Path.GetTempPath(), "dmsapi-" + Guid.NewGuid().ToString("N"));
            Root = Path.Combine(baseDir, "ds");
            WorkDir = Path.Combine(baseDir, "work");
            // Creating .docs also creates Root and ProjectDir on the way.
            Directory.CreateDirectory(Path.Combine(ProjectDir, ".docs"));
            File.WriteAllText(Path.Combine(ProjectDir, ".project"), "id=1\nname=Proj\n");
            File.WriteAllText(Path.Combine(ProjectDir, "plan.txt"), "server v1");
            File.WriteAllText(Path.Combine(ProjectDir, ".docs", "plan.txt.props"), "id=5\nversion=1\nstate=in\n");
            // These variables are set before the provider is created. Dispose sets them to null,
            // which removes them from the process.
            System.Environment.SetEnvironmentVariable("DMS_DATASOURCE", Root);
            System.Environment.SetEnvironmentVariable("DMS_WORKDIR", WorkDir);
            System.Environment.SetEnvironmentVariable("DMS_USER", user);
            Provider = ProviderFactory.CreateProvider(ProviderModule, "PwIntegrationProvider.Provider");
            Provider.Initiliase("DmsApi.Tests", IntPtr.Zero);
        }

        /// <summary>
        /// Doc and Folder build ids in the same pattern and differ only in the letter before the
        /// number. Here Doc(5) is plan.txt and Folder(1) is Proj.
        /// </summary>
        public static string Doc(int id) { return @"::ODMA\DMS\D" + id + "!Cds"; }

        public static string Folder(int id) { return @"::ODMA\DMS\F" + id + "!Cds"; }

        public static string ProviderModule { get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "idodma_mgd.dll"); } }

        public string Props(string file) { return File.ReadAllText(Path.Combine(ProjectDir, ".docs", file + ".props")); }

        public void Dispose()
        {
            System.Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            System.Environment.SetEnvironmentVariable("DMS_WORKDIR", null);
            System.Environment.SetEnvironmentVariable("DMS_USER", null);
            // Root's parent is the base folder, so deleting it removes the work folder as well.
            Directory.Delete(Path.GetDirectoryName(Root), true);
        }
    }

    public class DocumentStorageTests
    {
        [Fact]
        public void OpensCreatesAndFindsDocumentsByPath()
        {
            using (var ds = new DataSourceFixture())
            {
                DocumentStorage storage = ds.Provider.Storage;
                // Opening the document copies the server file into the work folder and reports it
                // as read-only.
                DmsDocument plan = storage.Open(DataSourceFixture.Doc(5), OpenDocumentMode.ReadOnly);
                Assert.Equal("server v1", File.ReadAllText(plan.WorkDirFilePath));
                Assert.True(plan.IsReadOnly);

                Folder project = new Folder(DataSourceFixture.Folder(1), ds.Provider);
                // The new document gets id 6 here, next to plan.txt's 5. Its file is written into
                // the project folder on the server side.
                DmsDocument created = storage.CreateDocument(project, "Notes", "notes.txt", "meeting notes");
                Assert.Equal(DataSourceFixture.Doc(6), created.OdmaId);
                Assert.True(File.Exists(Path.Combine(ds.ProjectDir, "notes.txt")));
                Assert.Equal("meeting notes", created.Description);

                // GetByPath matches an upper-cased path and returns the same instance. A
                // work-folder path that was never opened returns null.
                Assert.Same(created, storage.GetByPath(created.WorkDirFilePath.ToUpper()));
                Assert.Same(plan, storage.GetByPath(plan.WorkDirFilePath));
                Assert.Null(storage.GetByPath(Path.Combine(ds.WorkDir, "other.txt")));
            }
        }

        [Fact]
        public void LockUnlockAndUpdateServerCopyChangeTheServerDocument()
        {
            using (var ds = new DataSourceFixture())
            {
                DmsDocument plan = ds.Provider.Storage.Open(DataSourceFixture.Doc(5), OpenDocumentMode.ReadOnly);
                // Lock marks the .props as checked out by the fixture's user and makes the
                // document writable.
                Assert.True(plan.Lock());
                Assert.False(plan.IsReadOnly);
                Assert.Contains("state=out", ds.Props("plan.txt"));
                Assert.Contains("outuser=alice", ds.Props("plan.txt"));

                File.WriteAllText(plan.WorkDirFilePath, "local v2");
                // While the document is locked, UpdateServerCopy copies the work file over the
                // server file. After Unlock it returns false.
                Assert.True(plan.UpdateServerCopy());
                Assert.Equal("local v2", File.ReadAllText(Path.Combine(ds.ProjectDir, "plan.txt")));

                Assert.True(plan.Unlock());
                Assert.True(plan.IsReadOnly);
                Assert.Contains("state=in", ds.Props("plan.txt"));
                Assert.False(plan.UpdateServerCopy());
            }
        }

        [Fact]
        public void DocumentLockedByAnotherUserStaysReadOnly()
        {
            using (var ds = new DataSourceFixture())
            {
                // The .props is rewritten before Open so the document shows as checked out by a
                // different user. A ReadWrite open then stays read-only, and both Lock and Unlock
                // fail.
                File.WriteAllText(Path.Combine(ds.ProjectDir, ".docs", "plan.txt.props"), "id=5\nstate=out\noutuser=bob\n");
                DmsDocument plan = ds.Provider.Storage.Open(DataSourceFixture.Doc(5), OpenDocumentMode.ReadWrite);
                Assert.True(plan.IsReadOnly);
                Assert.False(plan.Lock());
                Assert.True(plan.IsReadOnly);
                Assert.False(plan.Unlock());
                Assert.True(plan.IsReadOnly);
            }
        }

        [Fact]
        public void OpenWithNoFetchIfOpenedSharesTheOpenedCopy()
        {
            using (var ds = new DataSourceFixture())
            {
                DocumentStorage storage = ds.Provider.Storage;
                DmsDocument first = storage.Open(DataSourceFixture.Doc(5), OpenDocumentMode.ReadWrite);
                File.WriteAllText(first.WorkDirFilePath, "edited");

                // With NoFetchIfOpened, Open returns a new DmsDocument that shares the open work
                // file without fetching it again, so the local edit survives. Both objects count
                // in OpenedDocuments.
                DmsDocument second = storage.Open(DataSourceFixture.Doc(5), OpenDocumentMode.ReadOnly | OpenDocumentMode.NoFetchIfOpened);
                Assert.NotSame(first, second);
                Assert.Equal(first.WorkDirFilePath, second.WorkDirFilePath);
                Assert.Equal("edited", File.ReadAllText(second.WorkDirFilePath));
                Assert.Equal(2, storage.OpenedDocuments.Count);

                // Adding RefreshCopy fetches again and overwrites the shared work file with the
                // server content. This adds a third entry to OpenedDocuments.
                DmsDocument refreshed = storage.Open(DataSourceFixture.Doc(5), OpenDocumentMode.ReadOnly | OpenDocumentMode.NoFetchIfOpened | OpenDocumentMode.RefreshCopy);
                Assert.Equal(3, storage.OpenedDocuments.Count);
                Assert.Equal("server v1", File.ReadAllText(refreshed.WorkDirFilePath));
            }
        }

        [Fact]
        public void ClosingAStorageDocumentChecksItInAndLeavesTheStorage()
        {
            using (var ds = new DataSourceFixture())
            {
                DocumentStorage storage = ds.Provider.Storage;
                DmsDocument plan = storage.Open(DataSourceFixture.Doc(5), OpenDocumentMode.ReadWrite);
                File.WriteAllText(plan.WorkDirFilePath, "final");
                Assert.True(storage.IsDocumentUsed(DataSourceFixture.Doc(5)));

                // ForceCheckin copies the edit to the server, checks the document in and removes
                // it from the storage. A second Close on the same object then returns false.
                Assert.True(plan.Close(CloseDocumentMode.ForceCheckin));
                Assert.False(storage.IsDocumentUsed(DataSourceFixture.Doc(5)));
                Assert.Null(storage.GetByOdmaid(DataSourceFixture.Doc(5)));
                Assert.Equal("final", File.ReadAllText(Path.Combine(ds.ProjectDir, "plan.txt")));
                Assert.Contains("state=in", ds.Props("plan.txt"));
                Assert.False(plan.Close());
            }
        }

        [Fact]
        public void ClosingALocallyEditedDocumentWithRevertLeavesTheServerCopyAsItWas()
        {
            using (var ds = new DataSourceFixture())
            {
                DmsDocument plan = ds.Provider.Storage.Open(DataSourceFixture.Doc(5), OpenDocumentMode.ReadWrite);
                File.WriteAllText(plan.WorkDirFilePath, "unsaved edit");

                // CloseWithRevert checks the document in without copying the local edit to the
                // server.
                Assert.True(plan.Close(CloseDocumentMode.CloseWithRevert));
                Assert.Equal("server v1", File.ReadAllText(Path.Combine(ds.ProjectDir, "plan.txt")));
                Assert.Contains("state=in", ds.Props("plan.txt"));
            }
        }

        [Fact]
        public void UpdatingTheLocalCopyKeepsACheckedOutEditUnlessForced()
        {
            using (var ds = new DataSourceFixture())
            {
                DmsDocument plan = ds.Provider.Storage.Open(DataSourceFixture.Doc(5), OpenDocumentMode.ReadWrite);
                File.WriteAllText(plan.WorkDirFilePath, "unsaved edit");

                // Without flags, UpdateLocalCopy keeps the edit in a checked-out work file. With
                // Force, it replaces the edit with the server content.
                Assert.True(plan.UpdateLocalCopy());
                Assert.Equal("unsaved edit", File.ReadAllText(plan.WorkDirFilePath));

                Assert.True(plan.UpdateLocalCopy(UpdateDocumentFlags.Force));
                Assert.Equal("server v1", File.ReadAllText(plan.WorkDirFilePath));
            }
        }

        [Fact]
        public void OpenByPathOfAFileOutsideTheDmsGivesNothing()
        {
            using (var ds = new DataSourceFixture())
            {
                // A path outside the work folder yields null. A path under WorkDir\Proj maps to
                // document 5 and its folder 1. The moniker is relative to Root's parent, so it
                // begins with the data source name.
                Assert.Null(ds.Provider.Storage.OpenByPath(Path.Combine(Path.GetTempPath(), "elsewhere.txt"), OpenDocumentMode.ReadOnly));
                DmsDocument plan = ds.Provider.Storage.OpenByPath(Path.Combine(ds.WorkDir, "Proj", "plan.txt"), OpenDocumentMode.ReadOnly);
                Assert.Equal(DataSourceFixture.Doc(5), plan.OdmaId);
                Assert.Equal(@"ds\Proj\plan.txt", plan.Moniker);
                Assert.Equal(DataSourceFixture.Folder(1), plan.Folder.OdmaId);
                Assert.Equal(1, plan.Folder.Id);
            }
        }
    }
}
