// Example host of the SharePoint plug-in (123): does the part of the host that loads IPluginCA plug-ins. It creates
// the plug-in's class SharePointPlugin.Plugin, hands it the settings of the settings file (key=value lines, # for a
// comment) through Initialize and the Yammer access token it kept (setting AccessToken) through SetYammerAccessToken,
// asks whether the site takes its session (TestPluginCookie) and runs the member that the command line names, printing
// what the plug-in answers:
//   PluginCAHost.exe <settings file> folders <library> [<generation> <release label>]   root folders (GetRootFolderList)
//   PluginCAHost.exe <settings file> search <keyword> <library> [<library> ...]          files found (GetSharePointSearchResults)
//   PluginCAHost.exe <settings file> items <unique id> [<unique id> ...]                 items by unique id (getItemsByUniqueId)
//   PluginCAHost.exe <settings file> suggestions <library> <generation> <release label> <tag> [<tag> ...]   files by tags (GetSharepointSuggestionsBasedonTags)
//   PluginCAHost.exe <settings file> tree-search <keyword> <library> [<library> ...]     files and folders found (GetSharePointSearchResultsForTreeView)
//   PluginCAHost.exe <settings file> trainings <course link> [<course link> ...]         the courses (GetSharepointOngoingTrainings)
//   PluginCAHost.exe <settings file> tree <library> <folder URL> <folder unique id>      a folder's tree (getFolderData)
//   PluginCAHost.exe <settings file> modules <library> <folder URL> <folder unique id>   a folder's modules (GetModulesList)
//   PluginCAHost.exe <settings file> mapping <icon file>     products and libraries (GetAllProductLibraryMapping), the icon (DownloadSharePointIcon)
//   PluginCAHost.exe <settings file> login [<user> <password>]    the sign-ins (SetCookieContainer, Login, LoginForYammer)
//   PluginCAHost.exe <settings file> feed <product id>       the product's Yammer group (GetYammerGroupProductMapping), its feed (getYammerData)
//   PluginCAHost.exe <settings file> yammer-search <keyword> Yammer posts found (getYammerSearchResults)
//   PluginCAHost.exe <settings file> post <message id>       a post's thread (GetCompletePost)
//   PluginCAHost.exe <settings file> like|unlike <message id>, reply <message id> <text>   (LikeYammerPost, UnlikeYammerPost,
//                                                            ReplyYammerPost), then the post's thread as the host shows it again
// A member given fewer arguments than it needs is answered with its usage. The setting siteUrl names the site,
// yammerUrl the Yammer service; the plug-in's failures are logged on the console (App.config).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using PluginContract;

