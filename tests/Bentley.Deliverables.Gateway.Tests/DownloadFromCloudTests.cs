/*
 * Tests DownloadFromCloud.DownloadBlobAsync against a local blob service that serves the bytes of
 * one path and records each request as its method and path. The download is expected to write the
 * file, return its length, report progress ending at the full length, and ask with one HEAD and
 * then one GET.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using Bentley.Deliverables.Gateway.Helpers;
using Xunit;

namespace Bentley.Deliverables.Gateway.Tests
{
    public class DownloadFromCloudTests
    {
        [Fact]
        public async Task APackageFileIsDownloadedFromItsBlobWithProgressToTheEnd()
        {
            // as the library sets it at sign-in: the storage client checks what it reads through advapi32's MD5
            // (under Mono the stand-in of stubs/native/advapi32)
            Microsoft.Azure.Storage.CloudStorageAccount.UseV1MD5 = false;
            var contents = Encoding.ASCII.GetBytes("%PDF-1.4 cover letter of the package");
            var requests = new List<string>();
            var localFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".pdf");
            var progress = new List<Tuple<long, long>>();
            // Any other path gets null from the lambda; the query string with the signature is not
            // part of the recorded path.
            using (BlobService.Start(path => path == "/packages/cover-letter.pdf" ? contents : null, out string baseUri, requests))
            {
                long length = await DownloadFromCloud.DownloadBlobAsync(null, baseUri + "packages/cover-letter.pdf?sv=2019-07-07&sig=test", localFile,
                    (done, total) => { lock (progress) progress.Add(Tuple.Create(done, total)); }, default);

                Assert.Equal(contents.Length, length);
                Assert.Equal(contents, File.ReadAllBytes(localFile));
                Assert.Contains(Tuple.Create((long)contents.Length, (long)contents.Length), progress);
                Assert.Equal(new[] { "HEAD /packages/cover-letter.pdf", "GET /packages/cover-letter.pdf" }, requests);
            }
            // Runs only when every assertion passes; a failing test leaves the file in the
            // temporary folder.
            File.Delete(localFile);
        }
    }
}
