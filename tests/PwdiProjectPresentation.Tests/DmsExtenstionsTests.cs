using System.IO;
using DmsApi;
using Xunit;

namespace PwdiProjectPresentation.Tests
{
    public class DmsExtenstionsTests
    {
        [Fact]
        public void ImportingTheWorkingCopyOfADocumentOutToAnotherUserKeepsTheWorkingCopy()
        {
            using (var host = new HostFixture())
            {
                File.WriteAllText(Path.Combine(host.ProjectDir, "a.txt"), "server");
                // The props file registers a.txt as document 7 at version 1, checked out by bob.
                File.WriteAllText(Path.Combine(host.ProjectDir, ".docs", "a.txt.props"), "id=7\nversion=1\nstate=out\noutuser=bob\n");
                var folder = new Folder(@"::ODMA\DMS\F1!Cds", PwdiProjectPresentationDms.Dms.Provider);
                // The working copy's path comes from the provider, based on the ODMA id that
                // FindDocument returns for a.txt.
                string workingCopy = PwdiProjectPresentationDms.Dms.Provider.PathFromOdmaId(folder.FindDocument("a.txt"));
                Directory.CreateDirectory(Path.GetDirectoryName(workingCopy));
                File.WriteAllText(workingCopy, "my edits");

                // The null result and null version show that no version was created for the other
                // user's document.
                Assert.Null(folder.ImportFileCreateVersion(workingCopy, out string version, true));
                Assert.Null(version);
                Assert.Equal("my edits", File.ReadAllText(workingCopy));
            }
        }
    }
}
