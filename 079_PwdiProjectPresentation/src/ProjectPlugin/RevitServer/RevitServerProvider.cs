using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.Serialization.Json;
using System.Text;
using System.Web.Script.Serialization;
using System.Windows.Media.Imaging;
using System.Xml;
using SolriLia;

namespace ProjectPlugin.RevitServer
{
    //http://forums.autodesk.com/t5/revit-api/list-contents-of-revit-server/td-p/5743610
    public class RevitServerProvider
    {
        /// <summary>
        /// Prefix for server paths. GetFilesAndFolders builds FullPath values with it, and the Get*
        /// methods strip it and take the server name from the text before the first '/'.
        /// </summary>
        public const string RSN = "RSN://";
        /// <summary>
        /// Index into _servers of the active server. It starts at 0, so the first RSN.ini entry is
        /// active until GetFilesAndFolders sets it.
        /// </summary>
        private int _activeSrvIdx;
        private readonly string[] _servers;
        private readonly string _service;
        /// <summary>
        /// One service URL per distinct server name; a server listed twice in RSN.ini keeps a
        /// single entry.
        /// </summary>
        private readonly IReadOnlyDictionary<string, string> _servicePaths;
        private static string GetServiceAddress(string version)
        {
            return string.Format("/RevitServerAdminRESTService{0}/AdminRESTService.svc", version);
        }
        /// <summary>
        /// If RSN.ini is missing or holds only blank lines, the constructor returns early and every
        /// field stays null. IsValid is then false, and ServicePath and Servers return null.
        /// </summary>
        public RevitServerProvider(string version)
        {
            var rsnIni = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                string.Format(@"Autodesk\Revit Server {0}\Config\RSN.ini", version));
            if (!File.Exists(rsnIni)) return;
            // Lines are trimmed and whitespace-only lines are dropped, so each entry is a bare
            // host part such as "srv1".
            var servers = File.ReadAllLines(rsnIni).Where(s => !string.IsNullOrEmpty(s.Trim())).Select(s => s.Trim()).ToArray();
            var service = GetServiceAddress(version);
            if (servers.Length == 0 || string.IsNullOrEmpty(service)) return;
            _service = service;
            _servers = servers;
            var paths = new Dictionary<string, string>();
            foreach (var server in servers)
            {
                if (!paths.ContainsKey(server)) paths.Add(server, GetServicePath(server));
            }
            _servicePaths = paths;
        }

        private string GetServicePath(string server)
        {
            return "http://" + server + _service;
        }

        public bool IsValid { get { return !string.IsNullOrEmpty(ServicePath); } }
        
        public string ServicePath
        {
            get { 
                return ActiveServer != null ? _servicePaths[ActiveServer] : null; }
        }

        public string ActiveServer
        {
            get
            {
                return _servers != null && _servers.Length > 0 ? _servers[_activeSrvIdx] : null;
            }
        }

        public string[] Servers { get { return _servers; } }
        

        /// <summary>
        /// Sends a GET to the service path plus requestText, with the current user and machine
        /// names and a fresh Operation-GUID header. A servicePath argument, when given, overrides
        /// the active server's path.
        /// </summary>
        private XmlDictionaryReader GetResponse(string requestText, string servicePath = null)
        {
            var request = WebRequest.Create((servicePath ?? ServicePath) + requestText);
            request.Method = "GET";
            request.Headers.Add("User-Name", Environment.UserName);
            request.Headers.Add("User-Machine-Name", Environment.MachineName);
            request.Headers.Add("Operation-GUID", Guid.NewGuid().ToString());

            // The JSON body is exposed as XML nodes, which is why GetFilesAndFolders can walk it
            // with element names and Read calls; the caller closes the reader.
            return JsonReaderWriterFactory.CreateJsonReader(request.GetResponse().GetResponseStream(), new XmlDictionaryReaderQuotas());
        }

