/*
 * These tests cover the reference set of a master document. They add, remove and restore
 * references by element id, open referenced documents together with the master on Initialise, and
 * raise DocumentChanged from polling when a referenced server file changes.
 */
using System.IO;
using System.Threading;
using DmsApi.Storage;
using Xunit;

namespace DmsApi.Tests
{
    public class ReferenceTests
    {
        [Fact]
        public void RemovedReferenceCanBeRestoredAndReferencedDocumentsOpenWithTheMaster()
        {
            using (var ds = new DataSourceFixture())
            {
                // xref.txt gets no .props entry. OdmaIdFromPath still gives it an id from its
                // work-folder path.
                File.WriteAllText(Path.Combine(ds.ProjectDir, "xref.txt"), "xref");
                DmsDocument master = ds.Provider.Storage.Open(DataSourceFixture.Doc(5), OpenDocumentMode.ReadWrite);
                string xref = ds.Provider.OdmaIdFromPath(Path.Combine(ds.WorkDir, "Proj", "xref.txt"));
                Assert.True(master.References.Add(new ReferenceInformation() { Odmaid = xref, ElementID = 42, Type = ReferenceTypes.Attachment }));

                // Initialise opens the referenced document with the master set on it and marks it
                // as used. OpenedRootDocuments still holds only the master.
                master.References.Initialise();
                Assert.NotNull(master.References.GetDocument(xref));
                Assert.Same(master, master.References.GetDocument(xref).SetMasterDocument);
                Assert.True(ds.Provider.Storage.IsDocumentUsed(xref));
                Assert.Single(ds.Provider.Storage.OpenedRootDocuments);

                // Removal is by element id, so a second Remove of 42 fails. After Initialise the
                // removed reference no longer opens a document.
                Assert.True(master.References.Remove(42));
                Assert.Null(master.References.Find(42));
                Assert.False(master.References.Remove(42));
                master.References.Initialise();
                Assert.Null(master.References.GetDocument(xref));

                // Restore brings back a removed reference. Id 7 was never added, so restoring it
                // fails.
                Assert.True(master.References.Restore(42));
                Assert.Equal(xref, master.References.Find(42).Odmaid);
                Assert.Single(master.References.GetReferencesOfType(ReferenceTypes.Attachment));
                Assert.False(master.References.Restore(7));
            }
        }

        [Fact]
        public void PollingTellsTheSetsSubscribersOfAChangedReference()
        {
            using (var ds = new DataSourceFixture())
            {
                string xrefFile = Path.Combine(ds.ProjectDir, "xref.txt");
                File.WriteAllText(xrefFile, "xref");
                DmsDocument master = ds.Provider.Storage.Open(DataSourceFixture.Doc(5), OpenDocumentMode.ReadWrite);
                string xref = ds.Provider.OdmaIdFromPath(Path.Combine(ds.WorkDir, "Proj", "xref.txt"));
                Assert.True(master.References.Add(new ReferenceInformation() { Odmaid = xref, ElementID = 42, Type = ReferenceTypes.Attachment }));

                object sender = null;
                string changed = null;
                // The handler sets this event, and the test waits up to 10000 ms for it instead of
                // expecting DocumentChanged to fire before the next line.
                var told = new ManualResetEventSlim();
                master.References.DocumentChanged += (s, e) => { sender = s; changed = e.DocumentOdmaid; told.Set(); };
                Assert.True(master.References.StartPolling());
                // The change is made to the server file in the project folder, not the work copy.
                File.WriteAllText(xrefFile, "xref v2");

                Assert.True(told.Wait(10000));
                master.References.StopPolling();
                // The sender of DocumentChanged is the reference set itself, not the master
                // document.
                Assert.Same(master.References, sender);
                Assert.Equal(xref, changed);
            }
        }
    }
}
