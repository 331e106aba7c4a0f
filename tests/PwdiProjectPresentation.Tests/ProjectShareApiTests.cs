/*
 * ShareService runs an HttpListener on a free loopback port that answers both URL lookups and
 * ProjectShare requests. CONNECT_BUDDI_URL points the API at it. Each request is recorded as
 * method, path with query, Authorization header and body, so tests can check what the API sent.
 * The tests sign a user in and initialise ProjectShareAPI, then check folder creation and listing,
 * the shape of the requests and the portal URL, and that unlocking sends Locked false with no
 * size. Each finally block signs out and clears the variable so later tests do not inherit them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Bentley.Connect.Client.API.V1;
using PwdiProjectPresentation.ProjectShare;
using Xunit;

namespace PwdiProjectPresentation.Tests
{
    /// <summary>
    /// A local stand-in of the service discovery and of the ProjectShare service (127.0.0.1, a free port)
    /// </summary>
    sealed class ShareService : IDisposable
    {
        /// <summary>
        /// Closing the listener in Dispose makes the pending GetContext throw, which ends the
        /// serving thread.
        /// </summary>
        readonly HttpListener _listener = new HttpListener();
        public string Url { get; private set; }
        public List<string> Requests { get; } = new List<string>();

        public ShareService()
        {
            // Binding port 0 lets the OS pick a free port; the port is read, the socket is
            // released, and the HttpListener then takes that port.
            var socket = new TcpListener(IPAddress.Loopback, 0);
            socket.Start();
            int port = ((IPEndPoint)socket.LocalEndpoint).Port;
            socket.Stop();
            Url = $"http://127.0.0.1:{port}";
            _listener.Prefixes.Add(Url + "/");
            _listener.Start();
            // A background thread does not keep the test process alive if the listener is still
            // running.
            new Thread(Serve) { IsBackground = true }.Start();
        }

        void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                // Any exception from GetContext, such as after Close, ends the loop quietly.
                try { context = _listener.GetContext(); } catch { return; }
                var request = context.Request;
                string body = new StreamReader(request.InputStream).ReadToEnd();
                // Serve adds to Requests on its own thread, so it takes a lock on the list.
                lock (Requests) Requests.Add($"{request.HttpMethod} {request.Url.PathAndQuery} {request.Headers["Authorization"]} {body}");
                string path = request.Url.AbsolutePath;
                string answer;
                int status = 200;
                if (path == "/WebService/GetUrl")
                    answer = "{\"result\":{\"url\":\"" + Url + (request.QueryString["url"] == "ProjectShare.Url" ? "/ps" : "/portal/") + "\"}}";
                else if (request.HttpMethod == "POST" && path.EndsWith("/ProjectShare/Folder"))
                {
                    // Creating a folder answers 201 Created with the new folder's instance, named
                    // Docs, with description Drawings.
                    status = 201;
                    answer = "{\"changedInstance\":{\"change\":\"Created\",\"instanceAfterChange\":{\"instanceId\":\"6f1c7f8e-2f55-4a53-9d0c-5a9b3c0e1a11\",\"schemaName\":\"ProjectShare\",\"className\":\"Folder\",\"properties\":{\"Name\":\"Docs\",\"Description\":\"Drawings\"}}}}";
                }
                else if (request.HttpMethod == "GET" && path.EndsWith("/ProjectShare/Folder"))
                    answer = "{\"instances\":[{\"instanceId\":\"6f1c7f8e-2f55-4a53-9d0c-5a9b3c0e1a11\",\"schemaName\":\"ProjectShare\",\"className\":\"Folder\",\"properties\":{\"Name\":\"Docs\"}}]}";
                else if (request.HttpMethod == "POST" && path.Contains("/ProjectShare/File/"))
                    answer = "{\"changedInstance\":{\"change\":\"Modified\",\"instanceAfterChange\":{\"instanceId\":\"f1\",\"schemaName\":\"ProjectShare\",\"className\":\"File\",\"properties\":{\"Locked\":false}}}}";
                else { status = 404; answer = "{}"; }
                // Any request not matched above gets 404 with an empty JSON object.
                byte[] bytes = Encoding.UTF8.GetBytes(answer);
                context.Response.StatusCode = status;
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
        }

        public void Dispose() { _listener.Close(); }
    }

    public class ProjectShareApiTests
    {
        [Fact]
        public void CreatesAndListsFoldersOfAProjectShareWithTheUsersToken()
        {
            // The root folder id is the same string as the project id.
            const string projectId = "0c9d8e7f-1111-2222-3333-444455556666";
            const string rootId = "0c9d8e7f-1111-2222-3333-444455556666";
            using (var host = new HostFixture())
            using (var service = new ShareService())
            {
                System.Environment.SetEnvironmentVariable("CONNECT_BUDDI_URL", service.Url);
                ConnectClientAPI.SignIn("7a4e0f3c-0000-0000-0000-000000000001", "alice", "Alice A");
                try
                {
                    // Initialise runs after the variable and sign-in are set, so it can discover
                    // the service URLs from ShareService.
                    ProjectShareAPI.Initialise(null);
                    Assert.Equal(HttpStatusCode.Created, ProjectShareAPI.CreateFolder(projectId, "Docs", rootId, out PsFolder folder, "Drawings"));
                    Assert.Equal("Docs", folder.Name);
                    Assert.Equal(new Guid("6f1c7f8e-2f55-4a53-9d0c-5a9b3c0e1a11"), folder.InstanceGuidId);

                    var folders = ProjectShareAPI.GetFolders(projectId, rootId, out HttpStatusCode status);
                    Assert.Equal(HttpStatusCode.OK, status);
                    Assert.Single(folders);

                    string create = service.Requests.Find(r => r.StartsWith("POST"));
                    // The request line shows the path built on the /ps base with API v2.4 and the
                    // project's repository, and an Authorization value of "Token delegate:"
                    // followed by the start of the signed-in user's id.
                    Assert.StartsWith($"POST /ps/v2.4/repositories/BentleyCONNECT.ProjectShareV2--{projectId}/ProjectShare/Folder Token delegate:7a4e0f3c", create);
                    Assert.Contains("\"Name\":\"Docs\"", create);
                    Assert.Contains(rootId, create);
                    // Listing asks for folders whose parent relation points at the root id.
                    Assert.Contains(service.Requests, r => r.StartsWith("GET /ps/") && r.Contains("FolderHasContent-backward-Folder.$id+eq+'" + rootId + "'"));
                    // The portal URL is the discovered portal base followed by the project id, a
                    // slash and the folder id.
                    Assert.Equal(service.Url + "/portal/" + projectId + "/" + rootId, ProjectShareAPI.GetPortalFolderUrl(projectId, rootId));
                }
                finally
                {
                    ConnectClientAPI.SignOut();
                    System.Environment.SetEnvironmentVariable("CONNECT_BUDDI_URL", null);
                }
            }
        }

        [Fact]
        public void UnlockingWithoutASizeLeavesTheFilesSizeAsItIs()
        {
            using (var host = new HostFixture())
            using (var service = new ShareService())
            {
                System.Environment.SetEnvironmentVariable("CONNECT_BUDDI_URL", service.Url);
                ConnectClientAPI.SignIn("7a4e0f3c-0000-0000-0000-000000000001", "alice", "Alice A");
                try
                {
                    ProjectShareAPI.Initialise(null);
                    // Unlocking file f1 matches the File POST route, which answers with an
                    // unlocked instance.
                    Assert.Equal(HttpStatusCode.OK, ProjectShareAPI.UnLock("0c9d8e7f-1111-2222-3333-444455556666", "f1"));
                    string unlock = service.Requests.Find(r => r.StartsWith("POST"));
                    Assert.Contains("\"Locked\":false", unlock);
                    // With no size given, the body must not mention Size at all.
                    Assert.DoesNotContain("Size", unlock);
                }
                finally
                {
                    ConnectClientAPI.SignOut();
                    System.Environment.SetEnvironmentVariable("CONNECT_BUDDI_URL", null);
                }
            }
        }
    }
}
