/*
 * Tests run the SharePoint plugin against Site, an in-process HttpListener on a free loopback port
 * that records every request and answers with whatever the test's Answer function returns. Start
 * initialises a Plugin with the site URL, mapping list name, library type and org name, and
 * StartYammer then adds the Yammer URL, file id and access token. Each test calls one or a few
 * plugin methods and checks both the objects returned and the text of the requests the plugin
 * sent, such as CAML queries and JSON bodies, by their recorded order. Item builds list rows in
 * the shape the REST answers carry, and User answers user lookups by id.
 */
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
    /// <summary>A local SharePoint site (or Yammer service): answers the REST calls with what its test gives for each
    /// path and query; a number answered is the status of an empty answer.</summary>
    sealed class Site : IDisposable
    {
        readonly HttpListener m_listener = new HttpListener();
        public readonly string Url;
        /// <summary>
        /// Each entry is "METHOD path body", with the path unescaped. Entries are added under a
        /// lock because Serve runs on its own thread; tests read them after the plugin calls
        /// return.
        /// </summary>
        public readonly List<string> Requests = new List<string>();
        /// <summary>
        /// Answer receives the unescaped path with its query, plus the request body. Null becomes
        /// an empty JSON object with status 200, an int becomes a status with an empty body, a byte
        /// array is sent raw, and anything else is sent as its ToString text.
        /// </summary>
        public Func<string, string, object> Answer = (path, body) => null;
        /// <summary>
        /// When set, any request without a FedAuth cookie gets 401, whatever Answer would return.
        /// </summary>
        public bool RequireCookie;

        public Site()
        {
            // Port 0 lets the OS pick a free port; the probe is stopped so the HttpListener can
            // bind to that port.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Url = "http://127.0.0.1:" + port;
            m_listener.Prefixes.Add(Url + "/");
            m_listener.Start();
            // A background thread does not keep the test process alive after the tests finish.
            new Thread(Serve) { IsBackground = true }.Start();
        }

        void Serve()
        {
            while (m_listener.IsListening)
            {
                HttpListenerContext context;
                // GetContext throws once Dispose closes the listener, which ends the loop.
                try { context = m_listener.GetContext(); } catch { return; }
                // Unescaping lets tests match plain text, such as "solid profile" or quoted
                // library names, in paths.
                string path = Uri.UnescapeDataString(context.Request.Url.PathAndQuery);
                string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                lock (Requests) Requests.Add(context.Request.HttpMethod + " " + path + " " + body);
                // The conditional binds before ??: a missing cookie gives null (401), and
                // otherwise a null from Answer becomes {}. For example, an unmatched path returns
                // "{}" with status 200.
                object answer = RequireCookie && context.Request.Cookies["FedAuth"] == null ? null : Answer(path, body) ?? new JObject();
                if (answer == null)
                    context.Response.StatusCode = 401;
                // For example, 404 sends status 404 and 201 sends status 201, each with an empty
                // body.
                if (answer is int)
                    context.Response.StatusCode = (int)answer;
                byte[] bytes = answer as byte[] ?? Encoding.UTF8.GetBytes(answer == null || answer is int ? "" : answer.ToString());
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
        }

        /// <summary>
        /// Wraps rows in the {"d":{"results":[...]}} shape of verbose OData answers.
        /// </summary>
        public static JObject Results(params object[] items)
        {
            return new JObject { ["d"] = new JObject { ["results"] = JArray.FromObject(items) } };
        }

        /// <summary>
        /// Closing the listener also ends Serve's loop.
        /// </summary>
        public void Dispose() { m_listener.Close(); }
    }

    public class PluginTests
    {
        /// <summary>
        /// Builds the plugin from four settings; siteUrl points under /sites/learn on the local
        /// site, and libraryType defaults to AssetLibrary.
        /// </summary>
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

        /// <summary>
        /// Calls Initialize a second time with only the Yammer keys, then sets the access token
        /// from an "AccessToken" pair.
        /// </summary>
        static Plugin StartYammer(Site site)
        {
            var plugin = Start(site);
            plugin.Initialize(new List<KeyValuePair<string, string>>
            {
                new KeyValuePair<string, string>("yammerUrl", site.Url),
                new KeyValuePair<string, string>("yammerFileID", "77"),
            });
            plugin.SetYammerAccessToken(new List<KeyValuePair<string, string>> { new KeyValuePair<string, string>("AccessToken", "token-1") });
            return plugin;
        }

        static object User(string path)
        {
            // The id is the last path segment without ".json"; for example, "/api/v1/users/2.json"
            // gives "2". Ids 1 and 2 get their own names, and any other id gets the third.
            string id = path.Substring(path.LastIndexOf('/') + 1).Replace(".json", "");
            return new JObject { ["id"] = id, ["full_name"] = id == "1" ? "Ann" : id == "2" ? "Ben" : "Carla" };
        }

        /// <summary>
        /// A type of 1 marks a folder and 0 a file. ParentUniqueId is braced and upper-cased, and
        /// FileRef always sits under /sites/learn/Assets, whichever library the test uses.
        /// </summary>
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
                // Arbitrary bytes, compared byte for byte with the downloaded file.
                var icon = new byte[] { 0, 0, 1, 0, 42 };
                // Row 1 maps "1001_Modeler", split at the underscore into product id and name. Row
                // 2 has an empty product and an attachment list that leads to the icon file; the
                // single mapping returned shows that this row is not counted as a mapping.
                site.Answer = (path, body) =>
                    path.EndsWith("/lists/GetByTitle('ProductMapping')/GetItems") ? Site.Results(
                        new { ID = 1, Attachments = false, Bentley_Product = "1001_Modeler", AssetLibrary = "ModelerAssetLibrary", FileDirRef = "/sites/learn/Lists/ProductMapping" },
                        new { ID = 2, Attachments = true, Bentley_Product = "", AssetLibrary = "Icon", FileDirRef = "/sites/learn/Lists/ProductMapping" })
                    : path.EndsWith("/Attachments/2')/Files") ? Site.Results(new { Name = "pw.ico", ServerRelativeUrl = "/sites/learn/Lists/ProductMapping/Attachments/2/pw.ico" })
                    : path == "/sites/learn/Lists/ProductMapping/Attachments/2/pw.ico" ? icon
                    : (object)null;
                var plugin = Start(site);
                // Name comes from the pluginOrgName setting.
                Assert.Equal("Learn", plugin.Name);

                var mapping = plugin.GetAllProductLibraryMapping().Single();
                // LibraryType echoes the libraryType setting passed by Start.
                Assert.Equal(new[] { "1001", "Modeler", "ModelerAssetLibrary", "AssetLibrary" },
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
                // The course folder's own id; rows whose parent is this id form the tree's top
                // level.
                string root = "0a000000-0000-0000-0000-000000000000";
                // Rows arrive out of SortOrder. The "Video tile" folder holds an mp4, and "Preview
                // Images" sits at the top level.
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

                // Only the two modules remain at the top, ordered by SortOrder 1 then 2; "Preview
                // Images" is left out.
                Assert.Equal(new[] { "Module 1", "Module 2" }, tree.Select(t => t.Title));
                // Readme.txt, also under Module 1, is not among its children.
                var intro = tree[0].children.Single();
                // The pdf's data.Url is its ServerRedirectedEmbedUrl.
                Assert.Equal(new[] { "Intro.pdf", "pdf", "http://viewer/intro" }, new[] { intro.Title, intro.Type, intro.data.Url });
                var lesson = tree[1].children.Single();
                // The mp4 replaces its tile folder, and its Url is the site URL plus its FileRef.
                Assert.Equal(new[] { "Lesson.mp4", site.Url + "/sites/learn/Assets/Lesson.mp4" }, new[] { lesson.Title, lesson.Url });
                // One request, whose JSON body names the course folder.
                Assert.Contains("\"FolderServerRelativeUrl\": \"/sites/learn/Assets/Course\"", site.Requests.Single());
            }
        }

        [Fact]
        public void AVideoRightUnderTheRootFolderStaysInTheTree()
        {
            using (var site = new Site())
            {
                string root = "0a000000-0000-0000-0000-000000000000";
                site.Answer = (path, body) => path.EndsWith("/lists/GetByTitle('Assets')/GetItems") ? Site.Results(
                    Item(1, "Module 1", "m1", root, "1"),
                    Item(0, "Welcome.mp4", "f1", root, "2", "mp4")) : null;
                var plugin = Start(site);

                var tree = (List<TreeItem>)typeof(Plugin).GetMethod("getFolderData")
                    .Invoke(plugin, new object[] { null, "Assets", "Course", "/sites/learn/Assets/Course", root });

                // An mp4 directly under the root is kept, after Module 1 by SortOrder.
                Assert.Equal(new[] { "Module 1", "Welcome.mp4" }, tree.Select(t => t.Title));
            }
        }

        [Fact]
        public void ItemsAreFoundByUniqueIdInTheLibrariesThatTheMappingNames()
        {
            using (var site = new Site())
            {
                // The mapping list answers only while the body lacks "UniqueId"; every other
                // request gets empty results.
                site.Answer = (path, body) =>
                    path.EndsWith("/lists/GetByTitle('ProductMapping')/GetItems") && !body.Contains("UniqueId") ? Site.Results(
                        new { ID = 1, Attachments = false, Bentley_Product = "1001_Modeler", AssetLibrary = "Assets", FileDirRef = "/sites/learn/Lists/ProductMapping" })
                    : path.EndsWith("/lists/GetByTitle('Assets')/GetItems") ? Site.Results(Item(0, "Intro.pdf", "{F1000000-0000-0000-0000-000000000000}", "m1", "1", "pdf"))
                    : (object)Site.Results();
                var plugin = Start(site);

                // A lower-case id without braces finds a row whose UniqueId is braced and
                // upper-case.
                var found = plugin.getItemsByUniqueId(null, new List<string> { "f1000000-0000-0000-0000-000000000000" }).Single();

                // LibraryName is the library from the mapping in which the item was found.
                Assert.Equal(new[] { "Intro.pdf", "Assets" }, new[] { found.Title, found.LibraryName });
            }
        }

        [Fact]
        public void SuggestionsTreeSearchAndTrainingsAskTheirLibrariesForTagsKeywordAndCourseLinks()
        {
            using (var site = new Site())
            {
                // Every request gets the same single file row, so the tests below inspect only the
                // requests.
                site.Answer = (path, body) => Site.Results(Item(0, "Intro.pdf", "f1", "m1", "1", "pdf"));
                var plugin = Start(site);

                Assert.Single(plugin.GetSharepointSuggestionsBasedonTags("Assets", "", "", new List<string> { "solids", "video" }));
                // One request per library: suggestions make request 0, the tree search makes
                // requests 1 and 2, and the trainings make requests 3 and 4.
                Assert.Equal(new[] { "Assets", "Docs" }, plugin.GetSharePointSearchResultsForTreeView("extrude", new List<string> { "Assets", "Docs" }).Select(i => i.LibraryName));
                Assert.Equal(new[] { "Assets", "Docs" }, plugin.GetSharepointOngoingTrainings(new List<string> { "/sites/learn/Assets/Course", "/sites/learn/Docs/Basics" }).Select(i => i.LibraryName));

                // suggestions: the files of any folder whose keywords hold one of the tags
                Assert.Contains("Scope='RecursiveAll'><Query><Where><And><Eq><FieldRef Name='FSObjType'/><Value Type='Integer'>0</Value></Eq><Or>"
                    + "<Contains><FieldRef Name='Keywords'/><Value Type='Text'>solids</Value></Contains><Contains><FieldRef Name='Keywords'/><Value Type='Text'>video</Value></Contains></Or>", site.Requests[0]);
                // the tree's search: files and folders alike, in each library
                Assert.Contains("GetByTitle('Docs')", site.Requests[2]);
                // No FSObjType filter here, unlike suggestions, which restrict to files (0).
                Assert.DoesNotContain("FSObjType", site.Requests[2]);
                // a training: its course, in the library that its link names
                Assert.Contains("GetByTitle('Docs')", site.Requests[4]);
                // The library comes from the link's path segment, and the query matches FileRef
                // against the full link.
                Assert.Contains("<Eq><FieldRef Name='FileRef'/><Value Type='Text'>/sites/learn/Docs/Basics</Value></Eq>", site.Requests[4]);
            }
        }

        [Fact]
        public void RootFoldersOfADocumentLibraryAreAskedForTheProductRelease()
        {
            using (var site = new Site())
            {
                // Every request returns the same folder row, so the single request can be
                // inspected afterwards.
                site.Answer = (path, body) => Site.Results(new Dictionary<string, object>
                {
                    ["FileSystemObjectType"] = 1, ["Title"] = "Drawing basics", ["UniqueId"] = "{C0FFEE00-0000-0000-0000-000000000000}",
                    ["FileRef"] = "/sites/learn/Docs/Drawing basics", ["FileDirRef"] = "/sites/learn/Docs", ["SortOrder"] = "4",
                });
                var plugin = Start(site, "DocumentLibrary");

                // The release argument is sent in the query as the shortened text checked at the
                // end of this test.
                var course = plugin.GetRootFolderList("Docs", "V8i", "SELECTseries 4").Single();

                // UniqueId loses its braces and is lower-cased, and FileType is "folder".
                Assert.Equal(new[] { "Drawing basics", "c0ffee00-0000-0000-0000-000000000000", "/sites/learn/Docs/Drawing basics", "folder", "Docs" },
                    new[] { course.Title, course.UniqueId, course.Url, course.FileType, course.LibraryName });
                Assert.Contains("<Value Type='Text'>SS4</Value>", site.Requests.Single());
            }
        }

        [Fact]
        public void ModulesOfAnAssetLibraryAreTheFoldersOfTheCourse()
        {
            using (var site = new Site())
            {
                site.Answer = (path, body) => Site.Results(Item(1, "Module 1", "m1", "c1", "1"));
                var plugin = Start(site);

                // GetModulesList takes the library, the course folder path and the course id.
                var module = plugin.GetModulesList("Assets", "/sites/learn/Assets/Course", "c1").Single();

                Assert.Equal(new[] { "Module 1", "folder", "Assets" }, new[] { module.Title, module.FileType, module.LibraryName });
                string request = site.Requests.Single();
                Assert.Contains("\"FolderServerRelativeUrl\": \"/sites/learn/Assets/Course\"", request);
                // Only folders (FSObjType 1) directly in the course folder, without a RecursiveAll
                // scope.
                Assert.Contains("<FieldRef Name='FSObjType'/><Value Type='Integer'>1</Value>", request);
                Assert.DoesNotContain("RecursiveAll", request);
            }
        }

        [Fact]
        public void DocumentLibraryFolderBecomesATreeOfNestedFolders()
        {
            using (var site = new Site())
            {
                string root = "0a000000-0000-0000-0000-000000000000";
                // A file two folders deep: Module 1, then Part A, then Intro.pdf.
                site.Answer = (path, body) => Site.Results(
                    Item(1, "Module 1", "m1", root, "1"),
                    Item(1, "Part A", "pa", "m1", "1"),
                    Item(0, "Intro.pdf", "f1", "pa", "1", "pdf"));
                var plugin = Start(site, "DocumentLibrary");

                var tree = (List<TreeItem>)typeof(Plugin).GetMethod("getFolderData")
                    .Invoke(plugin, new object[] { null, "Docs", "Course", "/sites/learn/Docs/Course", root });

                TreeItem intro = tree.Single().children.Single().children.Single();
                // The Url comes from FileRef, which Item always builds under Assets.
                Assert.Equal(new[] { "Intro.pdf", "pdf", site.Url + "/sites/learn/Assets/Intro.pdf" }, new[] { intro.Title, intro.Type, intro.Url });
            }
        }

        [Fact]
        public void YammerFeedIsTheProductGroupsThreadsWithTheirAuthorsAndNotifiedUsers()
        {
            using (var site = new Site())
            {
                // The file with id 77 maps products to group ids, one "product,group" pair per
                // CRLF-separated line; unknown paths get 404.
                site.Answer = (path, body) =>
                    path == "/api/v1/uploaded_files/77/download" ? "1001_Modeler,55\r\n1002_Viewer,66"
                    : path == "/api/v1/groups/55.json" ? new JObject { ["full_name"] = "Modeler users" }
                    : path.StartsWith("/api/v1/users/") ? User(path)
                    : path.StartsWith("/api/v1/messages/in_group/55.json") ? new JObject { ["messages"] = JArray.FromObject(new[] {
                        new { id = 10, sender_id = 2, body = new { plain = "How do I extrude?" }, notified_user_ids = new[] { 1, 3 }, created_at = "2024/03/05", web_url = "http://yammer/10" },
                        new { id = 12, sender_id = 1, body = new { plain = "Update 5 is out" }, notified_user_ids = new int[0], created_at = "2024/03/06", web_url = "http://yammer/12" } }) }
                    : (object)404;
                var plugin = StartYammer(site);

                // Both CSV rows come back, though "1001" is passed.
                var groups = plugin.GetYammerGroupProductMapping("1001");
                var feed = plugin.getYammerData();

                Assert.Equal(new[] { "1001 Modeler 55", "1002 Viewer 66" }, groups.Select(g => g.ProductID + " " + g.ProductName + " " + g.YammerGroupID));
                // Message 10's title is its sender, then "=>", the first notified user, and "and 1
                // more" for the second. Message 12 has no notified users, so its title is just the
                // sender.
                Assert.Equal(new[] { "10 Ben => Ann and 1 more Modeler users How do I extrude?", "12 Ann Modeler users Update 5 is out" },
                    feed.Select(p => p.MessageID + " " + p.Title + " " + p.GroupName + " " + p.Description));
                // Group messages are requested with threaded=true.
                Assert.Contains(site.Requests, r => r.StartsWith("GET /api/v1/messages/in_group/55.json?threaded=true"));
            }
        }

        [Fact]
        public void YammerSearchLooksUpEachGroupOnce()
        {
            using (var site = new Site())
            {
                // Search results are nested in messages.messages, and both hits are in group 55.
                site.Answer = (path, body) =>
                    path == "/api/v1/search.json?search=solid profile" ? new JObject { ["messages"] = new JObject { ["messages"] = JArray.FromObject(new[] {
                        new { id = 10, sender_id = 2, group_id = 55, body = new { plain = "A solid from a profile" } },
                        new { id = 11, sender_id = 3, group_id = 55, body = new { plain = "Another solid profile" } } }) } }
                    : path == "/api/v1/groups/55.json" ? new JObject { ["full_name"] = "Modeler users" }
                    : path.StartsWith("/api/v1/users/") ? User(path)
                    : (object)404;
                var plugin = StartYammer(site);

                var found = plugin.getYammerSearchResults("solid profile");

                Assert.Equal(new[] { "10 Ben Modeler users", "11 Carla Modeler users" }, found.Select(p => p.MessageID + " " + p.Author + " " + p.GroupName));
                // Group 55 is fetched once for both messages.
                Assert.Single(site.Requests, r => r.Contains("/groups/55.json"));
            }
        }

        [Fact]
        public void CompletePostReadsAllPagesOfTheThreadAndTheUsersLikes()
        {
            using (var site = new Site())
            {
                // A page lists user references; older_available says whether another page follows.
                JObject Page(bool older, params object[] messages) => new JObject
                {
                    ["messages"] = JArray.FromObject(messages), ["meta"] = new JObject { ["older_available"] = older },
                    ["references"] = JArray.FromObject(new[] { new { id = 1, type = "user", full_name = "Ann" }, new { id = 2, type = "user", full_name = "Ben" } }),
                };
                site.Answer = (path, body) =>
                    path == "/api/v1/users/current.json" ? new JObject { ["id"] = 1, ["full_name"] = "Ann" }
                    : path == "/api/v1/messages/in_thread/10.json" ? Page(true, new { id = 11, sender_id = 1, replied_to_id = 10, thread_id = 10, body = new { plain = "Thanks" } })
                    : path == "/api/v1/messages/in_thread/10.json?older_than=11" ? Page(false, new { id = 10, sender_id = 2, thread_id = 10, body = new { plain = "How do I extrude?" },
                        liked_by = new { count = 1, names = new[] { new { user_id = 1, full_name = "Ann" } } } })
                    : (object)404;
                var plugin = StartYammer(site);

                var thread = plugin.GetCompletePost("10");

                // Newest first. The root has an empty RepliedToID, and IsLiked is true where the
                // current user (id 1) is among liked_by.
                Assert.Equal(new[] { "11 Ann reply to 10 liked False", "10 Ben reply to  liked True" },
                    thread.Select(p => p.MessageID + " " + p.Author + " reply to " + p.RepliedToID + " liked " + p.IsLiked));
                // LikedBy is the like count as text.
                Assert.Equal("1", thread[1].LikedBy);
            }
        }

        [Fact]
        public void PostIsLikedUnlikedAndRepliedToAndAMissingOneGetsNoStatus()
        {
            using (var site = new Site())
            {
                // Liking or unliking message 10 gets {} with status 200. A POST to messages.json
                // whose replied_to_id is 10 gets 201. The && stops the body parse for other paths,
                // and everything else gets 404.
                site.Answer = (path, body) =>
                    path == "/api/v1/messages/liked_by/current.json?message_id=10" ? new JObject()
                    : path == "/api/v1/messages.json" && (int)JObject.Parse(body)["replied_to_id"] == 10 ? 201
                    : (object)404;
                var plugin = StartYammer(site);

                // Statuses 200 and 201 come back as "OK" and "Created", and a 404 comes back as an
                // empty string.
                Assert.Equal(new[] { "OK", "OK", "Created", "", "" }, new[] {
                    plugin.LikeYammerPost("10"), plugin.UnlikeYammerPost("10"), plugin.ReplyYammerPost("10", "Thanks \"a lot\""),
                    plugin.LikeYammerPost("99"), plugin.ReplyYammerPost("99", "Lost") });
                Assert.StartsWith("POST /api/v1/messages/liked_by/current.json?message_id=10", site.Requests[0]);
                Assert.StartsWith("DELETE /api/v1/messages/liked_by/current.json?message_id=10", site.Requests[1]);
                // The JSON body starts at the first brace after the method and path; the quotes
                // survive the round trip.
                JObject reply = JObject.Parse(site.Requests[2].Substring(site.Requests[2].IndexOf('{')));
                Assert.Equal("Thanks \"a lot\"", (string)reply["body"]);
            }
        }

        [Fact]
        public void CookieTestFailsWhenTheSiteRefusesTheSession()
        {
            using (var site = new Site())
            {
                var plugin = Start(site);
                // The plugin sent no FedAuth cookie here, so the site answers 401 and the test
                // reports false.
                site.RequireCookie = true;
                Assert.False(plugin.TestPluginCookie());
                site.RequireCookie = false;
                Assert.True(plugin.TestPluginCookie());
                // The cookie test is a GET on the site's _api/web endpoint.
                Assert.StartsWith("GET /sites/learn/_api/web", site.Requests.Last());
            }
        }
    }
}
