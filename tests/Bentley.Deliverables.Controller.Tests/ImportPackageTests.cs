using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Storage;
using Bentley.Deliverables.Tests;
using Xunit;

namespace Bentley.Deliverables.Controller.Tests
{
    /// <summary>
    /// The package import into the DMS data source (dmscli stand-in, DMS_DATASOURCE): runs with
    /// LD_LIBRARY_PATH=build/native.
    /// </summary>
    public class ImportPackageTests : IDisposable
    {
        private readonly string m_root = Path.Combine(Path.GetTempPath(), "dms-" + Guid.NewGuid().ToString("N"));
        private readonly LocalHttpServer m_server = new LocalHttpServer();
        private readonly Dictionary<string, string> m_blobs = new Dictionary<string, string>();

        public ImportPackageTests()
        {
            Directory.CreateDirectory(Path.Combine(m_root, "Project", ".docs"));
            File.WriteAllText(Path.Combine(m_root, "Project", ".project"), "id=1\nname=Project\n");
            File.WriteAllText(Path.Combine(m_root, "Project", "a.txt"), "old a");
            File.WriteAllText(Path.Combine(m_root, "Project", ".docs", "a.txt.props"), "id=1\nstate=in\nversion=A\n");
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", m_root);
            m_server.Respond = r => m_blobs.TryGetValue(r.Path, out string body) ? Tuple.Create(200, body) : Tuple.Create(404, "");
        }

        public void Dispose()
        {
            m_server.Dispose();
            Directory.Delete(m_root, true);
        }

        private FileInfo Attachment(string name, string content)
        {
            m_blobs["/blob/" + name] = content;
            return new FileInfo(1, name, m_server.BaseUri + "blob/" + name, content.Length);
        }

        [Fact]
        public void ANewFileBecomesADocumentAndAFileOfTheSameNameANewVersionOfTheExistingOne()
        {
            var source = new Source(Attachment("a.txt", "new a"), Attachment("b.txt", "new b")) { VersionChoice = UserChosenOption.Overwrite };

            using (var import = new ImportPackage(source, new ProjectWiseDocumentStorage(false, false)))
            {
                Assert.Equal(ImportResult.Imported, import.Import());
            }

            Assert.Equal("new b", File.ReadAllText(Path.Combine(m_root, "Project", "b.txt")));
            Assert.Equal("old a", File.ReadAllText(Path.Combine(m_root, "Project", "a.txt")));
            Assert.Equal("new a", File.ReadAllText(Path.Combine(m_root, "Project", "a (1).txt")));
            var versionProps = File.ReadAllLines(Path.Combine(m_root, "Project", ".docs", "a (1).txt.props"));
            Assert.Contains("original=1", versionProps);
            Assert.Contains("version=1-imported", versionProps);
            Assert.Equal(new[] { "a.txt", "b.txt" }, source.Completed.OrderBy(n => n));
            Assert.All(source.Files, f => Assert.NotEqual(Guid.Empty, f.GetExternalId()));
            Assert.Equal(1, source.VersionQuestions);
            Assert.Empty(source.Errors);
        }

        [Fact]
        public void TwoFilesOfOneNameInThePackageBecomeADocumentAndItsNewVersion()
        {
            var source = new Source(Attachment("c.txt", "first c"), Attachment("c.txt", "second c")) { VersionChoice = UserChosenOption.Overwrite };

            using (var import = new ImportPackage(source, new ProjectWiseDocumentStorage(false, false)))
            {
                Assert.Equal(ImportResult.Imported, import.Import());
            }

            Assert.Equal("second c", File.ReadAllText(Path.Combine(m_root, "Project", "c.txt")));
            Assert.Contains(File.ReadAllText(Path.Combine(m_root, "Project", "c (1).txt")), new[] { "first c", "second c" });
            Assert.Contains("original=" + File.ReadAllLines(Path.Combine(m_root, "Project", ".docs", "c.txt.props")).First(l => l.StartsWith("id=")).Substring(3),
                File.ReadAllLines(Path.Combine(m_root, "Project", ".docs", "c (1).txt.props")));
            Assert.NotEqual(source.Files[0].GetExternalId(), source.Files[1].GetExternalId());
        }

