/*
 * Defines the contract between a host application and its plugins: plain data classes plus the
 * IPluginCA interface that returns them. CAProperties is the single result type for both the
 * SharePoint list methods and the Yammer methods of the interface, so one class carries document
 * fields and message fields side by side. TreeItem and Data describe a folder hierarchy for JSON,
 * with Newtonsoft attributes renaming some members in the output. The two mapping classes pair
 * product IDs with library names or Yammer group IDs. Settings reach a plugin as lists of string
 * key/value pairs.
 */
using System;
using System.Collections.Generic;
using System.Windows;

namespace PluginContract
{
    /// <summary>
    /// Any single result fills only the properties that apply to it, and the rest keep their
    /// defaults of null or false. Dates, sizes, lengths and sort orders are held as strings, so
    /// they must be parsed before numeric comparison; as text, "10" sorts before "9".
    /// </summary>
    public class CAProperties
    {
        public string Title
        {
            get;
            set;
        }
        public string Description
        {
            get;
            set;
        }
        public string Author
        {
            get;
            set;
        }
        public string UniqueId
        {
            get;
            set;
        }
        public string Created
        {
            get;
            set;
        }
        public string Url
        {
            get;
            set;
        }
        public string CourseLevel
        {
            get;
            set;
        }
        public string SortOrder
        {
            get;
            set;
        }
        public string FileType
        {
            get;
            set;
        }

        public string FileSize
        {
            get;
            set;
        }
        public string MediaLength
        {
            get;
            set;
        }

        public string Generation
        {
            get;
            set;
        }

        public string Language
        {
            get;
            set;
        }

        public string ReleaseLabel
        {
            get;
            set;
        }

        public string Keywords
        {
            get;
            set;
        }
        public string SkillsTaught
        {
            get;
            set;
        }

        public string LibraryName
        {
            get;
            set;
        }

        public string ParentLink
        {
            get;
            set;
        }

        /// <summary>
        /// Has no initializer, so it stays null until set; check it before iterating.
        /// </summary>
        public System.Collections.Generic.List<string> NotifiedUsers
        {
            get;
            set;
        }

        public string MessageID
        {
            get;
            set;
        }

        public string SenderID
        {
            get;
            set;
        }

        public string RepliedToID
        {
            get;
            set;
        }

        public string GroupName
        {
            get;
            set;
        }

        public string LikedBy
        {
            get;
            set;
        }

        public string MugshotUrl
        {
            get;
            set;
        }

        /// <summary>
        /// Defaults to false when a result never sets it.
        /// </summary>
        public bool IsLiked
        {
            get;
            set;
        }

        public string Modified
        {
            get;
            set;
        }

        public string ThreadId
        {
            get;
            set;
        }

        public bool Priority
        {
            get;
            set;
        }
    }

    /// <summary>
    /// Result row of GetAllProductLibraryMapping, linking a product's ID and name to a library name
    /// and type.
    /// </summary>
    public class ProductLibraryMapping
    {
        public string ProductID
        {
            get;
            set;
        }
        public string ProductName
        {
            get;
            set;
        }
        public string LibraryName
        {
            get;
            set;
        }
        public string LibraryType
        {
            get;
            set;
        }
    }

    /// <summary>
    /// Marked Serializable and annotated for Newtonsoft.Json. Only Title, Type and data are
    /// renamed; every other public property is written under its own C# name.
    /// </summary>
    [Serializable]
    public class TreeItem
    {
        /// <summary>
        /// Creating children and data up front means a fresh node serializes with an empty children
        /// array and a data object instead of nulls. The setters can still assign null later.
        /// </summary>
        public TreeItem()
        {
            children = new List<TreeItem>();
            data = new Data();
        }

        /// <summary>
        /// Written to JSON as "text", not "Title".
        /// </summary>
        [Newtonsoft.Json.JsonProperty("text")]
        public string Title
        {
            get;
            set;
        }
        /// <summary>
        /// Url and Description appear both here and inside data. Nothing in this class copies one
        /// to the other, so each must be set separately where it is needed.
        /// </summary>
        public string Url
        {
            get;
            set;
        }
        [Newtonsoft.Json.JsonProperty("type")]
        public string Type
        {
            get;
            set;
        }

        [Newtonsoft.Json.JsonProperty("data")]
        public Data data
        {
            get;
            set;
        }

        public string Description
        {
            get;
            set;
        }

        //IsEnabled gives whether the url node is Enabled or Not.
        public bool isEnabled
        {
            get;
            set;
        }

        public string UniqueId
        {
            get;
            set;
        }

        //Sort order by which we need to sort all child url nodes
        public string SortOrder
        {
            get;
            set;
        }
        public string ParentUniqueId
        {
            get;
            set;
        }
        public string ParentLink
        {
            get;
            set;
        }

        public string LibraryName
        {
            get;
            set;
        }
        /// <summary>
        /// Has no JsonProperty attribute, so the lowercase member name "children" is the JSON key.
        /// </summary>
        public List<TreeItem> children
        {
            get;
            set;
        }

    }

    /// <summary>
    /// Nested payload of a TreeItem, written with the lowercase keys "url" and "description".
    /// </summary>
    [Serializable]
    public class Data
    {
        [Newtonsoft.Json.JsonProperty("url")]
        public string Url
        {
            get; set;
        }