        /// <summary>
        /// Sends the same request as GetResponse but reads the whole body as UTF-8 text.
        /// </summary>
        private string GetResponseString(string requestText, string servicePath = null)
        {
            var request = WebRequest.Create((servicePath ?? ServicePath) + requestText);
            request.Method = "GET";
            request.Headers.Add("User-Name", Environment.UserName);
            request.Headers.Add("User-Machine-Name", Environment.MachineName);
            request.Headers.Add("Operation-GUID", Guid.NewGuid().ToString());

            return new StreamReader(request.GetResponse().GetResponseStream(), Encoding.UTF8).ReadToEnd();
        }

        /// <summary>
        /// Sends the same request again; EndInit loads the bitmap from the response stream.
        /// </summary>
        private BitmapImage GetResponseImage(string requestText, string servicePath = null)
        {
            var request = WebRequest.Create((servicePath ?? ServicePath) + requestText);
            request.Method = "GET";
            request.Headers.Add("User-Name", Environment.UserName);
            request.Headers.Add("User-Machine-Name", Environment.MachineName);
            request.Headers.Add("Operation-GUID", Guid.NewGuid().ToString());
            
            var image = new BitmapImage();
            image.BeginInit();
            image.StreamSource = request.GetResponse().GetResponseStream();
            image.EndInit();
            return image;
        }
        
        /// <summary>
        /// Example: path "A/B" becomes request "/A|B/contents" and gives entries the prefix "A/B/".
        /// The root "/" becomes "/|/contents" with no prefix.
        /// </summary>
        public bool GetFilesAndFolders(string server, string path, out List<RFolder> folders, out List<RDocument> files)
        {
            var folderFix = path.Replace("/", "|");
            var folderPath = path != "/" ? path + "/" : "";
            // Switching the active server here also changes what ServicePath returns for later
            // calls. A server not in the list gives index -1, so the lookup inside the try throws
            // and the method returns false.
            _activeSrvIdx = Array.IndexOf(_servers, server);
            // Both lists exist before the request, so on failure the caller gets whatever entries
            // were read so far.
            folders = new List<RFolder>();
            files = new List<RDocument>();

            try
            {
                var reader = GetResponse("/" + folderFix + "/contents");
                while (reader.Read())
                {
                    if (reader.NodeType == XmlNodeType.Element)
                    {
                        switch (reader.Name)
                        {
                            case "Folders":
                                // The inner loop reads up to the matching end element and collects
                                // the text after each Name element start. The outer loop then
                                // continues past Folders.
                                while (reader.Read())
                                {
                                    if (reader.NodeType == XmlNodeType.EndElement && reader.Name == "Folders") break;
                                    if (reader.NodeType != XmlNodeType.Element || reader.Name != "Name") continue;
                                    // Moves onto the Name element's text node, whose Value is the
                                    // entry name.
                                    reader.Read();
                                    folders.Add(new RFolder() { Path = folderPath + reader.Value, Name = reader.Value, FullPath = RSN + server + "/" + folderPath + reader.Value});
                                }
                                break;
                            case "Models":
                                while (reader.Read())
                                {
                                    if (reader.NodeType == XmlNodeType.EndElement && reader.Name == "Models") break;
                                    if (reader.NodeType != XmlNodeType.Element || reader.Name != "Name") continue;
                                    reader.Read();
                                    files.Add(new RDocument() { Path = folderPath + reader.Value, Name = reader.Value, FullPath = RSN + server + "/" + folderPath + reader.Value});
                                }
                                break;
                        }
                    }
                }
                reader.Close();
            }
            catch
            {
                return false;
            }

            return true;
        }

        public static bool LooksLikeRevitServerPath(string path)
        {
            return path.StartsWith(RSN);
        }

