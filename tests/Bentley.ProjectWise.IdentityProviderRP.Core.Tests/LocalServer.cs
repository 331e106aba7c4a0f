/*
 * Lets tests run client code over real HTTP without an outside service. The constructor picks a
 * port, starts an HttpListener on it, and starts a background thread that serves requests one at a
 * time until Dispose stops the listener. Tests read Requests and Authorizations after their calls
 * return.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Bentley.ProjectWise.IdentityProviderRP.Core.Tests
{
    // A local HTTP listener on 127.0.0.1 and a free port: answers each request with what the handler returns
    // (status, body) and records the requests.
    sealed class LocalServer : IDisposable
    {
        readonly HttpListener m_listener = new HttpListener();
        readonly Func<HttpListenerRequest, Tuple<int, string>> m_handler;
        public readonly List<string> Requests = new List<string>();
        public readonly List<string> Authorizations = new List<string>();
        public string Url { get; }

        public LocalServer(Func<HttpListenerRequest, Tuple<int, string>> handler)
        {
            // A TcpListener bound to port 0 gets a free port from the system; it is stopped at
            // once so the HttpListener can take that port.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Url = "http://127.0.0.1:" + port + "/";
            m_handler = handler;
            m_listener.Prefixes.Add(Url);
            m_listener.Start();
            // IsBackground keeps the serving thread from holding the test process open.
            new Thread(Serve) { IsBackground = true }.Start();
        }

        void Serve()
        {
            while (m_listener.IsListening)
            {
                HttpListenerContext context;
                // Stop and Close in Dispose make GetContext throw, which ends the loop.
                try { context = m_listener.GetContext(); }
                catch { return; }
                // Locking keeps the two lists in step, one entry each per request; the handler
                // runs outside the lock.
                lock (Requests)
                {
                    Requests.Add(context.Request.Url.PathAndQuery);
                    Authorizations.Add(context.Request.Headers["Authorization"]);
                }
                var answer = m_handler(context.Request);
                // A null body from the handler is sent as empty.
                byte[] body = Encoding.UTF8.GetBytes(answer.Item2 ?? "");
                context.Response.StatusCode = answer.Item1;
                context.Response.ContentType = "application/json";
                context.Response.OutputStream.Write(body, 0, body.Length);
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