        [Fact]
        public void ImportedDocumentsGetTheFinalStatusOnlyWhereTheUserMayLockDocuments()
        {
            var denied = new Source(Attachment("d.txt", "d")) { LockDocuments = true };
            using (var import = new ImportPackage(denied, new ProjectWiseDocumentStorage(false, false)))
            {
                import.Import();
            }
            Assert.Equal(ImportErrorMessage.INSUFFICIENT_PERMISSIONS, Assert.Single(denied.Errors));
            Assert.DoesNotContain("final=1", File.ReadAllLines(Path.Combine(m_root, "Project", ".docs", "d.txt.props")));

            File.WriteAllText(Path.Combine(m_root, ".usersettings"), "212=1\n");
            var allowed = new Source(Attachment("e.txt", "e")) { LockDocuments = true };
            using (var import = new ImportPackage(allowed, new ProjectWiseDocumentStorage(false, false)))
            {
                import.Import();
            }
            Assert.Empty(allowed.Errors);
            Assert.Contains("final=1", File.ReadAllLines(Path.Combine(m_root, "Project", ".docs", "e.txt.props")));
        }

        [Fact]
        public void SkippingTheVersionConflictImportsOnlyTheNewFileAndReportsTheSkippedOne()
        {
            var source = new Source(Attachment("a.txt", "new a"), Attachment("b.txt", "new b")) { VersionChoice = UserChosenOption.Skip };

            using (var import = new ImportPackage(source, new ProjectWiseDocumentStorage(false, false)))
            {
                Assert.Equal(ImportResult.Imported, import.Import());
            }

            Assert.False(File.Exists(Path.Combine(m_root, "Project", "a (1).txt")));
            Assert.Equal(new[] { "b.txt" }, source.Completed);
            Assert.Equal(new[] { "a.txt" }, source.VersionedSkipped);
        }

        [Fact]
        public void CancellingTheVersionQuestionImportsNothing()
        {
            var source = new Source(Attachment("a.txt", "new a"), Attachment("b.txt", "new b")) { VersionChoice = UserChosenOption.Cancel };

            using (var import = new ImportPackage(source, new ProjectWiseDocumentStorage(false, false)))
            {
                Assert.Equal(ImportResult.Cancelled, import.Import());
            }

            Assert.False(File.Exists(Path.Combine(m_root, "Project", "b.txt")));
            Assert.Null(source.Completed);
        }

        [Fact]
        public void AFileImportedBeforeIsOverwrittenWhenTheUserSaysSo()
        {
            var first = new Source(Attachment("b.txt", "first b"));
            using (var import = new ImportPackage(first, new ProjectWiseDocumentStorage(false, false)))
            {
                import.Import();
            }
            var again = Attachment("b.txt", "second b");
            again.SetExternalId(first.Files[0].GetExternalId());
            var second = new Source(again) { OverwriteChoice = UserChosenOption.Overwrite };

            using (var import = new ImportPackage(second, new ProjectWiseDocumentStorage(false, false)))
            {
                Assert.Equal(ImportResult.Imported, import.Import());
            }

            Assert.Equal("second b", File.ReadAllText(Path.Combine(m_root, "Project", "b.txt")));
            Assert.Equal(new[] { "b.txt" }, second.OverwriteQuestions);
        }

        private class FileInfo : IImportFileInfo
        {
            private readonly int m_folder;
            private readonly string m_name;
            private readonly string m_uri;
            private readonly long m_size;
            private readonly Guid m_fileId = Guid.NewGuid();
            private Guid m_externalId;

            public FileInfo(int folder, string name, string uri, long size)
            {
                m_folder = folder;
                m_name = name;
                m_uri = uri;
                m_size = size;
            }

            public Guid GetExternalId() => m_externalId;
            public void SetExternalId(Guid docId) => m_externalId = docId;
            public int GetTargetFolderId() => m_folder;
            public string GetFileName() => m_name;
            public long GetFileSize() => m_size;
            public Guid GetFileId() => m_fileId;
            public FileDescriptor GetFileDescriptor() => new FileDescriptor { BlobAddress = m_uri };
            public Guid GetBindingId() => Guid.Empty;
            public void SetBindingDocumentId(IImportSource importSource, Guid documentId) { }
            public Dictionary<string, string> GetAttributes() => new Dictionary<string, string>();
        }

        /// <summary>An import source as the portal hands it over: downloads over HTTP and answers the questions.</summary>
        private class Source : IImportSource
        {
            public Source(params FileInfo[] files) { Files = files.ToList<IImportFileInfo>(); }

