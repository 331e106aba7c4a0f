/*
 * Runs transmittal-library operations against a temporary DMS data source that the constructor
 * builds and Dispose deletes. The two projects are folders with a .project id file. Only project 3
 * gets a key row in dms_projprop, so key lookups for project 4 come back null. The draft tests
 * start the local deliverables services and add, save or issue a draft through TransmittalLibrary,
 * then inspect what the service stored, including the IssueStatus property as issuing moves it on.
 * The last test only converts an in-memory outgoing package.
 */
using System;
using System.IO;
using System.Linq;
using Bentley.Deliverables.Tests;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using BRIRIBEX.Model.Enum;
using Xunit;

namespace Bentley.Deliverables.Gateway.Tests
{
    /// <summary>
    /// A transmittal of a DMS project on the deliverables service: the project's CONNECT key read from the data source's
    /// tables (the DMS client stand-in's database, DMS_DATASOURCE/.dms.db; runs with LD_LIBRARY_PATH=build/native).
    /// </summary>
    [Collection("deliverables services")]
    public class TransmittalDraftTests : IDisposable
    {
        /// <summary>
        /// A new directory name for every test, since xUnit builds a fresh instance of the class
        /// for each one, so tests never see one another's projects.
        /// </summary>
        private readonly string m_root = Path.Combine(Path.GetTempPath(), "dms-" + Guid.NewGuid().ToString("N"));

        public TransmittalDraftTests()
        {
            // Each entry is "<id> <folder>": the folder takes the second word and its .project
            // file records the first. For example, "3 Bridge" gives Bridge/.project containing
            // id=3.
            foreach (var project in new[] { "3 Bridge", "4 Tunnel" })
            {
                Directory.CreateDirectory(Path.Combine(m_root, project.Split(' ')[1]));
                File.WriteAllText(Path.Combine(m_root, project.Split(' ')[1], ".project"), "id=" + project.Split(' ')[0] + "\n");
            }
            // Set before the data source is opened on the next line, because CreateFromActive and
            // the library locate the projects through this variable.
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", m_root);
            // the Bridge's CONNECT key, as the data source's administrator enters it (README)
            ProjectWise.Datasource.CreateFromActive().SQL.Execute("insert into dms_projprop (o_projguid, o_classguid, o_propid, o_stringval) values "
                + "('00000003-0000-0000-444d-5350524f4a00', 'dd2c0aef-4df8-4a4a-a576-8cca385ad3e0', 4, '11111111-2222-3333-4444-555555555555')");
        }

        public void Dispose()
        {
            // Removes the whole temporary tree. The variable keeps pointing at it, so each test's
            // constructor sets it again.
            Directory.Delete(m_root, true);
        }

        [Fact]
        public void AProjectsConnectKeyComesFromTheDataSourcesTables()
        {
            // Project 3 returns the inserted key, and project 4, which has no row, returns null
            // rather than throwing.
            Assert.Equal(DeliverablesServices.ProjectKey, TransmittalLibrary.GetPortalProjectBcKey(3));
            Assert.Null(TransmittalLibrary.GetPortalProjectBcKey(4));
            // the DMS API reads the same association
            var ds = ProjectWise.Datasource.CreateFromActive();
            // GetConnectAssociation returns a Guid, so the expected string key is parsed before
            // comparing.
            Assert.Equal(Guid.Parse(DeliverablesServices.ProjectKey), ds.Projects.GetConnectAssociation(ds.Projects.MakeFromLocalId(3), null));
            Assert.Null(ds.Projects.GetConnectAssociation(ds.Projects.MakeFromLocalId(4), null));
        }

