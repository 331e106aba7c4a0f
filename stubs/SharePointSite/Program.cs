// Stand-in for a SharePoint site (a server that can't be had here), open to anonymous users, for the example host of
// the SharePoint plug-in (examples/PluginCAHost): serves the lists of a JSON file through the part of the site's REST
// API that the plug-in's client object model sends (stubs/Microsoft.SharePoint.Client), answering in the verbose
// JSON form ("d", "results"): the web (GET <site>/_api/web) and the items of a list that a CAML query selects
// (POST <site>/_api/web/lists/GetByTitle('<title>')/GetItems): Where with Eq, Contains, And and Or, OrderBy, the
// items of the query's folder or of the list's root folder, or of all their folders with Scope='RecursiveAll'.
// Each item is sent with every field of its list, null where it has no value.
// A list that the file lacks is answered as the site answers it: 404, the list does not exist.
// The files of the site (a list's attachments, say) stand in the files folder, by their path under the site: a folder
// is answered (GET <site>/_api/web/GetFolderByServerRelativeUrl('<URL>'), server-relative or absolute, and its /Files),
// and a file's content at its URL; a folder or file that the folder lacks is answered 404.
//   SharePointSite.exe <site URL> <lists file> [<files folder>]
// The lists file: { "<list title>": { "RootFolder": "<server-relative URL>", "Items": [ { "<field>": <value>, ... } ] } },
// the fields of each item as the site sends them (FileSystemObjectType 0 file, 1 folder; FileDirRef its folder).
namespace SharePointSite
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Text;
    using System.Text.RegularExpressions;
    using System.Xml.Linq;
    using Newtonsoft.Json.Linq;

    public static class Program
    {
        private static readonly Regex s_getItems = new Regex(@"^/lists/GetByTitle\('((?:[^']|'')*)'\)/GetItems$", RegexOptions.IgnoreCase);
        private static readonly Regex s_getFolder = new Regex(@"^/GetFolderByServerRelativeUrl\('((?:[^']|'')*)'\)(/Files)?$", RegexOptions.IgnoreCase);

        public static int Main(string[] args)
        {
            if (args.Length != 2 && args.Length != 3)
            {
                Console.Error.WriteLine("usage: SharePointSite.exe <site URL> <lists file> [<files folder>]");
                return 2;
            }
            var site = new Uri(args[0].TrimEnd('/'));
            JObject lists = JObject.Parse(File.ReadAllText(args[1]));
            string files = args.Length > 2 ? Path.GetFullPath(args[2]) : null;
            var listener = new HttpListener();
            listener.Prefixes.Add(site.GetLeftPart(UriPartial.Authority) + "/");
            listener.Start();
            Console.WriteLine("site " + site + ": " + string.Join(", ", lists.Properties().Select(p => p.Name)));
            while (listener.IsListening)
            {
                HttpListenerContext context = listener.GetContext();
                string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                int status = 200;
                string path = Uri.UnescapeDataString(context.Request.Url.AbsolutePath);
                string file = LocalPath(site, files, path);
                byte[] bytes;
                if (context.Request.HttpMethod == "GET" && file != null && File.Exists(file))
                {
                    bytes = File.ReadAllBytes(file);
                    context.Response.ContentType = "application/octet-stream";
                }
                else
                {
                    JObject answer;
                    try
                    {
                        answer = Answer(site, lists, files, context.Request.HttpMethod, path, body, ref status);
                    }
                    catch (Exception e)
                    {
                        status = 500;
                        answer = Error(e.Message);
                    }
                    bytes = Encoding.UTF8.GetBytes(answer.ToString());
                    context.Response.ContentType = "application/json;odata=verbose;charset=utf-8";
                }
                Console.WriteLine(context.Request.HttpMethod + " " + context.Request.Url.AbsolutePath + ": " + status);
                context.Response.StatusCode = status;
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
            return 0;
        }

        private static JObject Answer(Uri site, JObject lists, string files, string method, string path, string body, ref int status)
        {
            string api = site.AbsolutePath.TrimEnd('/') + "/_api/web";
            string rest = path.StartsWith(api, StringComparison.OrdinalIgnoreCase) ? path.Substring(api.Length) : null;
            if (rest == "" && method == "GET")
                return new JObject { ["d"] = new JObject { ["Title"] = site.Segments.Last().Trim('/'), ["ServerRelativeUrl"] = site.AbsolutePath, ["Url"] = site.ToString() } };
            Match getFolder = rest == null ? Match.Empty : s_getFolder.Match(rest);
            if (getFolder.Success && method == "GET")
            {
                string url = getFolder.Groups[1].Value.Replace("''", "'");
                string directory = LocalPath(site, files, url.Contains("://") ? new Uri(url).AbsolutePath : url);
                if (directory == null || !Directory.Exists(directory))
                {
                    status = 404;
                    return Error("File Not Found.");
                }
                string serverRelative = site.AbsolutePath.TrimEnd('/') + "/" + directory.Substring(files.Length).Trim(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, '/');
                if (!getFolder.Groups[2].Success)
                    return new JObject { ["d"] = new JObject { ["Name"] = Path.GetFileName(directory), ["ServerRelativeUrl"] = serverRelative } };
                return new JObject { ["d"] = new JObject { ["results"] = new JArray(Directory.GetFiles(directory).OrderBy(f => f, StringComparer.Ordinal)
                    .Select(f => new JObject { ["Name"] = Path.GetFileName(f), ["ServerRelativeUrl"] = serverRelative + "/" + Path.GetFileName(f) })) } };
            }
            Match getItems = rest == null ? Match.Empty : s_getItems.Match(rest);
            if (!getItems.Success || method != "POST")
            {
                status = 404;
                return Error("The endpoint " + path + " was not found.");
            }
            string title = getItems.Groups[1].Value.Replace("''", "'");
            var list = lists[title] as JObject;
            if (list == null)
            {
                status = 404;
                return Error("List '" + title + "' does not exist at site with URL '" + site + "'.");
            }
            JObject query = (JObject)JObject.Parse(body)["query"];
            XElement view = XElement.Parse((string)query["ViewXml"]);
            string folder = (string)query["FolderServerRelativeUrl"] ?? (string)list["RootFolder"];
            bool recursive = (string)view.Attribute("Scope") == "RecursiveAll";
            XElement where = view.Element("Query")?.Element("Where")?.Elements().FirstOrDefault();
            IEnumerable<JObject> items = list["Items"].Children<JObject>()
                .Where(item => InFolder((string)item["FileDirRef"], folder, recursive) && (where == null || Matches(item, where)));
            foreach (XElement order in view.Element("Query")?.Element("OrderBy")?.Elements("FieldRef") ?? Enumerable.Empty<XElement>())
            {
                string name = (string)order.Attribute("Name");
                bool descending = string.Equals((string)order.Attribute("Ascending"), "FALSE", StringComparison.OrdinalIgnoreCase);
                items = items is IOrderedEnumerable<JObject> sorted
                    ? (descending ? sorted.ThenByDescending(i => Field(i, name), ValueComparer.Instance) : sorted.ThenBy(i => Field(i, name), ValueComparer.Instance))
                    : (descending ? items.OrderByDescending(i => Field(i, name), ValueComparer.Instance) : items.OrderBy(i => Field(i, name), ValueComparer.Instance));
            }
            List<string> fields = list["Items"].Children<JObject>().SelectMany(item => item.Properties().Select(p => p.Name)).Distinct().ToList();
            return new JObject { ["d"] = new JObject { ["results"] = new JArray(items.Select(item =>
                new JObject(fields.Select(name => new JProperty(name, item[name] ?? JValue.CreateNull()))))) } };
        }

        /// <summary>The place in the files folder of a server-relative URL under the site, or null.</summary>
        private static string LocalPath(Uri site, string files, string serverRelativeUrl)
        {
            string root = site.AbsolutePath.TrimEnd('/') + "/";
            if (files == null || !serverRelativeUrl.StartsWith(root, StringComparison.OrdinalIgnoreCase))
                return null;
            return Path.Combine(files, serverRelativeUrl.Substring(root.Length).TrimEnd('/').Replace('/', Path.DirectorySeparatorChar));
        }

        private static JObject Error(string message)
        {
            return new JObject { ["error"] = new JObject { ["code"] = "-1, System.ArgumentException", ["message"] = new JObject { ["lang"] = "en-US", ["value"] = message } } };
        }

        /// <summary>An item of the folder, or with recursive of the folder and all folders below it.</summary>
        private static bool InFolder(string itemFolder, string folder, bool recursive)
        {
            if (itemFolder == null || folder == null)
                return false;
            itemFolder = itemFolder.TrimEnd('/');
            folder = folder.TrimEnd('/');
            return string.Equals(itemFolder, folder, StringComparison.OrdinalIgnoreCase)
                || recursive && itemFolder.StartsWith(folder + "/", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>A field's value as text; FSObjType is the item's FileSystemObjectType.</summary>
        private static string Field(JObject item, string name)
        {
            JToken value = item[name] ?? (name == "FSObjType" ? item["FileSystemObjectType"] : null);
            return value == null || value.Type == JTokenType.Null ? null : Convert.ToString(((JValue)value).Value, CultureInfo.InvariantCulture);
        }

        private static bool Matches(JObject item, XElement condition)
        {
            switch (condition.Name.LocalName)
            {
                case "And":
                    return condition.Elements().All(c => Matches(item, c));
                case "Or":
                    return condition.Elements().Any(c => Matches(item, c));
            }
            string actual = Field(item, (string)condition.Element("FieldRef").Attribute("Name"));
            XElement value = condition.Element("Value");
            switch (condition.Name.LocalName)
            {
                case "Eq":
                    return actual != null && Equal(actual, value.Value, (string)value.Attribute("Type"));
                case "Contains":
                    return actual != null && actual.IndexOf(value.Value, StringComparison.OrdinalIgnoreCase) >= 0;
                default:
                    throw new NotSupportedException("The CAML element " + condition.Name.LocalName + " is not supported here.");
            }
        }

        private static bool Equal(string actual, string expected, string type)
        {
            double a, b;
            Guid x, y;
            switch (type)
            {
                case "Integer":
                case "Number":
                case "Counter":
                    return double.TryParse(actual, NumberStyles.Float, CultureInfo.InvariantCulture, out a)
                        && double.TryParse(expected, NumberStyles.Float, CultureInfo.InvariantCulture, out b) && a == b;
                case "Guid":
                    return Guid.TryParse(actual, out x) && Guid.TryParse(expected, out y) && x == y;
                default:
                    return string.Equals(actual, expected, StringComparison.OrdinalIgnoreCase);
            }
        }

        /// <summary>Orders numbers by value and other values as text; an empty value comes first.</summary>
        private sealed class ValueComparer : IComparer<string>
        {
            public static readonly ValueComparer Instance = new ValueComparer();

            public int Compare(string a, string b)
            {
                double x, y;
                if (a == null || b == null)
                    return a == null ? (b == null ? 0 : -1) : 1;
                if (double.TryParse(a, NumberStyles.Float, CultureInfo.InvariantCulture, out x) && double.TryParse(b, NumberStyles.Float, CultureInfo.InvariantCulture, out y))
                    return x.CompareTo(y);
                return string.Compare(a, b, StringComparison.OrdinalIgnoreCase);
            }
        }
    }
}
