// Example host of the SharePoint plug-in (123): does the part of the host that loads IPluginCA plug-ins. It creates
// the plug-in's class SharePointPlugin.Plugin, hands it the settings of the settings file (key=value lines, # for a
// comment) through Initialize, asks whether the site takes its session (TestPluginCookie) and runs the member that
// the command line names, printing the items that the plug-in answers:
//   PluginCAHost.exe <settings file> folders <library> [<generation> <release label>]   root folders (GetRootFolderList)
//   PluginCAHost.exe <settings file> search <keyword> <library> [<library> ...]          files found (GetSharePointSearchResults)
//   PluginCAHost.exe <settings file> items <unique id> [<unique id> ...]                 items by unique id (getItemsByUniqueId)
// The setting siteUrl names the site; the plug-in's failures are logged on the console (App.config).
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
                Console.Error.WriteLine("usage: PluginCAHost.exe <settings file> folders|search|items <argument> ...");
                return 2;
            }
            var settings = File.ReadAllLines(args[0])
                .Select(line => line.Trim()).Where(line => line.Length > 0 && !line.StartsWith("#") && line.Contains("="))
                .Select(line => new KeyValuePair<string, string>(line.Substring(0, line.IndexOf('=')).Trim(), line.Substring(line.IndexOf('=') + 1).Trim()))
                .ToList();

            IPluginCA plugin = new SharePointPlugin.Plugin();
            plugin.Initialize(settings);
            Console.WriteLine("plug-in " + plugin.Name + " at " + plugin.DomainUrl + ", session taken: " + plugin.TestPluginCookie());

            List<string> rest = args.Skip(2).ToList();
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
                default:
                    Console.Error.WriteLine("unknown member " + args[1] + " (folders, search, items)");
                    return 2;
            }
            foreach (CAProperties item in items ?? new List<CAProperties>())
                Console.WriteLine(item.FileType + " " + item.Title + " " + item.UniqueId + " " + item.Url + " (" + item.LibraryName + ")");
            Console.WriteLine((items == null ? 0 : items.Count) + " item(s)");
            return 0;
        }
    }
}
