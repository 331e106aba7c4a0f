/*
 * Tests ServiceClient against an HttpListener on a free loopback port, served by a background
 * thread. For each request the thread records "METHOD path body" in m_requests and answers with
 * the status and body returned by m_answer, which every test sets before it calls the client. The
 * URL table points RepositoryFederation.URL at the listener's /federation path, and the
 * constructor signs a user in so that requests carry a token. Dispose closes the listener, which
 * ends the serving thread, then signs out and deletes the table.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Bentley.Connect.Client.API.V1;
using Xunit;

namespace Bentley.ProjectWise.ConnectIntegration.RepositoryFederation.Tests
{
    public class ServiceClientTests : IDisposable
    {
        readonly HttpListener m_listener = new HttpListener();
        readonly List<string> m_requests = new List<string>();
        readonly string m_table = Path.GetTempFileName();
        /// <summary>
        /// Gets the "METHOD path" line and the Authorization header and returns the status code and
        /// body; Serve calls it on every request.
        /// </summary>
        Func<string, string, Tuple<int, string>> m_answer;

        /// <summary>
        /// Static, so all tests in a run share the same work area and project GUIDs.
        /// </summary>
        static readonly Guid WorkArea = Guid.NewGuid();
        static readonly Guid Project = Guid.NewGuid();

        public ServiceClientTests()
        {
            // Binding to port 0 makes the OS pick a free port; the probe is then stopped so the
            // HttpListener can claim that port.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            string baseUrl = "http://127.0.0.1:" + port + "/";
            m_listener.Prefixes.Add(baseUrl);
            m_listener.Start();
            // A background thread does not keep the test process alive while it is blocked in
            // GetContext.
            new Thread(Serve) { IsBackground = true }.Start();
            File.WriteAllText(m_table, "RepositoryFederation.URL 0 " + baseUrl + "federation\n");
            Environment.SetEnvironmentVariable("BUDDI_URL_TABLE", m_table);
            ConnectClientAPI.SignIn(Guid.NewGuid().ToString(), "user", "A User");
        }

        void Serve()
        {
            while (m_listener.IsListening)
            {
                HttpListenerContext context;
                // GetContext throws once Dispose has closed the listener; returning here ends the
                // thread.
                try { context = m_listener.GetContext(); } catch (Exception) { return; }
                string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                string line = context.Request.HttpMethod + " " + context.Request.Url.AbsolutePath;
                // The test thread reads this list, so each write is taken under its lock.
                lock (m_requests) m_requests.Add(line + " " + body);
                var answer = m_answer(line, context.Request.Headers["Authorization"]);
                byte[] bytes = Encoding.UTF8.GetBytes(answer.Item2);
                context.Response.StatusCode = answer.Item1;
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                // Closing the response sends it; without that the client would wait for the rest
                // of the answer.
                context.Response.Close();
            }
        }

        public void Dispose()
        {
            m_listener.Close();
            ConnectClientAPI.SignOut();
            File.Delete(m_table);
        }

        string RepositoryPath
        {
            // The repository id embeds the project GUID after the "--" separator.
            get { return "/federation/v2.5/Repositories/BentleyCONNECT.RepositoryFederation--" + Project + "/RepositoryFederation/FederatedRepository"; }
        }

        [Fact]
        public void EnsureRepository_PostsTheWorkAreaOnlyWhenTheServiceHasNone()
        {
            bool created = false;
            // No "Token " header gives 401; a GET of the work area gives 404 until a POST has
            // happened and 200 with the instance afterwards; any other request gives 400.
            m_answer = (line, auth) =>
            {
                if (auth == null || !auth.StartsWith("Token ")) return Tuple.Create(401, "");
                if (line == "GET " + RepositoryPath + "/" + WorkArea)
                    return created
                        ? Tuple.Create(200, "{\"instances\":[{\"instanceId\":\"" + WorkArea + "\",\"properties\":{\"Name\":\"ds\",\"Url\":\"http://wsg/ws\"}}]}")
                        : Tuple.Create(404, "{\"errorId\":\"InstanceNotFound\"}");
                if (line == "POST " + RepositoryPath) { created = true; return Tuple.Create(201, "{}"); }
                return Tuple.Create(400, "");
            };

            using (var client = new ServiceClient())
            {
                // The sequence runs 404 (false), a POST, 200 (true), and then a second
                // EnsureRepository that finds the instance and posts nothing, which is why exactly
                // one POST is expected.
                Assert.False(client.RepositoryExists(WorkArea, Project));
                client.EnsureRepository("ds", "the datasource", WorkArea, new Uri("http://wsg/ws/v2.5/Repositories/ds"), Project);
                Assert.True(client.RepositoryExists(WorkArea, Project));
                client.EnsureRepository("ds", "the datasource", WorkArea, new Uri("http://wsg/ws/v2.5/Repositories/ds"), Project);
            }

            var posts = m_requests.FindAll(r => r.StartsWith("POST "));
            Assert.Single(posts);
            Assert.Contains("\"instanceId\":\"" + WorkArea + "\"", posts[0]);
            // The datasource URL passed in appears in the posted body as given.
            Assert.Contains("\"Url\":\"http://wsg/ws/v2.5/Repositories/ds\"", posts[0]);
            Assert.Contains("\"Name\":\"ds\"", posts[0]);
        }

        [Fact]
        public void ServiceError_IsThrownWithTheServiceErrorBody()
        {
            // Every request gets a 500 with an error body; errorId and errorMessage surface on the
            // exception.
            m_answer = (line, auth) => Tuple.Create(500, "{\"errorId\":\"Boom\",\"errorMessage\":\"it broke\",\"errorDescription\":\"details\"}");

            using (var client = new ServiceClient())
            {
                var error = Assert.Throws<ServiceErrorException>(() => client.RepositoryExists(WorkArea, Project));
                Assert.Equal(HttpStatusCode.InternalServerError, error.ResponseStatusCode);
                Assert.Equal("Boom", error.ServiceErrorId);
                Assert.Equal("it broke", error.ServiceErrorMessage);
            }
        }
    }
}
