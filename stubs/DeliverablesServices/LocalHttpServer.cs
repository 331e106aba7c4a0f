// Part of the deliverables services' stand-in (servers not here): the HTTP listener that serves them.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;

namespace Bentley.Deliverables.Tests
{
    /// <summary>A local HTTP listener on 127.0.0.1 (a free port): records each request and answers with Respond.</summary>
    internal sealed class LocalHttpServer : IDisposable
    {
        public class Request
        {
            public string Method;
            public string Path;
            public string Body;
            public WebHeaderCollection Headers;
        }

        private readonly HttpListener m_listener = new HttpListener();

        public List<Request> Requests { get; } = new List<Request>();

        public Func<Request, Tuple<int, string>> Respond { get; set; } = r => Tuple.Create(404, "");

        public Uri BaseUri { get; }

        public LocalHttpServer() : this(new Uri($"http://127.0.0.1:{FreePort()}/"))
        {
        }

        /// <summary>A listener at the given address (its path ends with a slash).</summary>
        public LocalHttpServer(Uri baseUri)
        {
            BaseUri = baseUri;
            m_listener.Prefixes.Add(BaseUri.AbsoluteUri);
            m_listener.Start();
            Task.Run(Serve);
        }

        public static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        /// <summary>The answer of the URL discovery service: key -> URL.</summary>
        public static string BuddiAnswer(string url) =>
            @"{""result"":{""url"":""" + url + @"""},""resultInfo"":{""resultCount"":1,""message"":""Success""}}";

        private async Task Serve()
        {
            while (m_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = await m_listener.GetContextAsync().ConfigureAwait(false); }
                catch (Exception) { return; }

                var request = new Request
                {
                    Method = context.Request.HttpMethod,
                    Path = Uri.UnescapeDataString(context.Request.Url.PathAndQuery),
                    Headers = (WebHeaderCollection)context.Request.Headers,
                    Body = new StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd()
                };
                lock (Requests) Requests.Add(request);

                Tuple<int, string> answer;
                try { answer = Respond(request); }
                catch (Exception e) { answer = Tuple.Create(500, e.Message); }
                var bytes = Encoding.UTF8.GetBytes(answer.Item2);
                context.Response.StatusCode = answer.Item1;
                // an answer to a batch of requests is a multipart body that starts with its boundary
                context.Response.ContentType = answer.Item2.StartsWith("--")
                    ? "multipart/mixed; boundary=" + answer.Item2.Substring(2, answer.Item2.IndexOf('\r') - 2) : "application/json";
                context.Response.ContentLength64 = bytes.Length;
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
        }

        public void Dispose()
        {
            m_listener.Stop();
            m_listener.Close();
        }
    }
}
