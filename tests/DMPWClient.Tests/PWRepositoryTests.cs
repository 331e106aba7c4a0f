/*
 * These tests run PWUtil.PWRepository against a data source laid out as folders on disk. Each
 * project folder holds a ".project" file with its id and name, and documents are plain files
 * beside it. The constructor builds project 1, "Plant", holding pump.txt, in a fresh temporary
 * folder. It then points DMS_DATASOURCE, DMS_WORKDIR and DMS_USER at that folder and a fixed user.
 * Dispose clears the variables and deletes the folder. Changing DMS_USER between calls is how a
 * test acts as another user.
 */
using System;
using System.IO;
using Xunit;

namespace DMPWClient.Tests
{
    /// <summary>
    /// The DMS repository of the dependency tools over the folder-tree data source of the native DMS client stand-in
    /// (run with LD_LIBRARY_PATH=build/native).
    /// </summary>
    public class PWRepositoryTests : IDisposable
    {
        /// <summary>
        /// A new GUID per test instance gives every test its own folder, so no files are shared
        /// between tests.
        /// </summary>
        private readonly string m_root = Path.Combine(Path.GetTempPath(), "dmpw-" + Guid.NewGuid().ToString("N"));

        public PWRepositoryTests()
        {
            Directory.CreateDirectory(Path.Combine(m_root, "ds", "Plant"));
            File.WriteAllText(Path.Combine(m_root, "ds", "Plant", ".project"), "id=1\nname=Plant\n");
            File.WriteAllText(Path.Combine(m_root, "ds", "Plant", "pump.txt"), "rev A");
            // The data source, the working directory for local copies and the current user are all
            // read from these variables.
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", Path.Combine(m_root, "ds"));
            Environment.SetEnvironmentVariable("DMS_WORKDIR", Path.Combine(m_root, "work"));
            Environment.SetEnvironmentVariable("DMS_USER", "anna");
        }

        public void Dispose()
        {
            // Clearing the variables keeps their values from leaking into tests that run later in
            // the same process.
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", null);
            Environment.SetEnvironmentVariable("DMS_USER", null);
            Directory.Delete(m_root, true);
        }

        /// <summary>
        /// Looks up project 1 and finds pump.txt in it; the project is asserted first so that a
        /// missing project fails here and not later as a null document.
        /// </summary>
        private static DranoTo.KNDocument OnlyDocument(PWUtil.PWRepository repository)
        {
            DranoTo.KNProject project = repository.GetProjectByID("1");
            Assert.NotNull(project);
            return repository.FindProjectDocumentByName(project, "pump.txt");
        }

        [Fact]
        public void AnExportedArchiveIsImportedIntoAnotherProjectWithItsFoldersAndTheNewIdsOfItsDocuments()
        {
            // Project 2, "Pumps", is nested inside Plant, and project 3, "Copy", is the empty
            // target of the import.
            Directory.CreateDirectory(Path.Combine(m_root, "ds", "Plant", "Pumps"));
            File.WriteAllText(Path.Combine(m_root, "ds", "Plant", "Pumps", ".project"), "id=2\nname=Pumps\n");
            File.WriteAllText(Path.Combine(m_root, "ds", "Plant", "Pumps", "p101.txt"), "50 m3/h");
            Directory.CreateDirectory(Path.Combine(m_root, "ds", "Copy"));
            File.WriteAllText(Path.Combine(m_root, "ds", "Copy", ".project"), "id=3\nname=Copy\n");
            PWUtil.PWRepository repository = new PWUtil.PWRepository(new DranoTo.KNSystem());
            DranoTo.KNDocument pump = repository.FindProjectDocumentByName(repository.GetProjectByID("2"), "p101.txt");
            string archive = Path.Combine(m_root, "plant.dmx.aam");

            // The one document of project 2 is exported to the archive path; the call is expected
            // to return true.
            Assert.True(repository.DoExport(new[] { repository.RepositoryDocFromKNDocument(pump) }, new[] { 2 }, 1, archive));
            // Importing into project 3 is expected to recreate the "Pumps" folder under "Copy"
            // with the document's file.
            Assert.True(repository.DoImport(archive, 3, 0, true));

            Assert.Equal("50 m3/h", File.ReadAllText(Path.Combine(m_root, "ds", "Copy", "Pumps", "p101.txt")));
            DranoTo.KNDocument copy = repository.FindProjectDocumentByName(repository.FindProjectSubFolderByName(repository.GetProjectByID("3"), "Pumps"), "p101.txt");
            // A ".guid" file beside the archive maps old ids to new ones: a "[Documents]" section
            // line, then one "old=new" line per document.
            Assert.Equal(new[] { "[Documents]", pump.ID + "=" + copy.ID }, File.ReadAllLines(Path.Combine(m_root, "plant.dmx.guid")));
            // The imported copy is not checked out to anyone.
            Assert.Equal("", repository.GetEditOwner(copy));
        }

