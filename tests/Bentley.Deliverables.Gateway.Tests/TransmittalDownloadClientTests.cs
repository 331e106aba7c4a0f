/*
 * Runs TransmittalDownloadClient against a LocalHttpServer. A 200 response yields the body bytes,
 * and the request path shows which file was asked for. A server given no Respond function answers
 * 404, and that surfaces as a thrown WebException.
 */
using System;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using Bentley.Deliverables.Tests;
using TransmittalLib;
using TransmittalLib.Helpers;
using Xunit;

namespace Bentley.Deliverables.Gateway.Tests
{
    public class TransmittalDownloadClientTests
    {
        [Fact]
        public async Task DownloadReturnsTheFile()
        {
            const string contents = "cover letter of transmittal T-0001";
            using (var server = new LocalHttpServer { Respond = r => Tuple.Create(200, contents) })
            {
                // the size reported through the progress events is not checked: WebClient posts them and the
                // completion to the thread pool, in no fixed order
                byte[] data = await new TransmittalDownloadClient().DownloadDataTaskAsync(new Uri(server.BaseUri, "files/cover.pdf"), null, new ValueWrapper<long?>());

                Assert.Equal(contents, Encoding.UTF8.GetString(data));
                // The relative "files/cover.pdf" is resolved against the root of BaseUri, giving
                // the absolute request path checked here.
                Assert.Equal("/files/cover.pdf", server.Requests[0].Path);
            }
        }

        [Fact]
        public async Task ServerErrorFailsTheDownload()
        {
            using (var server = new LocalHttpServer())
            {
                var error = await Assert.ThrowsAsync<WebException>(() => new TransmittalDownloadClient().DownloadDataTaskAsync(new Uri(server.BaseUri, "files/missing.pdf")));
                // The failed response stays reachable through WebException.Response, so its status
                // can still be read after the throw.
                Assert.Equal(HttpStatusCode.NotFound, ((HttpWebResponse)error.Response).StatusCode);
            }
        }
    }
}
