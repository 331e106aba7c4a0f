/*
 * Serves a minimal forms repository on a loopback port: service discovery, form definitions,
 * workflows, project members, and create, list, read and delete of civil issues held in a
 * dictionary. Serve handles one request at a time on a background thread. Each reply is built in
 * Answer while holding the lock on the issue dictionary, which HasIssue also takes, so a test can
 * check stored issues from its own thread. Two flags let a test force the issue listing or issue
 * creation to fail.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Web.Script.Serialization;

namespace IssuesProvider.Tests
{
    /// <summary>
    /// A local forms service on 127.0.0.1: answers the service discovery and keeps the issues of project "proj1".
    /// </summary>
    sealed class FormsService : IDisposable
    {
        const string Repository = "/ws/sv1.2/Repositories/Bentley.Forms--proj1";
        readonly HttpListener _listener = new HttpListener();
        readonly JavaScriptSerializer _json = new JavaScriptSerializer();
        readonly Dictionary<string, Dictionary<string, object>> _issues = new Dictionary<string, Dictionary<string, object>>();
        /// <summary>
        /// Ids are issued from 100 upward as strings, so the constructor's issue is "100" and the
        /// first created one "101".
        /// </summary>
        int _nextId = 100;

        public string BaseUrl { get; }
        /// <summary>
        /// One entry per repository request, null when the header is absent; discovery requests are
        /// not recorded.
        /// </summary>
        public List<string> Authorizations { get; } = new List<string>();
        public bool FailIssueListing { get; set; }
        public bool RefuseCreate { get; set; }

        public FormsService()
        {
            // Port 0 lets the system choose a free port, which the HTTP listener reuses after the
            // probe stops.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            BaseUrl = "http://127.0.0.1:" + port;
            _listener.Prefixes.Add(BaseUrl + "/");
            _listener.Start();
            // The seed issue is stored before the serving thread starts.
            AddIssue("Leak in shaft");
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void AddIssue(string subject)
        {
            var id = (_nextId++).ToString();
            _issues[id] = new Dictionary<string, object> { { "_Subject", subject }, { "_ContainerId", "Tower.rvt" }, { "Status", "Open" } };
        }

        public bool HasIssue(string subject) { lock (_issues) return _issues.Values.Any(p => (string)p["_Subject"] == subject); }

        void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = _listener.GetContext(); } catch { return; }
                int status = 200;
                string body;
                // status starts at 200 and Answer changes it through ref, to 201 on creation or to
                // an error code.
                lock (_issues) body = Answer(ctx.Request, ref status);
                var bytes = System.Text.Encoding.UTF8.GetBytes(body ?? "");
                ctx.Response.StatusCode = status;
                ctx.Response.ContentType = "application/json";
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                ctx.Response.Close();
            }
        }

        static object Inst(string className, string id, Dictionary<string, object> props, params object[] relations) => new Dictionary<string, object>
        {
            { "instanceId", id }, { "schemaName", "DynamicSchema" }, { "className", className }, { "properties", props },
            { "relationshipInstances", relations }
        };

        static object FormRelation() => new Dictionary<string, object>
        {
            { "className", "FormData" }, { "direction", "forward" },
            { "relatedInstance", Inst("Form", "form-1", new Dictionary<string, object>()) }
        };

        string List(params object[] instances) => _json.Serialize(new Dictionary<string, object> { { "instances", instances } });

        string Answer(HttpListenerRequest req, ref int status)
        {
            var path = req.Url.AbsolutePath;
            if (path.Equals("/WebService/GetUrl", StringComparison.OrdinalIgnoreCase))
                return _json.Serialize(new { result = new { url = BaseUrl + "/ws" } });

            // Recorded before the repository check, so even a request that gets 404 is counted.
            Authorizations.Add(req.Headers["Authorization"]);
            if (!path.StartsWith(Repository)) { status = 404; return ""; }
            var rest = path.Substring(Repository.Length);
            // For example, /DynamicSchema/CivilIssue/101 splits into DynamicSchema, CivilIssue and
            // 101.
            var parts = rest.Trim('/').Split('/');

            if (rest == "/Forms_EC_Mapping/FormDefinition")
                return List(Inst("FormDefinition", "fd-1", new Dictionary<string, object>
                {
                    { "Name", "Civil issue form" }, { "ClassName", "CivilIssue" }, { "Discipline", "Issue" },
                    { "Classification", "Civil" }, { "ClassDisplayLabel", "Civil issues" }, { "FormId", "form-1" }, { "Status", "Approved" },
                    { "Definition", "{\"Form\":{\"Label\":\"Fissure du b\u00e9ton\"}}" }
                }));
            // Classification is Civil only when $filter names 'Civil', otherwise "?", so the reply
            // shows whether the client filtered by classification.
            if (rest == "/Workflow/WorkflowDefinition")
                return List(Inst("WorkflowDefinition", "wf-1", new Dictionary<string, object>
                {
                    { "Classification", req.QueryString["$filter"]?.Contains("'Civil'") == true ? "Civil" : "?" },
                    { "StartStates", new[] { "Open" } }
                }));
            if (rest == "/Connect/ProjectMember")
                return List(Inst("ProjectMember", "m-1", new Dictionary<string, object>
                    { { "Name", "Ann Lee" }, { "Email", "ann@example.com" }, { "UserId", "u-1" }, { "IsRole", false } }));

            // Past this point the path must be the CivilIssue collection or one of its items.
            if (parts.Length < 2 || parts[0] != "DynamicSchema" || parts[1] != "CivilIssue") { status = 404; return ""; }
            if (parts.Length == 2 && req.HttpMethod == "GET")
            {
                if (FailIssueListing) { status = 500; return "{}"; }
                // Each listed issue carries the FormData relation to form-1.
                return List(_issues.Select(i => Inst("CivilIssue", i.Key, i.Value, FormRelation())).ToArray());
            }
            if (parts.Length == 2 && req.HttpMethod == "POST")
            {
                if (RefuseCreate) { status = 400; return _json.Serialize(new { errorId = "Invalid", errorMessage = "Subject is required" }); }
                string posted;
                using (var reader = new StreamReader(req.InputStream)) posted = reader.ReadToEnd();
                // The posted properties are stored exactly as sent, so any field the client adds
                // comes back when the issue is read.
                var instance = (Dictionary<string, object>)_json.Deserialize<Dictionary<string, object>>(posted)["instance"];
                var id = (_nextId++).ToString();
                _issues[id] = (Dictionary<string, object>)instance["properties"];
                status = 201;
                // The new id reaches the client inside changedInstance.instanceAfterChange.
                return _json.Serialize(new { changedInstance = new { change = "Created", instanceAfterChange = Inst("CivilIssue", id, _issues[id]) } });
            }
            Dictionary<string, object> props;
            // Unknown ids and paths of the wrong length get 404 with an empty JSON object.
            if (parts.Length != 3 || !_issues.TryGetValue(parts[2], out props)) { status = 404; return "{}"; }
            // DELETE answers 200 with an empty body. Any other method reads the issue, which then
            // comes without the form relation.
            if (req.HttpMethod == "DELETE") { _issues.Remove(parts[2]); return ""; }
            return List(Inst("CivilIssue", parts[2], props));
        }

        public void Dispose() { _listener.Close(); }
    }
}
