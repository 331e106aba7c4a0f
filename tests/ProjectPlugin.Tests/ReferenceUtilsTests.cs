/*
 * Checks that the links of a Revit document are matched to a project's items through the local
 * folder that a project folder is mapped to. Each test instance creates its own temporary
 * directory and deletes it with all its content in Dispose. The test builds a project whose folder
 * maps to that directory, adds link types to a document with Link, and then compares what
 * GetReferencesForProject returns.
 */
using System;
using System.IO;
using Autodesk.Revit.DB;
using ProjectPlugin.Utils;
using PwdiProject;
using Xunit;

namespace ProjectPlugin.Tests
{
    public class ReferenceUtilsTests : IDisposable
    {
        /// <summary>
        /// The Guid gives each test instance a directory name of its own.
        /// </summary>
        readonly string _dir = Path.Combine(Path.GetTempPath(), "pp_refs_" + Guid.NewGuid().ToString("N"));

        public ReferenceUtilsTests() { Directory.CreateDirectory(_dir); }

        public void Dispose() { Directory.Delete(_dir, true); }

        /// <summary>
        /// Creates a Revit link type named after the file, with an external reference to the given
        /// path, and returns its id so that the test can compare it with the attachment found.
        /// </summary>
        static ElementId Link(Document doc, string path)
        {
            var link = new RevitLinkType
            {
                Name = Path.GetFileName(path),
                ExternalFile = new ExternalFileReference(ExternalFileReferenceType.RevitLink, ModelPathUtils.ConvertUserVisiblePathToModelPath(path))
            };
            doc.Add(link);
            return link.Id;
        }

        // The links of a Revit document that lie in a project folder's mapped local folder are the project's
        // attachments (matched by file name among the folder's active items); other links are not.
        [Fact]
        public void GetReferencesForProject_FindsTheLinksOfMappedFolderItems()
        {
            var project = new Project();
            var folder = new ProjectFolder { Name = "Links", UsesMappedLocalFolder = true, MappedLocalFolder = _dir };
            project.Add(folder);
            var dms = new Repository { RepositoryId = "dms", RepositoryType = RepositoryType.PW };
            var site = new ProjectItem { Name = "Site.rvt", IsActive = true, Document = new RepositoryObjectRef { Name = "Site.rvt", RepositoryPath = @"pw:\\srv\Links\Site.rvt", Repository = dms } };
            // This item is in the same folder as Site.rvt and its link also lies in the mapped
            // directory, but it is inactive, so it must not be matched.
            var old = new ProjectItem { Name = "Old.rvt", IsActive = false, Document = new RepositoryObjectRef { Name = "Old.rvt", RepositoryPath = @"pw:\\srv\Links\Old.rvt", Repository = dms } };
            foreach (var item in new[] { site, old }) { project.Add(item); folder.Add(item); }

            var doc = new Document { Title = "Main" };
            var siteLink = Link(doc, Path.Combine(_dir, "Site.rvt"));
            Link(doc, Path.Combine(_dir, "Old.rvt"));
            // This link lies outside the mapped directory, so it must not be matched either.
            Link(doc, Path.Combine(Path.GetTempPath(), "Elsewhere.rvt"));

            var refs = doc.GetReferencesForProject(project);

            var attachment = Assert.Single(refs);
            Assert.Same(site, attachment.ProjectItem);
            // The attachment keeps the link type's id as its tag and the id's integer value as its
            // attachment id.
            Assert.Equal(siteLink, attachment.Tag);
            Assert.Equal((ulong)siteLink.IntegerValue, attachment.AttachmentId);
        }
    }
}