namespace PluginCAHost
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: PluginCAHost.exe <settings file> folders|search|items|suggestions|tree-search|trainings|tree|modules|mapping|login|feed|yammer-search|post|like|unlike|reply <argument> ...");
                return 2;
            }
            var settings = File.ReadAllLines(args[0])
                .Select(line => line.Trim()).Where(line => line.Length > 0 && !line.StartsWith("#") && line.Contains("="))
                .Select(line => new KeyValuePair<string, string>(line.Substring(0, line.IndexOf('=')).Trim(), line.Substring(line.IndexOf('=') + 1).Trim()))
                .ToList();

            IPluginCA plugin = new SharePointPlugin.Plugin();
            plugin.Initialize(settings);
            plugin.SetYammerAccessToken(settings);
            Console.WriteLine("plug-in " + plugin.Name + " at " + plugin.DomainUrl + ", session taken: " + plugin.TestPluginCookie());

            List<string> rest = args.Skip(2).ToList();
            var needed = new Dictionary<string, string> { { "suggestions", "<library> <generation> <release label> <tag>" }, { "tree-search", "<keyword> <library>" },
                { "trainings", "<course link>" }, { "tree", "<library> <folder URL> <folder unique id>" }, { "modules", "<library> <folder URL> <folder unique id>" },
                { "mapping", "<icon file>" }, { "feed", "<product id>" }, { "yammer-search", "<keyword>" }, { "post", "<message id>" }, { "like", "<message id>" },
                { "unlike", "<message id>" }, { "reply", "<message id> <text>" } };
            if (needed.ContainsKey(args[1]) && rest.Count < needed[args[1]].Count(c => c == '<'))
            {
                Console.Error.WriteLine(args[1] + " needs " + needed[args[1]] + ", given " + (rest.Count == 0 ? "none" : string.Join(" ", rest)));
                return 2;
            }
            List<CAProperties> items;
            switch (args[1])
            {
                case "folders":
                    items = rest.Count >= 3 ? plugin.GetRootFolderList(rest[0], rest[1], rest[2]) : plugin.GetRootFolderList(rest.FirstOrDefault());
                    break;
                case "search":
                    items = plugin.GetSharePointSearchResults(rest.FirstOrDefault(), rest.Skip(1).ToList());
                    break;
                case "items":
                    items = plugin.getItemsByUniqueId(null, rest);
                    break;
                case "suggestions":
                    items = plugin.GetSharepointSuggestionsBasedonTags(rest[0], rest[1], rest[2], rest.Skip(3).ToList());
                    break;
                case "tree-search":
                    items = plugin.GetSharePointSearchResultsForTreeView(rest[0], rest.Skip(1).ToList());
                    break;
                case "trainings":
                    items = plugin.GetSharepointOngoingTrainings(rest);
                    break;
                case "tree":
                    Print(plugin.getFolderData(null, rest[0], rest[1].Substring(rest[1].LastIndexOf('/') + 1), rest[1], rest[2]), "");
                    return 0;
                case "modules":
                    items = plugin.GetModulesList(rest[0], rest[1], rest[2]);
                    break;
                case "mapping":
                    foreach (ProductLibraryMapping mapping in plugin.GetAllProductLibraryMapping())
                        Console.WriteLine("product " + mapping.ProductID + " " + mapping.ProductName + ": " + mapping.LibraryType + " " + mapping.LibraryName);
                    bool downloaded = plugin.DownloadSharePointIcon(rest[0]);
                    Console.WriteLine("icon downloaded: " + downloaded + (downloaded ? " (" + new FileInfo(rest[0]).Length + " bytes)" : ""));
                    return 0;
                case "login":
                    Console.WriteLine("session from the browser: " + plugin.SetCookieContainer());
                    if (rest.Count >= 2)
                        plugin.Login(rest[0], rest[1]);
                    else
                        Console.WriteLine("signed in: " + plugin.Login());
                    Console.WriteLine("session taken: " + plugin.TestPluginCookie());
                    plugin.LoginForYammer();
                    Console.WriteLine("Yammer access token: " + (plugin.IsYammerAccessTokenPresent() ? plugin.GetYammerAccessToken() : "none"));
                    return 0;
                case "feed":
                    foreach (YammerGroupProductMapping mapping in plugin.GetYammerGroupProductMapping(rest[0]))
                        Console.WriteLine("product " + mapping.ProductID + " " + mapping.ProductName + ": group " + mapping.YammerGroupID);
                    Posts(plugin.getYammerData());
                    return 0;
                case "yammer-search":
                    Posts(plugin.getYammerSearchResults(rest[0]));
                    return 0;
                case "post":
                    Posts(plugin.GetCompletePost(rest[0]));
                    return 0;
                case "like":
                case "unlike":
                case "reply":
                    string status = args[1] == "like" ? plugin.LikeYammerPost(rest[0]) : args[1] == "unlike" ? plugin.UnlikeYammerPost(rest[0]) : plugin.ReplyYammerPost(rest[0], rest[1]);
                    Console.WriteLine(args[1] + " " + rest[0] + ": " + (status == "" ? "(no answer)" : status));
                    Posts(plugin.GetCompletePost(rest[0]));
                    return 0;
                default:
                    Console.Error.WriteLine("unknown member " + args[1] + " (folders, search, items, suggestions, tree-search, trainings, tree, modules, mapping, login, feed, yammer-search, post, like, unlike, reply)");
                    return 2;
            }
            foreach (CAProperties item in items ?? new List<CAProperties>())
                Console.WriteLine(item.FileType + " " + item.Title + " " + item.UniqueId + " " + item.Url + " (" + item.LibraryName + ")");
            Console.WriteLine((items == null ? 0 : items.Count) + " item(s)");
            return 0;
        }

        static void Print(List<TreeItem> tree, string indent)
        {
            foreach (TreeItem item in tree)
            {
                Console.WriteLine(indent + item.Type + " " + item.Title + " " + item.UniqueId + " " + item.Url);
                Print(item.children, indent + "  ");
            }
        }

        static void Posts(List<CAProperties> posts)
        {
            foreach (CAProperties post in posts)
                Console.WriteLine("post " + post.MessageID + (string.IsNullOrEmpty(post.RepliedToID) ? "" : " (reply to " + post.RepliedToID + ")")
                    + " by " + (string.IsNullOrEmpty(post.Title) ? post.Author : post.Title) + (string.IsNullOrEmpty(post.GroupName) ? "" : " in " + post.GroupName)
                    + ", " + post.Created + ": " + post.Description + (post.LikedBy == null ? "" : " [" + post.LikedBy + " like(s)" + (post.IsLiked ? ", yours" : "") + "]"));
            Console.WriteLine(posts.Count + " post(s)");
        }
    }
}
