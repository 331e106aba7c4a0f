/*
 * Answers HTTP on a free loopback port from a background loop. Each request is recorded in
 * Requests before Respond chooses its status and body and ContentType chooses its content type.
 * Both delegates are read on every request, so a test may replace them after the server is built.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;

namespace LocalWsg
{
    /// <summary>
    /// A local HTTP listener on 127.0.0.1 that plays the WSG service: it records each request and answers with Respond.
    /// </summary>
    internal sealed class LocalWsgServer : IDisposable
    {
        public class Request
        {
            public string Method;
            public string Url;
            public string Body;
            public WebHeaderCollection Headers;
        }

        private readonly HttpListener m_listener = new HttpListener();

        public List<Request> Requests { get; } = new List<Request>();

        public Func<Request, Tuple<int, string>> Respond { get; set; } = r => Tuple.Create(200, "{}");

        public Func<Request, string> ContentType { get; set; } = r => "application/json";

        public Uri BaseUri { get; }

        public LocalWsgServer()
        {
            // Port 0 makes the system pick a free port; the port is read and released so
            // HttpListener can bind it.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            BaseUri = new Uri($"http://127.0.0.1:{port}/");
            m_listener.Prefixes.Add(BaseUri.AbsoluteUri);
            m_listener.Start();
            // Serve runs on the thread pool, so the constructor returns as soon as the listener
            // has started.
            Task.Run(Serve);
        }

        private async Task Serve()
        {
            while (m_listener.IsListening)
            {
                HttpListenerContext context;
                // GetContextAsync throws once Dispose stops the listener, which ends the loop.
                try { context = await m_listener.GetContextAsync().ConfigureAwait(false); }
                catch (Exception) { return; }

                var request = new Request
                {
                    Method = context.Request.HttpMethod,
                    Url = Uri.UnescapeDataString(context.Request.Url.PathAndQuery).Replace('+', ' '),
                    Headers = (WebHeaderCollection)context.Request.Headers,
                    Body = new StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd()
                };
                // The request is added before Respond runs, so Respond sees a count that includes
                // the current request.
                lock (Requests) Requests.Add(request);

                var answer = Respond(request);
                var bytes = Encoding.UTF8.GetBytes(answer.Item2);
                context.Response.StatusCode = answer.Item1;
                context.Response.ContentType = ContentType(request);
                context.Response.ContentLength64 = bytes.Length;
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                // Closing the response sends it and frees the connection for the next request.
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
