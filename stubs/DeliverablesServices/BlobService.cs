// Part of the deliverables services' stand-in (servers not here): the blob storage that packages' files are downloaded from.
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using Bentley.Deliverables.Tests;

namespace Bentley.Deliverables.Gateway.Tests
{
    /// <summary>A blob container on a local listener: answers a blob's properties (HEAD) and contents (GET).</summary>
    internal static class BlobService
    {
        /// <summary>Serves the blobs by path (null: none) under baseUri, a free port's address.</summary>
        public static HttpListener Start(Func<string, byte[]> blobs, out string baseUri, List<string> requests)
        {
            baseUri = $"http://127.0.0.1:{LocalHttpServer.FreePort()}/";
            return Start(blobs, baseUri, requests);
        }

        /// <summary>Serves the blobs by path (null: none) under baseUri.</summary>
        public static HttpListener Start(Func<string, byte[]> blobs, string baseUri, List<string> requests)
        {
            var listener = new HttpListener();
            listener.Prefixes.Add(baseUri);
            listener.Start();
            Task.Run(async () =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = await listener.GetContextAsync(); } catch (Exception) { return; }
                    lock (requests) requests.Add(context.Request.HttpMethod + " " + context.Request.Url.AbsolutePath);
                    var response = context.Response;
                    byte[] contents = blobs(context.Request.Url.AbsolutePath);
                    if (null == contents)
                    {
                        response.StatusCode = 404;
                        response.Close();
                        continue;
                    }
                    response.Headers["x-ms-blob-type"] = "BlockBlob";
                    response.Headers["ETag"] = "\"0x1\"";
                    response.Headers["Last-Modified"] = "Wed, 01 May 2024 10:00:00 GMT";
                    response.Headers["x-ms-version"] = "2019-07-07";
                    response.ContentType = "application/octet-stream";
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
    }
}
