/*
 * Imports packages end to end into a temporary DMS project. The project holds a.txt, checked in,
 * and c.txt, checked out by another user, and the package files are served by a local blob service
 * that logs its requests. Import wires a PortalImportSource and its ImportCallbackHandler to the
 * ImportPackage controller, which writes through ProjectWiseDocumentStorage. The PortalPage class
 * records every script call and answers each question by resuming the handler with a preset
 * choice. Tests then read the project folder, the .docs props files, the recorded page calls and
 * the blob requests. From these they tell which files became new documents or new versions and
 * which were skipped.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Controller;
using Bentley.Deliverables.Gateway.Tests;
using Bentley.Deliverables.Storage;
using Bentley.Deliverables.WebUI.Handlers;
using Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS;
using BRIRIBEX.Model.Enum;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace Bentley.Deliverables.WebUI.Tests
{
    /// <summary>
    /// A package imported as the portal's StartImport does it: the portal's import source and callback handler, the
    /// controller and the DMS document storage, over the DMS client stand-in's data source (DMS_DATASOURCE; runs with
    /// LD_LIBRARY_PATH=build/native), the files downloaded from a local blob service.
    /// </summary>
    public class PortalImportTests : IDisposable
    {
        private readonly string m_root = Path.Combine(Path.GetTempPath(), "dms-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Blob contents keyed by path; the lambda given to the blob service returns null for a
        /// path not stored here.
        /// </summary>
        private readonly Dictionary<string, byte[]> m_blobs = new Dictionary<string, byte[]>();
        /// <summary>
        /// One entry per request to the blob service, beginning with its method, which the GET
        /// counts rely on.
        /// </summary>
        private readonly List<string> m_requests = new List<string>();
        private readonly IDisposable m_blobService;
        private readonly string m_blobUri;

        public PortalImportTests()
        {
            Directory.CreateDirectory(Path.Combine(m_root, "Project", ".docs"));
            File.WriteAllText(Path.Combine(m_root, "Project", ".project"), "id=1\nname=Project\n");
            File.WriteAllText(Path.Combine(m_root, "Project", "a.txt"), "old a");
            // a.txt is checked in as document 1 and c.txt is checked out by another user as
            // document 2; the first tests depend on this state.
            File.WriteAllText(Path.Combine(m_root, "Project", ".docs", "a.txt.props"), "id=1\nstate=in\n");
            File.WriteAllText(Path.Combine(m_root, "Project", "c.txt"), "old c");
            File.WriteAllText(Path.Combine(m_root, "Project", ".docs", "c.txt.props"), "id=2\nstate=out\noutuser=bob\n");
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", m_root);
            // The import runs as this user, which differs from c.txt's out-user, so c.txt counts
            // as locked by someone else.
            Environment.SetEnvironmentVariable("DMS_USER", "user");
            // m_blobUri receives the service's base address, which every attachment Uri is built
            // on.
            m_blobService = BlobService.Start(p => m_blobs.TryGetValue(p, out byte[] b) ? b : null, out m_blobUri, m_requests);
        }

        public void Dispose()
        {
            // Stops the blob service before the tree is removed.
            m_blobService.Dispose();
            Directory.Delete(m_root, true);
        }

        private string Read(string file) => File.ReadAllText(Path.Combine(m_root, "Project", file));

        /// <summary>A file of the package on the blob service; bound to a document of the data source where one is given.</summary>
        private PackageAttachment Attachment(string name, string content, int boundDocumentId = 0)
        {
            // A new random path for each attachment keeps two files of the same name as separate
            // blobs.
            string path = "/blobs/" + Guid.NewGuid().ToString("N");
            m_blobs[path] = Encoding.UTF8.GetBytes(content);
            var bindings = new List<PackageAttachmentBinding>();
            // Only a positive id adds a binding; the default 0 leaves the file unbound.
            if (boundDocumentId > 0)
            {
                // Built the same way the data source turns a document id into a GUID, so a binding
                // to 2 points at the existing c.txt.
                var guid = new Guid(boundDocumentId, 0, 0, (byte)'D', (byte)'M', (byte)'S', (byte)'D', (byte)'O', (byte)'C', 0, 0);
                bindings.Add(new PackageAttachmentBinding { BindingId = Guid.NewGuid(), BindingType = FileSourceType.ProjectWiseExternal, BindingUrl = guid.ToString() });
            }
            // The path is appended without its leading slash. FileSize is the character count,
            // which equals the byte count for the ASCII content these tests use.
            return new PackageAttachment { Uri = m_blobUri + path.Substring(1) + "?sig=test", FileName = name, FileSize = content.Length, FileId = Guid.NewGuid(), Bindings = bindings };
        }

        /// <summary>The portal's page: records what the import tells it and answers its questions as the user does.</summary>
        private class PortalPage : IJavascriptSafeExecutor
        {
            public ImportCallbackHandler Handler;
            /// <summary>
            /// Preset answers to the version and overwrite questions; a test sets Skip or Cancel to
            /// take another branch.
            /// </summary>
            public UserChosenOption VersionAnswer = UserChosenOption.Overwrite;
            public UserChosenOption OverwriteAnswer = UserChosenOption.Overwrite;
            public readonly List<Tuple<string, object[]>> Calls = new List<Tuple<string, object[]>>();

            public bool ExecuteJsAsync(string methodName, params object[] args)
            {
                // The handler's prefix is stripped so assertions can use short names such as
                // finishImport.
                lock (Calls) Calls.Add(Tuple.Create(methodName.Replace("pwePluginImportHandler.", ""), args));
                // Each question is answered at once by resuming the handler, so the import never
                // waits on a user; warnings are acknowledged with Overwrite.
                switch (methodName)
                {
                    case "pwePluginImportHandler.canCreateNewVersionsOnConflict": Handler.Resume(VersionAnswer); break;
                    case "pwePluginImportHandler.canOverwriteExistingFile": Handler.Resume(OverwriteAnswer); break;
                    case "pwePluginImportHandler.showImportWarnings": Handler.Resume(UserChosenOption.Overwrite); break;
                }
                return true;
            }

            public bool ExecuteJsAsync(string script) => true;

            /// <summary>
            /// Returns the last argument of every call with that name, as a string, e.g. the JSON
            /// list of names passed to showImportFolder.
            /// </summary>
            public string[] Named(string method) => Calls.Where(c => c.Item1 == method).Select(c => (string)c.Item2.Last()).ToArray();
        }

        private ImportResult Import(PortalPage page, params PackageAttachment[] attachments)
        {
            var importData = new PackageImportData { Attachments = attachments, VersionPostfix = "-imported" };
            // Folder 1 with path Project matches the .project file written in the constructor; the
            // GUID is random.
            var folder = new ImportFolder { TargetFolderId = 1, TargetFolderGuid = Guid.NewGuid(), TargetFolderPath = "Project" };
            // A new handler for each import, kept on the page so its answers resume this import.
            page.Handler = new ImportCallbackHandler("import-1", NullLogger.Instance, page);
            // Folders needed under the target are made through the data source inside project
            // folder 1.
            using (var source = new PortalImportSource(true, true, importData, folder, page.Handler, path => ProjectWiseFolder.EnsureFolder(1, path)))
            {
                var result = new ImportPackage(source, new ProjectWiseDocumentStorage(false, false)).Import();
                source.EnsureFinished();
                return result;
            }
        }

        [Fact]
        public void ANewFileIsImportedAnExistingOneBecomesANewVersionAndOneCheckedOutByAnotherUserIsSkipped()
        {
            var page = new PortalPage();

            // new.txt has no match, a.txt matches an existing name, and c.txt is bound to document
            // 2, which another user has checked out.
            var result = Import(page, Attachment("new.txt", "new"), Attachment("a.txt", "new a"), Attachment("c.txt", "new c", boundDocumentId: 2));

            Assert.Equal(ImportResult.Imported, result);
            Assert.Equal("new", Read("new.txt"));
            // The existing a.txt keeps its content; the new content lands in a (1).txt, whose
            // props name document 1 as its original.
            Assert.Equal("old a", Read("a.txt"));
            Assert.Equal("new a", Read("a (1).txt"));
            Assert.Contains("original=1", File.ReadAllLines(Path.Combine(m_root, "Project", ".docs", "a (1).txt.props")));
            Assert.Equal("old c", Read("c.txt"));
            Assert.False(File.Exists(Path.Combine(m_root, "Project", "c (1).txt")));
            // the page shows the imported files and warns of the locked one
            Assert.Equal(new[] { "new.txt", "a.txt" }.OrderBy(n => n), Newtonsoft.Json.JsonConvert.DeserializeObject<string[]>(page.Named("showImportFolder").Single()).OrderBy(n => n));
            // The warning JSON is matched as text, so its field order and spacing must stay as
            // written here.
            Assert.Contains("\"type\":" + (int)ImportWarningType.LockedFile + ",\"fileNames\":[\"c.txt\"]", page.Named("showImportWarnings").Single());
            // Only one version question is asked, the one for a.txt; c.txt is turned away without
            // a question.
            Assert.Single(page.Calls, c => c.Item1 == "canCreateNewVersionsOnConflict");
            Assert.Single(page.Calls, c => c.Item1 == "finishImport");
            // Two downloads, for new.txt and a.txt; the locked c.txt is never fetched.
            Assert.Equal(2, m_requests.Count(r => r.StartsWith("GET ")));
        }

        [Fact]
        public void APackageWhoseEveryFileIsSkippedImportsNothingAndShowsWhy()
        {
            // Skipping the version question leaves a.txt as it is and c.txt is still locked, so
            // nothing is left to import, yet the result is Imported.
            var page = new PortalPage { VersionAnswer = UserChosenOption.Skip };

            var result = Import(page, Attachment("a.txt", "new a"), Attachment("c.txt", "new c", boundDocumentId: 2));

            Assert.Equal(ImportResult.Imported, result);
            Assert.Equal("old a", Read("a.txt"));
            Assert.False(File.Exists(Path.Combine(m_root, "Project", "a (1).txt")));
            // When every file is skipped, no blob is fetched and no progress stage starts.
            Assert.Empty(m_requests);
            Assert.DoesNotContain(page.Calls, c => c.Item1 == "startProgressStage");
            string warnings = page.Named("showImportWarnings").Single();
            Assert.Contains("\"type\":" + (int)ImportWarningType.LockedVersion + ",\"fileNames\":[\"a.txt\"]", warnings);
            Assert.Contains("\"type\":" + (int)ImportWarningType.LockedFile + ",\"fileNames\":[\"c.txt\"]", warnings);
        }

        [Fact]
        public void TwoFilesOfOneNameInThePackageBecomeADocumentAndItsNewVersion()
        {
            var page = new PortalPage();

            Import(page, Attachment("d.txt", "first d"), Attachment("d.txt", "second d"));

            // The id is read from d.txt's props, so the check holds whatever id the storage
            // assigns.
            string id = File.ReadAllLines(Path.Combine(m_root, "Project", ".docs", "d.txt.props")).First(l => l.StartsWith("id=")).Substring(3);
            Assert.Contains("original=" + id, File.ReadAllLines(Path.Combine(m_root, "Project", ".docs", "d (1).txt.props")));
            // The contents are sorted before comparing, so it does not matter which upload became
            // the document and which became its version.
            Assert.Equal(new[] { "first d", "second d" }, new[] { Read("d.txt"), Read("d (1).txt") }.OrderBy(t => t));
        }

        [Fact]
        public void CancellingTheVersionQuestionImportsNothing()
        {
            var page = new PortalPage { VersionAnswer = UserChosenOption.Cancel };

            // Cancelling the version question for a.txt stops the whole import, so b.txt, which
            // needs no question, is not written either.
            Assert.Equal(ImportResult.Cancelled, Import(page, Attachment("a.txt", "new a"), Attachment("b.txt", "new b")));

            Assert.False(File.Exists(Path.Combine(m_root, "Project", "b.txt")));
            // No imported-folder view is shown after a cancel.
            Assert.Empty(page.Named("showImportFolder"));
        }

        [Fact]
        public void AnEmptyFileIsImported()
        {
            var page = new PortalPage();

            // A zero-byte file gets FileSize 0 and is still written as an empty document.
            Assert.Equal(ImportResult.Imported, Import(page, Attachment("empty.txt", "")));

            Assert.Equal("", Read("empty.txt"));
        }

        [Fact]
        public void AFileImportedBeforeIsOverwrittenWhenTheUserSaysSo()
        {
            var page = new PortalPage();

            // Binding to document 1, which is a.txt itself, turns the conflict into an overwrite
            // question rather than a version question. The default answer, Overwrite, then
            // replaces the content in place.
            Assert.Equal(ImportResult.Imported, Import(page, Attachment("a.txt", "second a", boundDocumentId: 1)));

            Assert.Equal("second a", Read("a.txt"));
            // The overwrite question is asked once and names the file.
            Assert.Equal(new[] { "a.txt" }, page.Named("canOverwriteExistingFile"));
        }
    }
}
