/*
 * Runs DeliverablesConnector against a temporary data source that each test builds anew. The
 * constructor lays out two project folders with `.project` files and `.docs` property files, and
 * writes project 3's key into a SQLite table. It then points DMS_DATASOURCE at the folder and,
 * last, calls DeliverablesServices.Start. Each test calls one connector method and checks the
 * services' stored records, the files in Bridge, returned JSON or the registry-backed warning
 * state. Dispose clears the variable and removes the folder.
 */
using System;
using System.IO;
using System.Linq;
using Bentley.Deliverables.Gateway;
using Bentley.Deliverables.Gateway.Tests;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Transmittal;
using BRIRIBEX.Model.Enum;
using Microsoft.Win32;
using Mono.Data.Sqlite;
using Newtonsoft.Json.Linq;
using Xunit;

namespace DmsClientHost.Tests
{
    // The deliverables connector (007) as the DMS client example host starts it, over the DMS client's native stand-in
    // (LD_LIBRARY_PATH=build/native) and a data source of its own: the project Bridge (3), whose CONNECT key is set,
    // with a.txt and c.txt (out to another user), and Tunnel (4) without a key; the connector's services run here.
    [Collection("data source")]
    public class DeliverablesConnectorTests : IDisposable
    {
        /// <summary>
        /// xUnit makes a new instance for each test, so the GUID suffix gives every test its own
        /// folder and no files are shared between tests.
        /// </summary>
        readonly string m_root = Path.Combine(Path.GetTempPath(), "deliverables-" + Guid.NewGuid().ToString("N"));

        public DeliverablesConnectorTests()
        {
            // Each entry is "id name": for "3 Bridge" the folder is Bridge and `.project` reads
            // "id=3\nname=Bridge\n".
            foreach (var project in new[] { "3 Bridge", "4 Tunnel" })
            {
                Directory.CreateDirectory(Path.Combine(m_root, project.Split(' ')[1], ".docs"));
                File.WriteAllText(Path.Combine(m_root, project.Split(' ')[1], ".project"), "id=" + project.Split(' ')[0] + "\nname=" + project.Split(' ')[1] + "\n");
            }
            File.WriteAllText(Path.Combine(m_root, "Bridge", "a.txt"), "old a");
            File.WriteAllText(Path.Combine(m_root, "Bridge", ".docs", "a.txt.props"), "id=1\nstate=in\n");
            File.WriteAllText(Path.Combine(m_root, "Bridge", "c.txt"), "old c");
            // c.txt's state=out with another outuser is what the import test relies on to see it
            // skipped.
            File.WriteAllText(Path.Combine(m_root, "Bridge", ".docs", "c.txt.props"), "id=2\nstate=out\noutuser=bob\n");
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", m_root);
            // the Bridge's CONNECT key, as the data source's administrator enters it (README)
            using (var database = new SqliteConnection("Data Source=" + Path.Combine(m_root, ".dms.db")))
            using (SqliteCommand insert = database.CreateCommand())
            {
                database.Open();
                // The two GUID columns use `collate nocase`, so matches against them ignore letter
                // case.
                insert.CommandText = "create table dms_projprop (o_projguid text collate nocase, o_classguid text collate nocase, o_propid integer, o_stringval text);"
                    + "insert into dms_projprop values ('00000003-0000-0000-444d-5350524f4a00', 'dd2c0aef-4df8-4a4a-a576-8cca385ad3e0', 4, @key)";
                // The key is bound as a parameter rather than spliced into the SQL text.
                insert.Parameters.AddWithValue("@key", DeliverablesServices.ProjectKey);
                insert.ExecuteNonQuery();
            }
            DeliverablesServices.Start();
        }

        public void Dispose()
        {
            // Cleared so that a later test in the same collection doesn't see a path that is about
            // to be deleted.
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            // The recursive delete also removes `.dms.db` and any blobs folder a test created.
            Directory.Delete(m_root, true);
        }

        /// <summary>
        /// Reads a file's text from the Bridge project folder.
        /// </summary>
        string Read(string file) => File.ReadAllText(Path.Combine(m_root, "Bridge", file));

        [Fact]
        public void ThePackageDialogOfAProjectIsHandedItsConnectKey()
        {
            var draft = new DraftTransmittalActionData { PackageId = Guid.NewGuid() };
            new DeliverablesConnector(3).OpenPackageDialog(draft);
            // The dialog call fills RepositoryId on the same object that was passed in, so the
            // draft is inspected afterwards.
            Assert.Equal(DeliverablesServices.ProjectKey, draft.RepositoryId);
        }

        [Fact]
        public void ANewTransmittalToTwoRecipientsIsIssued()
        {
            PackageId id = new DeliverablesConnector(3).NewTransmittal("Pump station drawings", new[] { "ann@example.test", "bob@example.test" });

            // Stored is keyed by the returned package's GUID as a string.
            var stored = DeliverablesServices.Stored[id.Id.ToString()];
            // Recipients are the related entries named OP_OPRecps, and the sequence comparison
            // also checks their order.
            Assert.Equal(new[] { "ann@example.test", "bob@example.test" }, stored.Related.Where(r => r.Item1 == "OP_OPRecps").Select(r => (string)r.Item3.Properties["RecipientEmail"]));
            // The stored value is cast to int first, then to the enum.
            Assert.Equal(IssueStatus.Issued, (IssueStatus)(int)stored.Properties["IssueStatus"]);
        }

