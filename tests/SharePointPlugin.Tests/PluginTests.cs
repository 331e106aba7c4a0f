using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;
using PluginContract;
using SharePointPlugin;
using Xunit;

namespace SharePointPlugin.Tests
{
    /// <summary>A local SharePoint site: answers the REST calls with the items its test gives for each path.</summary>
    sealed class Site : IDisposable
    {
        readonly HttpListener m_listener = new HttpListener();
        public readonly string Url;
        public readonly List<string> Requests = new List<string>();
        public Func<string, string, object> Answer = (path, body) => null;
        public bool RequireCookie;

        public Site()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Url = "http://127.0.0.1:" + port;
            m_listener.Prefixes.Add(Url + "/");
            m_listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        void Serve()
        {
            while (m_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = m_listener.GetContext(); } catch { return; }
                string path = Uri.UnescapeDataString(context.Request.Url.AbsolutePath);
                string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                lock (Requests) Requests.Add(context.Request.HttpMethod + " " + path + " " + body);
                object answer = RequireCookie && context.Request.Cookies["FedAuth"] == null ? null : Answer(path, body) ?? new JObject();
                if (answer == null)
                    context.Response.StatusCode = 401;
                byte[] bytes = answer as byte[] ?? Encoding.UTF8.GetBytes(answer == null ? "" : answer.ToString());
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
        }

        public static JObject Results(params object[] items)
        {
            return new JObject { ["d"] = new JObject { ["results"] = JArray.FromObject(items) } };
        }

        public void Dispose() { m_listener.Close(); }
    }

    public class PluginTests
    {
        static Plugin Start(Site site, string libraryType = "AssetLibrary")
        {
            var plugin = new Plugin();
            plugin.Initialize(new List<KeyValuePair<string, string>>
            {
                new KeyValuePair<string, string>("siteUrl", site.Url + "/sites/learn"),
                new KeyValuePair<string, string>("sharePointListName", "ProductMapping"),
                new KeyValuePair<string, string>("libraryType", libraryType),
                new KeyValuePair<string, string>("pluginOrgName", "Learn"),
            });
            return plugin;
        }

        static object Item(int type, string title, string id, string parent, string sort, string fileType = null, string redirect = null)
        {
            return new Dictionary<string, object>
            {
                ["FileSystemObjectType"] = type, ["Title"] = title, ["FileLeafRef"] = title, ["UniqueId"] = id,
                ["ParentUniqueId"] = "{" + parent.ToUpper() + "}", ["SortOrder"] = sort, ["ModuleDescription"] = "About " + title,
                ["File_x0020_Type"] = fileType, ["ServerRedirectedEmbedUrl"] = redirect,
                ["FileRef"] = "/sites/learn/Assets/" + title, ["FileDirRef"] = "/sites/learn/Assets",
            };
        }

        [Fact]
        public void ProductMappingAndIconComeFromTheMappingList()
        {
            using (var site = new Site())
            {
                var icon = new byte[] { 0, 0, 1, 0, 42 };
                site.Answer = (path, body) =>
                    path.EndsWith("/lists/GetByTitle('ProductMapping')/GetItems") ? Site.Results(
                        new { ID = 1, Attachments = false, Bentley_Product = "1001_MicroStation", AssetLibrary = "MicroStationAssetLibrary", FileDirRef = "/sites/learn/Lists/ProductMapping" },
                        new { ID = 2, Attachments = true, Bentley_Product = "", AssetLibrary = "Icon", FileDirRef = "/sites/learn/Lists/ProductMapping" })
                    : path.EndsWith("/Attachments/2')/Files") ? Site.Results(new { Name = "pw.ico", ServerRelativeUrl = "/sites/learn/Lists/ProductMapping/Attachments/2/pw.ico" })
                    : path == "/sites/learn/Lists/ProductMapping/Attachments/2/pw.ico" ? icon
                    : (object)null;
                var plugin = Start(site);
                Assert.Equal("Learn", plugin.Name);

                var mapping = plugin.GetAllProductLibraryMapping().Single();
                Assert.Equal(new[] { "1001", "MicroStation", "MicroStationAssetLibrary", "AssetLibrary" },
                    new[] { mapping.ProductID, mapping.ProductName, mapping.LibraryName, mapping.LibraryType });

                var iconPath = Path.GetTempFileName();
                Assert.True(plugin.DownloadSharePointIcon(iconPath));
                Assert.Equal(icon, File.ReadAllBytes(iconPath));
                File.Delete(iconPath);
            }
        }

