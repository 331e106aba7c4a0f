/*
 * Checks DocumentRevisionResolver against a temporary DMS data source. It holds one document, id
 * 10 at version 0, and its revision, id 11 at version 1 with original=10. Resolve maps a document
 * GUID and a version number to the GUID of the document that holds that version. The flag given to
 * Create decides the result when nothing matches: true yields Guid.Empty, and false hands back the
 * GUID that was asked for.
 */
using System;
using System.IO;
using Bentley.Deliverables.Storage;
using Xunit;

namespace Bentley.Deliverables.Storage.Tests
{
    /// <summary>
    /// Bound document revisions resolved against the DMS data source (dmscli stand-in, DMS_DATASOURCE): runs with
    /// LD_LIBRARY_PATH=build/native.
    /// </summary>
    [Collection("DMS data source")]
    public class DocumentRevisionResolverTests : IDisposable
    {
        private readonly string m_root = Path.Combine(Path.GetTempPath(), "dms-" + Guid.NewGuid().ToString("N"));

        public DocumentRevisionResolverTests()
        {
            var project = Path.Combine(m_root, "Project");
            Directory.CreateDirectory(Path.Combine(project, ".docs"));
            File.WriteAllText(Path.Combine(project, ".project"), "id=3\n");
            File.WriteAllText(Path.Combine(project, "a.txt"), "a");
            // The props file under .docs holds a file's document id and version; the revision's
            // original= entry links it back to id 10.
            File.WriteAllText(Path.Combine(project, ".docs", "a.txt.props"), "id=10\nversionno=0\n");
            File.WriteAllText(Path.Combine(project, "a (1).txt"), "a1");
            File.WriteAllText(Path.Combine(project, ".docs", "a (1).txt.props"), "id=11\noriginal=10\nversionno=1\n");
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", m_root);
        }

        public void Dispose()
        {
            Directory.Delete(m_root, true);
        }

        /// <summary>A document's GUID as the DMS client stand-in makes it from its id.</summary>
        private static Guid DocumentGuid(int projectId, int documentId)
        {
            // The document id fills the first field and the remaining bytes are fixed, matching
            // the GUIDs the resolver returns for ids 10 and 11.
            return new Guid(documentId, 0, 0, (byte)'D', (byte)'M', (byte)'S', (byte)'D', (byte)'O', (byte)'C', 0, 0);
        }

        [Fact]
        public void ARevisionOfABoundDocumentResolvesToTheVersionThatHasIt()
        {
            var original = DocumentGuid(3, 10);
            var resolver = DocumentRevisionResolver.Create(new[] { original }, true);

            // Version 0 is the bound document itself; version 1 resolves to document 11, whose
            // original is 10.
            Assert.Equal(original, resolver.Resolve(original, 0));
            Assert.Equal(DocumentGuid(3, 11), resolver.Resolve(original, 1));
        }

        [Fact]
        public void AMissingRevisionOrDocumentGivesEmptyOnlyWhenMissingOnesAreForgotten()
        {
            var original = DocumentGuid(3, 10);
            var unknown = DocumentGuid(3, 99);

            var forgetting = DocumentRevisionResolver.Create(new[] { original }, true);
            // With true, a version nobody has (7) and a document with no file (99) both resolve to
            // Guid.Empty.
            Assert.Equal(Guid.Empty, forgetting.Resolve(original, 7));
            Assert.Equal(Guid.Empty, forgetting.Resolve(unknown, 0));

            var keeping = DocumentRevisionResolver.Create(new[] { original }, false);
            // With false, the same misses resolve to the GUID passed in, unchanged.
            Assert.Equal(original, keeping.Resolve(original, 7));
            Assert.Equal(unknown, keeping.Resolve(unknown, 0));
        }
    }
}
