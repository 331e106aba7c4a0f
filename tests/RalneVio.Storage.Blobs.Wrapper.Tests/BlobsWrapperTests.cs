/*
 * Tests BlobsWrapper.TryDownloadTo against BlobServer, a loopback HttpListener that serves one
 * blob and records the method of every request. Content can be changed between calls. When the
 * server sends Content-MD5, a local file whose hash matches is kept after only a HEAD, while a
 * changed blob is fetched with GET. The file ends read-only, and a stamp file holds the last
 * token. Without a hash, the token passed in decides: the same token makes no request, and a new
 * one downloads again. Each test works in its own temp folder, removed in Dispose.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace RalneVio.Storage.Blobs.Wrapper.Tests
{
    // A local blob endpoint serving one blob: HEAD gives its properties (Content-MD5 when WithHash), GET its bytes.
    sealed class BlobServer : IDisposable
    {
        readonly HttpListener _listener = new HttpListener();
        public readonly List<string> Methods = new List<string>();
        public readonly string Url;
        public byte[] Content = Encoding.UTF8.GetBytes("current drawing");
        public bool WithHash = true;

        public BlobServer()
        {
            var socket = new TcpListener(IPAddress.Loopback, 0);
            socket.Start();
            var port = ((IPEndPoint)socket.LocalEndpoint).Port;
            socket.Stop();
            _listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            _listener.Start();
            // The URL names blob plan.dwg and carries a query string; the port is the free one
            // found above.
            Url = "http://127.0.0.1:" + port + "/account/share/plan.dwg?sv=2020-08-04&sig=x";
            Task.Run(Serve);
        }

        async Task Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = await _listener.GetContextAsync(); } catch { return; }
                var res = ctx.Response;
                lock (Methods) Methods.Add(ctx.Request.HttpMethod);
                res.ContentType = "application/octet-stream";
                res.Headers.Add("x-ms-blob-type", "BlockBlob");
                if (WithHash)
                    using (var md5 = MD5.Create()) res.Headers.Add("Content-MD5", Convert.ToBase64String(md5.ComputeHash(Content)));
                res.ContentLength64 = Content.Length;
                // HEAD gets the same headers and length as GET, but no body.
                if (ctx.Request.HttpMethod == "GET") res.OutputStream.Write(Content, 0, Content.Length);
                res.Close();
            }
        }

        public void Dispose() => _listener.Close();
    }

    public class BlobsWrapperTests : IDisposable
    {
        readonly string _folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());

        public BlobsWrapperTests() => Directory.CreateDirectory(_folder);

        public void Dispose()
        {
            // Read-only flags are cleared first, because the downloader leaves its files read-only
            // and the delete would otherwise fail.
            foreach (var f in Directory.GetFiles(_folder, "*", SearchOption.AllDirectories)) File.SetAttributes(f, FileAttributes.Normal);
            Directory.Delete(_folder, true);
        }

        string Local(string text)
        {
            var path = Path.Combine(_folder, "plan.dwg");
            File.WriteAllText(path, text);
            return path;
        }

        [Fact]
        public void KeepsAnUpToDateCopyAndReplacesAStaleOne()
        {
            using (var server = new BlobServer())
            {
                var path = Local("current drawing");
                Assert.Equal(path, BlobsWrapper.TryDownloadTo(server.Url, _folder, "t1", "plan.dwg"));
                // The local text matches the server's hash, so a single HEAD is enough and nothing
                // is downloaded.
                Assert.Equal(new[] { "HEAD" }, server.Methods);
                Assert.True(File.GetAttributes(path).HasFlag(FileAttributes.ReadOnly));

                server.Content = Encoding.UTF8.GetBytes("revised drawing");
                Assert.Equal(path, BlobsWrapper.TryDownloadTo(server.Url, _folder, "t2", "plan.dwg"));
                // The second call adds two HEADs and a GET, since the hash no longer matches the
                // local file.
                Assert.Equal(new[] { "HEAD", "HEAD", "GET" }, server.Methods);
                Assert.Equal("revised drawing", File.ReadAllText(path));
                Assert.True(File.GetAttributes(path).HasFlag(FileAttributes.ReadOnly));
                // The stamp is kept under _stamp, named after the blob, and holds the latest
                // token.
                Assert.Equal("t2", File.ReadAllText(Path.Combine(_folder, "_stamp", "plan.stamp")));
            }
        }

        [Fact]
        public void WithoutHashTheTimestampStampDecides()
        {
            using (var server = new BlobServer { WithHash = false })
            {
                // With no local copy yet and no hash to compare, the first call downloads with one
                // GET.
                BlobsWrapper.TryDownloadTo(server.Url, _folder, "t1", "plan.dwg", "copy.dwg");
                Assert.Equal(new[] { "GET" }, server.Methods);

                server.Content = Encoding.UTF8.GetBytes("revised drawing");
                BlobsWrapper.TryDownloadTo(server.Url, _folder, "t1", "plan.dwg", "copy.dwg");
                // The same token t1 skips the server, so the copy keeps the old text despite the
                // changed content.
                Assert.Equal("current drawing", File.ReadAllText(Path.Combine(_folder, "copy.dwg")));

                BlobsWrapper.TryDownloadTo(server.Url, _folder, "t2", "plan.dwg", "copy.dwg");
                // The t1 call added no request; the new token t2 causes two HEADs and a GET,
                // fetching the revised text.
                Assert.Equal(new[] { "GET", "HEAD", "HEAD", "GET" }, server.Methods);
                Assert.Equal("revised drawing", File.ReadAllText(Path.Combine(_folder, "copy.dwg")));
            }
        }
    }
}
