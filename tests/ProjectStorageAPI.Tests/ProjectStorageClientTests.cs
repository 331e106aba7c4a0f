/*
 * Runs a small HTTP service on the loopback interface and checks the project-storage client's
 * push, pull and refusal results against it. The client finds the service through the
 * PROJECT_STORAGE_URL environment variable, which the server sets when it is constructed, so each
 * test creates the server before it makes any client call. The server stores the file part of each
 * pushed multipart body under its project id and numbers pushes with one shared counter. It
 * returns that revision as JSON in the push reply and in a Revision header on pull, and it logs
 * each request with its Authorization header so the tests can compare the exact request lines.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace ProjectStorageAPI.Tests
{
    // A local project-storage service: keeps the last pushed file of each project and its revision number.
    sealed class StorageServer : IDisposable
    {
        readonly HttpListener _listener = new HttpListener();
        /// <summary>
        /// Holds the last pushed file bytes, keyed by the projectId query value.
        /// </summary>
        public readonly Dictionary<string, byte[]> Files = new Dictionary<string, byte[]>();
        /// <summary>
        /// Each entry is the method, the path with its query, and the Authorization header,
        /// separated by spaces.
        /// </summary>
        public readonly List<string> Requests = new List<string>();
        /// <summary>
        /// While this is set, every request gets this status with no body, whatever its path.
        /// </summary>
        public HttpStatusCode? Refuse;
        /// <summary>
        /// Counts pushes across all projects; the first push gets revision 1.
        /// </summary>
        int _revision;

        public StorageServer()
        {
            // Binding to port 0 lets the system choose a free port. The socket is stopped at once
            // so that HttpListener can take that port.
            var socket = new TcpListener(IPAddress.Loopback, 0);
            socket.Start();
            var port = ((IPEndPoint)socket.LocalEndpoint).Port;
            socket.Stop();
            var url = "http://127.0.0.1:" + port + "/";
            _listener.Prefixes.Add(url);
            _listener.Start();
            Environment.SetEnvironmentVariable("PROJECT_STORAGE_URL", url);
            // Requests are served on a background task, so calls the client makes on the test
            // thread get their answers.
            Task.Run(Serve);
        }

        async Task Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                // Once Dispose closes the listener, waiting for a context fails, and the catch
                // ends the loop instead of faulting the task.
                try { ctx = await _listener.GetContextAsync(); } catch { return; }
                var req = ctx.Request;
                var res = ctx.Response;
                lock (Requests) Requests.Add(req.HttpMethod + " " + req.Url.PathAndQuery + " " + req.Headers["Authorization"]);
                var project = req.QueryString["projectId"];
                if (Refuse.HasValue) res.StatusCode = (int)Refuse.Value;
                else if (req.Url.AbsolutePath == "/api/project/push")
                {
                    var body = new MemoryStream();
                    req.InputStream.CopyTo(body);
                    Files[project] = FilePart(body.ToArray());
                    // The revision is incremented before it is written, so the first push replies
                    // with Id 1 and a second push would reply with Id 2.
                    Write(res, Encoding.UTF8.GetBytes(RevisionJson(project, ++_revision)));
                }
                else if (req.Url.AbsolutePath == "/api/project/pull" && Files.ContainsKey(project))
                {
                    // The header carries the current counter value, which is the project's own
                    // revision only while a single project has been pushed.
                    res.Headers.Add("Revision", RevisionJson(project, _revision));
                    Write(res, Files[project]);
                }
                else res.StatusCode = 404;
                res.Close();
            }
        }

        /// <summary>
        /// The Created value is written in the escaped \/Date(milliseconds)\/ form of Microsoft's
        /// JSON date format.
        /// </summary>
        static string RevisionJson(string project, int id) =>
            "{\"Id\":" + id + ",\"ProjectId\":\"" + project + "\",\"Updater\":\"tester\",\"Created\":\"\\/Date(1700000000000)\\/\"}";

        static void Write(HttpListenerResponse res, byte[] data)
        {
            // Setting the length before writing sends the reply with a fixed length instead of
            // chunked.
            res.ContentLength64 = data.Length;
            res.OutputStream.Write(data, 0, data.Length);
        }

        // The bytes of the one file part of a multipart/form-data body.
        static byte[] FilePart(byte[] body)
        {
            // ISO-8859-1 maps each byte to exactly one character, so character indexes in the text
            // are also byte offsets into body, and binary content survives. The part's headers end
            // at the first blank line, so start points at the first byte after "\r\n\r\n".
            var text = Encoding.GetEncoding("ISO-8859-1").GetString(body);
            var start = text.IndexOf("\r\n\r\n", StringComparison.Ordinal) + 4;
            // The file ends just before the CRLF that comes before the closing boundary, which
            // this server expects to begin with "------Project".
            var end = text.IndexOf("\r\n------Project", start, StringComparison.Ordinal);
            return body.Skip(start).Take(end - start).ToArray();
        }

        public void Dispose()
        {
            _listener.Close();
            // Clearing the variable keeps a later test from reaching a server that is already
            // closed.
            Environment.SetEnvironmentVariable("PROJECT_STORAGE_URL", null);
        }
    }

    class Session : ISession
    {
        public string Token => "secret";
    }

    public class ProjectStorageClientTests
    {
        [Fact]
        public void PushedProjectIsPulledBackWithItsRevision()
        {
            using (var server = new StorageServer())
            {
                var client = new ProjectStorageClient(new Session());
                var data = Encoding.UTF8.GetBytes("project database \u0001\u0002 content");

                // "0" is the base revision, and it appears as baseRevision=0 in the logged
                // request.
                var pushed = client.Push("p1", new MemoryStream(data), PushVerbs.Unlock, "0");
                Assert.Equal(HttpStatusCode.OK, pushed.Status);
                Assert.Equal(1, pushed.Revision.Id);

                // No revision is given here, so the request carries an empty rev parameter.
                var pulled = client.Pull("p1", PullVerbs.Lock);
                Assert.Equal(HttpStatusCode.OK, pulled.Status);
                Assert.Equal(data, ((MemoryStream)pulled.ProjectData).ToArray());
                Assert.Equal(1, pulled.Revision.Id);
                Assert.Equal("p1", pulled.Revision.ProjectId);
                Assert.Equal("tester", pulled.Revision.Updater);

                // The Authorization header is "Token" followed by the session's token.
                Assert.Equal(new[]
                {
                    "POST /api/project/push?projectId=p1&how=Unlock&baseRevision=0 Token secret",
                    "GET /api/project/pull?projectId=p1&how=Lock&rev= Token secret",
                }, server.Requests);
            }
        }

        [Fact]
        public void APulledProjectIsReadFromItsStart()
        {
            using (var server = new StorageServer())
            {
                var client = new ProjectStorageClient(new Session());
                // This uses the short forms: a push with no base revision and a pull with only the
                // project id.
                client.Push("p1", new MemoryStream(Encoding.UTF8.GetBytes("model")), PushVerbs.Unlock);

                var file = new MemoryStream();
                // The data is copied without any rewind, so the returned stream must already be
                // positioned at its start.
                client.Pull("p1").ProjectData.CopyTo(file);

                Assert.Equal("model", Encoding.UTF8.GetString(file.ToArray()));
            }
        }

        [Fact]
        public void RefusalsComeBackAsTheirStatus()
        {
            using (var server = new StorageServer())
            {
                var client = new ProjectStorageClient(new Session());
                // The client reports the server's 404 as NotFound instead of throwing.
                Assert.Equal(HttpStatusCode.NotFound, client.Pull("missing").Status);
                server.Refuse = HttpStatusCode.Conflict;
                var pushed = client.Push("p1", new MemoryStream(new byte[] { 1 }), PushVerbs.ForceHead);
                Assert.Equal(HttpStatusCode.Conflict, pushed.Status);
                // A refused push has no revision, because the server sends no body to read it
                // from.
                Assert.Null(pushed.Revision);
            }
        }
    }
}
