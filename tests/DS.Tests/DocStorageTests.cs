/*
 * Drives DocStorage and DsDocument over a folder-tree data source laid out in a temporary
 * directory. The constructor writes project Site, the document Plan.rvt and its .props file, then
 * sets DMS_DATASOURCE, DMS_WORKDIR and DMS_USER to point there. Tests check outcomes by reading
 * the .props files back: a check-out adds state=out and an outuser line, and a check-in brings
 * back state=in. Central-file tests also create five satellite permission files with their own
 * .props and list them on Plan's .props. Environment variables are process-wide, so the assembly
 * attribute runs the tests one at a time.
 */
using System;
using System.IO;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DS.Tests
{
    /// <summary>
    /// DocStorage and DsDocument over the integrator stand-in (stubs/pwintegrator.Interop) and a folder-tree data
    /// source: project "Site" with Plan.rvt (id 7, ODMA id ::ODMA\PWise\7). The data source names the working
    /// directory itself as the application's mapped drive, so application paths are working-directory paths.
    /// </summary>
    public sealed class DocStorageTests : IDisposable
    {
        /// <summary>
        /// The last segment, 7, matches the id=7 line written to Plan.rvt.props.
        /// </summary>
        private const string Plan = "::ODMA\\PWise\\7";
        /// <summary>
        /// dir is static, so every test in this class uses the same path. Dispose deletes the tree
        /// after each test and the constructor builds it again, so each test starts from the same
        /// files at the same location.
        /// </summary>
        private static readonly string dir = Path.Combine(Path.GetTempPath(), "ds-" + Guid.NewGuid().ToString("N"));
        private static readonly string root = Path.Combine(dir, "ds"), work = Path.Combine(dir, "work");
        private readonly string props = Path.Combine(root, "Site", ".docs", "Plan.rvt.props");

        public DocStorageTests()
        {
            Directory.CreateDirectory(Path.Combine(root, "Site", ".docs"));
            File.WriteAllText(Path.Combine(root, "Site", ".project"), "id=3\n");
            File.WriteAllText(Path.Combine(root, "Site", "Plan.rvt"), "plan v1");
            File.WriteAllText(props, "id=7\nstate=in\n");
            // These are set before DocStorage.Instance is first read below, so the working
            // directory it reports already reflects them.
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", root);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", work);
            Environment.SetEnvironmentVariable("DMS_USER", "alice");
            // the working directory as DocStorage reads it (with MONO_IOMAP, with a trailing separator)
            File.WriteAllText(Path.Combine(root, ".attributes"),
                              "62A7A9FD-608B-4AE0-B09D-88F75B9DF5DA/1=" + DocStorage.Instance.WorkingDirectory + "\n");
        }

        public void Dispose()
        {
            // The delete is recursive, so it also removes the work folder and every working copy
            // the tests made.
            Directory.Delete(dir, true);
        }

        [Fact]
        public void DocumentIsCheckedOutChangedAndCheckedIn()
        {
            DocStorage storage = DocStorage.Instance;
            Assert.NotNull(storage);
            bool readOnly = false, cancelled = false;
            // Opening read-write gives a copy under work/Site and records the current user as
            // outuser in Plan's .props.
            string local = storage.OpenDocumentReadWriteWithRetry(Plan, ref readOnly, true, ref cancelled, false);
            Assert.Equal(Path.Combine(work, "Site", "Plan.rvt"), local);
            Assert.False(readOnly);
            Assert.Contains("outuser=alice", File.ReadAllText(props));

            DsDocument doc = storage.CreateDSDocument(DocType.Project);
            // CreateDSDocument gives an empty document. The test copies in the working path, the
            // ODMA id and the read-only flag returned by the open call.
            doc.WorkDirFilePath = local;
            doc.DocumentODMAID = Plan;
            doc.IsReadOnly = readOnly;
            Assert.Equal(local, doc.AppFilePath);

            // The working copy is changed first. Check-in must then copy "plan v2" back over the
            // data-source file and reset the state to in.
            File.WriteAllText(local, "plan v2");
            Assert.Equal(ErrStatus.OK, doc.CheckIn(true, false, true, false));
            Assert.Equal("plan v2", File.ReadAllText(Path.Combine(root, "Site", "Plan.rvt")));
            Assert.Contains("state=in", File.ReadAllText(props));
        }

        [Fact]
        public void LockingTakesTheDocumentUnlessAnotherUserHasIt()
        {
            DsDocument doc = DocStorage.Instance.CreateDSDocument(DocType.Project);
            doc.DocumentODMAID = Plan;
            doc.IsReadOnly = true;
            // Locking a document flagged read-only takes it for the current user and clears
            // IsReadOnly.
            Assert.Equal(ErrStatus.OK, doc.LockDocument());
            Assert.False(doc.IsReadOnly);
            Assert.Contains("state=out", File.ReadAllText(props));

            // The .props file is rewritten so that another user holds the document. A second lock
            // attempt must then fail and leave the new document read-only.
            File.WriteAllText(props, "id=7\nstate=out\noutuser=bob\n");
            DsDocument taken = DocStorage.Instance.CreateDSDocument(DocType.Project);
            taken.DocumentODMAID = Plan;
            taken.IsReadOnly = true;
            Assert.Equal(ErrStatus.Fail, taken.LockDocument());
            Assert.True(taken.IsReadOnly);
        }
    
        // The central file Plan.rvt's satellites (its permission files, ids 11-15), recorded on it as the data source keeps them.
        private static readonly string[] permissionFiles = { "users.dat", "requests.dat", "wperms.dat", "eperms.dat", "deltas.dat" };

        /// <summary>
        /// Gives the .props path of satellite i. For example, i=0 gives
        /// Site/.docs/Plan_users.dat.props.
        /// </summary>
        private string SatelliteProps(int i)
        {
            return Path.Combine(root, "Site", ".docs", "Plan_" + permissionFiles[i] + ".props");
        }

        /// <summary>
        /// Sets the version flag on DocStorage.Instance to false, then writes each satellite with
        /// its .props in state in, and lists them as sat. lines on Plan's .props. For example, i=2
        /// writes Plan_wperms.dat containing "server 2", a .props with id=13, and the line
        /// sat.::ODMA\PWise\13=. It then opens Plan read-write as a central file and requires
        /// InitializePermissionDocuments to succeed.
        /// </summary>
        private DsDocument OpenCentralFile()
        {
            DocStorage.Instance.SetIsRevit2024orHigher(false);
            string satellites = "";
            for (int i = 0; i < permissionFiles.Length; i++)
            {
                File.WriteAllText(Path.Combine(root, "Site", "Plan_" + permissionFiles[i]), "server " + i);
                File.WriteAllText(SatelliteProps(i), "id=" + (11 + i) + "\nstate=in\n");
                satellites += "sat.::ODMA\\PWise\\" + (11 + i) + "=\n";
            }
            // This overwrites the constructor's .props, so the satellite lines follow the id and
            // state lines.
            File.WriteAllText(props, "id=7\nstate=in\n" + satellites);
            bool readOnly = false, cancelled = false;
            DsDocument central = DocStorage.Instance.CreateDSDocument(DocType.CentralFile);
            central.WorkDirFilePath = DocStorage.Instance.OpenDocumentReadWriteWithRetry(Plan, ref readOnly, true, ref cancelled, false);
            central.DocumentODMAID = Plan;
            central.IsReadOnly = readOnly;
            Assert.True(central.InitializePermissionDocuments(false));
            return central;
        }

        [Fact]
        public void CentralFileSaveChecksItsSatellitesInWithTheirChanges()
        {
            DsDocument central = OpenCentralFile();
            // Every satellite must now be checked out to the current user.
            Assert.Equal(ErrStatus.OK, central.CheckoutPermissionDocuments());
            for (int i = 0; i < permissionFiles.Length; i++)
                Assert.Contains("outuser=alice", File.ReadAllText(SatelliteProps(i)));

            // the host works on the application's copies, in the central file's backup folder
            File.WriteAllText(Path.Combine(work, "Site", "Plan_backup", "users.dat"), "users changed");
            // Check-in copies the edited backup users.dat to the data source's Plan_users.dat. It
            // returns every satellite and the central file to state in.
            Assert.Equal(ErrStatus.OK, central.DoCentralFileCheckin(true));
            Assert.Equal("users changed", File.ReadAllText(Path.Combine(root, "Site", "Plan_users.dat")));
            for (int i = 0; i < permissionFiles.Length; i++)
                Assert.Contains("state=in", File.ReadAllText(SatelliteProps(i)));
            Assert.Contains("state=in", File.ReadAllText(props));
        }

        [Fact]
        public void SatellitesAreNotCheckedOutWhileAnotherUserHoldsOne()
        {
            DsDocument central = OpenCentralFile();
            // Satellite 3 is eperms.dat, id 14, and is held by another user. The checkout must
            // fail without taking any of the other four, and that user's hold must stay.
            File.WriteAllText(SatelliteProps(3), "id=14\nstate=out\noutuser=bob\n");
            Assert.Equal(ErrStatus.Fail, central.CheckoutPermissionDocuments());
            for (int i = 0; i < permissionFiles.Length; i++)
                Assert.DoesNotContain("outuser=alice", File.ReadAllText(SatelliteProps(i)));
            Assert.Contains("outuser=bob", File.ReadAllText(SatelliteProps(3)));
        }

        [Fact]
        public void ACentralFileWithoutPermissionFilesOnTheServer_IsCheckedOutAndFreed()
        {
            // a central file of a release before permission files: none of them is in the data source
            DocStorage.Instance.SetIsRevit2024orHigher(false);
            bool readOnly = false, cancelled = false;
            // OpenCentralFile is not used here, so Plan's .props keeps the constructor's content,
            // with no sat. lines and no Plan_*.dat files. Checkout and free must still succeed.
            DsDocument central = DocStorage.Instance.CreateDSDocument(DocType.CentralFile);
            central.WorkDirFilePath = DocStorage.Instance.OpenDocumentReadWriteWithRetry(Plan, ref readOnly, true, ref cancelled, false);
            central.DocumentODMAID = Plan;
            central.IsReadOnly = readOnly;
            Assert.True(central.InitializePermissionDocuments(false));

            Assert.Equal(ErrStatus.OK, central.CheckoutPermissionDocuments());
            Assert.Equal(ErrStatus.OK, central.FreePermissionDocuments());
        }

        [Fact]
        public void OpenDialogFiltersKeepTheFileTypesAndDropAllFiles()
        {
            var valid = new System.Collections.Generic.List<string>();
            // Each ';'-separated entry becomes its label, a '|', and its patterns joined by ';'.
            // For example, "Family Files (*.rfa, *.adsk)" gives "Family Files (*.rfa,
            // *.adsk)|*.rfa;*.adsk". The All Files entry is dropped, the result ends in "||", and
            // valid collects each extension without its star.
            string filter = DocStorage.Instance.ParseOpenFileDialogFilters(
                "Project Files (*.rvt);Family Files (*.rfa, *.adsk);All Files (*.*)", ref valid);
            Assert.Equal("Project Files (*.rvt)|*.rvt|Family Files (*.rfa, *.adsk)|*.rfa;*.adsk||", filter);
            Assert.Equal(new[] { ".rvt", ".rfa", ".adsk" }, valid);

            valid.Clear();
            // With All Files as the only entry, nothing is left and valid stays empty.
            Assert.Equal("", DocStorage.Instance.ParseOpenFileDialogFilters("All Files (*.*)", ref valid));
            Assert.Empty(valid);
        }
    }
}