            public List<IImportFileInfo> Files { get; }
            public UserChosenOption VersionChoice { get; set; } = UserChosenOption.Cancel;
            public UserChosenOption OverwriteChoice { get; set; } = UserChosenOption.Cancel;
            public List<string> Completed { get; private set; }
            public List<string> VersionedSkipped { get; private set; }
            public List<string> OverwriteQuestions { get; } = new List<string>();
            public int VersionQuestions { get; private set; }

            public List<IImportFileInfo> CollectDocumentsToImport(IDocumentStorage documentStorage) => Files;
            public bool CanCreateVersions() => false;
            public bool IsBackgroundTask() => false;
            public string GetVersionPostfix() => "-imported";
            public int GetTargetFolderId() => 1;
            public bool ShouldLockDocuments() => LockDocuments;
            public int GetDownloadDialogTitle() => 0;
            public bool DoesRequireEnvironment() => false;
            public IFileBindingsCollector GetFileBindingsCollector() => null;
            public void SetFileBindings(Dictionary<Guid, int> docIdToSequenceNo, Dictionary<Guid, Guid> fileIdToBindingGuid, Dictionary<Guid, Guid> fileIdToExternalId) { }

            public void DownloadFiles(IEnumerable<FileDescriptor> filesToDownload, Dictionary<string, string> filePaths, Guid cancellationToken, IFileProgressCallback progressCallback)
            {
                foreach (var file in filesToDownload)
                {
                    var path = Path.GetTempFileName();
                    using (var client = new WebClient())
                    {
                        client.DownloadFile(file.BlobAddress, path);
                    }
                    progressCallback.Progress(file.BlobAddress, new System.IO.FileInfo(path).Length, 0);
                    filePaths[file.BlobAddress] = path;
                }
            }

            public bool RejectPackage() => false;
            public Guid RegisterCancellationToken() => Guid.NewGuid();
            public void RemoveCancellationToken(Guid cancellationTokenId) { }
            public void SetCancellationTokenCancelled(Guid cancellationTokenId) { }

            public UserChosenOption DoOverwriteFile(string file)
            {
                OverwriteQuestions.Add(file);
                return OverwriteChoice;
            }

            public bool CanSkipConflictingPackageItem(string fileName, string conflictingDocumentFileName) => true;

            public UserChosenOption OnVersionConflict(string versionPostfix, bool allowReject)
            {
                VersionQuestions++;
                return VersionChoice;
            }

            public UserChosenOption OnVersionConflictInPackage(bool allowReject) => VersionChoice;
            public void ShowErrorMessage(string errorMessage) => throw new InvalidOperationException(errorMessage);
            public List<ImportErrorMessage> Errors { get; } = new List<ImportErrorMessage>();
            public bool LockDocuments { get; set; }
            public void ShowErrorMessageById(ImportErrorMessage errorMessageId) => Errors.Add(errorMessageId);

            public void ShowDialogAfterImport(List<string> finalDocsSkip, List<string> versionedDocsSkip, List<string> lockedDocsSkip, List<string> conflictingDocsSkip)
            {
                VersionedSkipped = versionedDocsSkip;
            }

            public void ShowFailedAttributeImportDlg(HashSet<string> invalidValueAttributes, List<string> invalidValueFiles, HashSet<string> missingRequiredAttributes,
                List<string> missingRequiredFiles, HashSet<string> missingAttributes, List<string> missingAttributeFiles, Dictionary<string, string> documentsWithErrors)
            {
                throw new InvalidOperationException("attribute errors");
            }

            public bool CompleteImport(List<string> importedFileNames)
            {
                Completed = importedFileNames;
                return true;
            }

            public IProgressControl CreateProgressControl(int dialogTitleId) => new ProjectWiseProgressControl(new ProgressUI(), ImportDownloadType.Import);
            public void RefreshProject(int projectId) { }
        }

        private class ProgressUI : IProgressUI
        {
            public Guid StartNextStep(string stageName, ulong totalSize) => Guid.NewGuid();
            public bool WasCanceled() => false;
            public void SetProgress(Guid stageId, ulong bytesSent, ulong totalBytes) { }
            public void SetCancellationListener(ICancellationListener listener) { }
            public void Show() { }
        }
    }
}
