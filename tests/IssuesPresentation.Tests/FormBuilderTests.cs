/*
 * Builds an issue form page end to end against a local HTTP service and checks the files and
 * script values the page builder writes. A second test checks an issue view model's closed state.
 * The service answers discovery, form definitions, workflows, project members, issues, the
 * renderer archive, an image file and a list group. The form definition names the image and the
 * list group, and the test asserts that both were fetched and embedded. HostServices supplies the
 * fixed user whose display name is matched against the project members.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Runtime.Serialization;
using System.Text;
using System.Threading;
using System.Web.Script.Serialization;
using System.Windows;
using IssuesPresentation.FormRender;
using IssuesProvider;
using IssuesProvider.IrsModel;
using Xunit;

namespace IssuesPresentation.Tests
{
    /// <summary>
    /// The host's part for the issue client: token, log and message box
    /// </summary>
    class HostServices : IClientServices
    {
        public List<string> Log { get; } = new List<string>();
        public IntPtr MainWindow => IntPtr.Zero;
        public string CurrentUserName => "ann";
        public string CurrentUserDisplay => "Ann O'Lee";
        /// <summary>
        /// Adding or removing a handler does nothing, so no sign-in change is ever raised.
        /// </summary>
        public event EventHandler<SignInStatusChangedEventArgs> SignInStatusChanged { add { } remove { } }
        /// <summary>
        /// Every party gets the same token.
        /// </summary>
        public string GetToken(string party) => "token";
        /// <summary>
        /// Each add takes the lock on the list, so log calls from several threads do not interleave
        /// inside it.
        /// </summary>
        public void LogMessage(string message, LogSeverity severity = LogSeverity.Info, bool userVisible = false, Exception ex = null) { lock (Log) Log.Add(severity + ": " + message); }
        public MessageBoxResult MsgBox(string message, string caption, MessageBoxButton btn, MessageBoxImage image) => MessageBoxResult.OK;
    }

    /// <summary>
    /// A local forms service (127.0.0.1, a free port): one civil issue, its form with an image and a list group, the
    /// project's members and the form renderer (a zip)
    /// </summary>
    sealed class FormsService : IDisposable
    {
        const string Repository = "/ws/sv1.2/Repositories/Bentley.Forms--proj1";
        readonly HttpListener _listener = new HttpListener();
        readonly JavaScriptSerializer _json = new JavaScriptSerializer();
        public string BaseUrl { get; }
        public byte[] Renderer { get; }

        public FormsService()
        {
            // Binding to port 0 lets the system pick a free port. The probe is stopped so the HTTP
            // listener can take that same port.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            BaseUrl = "http://127.0.0.1:" + port;
            using (var zip = new MemoryStream())
            {
                // leaveOpen is true so the memory stream outlives the archive. The inner writer is
                // flushed into its entry first, then the archive is disposed so the zip is
                // complete before ToArray.
                using (var archive = new ZipArchive(zip, ZipArchiveMode.Create, true))
                using (var writer = new StreamWriter(archive.CreateEntry("render.js").Open()))
                    writer.Write("// renderer");
                Renderer = zip.ToArray();
            }
            _listener.Prefixes.Add(BaseUrl + "/");
            _listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        /// <summary>
        /// Builds one instance in the shape the client reads: id, schema, class and property map.
        /// </summary>
        static Dictionary<string, object> Inst(string cls, string id, Dictionary<string, object> props) => new Dictionary<string, object>
            { { "instanceId", id }, { "schemaName", "DynamicSchema" }, { "className", cls }, { "properties", props } };

        string List(params object[] instances) => _json.Serialize(new Dictionary<string, object> { { "instances", instances } });

        void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                // GetContext throws once Dispose closes the listener, which ends this background
                // loop.
                try { ctx = _listener.GetContext(); } catch { return; }
                // Routing uses the path only and ignores query strings, so any filter the client
                // sends gets the same answer.
                string path = ctx.Request.Url.AbsolutePath;
                byte[] body;
                // Discovery returns the service's /ws base, and every repository path below lies
                // under it.
                if (path == "/WebService/GetUrl") body = Encoding.UTF8.GetBytes(_json.Serialize(new { result = new { url = BaseUrl + "/ws" } }));
                else if (path == Repository + "/Connect/Renderer/1/$file") body = Renderer;
                else if (path == Repository + "/DynamicSchema/File/img-1/$file") body = new byte[] { 1, 2, 3 };
                else if (path == Repository + "/Lists/ListTree/lg-1") body = Encoding.UTF8.GetBytes("{\"items\":[\"North\",\"South\"]}");
                else if (path == Repository + "/Forms_EC_Mapping/FormDefinition")
                    body = Encoding.UTF8.GetBytes(List(Inst("FormDefinition", "fd-1", new Dictionary<string, object>
                    {
                        { "Name", "Civil issue form" }, { "ClassName", "CivilIssue" }, { "Discipline", "Issue" }, { "Classification", "Civil" },
                        { "ClassDisplayLabel", "Civil issues" }, { "FormId", "form-1" }, { "Status", "Approved" },
                        { "Definition", "{\"Form\":{\"Controls\":[{\"Image\":{\"FileId\":\"img-1\"}},{\"SelectList\":{\"ListItems\":\"@ListGroup|lg-1\"}}]}}" }
                    })));
                else if (path == Repository + "/Workflow/WorkflowDefinition")
                    body = Encoding.UTF8.GetBytes(List(Inst("WorkflowDefinition", "wf-1", new Dictionary<string, object> { { "Classification", "Civil" }, { "StartStates", new[] { "Open" } } })));
                else if (path == Repository + "/Connect/ProjectMember")
                    body = Encoding.UTF8.GetBytes(List(Inst("ProjectMember", "m-1", new Dictionary<string, object> { { "Name", "Ann O'Lee" }, { "Email", "ann@example.com" }, { "UserId", "u-1" }, { "IsRole", false } })));
                else if (path == Repository + "/DynamicSchema/CivilIssue")
                {
                    var issue = Inst("CivilIssue", "100", new Dictionary<string, object> { { "_Subject", "Leak in shaft" }, { "_ContainerId", "Tower.rvt" }, { "Status", "Open" } });
                    // The FormData relation points at form-1, the FormId of the form definition,
                    // which ties the issue to its form.
                    issue["relationshipInstances"] = new object[] { new Dictionary<string, object> { { "className", "FormData" }, { "direction", "forward" }, { "relatedInstance", Inst("Form", "form-1", new Dictionary<string, object>()) } } };
                    body = Encoding.UTF8.GetBytes(List(issue));
                }
                else { ctx.Response.StatusCode = 404; body = new byte[0]; }
                // Unmatched paths reach this point with status 404 and an empty body.
                ctx.Response.OutputStream.Write(body, 0, body.Length);
                ctx.Response.Close();
            }
        }

        /// <summary>
        /// Closing the listener makes GetContext throw and so stops Serve.
        /// </summary>
        public void Dispose() { _listener.Close(); }
    }

    public class FormBuilderTests
    {
        // the value that the page's script gives a variable of its own
        static string PageValue(string html, string variable)
        {
            // Single throws unless exactly one trimmed line declares the variable. The text after
            // the declaration, minus trailing semicolons, is returned; for example var readyImages
            // = ["img-1"]; gives ["img-1"].
            string line = html.Split('\n').Select(l => l.Trim()).Single(l => l.StartsWith("var " + variable + " = "));
            return line.Substring(("var " + variable + " = ").Length).TrimEnd(';');
        }

        [Fact]
        public void BuildsTheIssueFormPageWithTheRendererImagesAndListsOfTheProject()
        {
            using (var service = new FormsService())
            {
                try
                {
                    // Points the client at the local service before Initialise; finally clears it
                    // so other tests do not inherit it.
                    System.Environment.SetEnvironmentVariable("IRS_BUDDI_URL", service.BaseUrl);
                    IrsClient.Initialise(null, new HostServices());
                    var project = new IrsProject("proj1");
                    project.RequestFormDefinitions(false);
                    project.RequestWorkflows(false);
                    project.RequestIssues(false);
                    // The service holds one form definition and one issue, so each Single expects
                    // exactly one.
                    var cls = project.GetIssueClasses().Single();
                    var issue = project.AllIssues(cls).Single();
                    var form = project.GetFormDefinitionByClass(cls).Single();

                    // The result is the path of the page written to the temporary irsrender
                    // folder. The unpacked renderer, the fetched image and the script and icon
                    // files the page uses sit beside it.
                    string page = new IrsFormBuilder(project).BuildFormPage(form, issue, cls, false);

                    string renderer = Path.Combine(Path.GetTempPath(), "irsrender");
                    Assert.Equal(Path.Combine(renderer, "issueForm.html"), page);
                    string html = File.ReadAllText(page);
                    Assert.Contains("Leak in shaft", html);
                    Assert.Contains("@ListGroup|lg-1", html);
                    // The list group's reply is embedded as a script variable, and the group id is
                    // mapped to that variable.
                    Assert.Contains("var group0={\"items\":[\"North\",\"South\"]};", html);
                    Assert.Contains("\"lg-1\": group0", html);
                    // the page's current user is the project member of the user's name, the quote in it a quote of the value
                    var user = new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(PageValue(html, "currentUser"));
                    Assert.Equal(new object[] { "u-1", "Ann", "O'Lee", "ann@example.com", "Ann O'Lee" },
                        new[] { "Id", "GivenName", "SurName", "UserEmail", "UserName" }.Select(k => user[k]));
                    Assert.DoesNotContain("{Instance}", html);
                    Assert.Equal(new[] { "img-1" }, new JavaScriptSerializer().Deserialize<string[]>(PageValue(html, "readyImages")));
                    // The image file holds exactly the bytes the service served for img-1.
                    Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(Path.Combine(renderer, "img-1")));
                    Assert.True(File.Exists(Path.Combine(renderer, "render.js")));
                    Assert.True(File.Exists(Path.Combine(renderer, "jquery-3.3.1.min.js")));
                    Assert.True(File.Exists(Path.Combine(renderer, "images", "ui-icons_444444_256x240.png")));
                }
                finally
                {
                    System.Environment.SetEnvironmentVariable("IRS_BUDDI_URL", null);
                }
            }
        }

        [Fact]
        public void AnIssueClosedOrReopenedReadsSo()
        {
            // the list's constructor needs WPF's dispatcher, which Mono lacks; the issue reads only its image provider
            var list = (IssuesListViewModel)FormatterServices.GetUninitializedObject(typeof(IssuesListViewModel));
            // The Issue gets an empty property map and a null second argument; only Closed and the
            // attachments command are exercised.
            var issue = new IssueViewModel(new Issue(new Instance { className = "CivilIssue", properties = new Dictionary<string, object>() }, null), list);
            issue.Closed = true;
            Assert.Equal(true, issue.Closed);
            // A closed issue reports that its attachments command cannot run.
            Assert.False(issue.AttachmentsCmdCanExecute(null));
            issue.Closed = false;
            Assert.Equal(false, issue.Closed);
        }
    }
}