        [Fact]
        public void AssetLibraryFolderBecomesASortedTreeWithVideosInPlaceOfTheirTiles()
        {
            using (var site = new Site())
            {
                string root = "0a000000-0000-0000-0000-000000000000";
                site.Answer = (path, body) => path.EndsWith("/lists/GetByTitle('Assets')/GetItems") ? Site.Results(
                    Item(1, "Module 2", "m2", root, "2"),
                    Item(1, "Module 1", "m1", root, "1"),
                    Item(0, "Intro.pdf", "f1", "m1", "1", "pdf", "http://viewer/intro"),
                    Item(0, "Readme.txt", "f2", "m1", "2", "txt"),
                    Item(1, "Video tile", "vt", "m2", "1"),
                    Item(0, "Lesson.mp4", "f3", "vt", "1", "mp4"),
                    Item(1, "Preview Images", "pi", root, "3")) : null;
                var plugin = Start(site);

                // The owner window's type is WPF's, which the compiler can't see here: called as the host's binding does.
                var tree = (List<TreeItem>)typeof(Plugin).GetMethod("getFolderData")
                    .Invoke(plugin, new object[] { null, "Assets", "Course", "/sites/learn/Assets/Course", root });

                Assert.Equal(new[] { "Module 1", "Module 2" }, tree.Select(t => t.Title));
                var intro = tree[0].children.Single();
                Assert.Equal(new[] { "Intro.pdf", "pdf", "http://viewer/intro" }, new[] { intro.Title, intro.Type, intro.data.Url });
                var lesson = tree[1].children.Single();
                Assert.Equal(new[] { "Lesson.mp4", site.Url + "/sites/learn/Assets/Lesson.mp4" }, new[] { lesson.Title, lesson.Url });
                Assert.Contains("\"FolderServerRelativeUrl\": \"/sites/learn/Assets/Course\"", site.Requests.Single());
            }
        }

        [Fact]
        public void ItemsAreFoundByUniqueIdInTheLibrariesThatTheMappingNames()
        {
            using (var site = new Site())
            {
                site.Answer = (path, body) =>
                    path.EndsWith("/lists/GetByTitle('ProductMapping')/GetItems") && !body.Contains("UniqueId") ? Site.Results(
                        new { ID = 1, Attachments = false, Bentley_Product = "1001_MicroStation", AssetLibrary = "Assets", FileDirRef = "/sites/learn/Lists/ProductMapping" })
                    : path.EndsWith("/lists/GetByTitle('Assets')/GetItems") ? Site.Results(Item(0, "Intro.pdf", "{F1000000-0000-0000-0000-000000000000}", "m1", "1", "pdf"))
                    : (object)Site.Results();
                var plugin = Start(site);

                var found = plugin.getItemsByUniqueId(null, new List<string> { "f1000000-0000-0000-0000-000000000000" }).Single();

                Assert.Equal(new[] { "Intro.pdf", "Assets" }, new[] { found.Title, found.LibraryName });
            }
        }

        [Fact]
        public void RootFoldersOfADocumentLibraryAreAskedForTheProductRelease()
        {
            using (var site = new Site())
            {
                site.Answer = (path, body) => Site.Results(new Dictionary<string, object>
                {
                    ["FileSystemObjectType"] = 1, ["Title"] = "Drawing basics", ["UniqueId"] = "{C0FFEE00-0000-0000-0000-000000000000}",
                    ["FileRef"] = "/sites/learn/Docs/Drawing basics", ["FileDirRef"] = "/sites/learn/Docs", ["SortOrder"] = "4",
                });
                var plugin = Start(site, "DocumentLibrary");

                var course = plugin.GetRootFolderList("Docs", "V8i", "SELECTseries 4").Single();

                Assert.Equal(new[] { "Drawing basics", "c0ffee00-0000-0000-0000-000000000000", "/sites/learn/Docs/Drawing basics", "folder", "Docs" },
                    new[] { course.Title, course.UniqueId, course.Url, course.FileType, course.LibraryName });
                Assert.Contains("<Value Type='Text'>SS4</Value>", site.Requests.Single());
            }
        }

        [Fact]
        public void CookieTestFailsWhenTheSiteRefusesTheSession()
        {
            using (var site = new Site())
            {
                var plugin = Start(site);
                site.RequireCookie = true;
                Assert.False(plugin.TestPluginCookie());
                site.RequireCookie = false;
                Assert.True(plugin.TestPluginCookie());
                Assert.StartsWith("GET /sites/learn/_api/web", site.Requests.Last());
            }
        }
    }
}
