// Stand-in for the SharePoint client object model (Microsoft.SharePoint.Client, CSOM): the members that the
// SharePoint plug-in (123) calls. Loads are queued and sent by ExecuteQuery to the site's REST API
// (<site>/_api/web/...), JSON answers in the "d"/"results" form; the site URL may name any server, a local one too.
namespace Microsoft.SharePoint.Client
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Net;
    using Newtonsoft.Json.Linq;

    public enum ClientAuthenticationMode
    {
        Default,
        FormsAuthentication,
        Anonymous,
    }

    /// <summary>What the ExecutingWebRequest handlers get: the request about to be sent.</summary>
    public class WebRequestExecutor
    {
        internal WebRequestExecutor(HttpWebRequest request) { WebRequest = request; }

        public HttpWebRequest WebRequest { get; private set; }
    }

    public class WebRequestEventArgs : EventArgs
    {
        internal WebRequestEventArgs(WebRequestExecutor executor) { WebRequestExecutor = executor; }

        public WebRequestExecutor WebRequestExecutor { get; private set; }
    }

    /// <summary>An object whose data come from the server when the context executes its queries.</summary>
    public abstract class ClientObject
    {
        protected ClientObject(ClientContext context) { Context = context; }

        public ClientContext Context { get; private set; }

        /// <summary>The request that loads the object: method, path under the site's _api/web, JSON body or null.</summary>
        internal abstract void GetRequest(out string method, out string path, out JObject body);

        internal abstract void Fill(JToken data);
    }

    public class ClientContext : IDisposable
    {
        private readonly List<ClientObject> m_pending = new List<ClientObject>();
        private Web m_web;

        public ClientContext(string webFullUrl)
        {
            Url = webFullUrl.TrimEnd('/');
        }

        public string Url { get; private set; }

        public ClientAuthenticationMode AuthenticationMode { get; set; }

        public ICredentials Credentials { get; set; }

        public event EventHandler<WebRequestEventArgs> ExecutingWebRequest;

        public Web Web
        {
            get { return m_web ?? (m_web = new Web(this)); }
        }

        public bool HasPendingRequest
        {
            get { return m_pending.Count > 0; }
        }

        public void Load<T>(T clientObject, params object[] retrievals) where T : ClientObject
        {
            if (!m_pending.Contains(clientObject))
                m_pending.Add(clientObject);
        }

        /// <summary>Sends the queued loads; with none, asks for the web itself (so that a sign-in is tried).</summary>
        public void ExecuteQuery()
        {
            if (m_pending.Count == 0)
            {
                Send("GET", "", null);
                return;
            }
            var pending = m_pending.ToArray();
            m_pending.Clear();
            foreach (var clientObject in pending)
            {
                string method, path;
                JObject body;
                clientObject.GetRequest(out method, out path, out body);
                clientObject.Fill(Send(method, path, body));
            }
        }

        internal JToken Send(string method, string path, JObject body)
        {
            using (var response = Open(Url + "/_api/web" + path, method, body == null ? null : body.ToString()))
            using (var reader = new StreamReader(response.GetResponseStream()))
            {
                var text = reader.ReadToEnd();
                var data = string.IsNullOrEmpty(text) ? new JObject() : JToken.Parse(text);
                return data["d"] ?? data;
            }
        }

        internal HttpWebResponse Open(string url, string method, string body)
        {
            var request = WebRequest.CreateHttp(url);
            request.Method = method;
            request.Accept = "application/json;odata=verbose";
            if (Credentials != null)
                request.Credentials = Credentials;
            ExecutingWebRequest?.Invoke(this, new WebRequestEventArgs(new WebRequestExecutor(request)));
            if (body != null)
            {
                request.ContentType = "application/json;odata=verbose";
                using (var writer = new StreamWriter(request.GetRequestStream()))
                    writer.Write(body);
            }
            return (HttpWebResponse)request.GetResponse();
        }

        internal static string Quote(string text)
        {
            return "'" + (text ?? "").Replace("'", "''") + "'";
        }

        public void Dispose() { }
    }
}