        [Fact]
        public void AnArchiveThatCannotBeReadIsReported()
        {
            PWUtil.PWRepository repository = new PWUtil.PWRepository(new DranoTo.KNSystem());
            // A missing archive makes the import return false and leaves a non-empty error message
            // to read back.
            Assert.False(repository.DoImport(Path.Combine(m_root, "missing.aam"), 1, 0, true));
            Assert.False(string.IsNullOrEmpty(repository.GetLastImpExpError()));
        }

        [Fact]
        public void ADocumentIsCheckedOutChangedCommittedAndCheckedIn()
        {
            PWUtil.PWRepository repository = new PWUtil.PWRepository(new DranoTo.KNSystem());
            Assert.Equal("anna", repository.GetCurrentUser().Name);

            DranoTo.KNDocument doc = OnlyDocument(repository);
            Assert.NotNull(doc);
            Assert.Equal("Plant", repository.GetDocumentProject(doc).Name);
            Assert.Equal("", repository.GetEditOwner(doc));

            // CheckOut returns 0 on success; afterwards the current user is the edit owner and a
            // local copy exists.
            Assert.Equal(0, repository.CheckOut(doc));
            Assert.True(repository.IsDocCheckedOutToMe(doc));
            Assert.Equal("anna", repository.GetEditOwner(doc));
            string local = repository.GetDocumentLocalPath(doc);
            Assert.True(repository.ExistLocally(doc));

            File.WriteAllText(local, "rev B");
            // CommitChange writes the local file back to the data source but keeps the document
            // checked out.
            Assert.Equal(0, repository.CommitChange(doc, "pump resized"));
            Assert.Equal("rev B", File.ReadAllText(Path.Combine(m_root, "ds", "Plant", "pump.txt")));
            Assert.True(repository.IsDocCheckedOutToMe(doc));

            // CheckIn releases the document, so its edit owner goes back to empty.
            Assert.Equal(0, repository.CheckIn(doc, "done", ""));
            Assert.False(repository.IsDocCheckedOutToMe(doc));
            Assert.Equal("", repository.GetEditOwner(doc));
        }

        [Fact]
        public void ADocumentOutToAnotherUserCannotBeCheckedOutOrCommitted()
        {
            PWUtil.PWRepository repository = new PWUtil.PWRepository(new DranoTo.KNSystem());
            DranoTo.KNDocument doc = OnlyDocument(repository);
            // The checkout is made as another user, then the variable is switched back, so the
            // next calls act as the first user.
            Environment.SetEnvironmentVariable("DMS_USER", "ben");
            Assert.Equal(0, repository.CheckOut(doc));
            Environment.SetEnvironmentVariable("DMS_USER", "anna");

            // A non-zero result marks each refusal: checkout, commit and undoing another user's
            // checkout.
            Assert.NotEqual(0, repository.CheckOut(doc));
            Assert.Equal("ben", repository.GetEditOwner(doc));
            Assert.NotEqual(0, repository.CommitChange(doc, ""));
            Assert.NotEqual(0, repository.UndoCheckOut(doc));
        }

        [Fact]
        public void TheDocumentOfALocalCopyIsFoundThroughTheWorkingDirectory()
        {
            PWUtil.PWRepository repository = new PWUtil.PWRepository(new DranoTo.KNSystem());
            DranoTo.KNDocument doc = OnlyDocument(repository);
            // Fetches a local copy without checking the document out.
            Assert.Equal(0, repository.GetLatestVersion(doc, true));
            string local = repository.GetDocumentLocalPath(doc);

            string folder = Path.GetDirectoryName(local), name = Path.GetFileName(local);
            // With false as the third argument, the document is found from its local folder and
            // file name even though it is not checked out.
            DranoTo.KNDocument found = repository.FindLocalDocument2(folder, name, false);
            Assert.NotNull(found);
            Assert.Equal(doc.ID, found.ID);

            // for writing, only the copy of a document checked out to the user counts
            Assert.Null(repository.FindLocalDocument(folder, name));
            Assert.Equal(0, repository.CheckOut(doc));
            Assert.Equal(doc.ID, repository.FindLocalDocument(folder, name).ID);
        }
    }
}
