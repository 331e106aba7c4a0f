/*
 * Reads document properties from a temporary DMS data source holding one document, plan.dgn, with
 * id 20. Each call takes document GUIDs and a property number and returns a map keyed by GUID.
 * Asking about document 77, which has no file, leaves that key out of the map.
 */
using System;
using System.IO;
using Bentley.Deliverables.Storage;
using Xunit;

namespace Bentley.Deliverables.Storage.Tests
{
    [Collection("DMS data source")]
    public class ProjectWiseDocumentsPropertiesTests : IDisposable
    {
        /// <summary>
        /// A new root for every test instance; the constructor and Dispose both work under it.
        /// </summary>
        private readonly string m_root = Path.Combine(Path.GetTempPath(), "dms-" + Guid.NewGuid().ToString("N"));

        public ProjectWiseDocumentsPropertiesTests()
        {
            var project = Path.Combine(m_root, "Project");
            Directory.CreateDirectory(Path.Combine(project, ".docs"));
            File.WriteAllText(Path.Combine(project, ".project"), "id=4\n");
            File.WriteAllText(Path.Combine(project, "plan.dgn"), "p");
            File.WriteAllText(Path.Combine(project, ".docs", "plan.dgn.props"), "id=20\nname=Plan\nversionno=2\noriginal=19\n");
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", m_root);
        }

        public void Dispose()
        {
            Directory.Delete(m_root, true);
        }

        private static Guid DocumentGuid(int projectId, int documentId)
        {
            return new Guid(documentId, 0, 0, (byte)'D', (byte)'M', (byte)'S', (byte)'D', (byte)'O', (byte)'C', 0, 0);
        }

        [Fact]
        public void ThePortalReadsNamesNumbersAndGuidsOfTheDocumentsThatExist()
        {
            var plan = DocumentGuid(4, 20);
            var missing = DocumentGuid(4, 77);

            // The numbers are the property ids each call takes. The expected values come from the
            // props file written in the constructor: "Plan" from name=, the file name plan.dgn, 2
            // from versionno= and the document-19 GUID from original=.
            var names = ProjectWiseDocumentsProperties.GetDocumentsStringProperty(new[] { plan, missing }, 20);
            var files = ProjectWiseDocumentsProperties.GetDocumentsStringProperty(new[] { plan }, 21);
            var versions = ProjectWiseDocumentsProperties.GetDocumentsIntegerProperty(new[] { plan, missing }, 2);
            var originals = ProjectWiseDocumentsProperties.GetDocumentsGuidProperty(new[] { plan }, 49);

            // Assert.Single shows the missing document is dropped rather than mapped to null or an
            // empty value.
            Assert.Equal("Plan", Assert.Single(names).Value);
            Assert.Equal("plan.dgn", files[plan]);
            Assert.Equal(2L, Assert.Single(versions).Value);
            Assert.Equal(DocumentGuid(4, 19), originals[plan]);
        }
    }
}