        [Newtonsoft.Json.JsonProperty("description")]
        public string Description
        {
            get; set;
        }
    }

    /// <summary>
    /// Result row of GetYammerGroupProductMapping, tying a product to a Yammer group ID.
    /// </summary>
    public class YammerGroupProductMapping
    {
        public string ProductID
        {
            get;
            set;
        }
        public string ProductName
        {
            get;
            set;
        }
        public string YammerGroupID
        {
            get;
            set;
        }

    }

    /// <summary>
    /// The members every plugin exposes. Most queries return List&lt;CAProperties&gt;, whichever of
    /// the two services they read from.
    /// </summary>
    public interface IPluginCA
    {
        /// <summary>
        /// This Function returns the news feed.
        /// </summary>
        List<CAProperties> getYammerData();

        /// <summary>
        /// Takes a WPF Window as owner. WPF objects belong to the thread that created them, so
        /// callers must invoke this from that window's thread.
        /// </summary>
        List<TreeItem> getFolderData(Window ownerWindow, string libraryName, string title, string url, string uniqueId);

        List<CAProperties> getYammerSearchResults(string keyword);

        /// <summary>
        /// This property gives Name of the newly added Plugin.
        /// </summary>
        string Name
        {
            get;
        }

        string PluginCookie
        {
            get;
        }

        string OrgData
        {
            get;
        }

        string OrgSocialChannel
        {
            get;
        }

        string YammerGroupName
        {
            get;
        }

        string DomainUrl
        {
            get;
        }

        /// <summary>
        /// This method reads the configurations keys in config file.
        /// </summary>
        void Initialize(System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, string>> pluginConfigurations);

        /// <summary>
        /// This function gives the sharepoint cookie and the status.
        /// </summary>
        bool SetCookieContainer();

        /// <summary>
        /// Test for Login cookie
        /// </summary>
        bool TestPluginCookie();

        /// <summary>
        /// This function initiates the login popup for the user.
        /// </summary>
        /// <returns>True if the login succeeded, else false.</returns>
        bool Login();

        /// <summary>
        /// Login to Sharepoint.
        /// </summary>
        void Login(string username, string password);
        /// <summary>
        /// Takes no credentials, unlike the Login(string, string) overload above it.
        /// </summary>
        void LoginForYammer();

        /// <summary>
        /// Get all the mapped product/library from sharepoint list.
        /// </summary>
        List<ProductLibraryMapping> GetAllProductLibraryMapping();

        /// <summary>
        /// Returns a bool status rather than throwing, so callers must check it.
        /// </summary>
        bool DownloadSharePointIcon(string iconPath);
        /// <summary>
        /// Filters the mappings by the given product ID.
        /// </summary>
        List<YammerGroupProductMapping> GetYammerGroupProductMapping(string productID);
        /// <summary>
        /// Narrows the same library listing as the single-argument overload, using generation and
        /// release label.
        /// </summary>
        List<CAProperties> GetRootFolderList(string libraryName, string generation, string releaseLabel);

        /// <summary>
        /// Generic function to get list items from the given library
        /// </summary>
        List<CAProperties> GetRootFolderList(string libraryName);
        
        /// <summary>
        /// Get suggestions from sharepoint.
        /// </summary>
        List<CAProperties> GetSharepointSuggestionsBasedonTags(string libraryName, string generation, string releaseLabel, List<string> tags);
        /// <summary>
        /// Uses a server-relative URL and a root folder ID to select the modules beneath one root
        /// folder.
        /// </summary>
        List<CAProperties> GetModulesList(string libraryName, string serverRelativeUrl, string rootFolderId);

        /// <summary>
        /// Gets the search results from SharePoint
        /// </summary>
        /// <param name="libraryNames">List of libraries to be searched</param>
        List<CAProperties> GetSharePointSearchResults(string keyword, List<string> libraryNames);

        /// <summary>
        /// Takes the same inputs as GetSharePointSearchResults, but has its own method for results
        /// meant for the tree view.
        /// </summary>
        List<CAProperties> GetSharePointSearchResultsForTreeView(string keyword, List<string> libraryNames);
        /// <summary>
        /// Accepts a list of course links and returns one result list for all of them.
        /// </summary>
        List<CAProperties> GetSharepointOngoingTrainings(List<string> ongoingCourseLinks);
        /// <summary>
        /// Folder IDs and file IDs arrive in two separate lists rather than one mixed list.
        /// </summary>
        List<CAProperties> getItemsByUniqueId(List<string> FolderId, List<string> FileId);

        List<CAProperties> GetCompletePost(string messageId);
        /// <summary>
        /// Like, unlike and reply each take a message ID and return a string.
        /// </summary>
        string LikeYammerPost(string messageId);
        string UnlikeYammerPost(string messageId);
        string ReplyYammerPost(string messageId, string body);
        /// <summary>
        /// Paired with GetYammerAccessToken, which reads the token this method tests for.
        /// </summary>
        bool IsYammerAccessTokenPresent();
        string GetYammerAccessToken();
        /// <summary>
        /// Takes the same key/value list shape as Initialize.
        /// </summary>
        void SetYammerAccessToken(List<KeyValuePair<string, string>> pluginConfigurations);
    }
}
