using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Bentley.Deliverables.Gateway.Helpers;
using Xunit;

namespace Bentley.Deliverables.Gateway.Tests
{
    public class DownloadFromCloudTests
    {
        /// <summary>A blob container on a local listener: answers the blob's properties (HEAD) and contents (GET).</summary>
        private static HttpListener BlobService(byte[] contents, out string blobUri, List<string> requests)
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Start();
            blobUri = $"http://127.0.0.1:{port}/packages/cover-letter.pdf?sv=2019-07-07&sig=test";
            Task.Run(async () =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = await listener.GetContextAsync(); } catch (Exception) { return; }
                    lock (requests) requests.Add(context.Request.HttpMethod + " " + context.Request.Url.AbsolutePath);
                    var response = context.Response;
                    response.Headers["x-ms-blob-type"] = "BlockBlob";
                    response.Headers["ETag"] = "\"0x1\"";
                    response.Headers["Last-Modified"] = "Wed, 01 May 2024 10:00:00 GMT";
                    response.Headers["x-ms-version"] = "2019-07-07";
                    response.ContentType = "application/pdf";
                    // a GET may ask for a range (the storage client resumes a download so): answered as blob storage does
                    int from = 0, to = contents.Length - 1;
                    string range = context.Request.Headers["x-ms-range"] ?? context.Request.Headers["Range"];
                    if (range != null && range.StartsWith("bytes="))
                    {
                        string[] bounds = range.Substring(6).Split('-');
                        from = int.Parse(bounds[0]);
                        if (bounds[1].Length > 0) to = Math.Min(to, int.Parse(bounds[1]));
                        response.StatusCode = 206;
                        response.Headers["Content-Range"] = $"bytes {from}-{to}/{contents.Length}";
                    }
                    response.ContentLength64 = to - from + 1;
                    if (context.Request.HttpMethod == "GET")
                    {
                        response.OutputStream.Write(contents, from, to - from + 1);
                    }
                    response.Close();
                }
            });
            return listener;
        }

        [Fact]
        public async Task APackageFileIsDownloadedFromItsBlobWithProgressToTheEnd()
        {
            // Mono has no advapi32: the storage client checks what it reads with the framework's MD5
            Microsoft.Azure.Storage.CloudStorageAccount.UseV1MD5 = true;
            var contents = Encoding.ASCII.GetBytes("%PDF-1.4 cover letter of the package");
            var requests = new List<string>();
            var localFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".pdf");
            var progress = new List<Tuple<long, long>>();
            using (BlobService(contents, out string blobUri, requests))
            {
                long length = await DownloadFromCloud.DownloadBlobAsync(null, blobUri, localFile,
                    (done, total) => { lock (progress) progress.Add(Tuple.Create(done, total)); }, default);

                Assert.Equal(contents.Length, length);
                Assert.Equal(contents, File.ReadAllBytes(localFile));
                Assert.Contains(Tuple.Create((long)contents.Length, (long)contents.Length), progress);
                Assert.Equal(new[] { "HEAD /packages/cover-letter.pdf", "GET /packages/cover-letter.pdf" }, requests);
            }
            File.Delete(localFile);
        }
    }
}