        public ProjectId GetProjectId(string path)
        {
            string servicePath = null;
            if (LooksLikeRevitServerPath(path))
            {
                var ps = path.Replace(RSN, "");
                var i = ps.IndexOf("/", StringComparison.Ordinal);
                if (-1 == i) return null;
                var server = ps.Substring(0, i);
                servicePath = GetServicePath(server);
                path = ps.Substring(i+1);
                path = path.Replace("\\", "/");
            }

            path = path.Replace("/", "|");
            try
            {
                var result = GetResponseString("/" + path + "/projectInfo", servicePath);
                // The id is cut straight from the JSON text, from after this marker up to the next
                // quote. JSON-doubled backslashes are then collapsed, so "a\\b" in the body yields
                // a\b.
                const string idHead = "\"PwdiProjectId\":{\"#text\":\"";
                var startPos = result.IndexOf(idHead, StringComparison.Ordinal);

                // A missing marker, a missing closing quote or any request error all give null.
                if (-1 != startPos)
                {
                    startPos += idHead.Length;
                    var endPos = result.IndexOf("\"", startPos, StringComparison.Ordinal);
                    if (-1 != endPos)
                    {
                        return new ProjectId(result.Substring(startPos, endPos - startPos).Replace("\\\\", "\\"));
                    }
                }
            }
            catch
            {
                return null;
            }

            return null;
        }

        public Dictionary<string, string> GetModelInfo(string path)
        {
            string servicePath = null;
            if (LooksLikeRevitServerPath(path))
            {
                var ps = path.Replace(RSN, "");
                var i = ps.IndexOf("/", StringComparison.Ordinal);
                if (-1 == i) return null;
                var server = ps.Substring(0, i);
                servicePath = GetServicePath(server);
                path = ps.Substring(i + 1);
                path = path.Replace("\\", "/");
            }

            path = path.Replace("/", "|");
            // Unlike GetProjectId, this method and the two below force a leading '|', so "A/M" is
            // requested as "/|A|M/modelInfo".
            if (!path.StartsWith("|")) path = "|" + path;
            try
            {
                var results = GetResponseString("/" + path + "/modelInfo", servicePath);
                JavaScriptSerializer serializer = new JavaScriptSerializer();
                // A body that can't be deserialized into string-to-string pairs, or any request
                // error, ends in the empty catch and a null result.
                return serializer.Deserialize<Dictionary<string, string>>(results);
            }
            catch
            {
            }

            return null;
        }

        public Dictionary<string, string> GetModelHistory(string path)
        {
            string servicePath = null;
            if (LooksLikeRevitServerPath(path))
            {
                var ps = path.Replace(RSN, "");
                var i = ps.IndexOf("/", StringComparison.Ordinal);
                if (-1 == i) return null;
                var server = ps.Substring(0, i);
                servicePath = GetServicePath(server);
                path = ps.Substring(i+1);
                path = path.Replace("\\", "/");
            }

            path = path.Replace("/", "|");
            if (!path.StartsWith("|")) path = "|" + path;
            try
            {
                // Uses the same path handling and null-on-failure as GetModelInfo, against
                // /history.
                var results = GetResponseString("/" + path + "/history", servicePath);
                JavaScriptSerializer serializer = new JavaScriptSerializer();
                return serializer.Deserialize<Dictionary<string, string>>(results);
            }
            catch
            {
            }

            return null;
        }

        public BitmapImage GetModelImage(string path)
        {
            string servicePath = null;
            if (LooksLikeRevitServerPath(path))
            {
                var ps = path.Replace(RSN, "");
                var i = ps.IndexOf("/", StringComparison.Ordinal);
                if (-1 == i) return null;
                var server = ps.Substring(0, i);
                servicePath = GetServicePath(server);
                path = ps.Substring(i + 1);
                path = path.Replace("\\", "/");
            }

            path = path.Replace("/", "|");
            if (!path.StartsWith("|")) path = "|" + path;
            try
            {
                // Requests a 128 by 128 thumbnail; any failure gives null.
                return GetResponseImage("/" + path + "/thumbnail?width=128&height=128", servicePath);
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Read-only list of version strings ordered from highest to lowest; the ReadOnlyCollection
        /// wrapper keeps callers from changing it.
        /// </summary>
        [SuppressMessage("Design", "CA1002:DoNotExposeGenericLists")]
        public static readonly IReadOnlyList<string> SupportedVersions =
            new ReadOnlyCollection<string>(new[]
            {
                "2021", "2020", "2019", "2018", "2017", "2016"
            }.ToList());
    }
}
