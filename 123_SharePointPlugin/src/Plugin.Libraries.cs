/*
 * Turns the host's requests into CAML queries against SharePoint lists and returns the matching
 * items as CAProperties. The public methods and the root-folder and module helpers each build a
 * filter string from Condition, And, Or and ReleaseFilter. They hand it to QueryLibrary, which
 * wraps it in a View, runs it through the shared client Context, and maps each ListItem with
 * ToCAProperties. Column names come from the static PluginConfigManager fields, so they must hold
 * the host's settings before any query runs. A failed query is logged through s_logger and gives
 * back the items gathered so far, usually none, instead of an exception.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using Microsoft.SharePoint.Client;
using PluginContract;

namespace SharePointPlugin
{
    /// <summary>
    /// The plug-in's queries of the SharePoint libraries: root folders (courses), their modules, suggestions by
    /// tags, keyword search and items by link or unique id, each given to the host as CAProperties.
    /// </summary>
    public partial class Plugin
    {
        /// <summary>
        /// FSObjType is SharePoint's item-kind column: 1 marks folders and 0 marks files, so these
        /// two filters keep just one kind of item.
        /// </summary>
        private const string FolderFilter = "<Eq><FieldRef Name='FSObjType'/><Value Type='Integer'>1</Value></Eq>";
        private const string FileFilter = "<Eq><FieldRef Name='FSObjType'/><Value Type='Integer'>0</Value></Eq>";

        /// <summary>
        /// Finds files, in any subfolder, whose keywords column contains at least one tag, limited
        /// to the release when a label resolves; a null or empty tag list returns an empty list
        /// without a query.
        /// </summary>
        public List<CAProperties> GetSharepointSuggestionsBasedonTags(string libraryName, string generation, string releaseLabel, List<string> tags)
        {
            s_logger.Info("In GetSharepointSuggestionsBasedonTags method of Plugin");
            if (tags == null || tags.Count == 0)
                return new List<CAProperties>();
            // With tags ["a","b"] this gives <Or>(Contains a)(Contains b)</Or>; with one tag it is
            // that single Contains condition, with no Or around it.
            string filter = Or(tags.Select(tag => Condition("Contains", PluginConfigManager.keywords, "Text", tag)));
            // When ReleaseFilter gives null, And returns the tag filter unchanged, so the query
            // keeps only "files with a matching tag".
            return QueryLibrary(libraryName, And(FileFilter, And(filter, ReleaseFilter(generation, releaseLabel))), null, true);
        }

        /// <summary>
        /// Keyword search limited to files, so folders never appear in these results.
        /// </summary>
        public List<CAProperties> GetSharePointSearchResults(string keyword, List<string> libraryNames)
        {
            s_logger.Info("In GetSharePointSearchResults method of Plugin");
            return Search(keyword, libraryNames, FileFilter);
        }

        /// <summary>
        /// With a null extra filter, And gives the keyword match alone, so folders and files both
        /// come back for the tree view.
        /// </summary>
        public List<CAProperties> GetSharePointSearchResultsForTreeView(string keyword, List<string> libraryNames)
        {
            s_logger.Info("In GetSharePointSearchResultsForTreeView method of Plugin");
            return Search(keyword, libraryNames, null);
        }

        /// <summary>
        /// Looks up each link's item in the library derived from the link itself; a null list gives
        /// an empty result, and the results keep the order of the links.
        /// </summary>
        public List<CAProperties> GetSharepointOngoingTrainings(List<string> ongoingCourseLinks)
        {
            s_logger.Info("In GetSharepointOngoingTrainings method of Plugin");
            List<CAProperties> trainings = new List<CAProperties>();
            foreach (string link in ongoingCourseLinks ?? new List<string>())
            {
                // Cuts the link at its last '/'; for "/sites/a/Lib/doc.pdf" the folder is
                // "/sites/a/Lib". A link without '/' has LastIndexOf -1, and Math.Max turns that
                // into 0, so folder becomes "".
                string folder = link.Substring(0, Math.Max(link.LastIndexOf('/'), 0));
                // The last non-empty segment of the folder is taken as the library title, "Lib" in
                // the example; an empty folder yields null here.
                string libraryName = folder.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries).LastOrDefault();
                // Matches FileRef exactly against the whole link, and searches recursively so the
                // item is found at any depth in that library.
                trainings.AddRange(QueryLibrary(libraryName, Condition("Eq", PluginConfigManager.relativeUrl, "Text", link), null, true));
            }
            return trainings;
        }

        /// <summary>
        /// Either id list may be null; both are merged so that one OR filter on UniqueId serves
        /// files and folders alike. With no ids at all, it returns without querying.
        /// </summary>
        public List<CAProperties> getItemsByUniqueId(List<string> FolderId, List<string> FileId)
        {
            s_logger.Info("In getItemsByUniqueId method of Plugin");
            List<string> ids = (FolderId ?? new List<string>()).Concat(FileId ?? new List<string>()).ToList();
            if (ids.Count == 0)
                return new List<CAProperties>();
            // The comparison type is Guid, so each id must be a text form SharePoint accepts as a
            // Guid; ids of the mapping list and of the libraries share this one filter.
            string filter = Or(ids.Select(id => Condition("Eq", PluginConfigManager.uniqueId, "Guid", id)));
            // The mapping list is searched first, so its items come ahead of the library items in
            // the result.
            List<CAProperties> items = QueryLibrary(PluginConfigManager.sharePointListName, filter, null, true);
            // the files and folders themselves stand in the libraries that the mapping list names
            foreach (string libraryName in GetAllProductLibraryMapping().Select(m => m.LibraryName).Where(n => !string.IsNullOrEmpty(n)).Distinct())
                items.AddRange(QueryLibrary(libraryName, filter, null, true));
            return items;
        }

        /// <summary>
        /// Root folders only: the query is not recursive, so just the folders at the library's top
        /// level match, narrowed by generation and label when a label resolves.
        /// </summary>
        private List<CAProperties> GetDocumentLibraryRootFoldersList(string libraryName, string generation, string releaseLabel)
        {
            return QueryLibrary(libraryName, And(FolderFilter, ReleaseFilter(generation, releaseLabel)), null, false);
        }

        /// <summary>
        /// Same query as the document-library variant; both differ only by name.
        /// </summary>
        private List<CAProperties> GetAssetLibraryRootFoldersList(string libraryName, string generation, string releaseLabel)
        {
            return QueryLibrary(libraryName, And(FolderFilter, ReleaseFilter(generation, releaseLabel)), null, false);
        }

        /// <summary>
        /// Every top-level folder of the library, with no release narrowing.
        /// </summary>
        private List<CAProperties> GetAssetLibraryRootFoldersList(string libraryName)
        {
            return QueryLibrary(libraryName, FolderFilter, null, false);
        }

        /// <summary>
        /// Everything directly inside the given folder, files and folders alike: there is no
        /// filter, and the query is not recursive.
        /// </summary>
        private List<CAProperties> GetDocumentLibraryModulesList(string libraryName, string serverRelativeUrl, string rootFolderId)
        {
            return QueryLibrary(libraryName, null, serverRelativeUrl, false);
        }

        /// <summary>
        /// Only the subfolders directly inside the given folder, not its files.
        /// </summary>
        private List<CAProperties> GetAssetLibraryModulesList(string libraryName, string serverRelativeUrl, string rootFolderId)
        {
            return QueryLibrary(libraryName, FolderFilter, serverRelativeUrl, false);
        }

        /// <summary>
        /// Searches each named library in turn and appends the results in library order; a null or
        /// empty keyword, or a null library list, gives an empty list.
        /// </summary>
        private List<CAProperties> Search(string keyword, List<string> libraryNames, string filter)
        {
            List<CAProperties> results = new List<CAProperties>();
            if (string.IsNullOrEmpty(keyword))
                return results;
            // The keyword may be in any of four columns; Or nests them left-first into
            // <Or><Or><Or>title name</Or>keywords</Or>description</Or>.
            string match = Or(new[] { PluginConfigManager.title, PluginConfigManager.fileLeafRef, PluginConfigManager.keywords, PluginConfigManager.moduleDescription }
                .Select(field => Condition("Contains", field, "Text", keyword)));
            foreach (string libraryName in libraryNames ?? new List<string>())
                results.AddRange(QueryLibrary(libraryName, And(filter, match), null, true));
            return results;
        }

        /// <summary>Release filter of a product's generation and release label, none without a label.</summary>
        private string ReleaseFilter(string generation, string releaseLabel)
        {
            // getSharePointReleaseLabel resolves the label to match; a null generation is passed
            // to it as an empty string. The Eq condition below, however, still uses the generation
            // as given.
            string label = getSharePointReleaseLabel(generation ?? string.Empty, releaseLabel);
            // No resolved label means no release narrowing at all, and callers' And calls then
            // leave their other conditions as they are.
            if (string.IsNullOrEmpty(label))
                return null;
            return And(Condition("Eq", PluginConfigManager.generation, "Text", generation), Condition("Eq", PluginConfigManager.releaseLabel, "Text", label));
        }

        /// <summary>
        /// Builds one CAML comparison; only the value is XML-escaped, while op, field and type go
        /// in as given. Condition("Eq","FileRef","Text","/a&amp;b") gives &lt;Eq&gt;&lt;FieldRef
        /// Name='FileRef'/&gt;&lt;Value Type='Text'&gt;/a&amp;amp;b&lt;/Value&gt;&lt;/Eq&gt;.
        /// </summary>
        private static string Condition(string op, string field, string type, string value)
        {
            return "<" + op + "><FieldRef Name='" + field + "'/><Value Type='" + type + "'>" + SecurityElement.Escape(value) + "</Value></" + op + ">";
        }

        private static string And(string a, string b)
        {
            // Null stands for "no condition": it is dropped, both null give null, and two real
            // conditions become one binary CAML And.
            return a == null ? b : b == null ? a : "<And>" + a + b + "</And>";
        }

        private static string Or(IEnumerable<string> conditions)
        {
            // CAML's Or takes exactly two children, so conditions fold left: a,b,c gives
            // <Or><Or>ab</Or>c</Or>. An empty sequence gives null, and a single condition comes
            // back unwrapped.
            return conditions.Aggregate((string)null, (all, c) => all == null ? c : "<Or>" + all + c + "</Or>");
        }

        /// <summary>The items of a library that match the CAML filter, in a folder or at its root, or in all folders.</summary>
        private List<CAProperties> QueryLibrary(string libraryName, string filter, string folderServerRelativeUrl, bool recursive)
        {
            List<CAProperties> result = new List<CAProperties>();
            try
            {
                CamlQuery query = new CamlQuery();
                // Scope='RecursiveAll' brings in items from all subfolders; without it, only the
                // one folder level is searched. The Where element is omitted when there is no
                // filter, and results are always ordered by the configured sort column.
                query.ViewXml = "<View" + (recursive ? " Scope='RecursiveAll'" : "") + "><Query>"
                                + (filter == null ? "" : "<Where>" + filter + "</Where>")
                                + "<OrderBy><FieldRef Name='" + PluginConfigManager.sortOrder + "'/></OrderBy></Query></View>";
                // A null folder URL leaves the query at the list's root.
                query.FolderServerRelativeUrl = folderServerRelativeUrl;
                ListItemCollection items = Context.Web.Lists.GetByTitle(libraryName).GetItems(query);
                // Load must register the collection before ExecuteQuery, or its items can't be
                // read after the round trip.
                Context.Load(items);
                // The only server round trip; a missing library title or a bad CAML filter
                // surfaces as an exception here.
                Context.ExecuteQuery();
                foreach (ListItem item in items)
                    result.Add(ToCAProperties(item, libraryName));
            }
            catch (Exception ex)
            {
                // Any failure is logged and swallowed, so callers get the items added before it,
                // an empty list when the request itself failed.
                s_logger.Error("Failed to query the library " + libraryName, ex);
            }
            return result;
        }

        /// <summary>
        /// Returns the field value as a string, or null when the name is null, the field wasn't
        /// returned, or its value is null.
        /// </summary>
        private static string Field(ListItem item, string name)
        {
            object value;
            return name != null && item.FieldValues.TryGetValue(name, out value) && value != null ? value.ToString() : null;
        }

        /// <summary>
        /// Fills CAProperties from an item's configured columns. Files get the redirect URL, or
        /// else domainUrl plus FileRef, and their file type. Folders get the bare FileRef and the
        /// type "folder". A missing title falls back to the file name, and a missing sort order
        /// becomes "999". UniqueId "{AB-CD}" becomes "ab-cd".
        /// </summary>
        private static CAProperties ToCAProperties(ListItem item, string libraryName)
        {
            bool isFile = item.FileSystemObjectType == FileSystemObjectType.File;
            string relative = Field(item, PluginConfigManager.relativeUrl);
            return new CAProperties
            {
                Title = Field(item, PluginConfigManager.title) ?? Field(item, PluginConfigManager.fileLeafRef),
                Description = Field(item, PluginConfigManager.moduleDescription),
                UniqueId = Field(item, PluginConfigManager.uniqueId)?.Trim('{', '}').ToLower(),
                Url = isFile ? Field(item, PluginConfigManager.serverRedirectUrl) ?? PluginConfigManager.domainUrl + relative : relative,
                FileType = isFile ? Field(item, PluginConfigManager.fileType) : "folder",
                Created = Field(item, PluginConfigManager.created),
                SortOrder = Field(item, PluginConfigManager.sortOrder) ?? "999",
                Generation = Field(item, PluginConfigManager.generation),
                ReleaseLabel = Field(item, PluginConfigManager.releaseLabel),
                Keywords = Field(item, PluginConfigManager.keywords),
                ParentLink = Field(item, PluginConfigManager.fileDirectory),
                LibraryName = libraryName
            };
        }
    }
}