        [Fact]
        public void ADraftWithTwoRecipientsIsCreatedThenIssued()
        {
            // Starts the local deliverables services that GetInstance and the draft calls below
            // talk to.
            DeliverablesServices.Start();
            var library = TransmittalLibrary.GetInstance();
            var log = new LogScope("tests").Start("transmittal");
            var purpose = new TransmittalPurpose { Id = Guid.NewGuid() };
            var draft = new PWDraftTransmittal(DeliverablesServices.ProjectKey, "Pump station drawings", purpose,
                new PWScheduleEntry(null, null, 0), new PWScheduleEntry(null, null, 5), new PWScheduleEntry(null, null, 10), 0);
            // Folder 0 with ParentId -1 is the root and folder 2 sits under it; the assertion
            // below expects the names back in that order.
            draft.SetFolders(new[] { new PWTrFolder { Id = 0, ParentId = -1, Name = "Pump station drawings" }, new PWTrFolder { Id = 2, ParentId = 0, Name = "Drawings" } });
            // Both recipients are external persons with an empty membership array who must
            // acknowledge. The order given is the order expected back.
            draft.SetRecipients(new[] { "ann@example.test", "bob@example.test" }.Select(email => new PWTrRecipient
                { Person = new PWTrExternalPerson(email, null, null, true) { Membership = new PWTrOrgMember[0] }, NeedsToAcknowledge = true }).ToArray());

            // Project 3 is the one with a key row; the returned draft carries the id the service
            // assigned.
            var created = library.AddTransmittalDraft(log, 3, draft);

            Assert.Equal(new[] { "ann@example.test", "bob@example.test" }, created.Recipients.Select(r => r.Person.Email));
            Assert.Equal(new[] { "Pump station drawings", "Drawings" }, created.GetFolders().Select(f => f.Name));
            Assert.Equal(purpose.Id, created.Purpose.Id);
            Assert.Equal(TransmittalStatuses.Draft, created.TransmittalStatus);
            // Stored is keyed by the draft id as a string and holds the raw properties the service
            // received. IssueStatus is held as a number, so it is cast through int to the enum.
            var stored = DeliverablesServices.Stored[created.Id.ToString()];
            Assert.Equal(IssueStatus.NotIssued, (IssueStatus)(int)stored.Properties["IssueStatus"]);

            // Issuing is addressed by a PackageId built from the project key and the draft id, not
            // by the DMS project number.
            var id = PackageId.Create(TransmittalLibrary.GetPortalProjectBcKey(3), created.Id.Value);
            library.IssueTransmittal(log, id);

            // IssueTransmittal only moves the package to BeingIssued. The later CheckIssuingStatus
            // call is what moves it to Issued, so the two steps must run in this order.
            Assert.Equal(IssueStatus.BeingIssued, (IssueStatus)(int)stored.Properties["IssueStatus"]);
            library.CheckIssuingStatus(log, id);
            Assert.Equal(IssueStatus.Issued, (IssueStatus)(int)stored.Properties["IssueStatus"]);
        }

        [Fact]
        public void ADraftWithoutFoldersIsSavedUnderItsNewSubject()
        {
            DeliverablesServices.Start();
            var library = TransmittalLibrary.GetInstance();
            var log = new LogScope("tests").Start("transmittal");
            var purpose = new TransmittalPurpose { Id = Guid.NewGuid() };
            // Builds a draft with the shared purpose, an empty recipient list and no folders, so
            // the subject is the only thing that differs between drafts.
            PWDraftTransmittal Draft(string subject)
            {
                var draft = new PWDraftTransmittal(DeliverablesServices.ProjectKey, subject, purpose,
                    new PWScheduleEntry(null, null, 0), new PWScheduleEntry(null, null, 5), new PWScheduleEntry(null, null, 10), 0);
                draft.SetRecipients(new PWTrRecipient[0]);
                return draft;
            }
            var old = Draft("Valve list");
            // The id assigned when the draft is added is copied onto the old draft, and the
            // renamed draft takes the same id, so the save targets the stored package.
            old.SetId(library.AddTransmittalDraft(log, 3, old).Id);
            var renamed = Draft("Valve list, revised");
            renamed.SetId(old.Id);

            // The library gets both the old and the new state of the draft. The assertion only
            // looks for a stored package carrying the new name.
            library.SaveTransmittalDraft(log, 3, old, renamed);

            Assert.Contains(DeliverablesServices.Stored.Values, p => (string)p.Properties["Name"] == "Valve list, revised");
        }

        [Fact]
        public void AnOutgoingPackagesDocumentsAndReferencesKeepTheirKinds()
        {
            var root = new BTSTypes.OutgoingPackageFolder { Id = Guid.NewGuid(), Name = "Pump station drawings", Type = PackageFolderType.Root };
            // A references root under the package root; an item placed here is expected back as a
            // reference.
            var references = new BTSTypes.OutgoingPackageFolder { Id = Guid.NewGuid(), Name = "References", Type = PackageFolderType.ReferencesRoot, ParentFolder = root };
            // Makes an item of the given type in the given folder, with a file named after the
            // type and no attributes.
            BTSTypes.OutgoingPackageItem Item(PackageItemType type, BTSTypes.OutgoingPackageFolder folder) => new BTSTypes.OutgoingPackageItem
                { Id = Guid.NewGuid(), Type = type, Folder = folder, File = new BTSTypes.File { Id = Guid.NewGuid(), Name = type + ".dgn" }, Attributes = new BTSTypes.OutgoingPackageItemAttribute[0] };
            var package = new BTSTypes.OutgoingPackage
            {
                IssuedDate = DateTime.UtcNow, Folders = new[] { root, references }, PackageItemAttributeTemplates = new BTSTypes.OutgoingPackageItemAttributeTemplate[0],
                Items = new[] { Item(PackageItemType.Document, root), Item(PackageItemType.Reference, references) }
            };

            var documents = new PWOutgoingTransmittal(DeliverablesServices.ProjectKey, package, null).GetPackageDocuments();

            // read as a draft's documents are saved back (PackageUpdater): a reference stays a reference in the references folder
            Assert.Equal(new[] { "Regular", "Reference" }, documents.Select(d => d.DocumentType.ToString()));
            Assert.Equal(new[] { 0, 1 }, documents.Select(d => (int)d.FolderId));
        }
    }
}
