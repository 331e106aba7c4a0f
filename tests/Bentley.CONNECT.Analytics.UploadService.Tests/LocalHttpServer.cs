using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Bentley.CONNECT.Analytics.UploadService.Tests
{
    /// <summary>A local HTTP listener on 127.0.0.1 and a free port; answers each request with the handler's (status, body).</summary>
    internal sealed class LocalHttpServer : IDisposable
    {
        public class Request
        {
            public string Method;
            public string Path;
            public string Authorization;
            public string Body;
        }

        private readonly HttpListener m_listener = new HttpListener();
        private readonly Thread m_thread;
        public readonly List<Request> Requests = new List<Request>();

        public LocalHttpServer(Func<Request, Tuple<int, string>> handler)
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            BaseUri = new Uri(string.Format("http://127.0.0.1:{0}/", port));
            m_listener.Prefixes.Add(BaseUri.ToString());
            m_listener.Start();
            m_thread = new Thread(() =>
            {
                while (m_listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = m_listener.GetContext(); }
                    catch (Exception) { return; }
                    var request = new Request
                    {
                        Method = context.Request.HttpMethod,
                        Path = context.Request.Url.AbsolutePath,
                        Authorization = context.Request.Headers["Authorization"],
                        Body = new StreamReader(context.Request.InputStream).ReadToEnd(),
                    };
                    lock (Requests) Requests.Add(request);
                    var answer = handler(request);
                    var bytes = Encoding.UTF8.GetBytes(answer.Item2 ?? "");
                    context.Response.StatusCode = answer.Item1;
                    context.Response.ContentLength64 = bytes.Length;
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                    context.Response.Close();
                }
            }) { IsBackground = true };
            m_thread.Start();
        }

        public Uri BaseUri { get; private set; }

        public void Dispose()
        {
            m_listener.Stop();
            m_listener.Close();
        }
    }
}