        [Fact]
        public void AProjectWithoutAConnectKeyGetsTheConnectorsMessage()
        {
            // xUnit's Assert.Throws matches the exact type, so a subclass of Exception would fail
            // here.
            var e = Assert.Throws<Exception>(() => new DeliverablesConnector(4).NewTransmittal("Tunnel drawings", new[] { "ann@example.test" }));
            Assert.Equal("Error project not found", e.Message);
        }

        [Fact]
        public void APackageIsImportedIntoTheProjectSkippingTheDocumentOutToAnotherUser()
        {
            string blobs = Path.Combine(m_root, "blobs");
            Directory.CreateDirectory(blobs);
            // Each entry is "name:content", e.g. "a.txt:new a" writes blobs/a.txt containing "new
            // a".
            foreach (var file in new[] { "new.txt:new", "a.txt:new a", "c.txt:new c" })
                File.WriteAllText(Path.Combine(blobs, file.Split(':')[0]), file.Split(':')[1]);
            // The server maps any requested path to its file name, so "package/a.txt" is served
            // from blobs/a.txt.
            using (BlobService.Start(p => File.ReadAllBytes(Path.Combine(blobs, Path.GetFileName(p))), out string uri, new System.Collections.Generic.List<string>()))
            {
                // The third entry carries "=2", the id written in c.txt.props.
                new DeliverablesConnector(3).Import(new[] { uri + "package/new.txt", uri + "package/a.txt", uri + "package/c.txt=2" });
            }
            Assert.Equal("new", Read("new.txt"));
            // a.txt is kept and the imported copy goes to "a (1).txt", whose props record
            // original=1, a.txt's id.
            Assert.Equal(new[] { "old a", "new a" }, new[] { Read("a.txt"), Read("a (1).txt") });
            Assert.Contains("original=1", File.ReadAllLines(Path.Combine(m_root, "Bridge", ".docs", "a (1).txt.props")));
            // c.txt, out to bob, is neither overwritten nor given a numbered copy.
            Assert.Equal("old c", Read("c.txt"));
            Assert.False(File.Exists(Path.Combine(m_root, "Bridge", "c (1).txt")));
        }

        [Fact]
        public void ThePageAskingAboutDocumentsIsAnsweredFromTheDataSource()
        {
            File.WriteAllText(Path.Combine(m_root, "Bridge", "a (1).txt"), "new a");
            File.WriteAllText(Path.Combine(m_root, "Bridge", ".docs", "a (1).txt.props"), "id=3\nstate=in\noriginal=1\nversionno=1\n");
            File.AppendAllText(Path.Combine(m_root, "Bridge", ".docs", "c.txt.props"), "ref.11=1\nref.12=9\n");
            var connector = new DeliverablesConnector(3);
            // Builds a document GUID from an integer id with fixed remaining bytes, so Document(1)
            // and Document(3) differ only in the first field.
            string Document(int id) => new Guid(id, 0, 0, 0x44, 0x4d, 0x53, 0x44, 0x4f, 0x43, 0, 0).ToString();

            // a.txt with the version made of it, c.txt alone; c.txt references a.txt (and a document the data source lacks)
            var versions = JObject.Parse(connector.AskAboutDocuments("versions", new[] { "1", "2" }))["DocumentVersions"];
            // Sorted before comparing so the result doesn't depend on the order in which versions
            // come back.
            Assert.Equal(new[] { Document(1) + " 0", Document(3) + " 1" }, versions[Document(1)].Select(v => v["DocumentId"] + " " + v["VersionNumber"]).OrderBy(v => v));
            Assert.Equal(new[] { Document(2) + " 0" }, versions[Document(2)].Select(v => v["DocumentId"] + " " + v["VersionNumber"]));
            Assert.Equal(new[] { Document(1) }, JObject.Parse(connector.AskAboutDocuments("references", new[] { "2" }))["AllReferences"].Select(r => (string)r));
        }

        [Fact]
        public void TheWarningIsShownOnceInItsPeriod()
        {
            // Passing false makes a missing key no error, so each run starts with no record of the
            // warning having been shown.
            Registry.CurrentUser.DeleteSubKeyTree(@"Software\Bentley\ProjectWise Deliverables Management connector for ProjectWise\Positions\ServerWarning", false);
            var connector = new DeliverablesConnector(3);

            // a period of 0 turns the warning off: neither shown nor counted as shown
            Assert.False(connector.ShowWarning(0, "http://127.0.0.1:1/announcement"));
            // The first call within a 3600-second period shows the warning; the next call in the
            // same period returns false.
            Assert.True(connector.ShowWarning(3600, "http://127.0.0.1:1/announcement"));
            Assert.False(connector.ShowWarning(3600, "http://127.0.0.1:1/announcement"));
        }
    }
}
