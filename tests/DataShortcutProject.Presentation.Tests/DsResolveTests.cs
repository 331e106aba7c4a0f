/*
 * These tests check how DsResolveItemVm validates a shortcut's source and destination, and how
 * DsResolveApplyToVm selects items. The constructor puts a KnownMonikers instance in
 * WDManager.Dms, so validation asks that object whether a DMS folder or file exists. Adding an id
 * to its Known set partway through a test turns a failing check into a passing one.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CivilDataShortcut;
using CivilDataShortcut.Presentation.DsResolve;
using Xunit;

namespace DataShortcutProject.Presentation.Tests
{
    // The host's DMS services as the Civil plug-in hands them in: it knows the folders and files in Known.
    public class KnownMonikers : DmsInterface
    {
        /// <summary>
        /// Both moniker lookups return "dms:" plus the id only for ids in this set, and an empty
        /// string for any other id.
        /// </summary>
        public HashSet<string> Known = new HashSet<string>();
        public string GetFolderMoniker(string odmaid) { return Known.Contains(odmaid) ? "dms:" + odmaid : ""; }
        public string GetFileMoniker(string odmaid) { return Known.Contains(odmaid) ? "dms:" + odmaid : ""; }
        /// <summary>
        /// The remaining members return empty strings, false or an empty list, except IsDmsEnabled
        /// and IsLoggedIn, which return true. That leaves the two moniker lookups as the only
        /// answers a test can vary.
        /// </summary>
        public string ImportDocument(string localPath, bool leaveOut) { return ""; }
        public string ImportDocument(string dmsFolder, string localPath, bool leaveOut, bool bCopy, bool bIncludeExtIntoName) { return ""; }
        public string ImportDocument(string dmsFolder, string localPath, bool leaveOut, bool bCopy, bool bIncludeExtIntoName, bool forceSilent) { return ""; }
        public string GetFilePathByOdmaid(string odmaid) { return ""; }
        public bool RegisterDataShortcutReference(string masterOdmaid, IList<DataShortcutRefInfo> referneces) { return false; }
        public bool CopyOutDocument(string documentOdmaid, string localPath) { return false; }
        public string CopyOutDocument(string documentOdmaid) { return ""; }
        public string GetOdmaidByFilename(string filename) { return ""; }
        public string GetDmsLocationByFolderPath(string filename, out string actualPath) { actualPath = null; return ""; }
        public string GetOdmaidByReferenceId(string masterOdmaid, ulong refelmId) { return ""; }
        public bool UnlockDocument(string odmaId) { return false; }
        public bool UnlockDocumentSilent(string odmaId) { return false; }
        public bool RegisterProjectAssotiation(string projectOdmaId, string documentOdmaId) { return false; }
        public bool RegisterSatellite(string masterOdmaId, string satelliteOdmaId) { return false; }
        public bool IsDmsEnabled() { return true; }
        public bool IsLoggedIn() { return true; }
        public void WriteLog(string message) { }
        public void WriteError(string message) { }
        public void SetCacheEnabled(bool bOdmaidCacheEnabled) { }
        public List<string> SelectAndOpenDocuments(string title, string filter) { return new List<string>(); }
    }

    /// <summary>
    /// ResolveProjectTests uses the same collection name, so xUnit runs the two classes one after
    /// another and never at once. Both classes assign the static WDManager.Dms.
    /// </summary>
    [Collection("WDManager.Dms")]
    public class DsResolveTests
    {
        private readonly KnownMonikers _dms = new KnownMonikers();

        public DsResolveTests()
        {
            // xUnit builds a new instance for each test, so every test starts with an empty Known
            // set.
            WDManager.Dms = _dms;
        }

        [Fact]
        public void NewCopy_NeedsItsSourceOnlyOutsideDms_AndAnExistingDmsFolder()
        {
            // The source file does not exist yet, and neither OdmaId nor PathToNew is set, yet
            // ValidateAll still passes.
            var item = new DsResolveItemVm { OrigFilePath = Path.Combine(Path.GetTempPath(), "missing_source.dwg") };
            Assert.True(item.ValidateAll());          // the source may still be resolved in DMS
            Assert.True(item.IsValidAll);

            // The item now has an OdmaId that the DMS does not know, so the destination folder
            // check fails and the note quotes PathToNew.
            item.OdmaId = "folder-7";
            item.PathToNew = @"pw:\\ds\Documents\road\missing_source.dwg";
            Assert.False(item.ValidateAll());
            Assert.False(item.IsValidDestFolder);
            Assert.Contains(item.PathToNew, item.ValidationNoteAll);

            // Once the id is known and the source file exists, validation passes and the note is
            // empty. The finally block removes the file even when an assertion throws.
            _dms.Known.Add("folder-7");
            File.WriteAllText(item.OrigFilePath, "dwg");
            try
            {
                Assert.True(item.ValidateAll());
                Assert.Equal(string.Empty, item.ValidationNoteAll);
            }
            finally { File.Delete(item.OrigFilePath); }
        }

        [Fact]
        public void ExistingFile_MustBeKnownToDms_AndWarnsOfAnotherName()
        {
            // The destination name road_v2.dwg differs from the source name road.dwg. While doc-3
            // is unknown, Validate fails on both the destination file and the source name.
            var item = new DsResolveItemVm { OrigFilePath = @"C:\src\road.dwg", IsFromExisting = true, OdmaId = "doc-3" };
            item.PathToExisting = @"pw:\\ds\Documents\road\road_v2.dwg";
            Assert.False(item.Validate());
            Assert.False(item.IsValidDestFile);
            Assert.False(item.IsValidSrcFileName);

            _dms.Known.Add("doc-3");
            // With the id known, Validate returns true even though the two file names still
            // differ.
            Assert.True(item.Validate());
            Assert.True(item.IsValidAll);
        }

        [Fact]
        public void ApplyTo_SelectsAllOrOnlyTheUnresolvedItems()
        {
            // Only the first item has a PathToNew, which makes it the resolved one. A new
            // DsResolveApplyToVm starts with every item selected.
            var resolved = new DsResolveItemVm { OrigFilePath = @"C:\src\a.dwg", PathToNew = @"C:\new\a.dwg" };
            var unresolved = new DsResolveItemVm { OrigFilePath = @"C:\src\a.dwg" };
            var vm = new DsResolveApplyToVm(new List<DsResolveItemVm> { resolved, unresolved });
            Assert.True(vm.Items.All(i => i.IsItemSelected));

            // Choosing the unresolved-only mode deselects the item that already has a destination.
            vm.IsUnresolvedSelected = true;
            Assert.False(resolved.IsItemSelected);
            Assert.True(unresolved.IsItemSelected);

            // Turning IsAllSelected off and then on again selects the resolved item once more.
            vm.IsAllSelected = false;
            vm.IsAllSelected = true;
            Assert.True(resolved.IsItemSelected);
        }
    }
}
