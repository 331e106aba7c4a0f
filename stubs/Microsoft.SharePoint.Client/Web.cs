// Stand-in for the SharePoint client object model: the web, its lists, list items, CAML queries, folders, files.
namespace Microsoft.SharePoint.Client
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.IO;
    using System.Net;
    using Newtonsoft.Json.Linq;

    public enum FileSystemObjectType
    {
        Invalid = -1,
        File = 0,
        Folder = 1,
        Web = 2,
    }

    public class Web
    {
        internal Web(ClientContext context)
        {
            Context = context;
            Lists = new ListCollection(context);
        }

        public ClientContext Context { get; private set; }

        public ListCollection Lists { get; private set; }

        public Folder GetFolderByServerRelativeUrl(string serverRelativeUrl)
        {
            return new Folder(Context, serverRelativeUrl);
        }
    }

    public class ListCollection
    {
        private readonly ClientContext m_context;

        internal ListCollection(ClientContext context) { m_context = context; }

        public List GetByTitle(string title)
        {
            return new List(m_context, title);
        }
    }

    public class List
    {
        private readonly ClientContext m_context;

        internal List(ClientContext context, string title)
        {
            m_context = context;
            Title = title;
        }

        /// <summary>
        /// Here the title passed to GetByTitle can be read without loading the list, whereas the
        /// library's List throws for a Title that has not been loaded.
        /// </summary>
        public string Title { get; private set; }

        public ListItemCollection GetItems(CamlQuery query)
        {
            return new ListItemCollection(m_context, this, query);
        }
    }

    public class CamlQuery
    {
        public string ViewXml { get; set; }

        public string FolderServerRelativeUrl { get; set; }
    }

    public class ListItem
    {
        internal ListItem(JObject data)
        {
            FieldValues = new Dictionary<string, object>();
            foreach (var property in data.Properties())
                if (property.Name != "__metadata")
                    FieldValues[property.Name] = property.Value is JValue value ? value.Value : property.Value.ToString();
            object type;
            FileSystemObjectType = FieldValues.TryGetValue("FileSystemObjectType", out type) && type != null
                ? (FileSystemObjectType)Convert.ToInt32(type) : FileSystemObjectType.Invalid;
        }

        public Dictionary<string, object> FieldValues { get; private set; }

        public FileSystemObjectType FileSystemObjectType { get; private set; }

        /// <summary>The value of a field; like the real one, it fails for a field the server did not send.</summary>
        public object this[string fieldName]
        {
            get
            {
                object value;
                if (!FieldValues.TryGetValue(fieldName, out value))
                    throw new InvalidOperationException("The field " + fieldName + " has not been initialized.");
                return value;
            }
        }
    }

    /// <summary>The items of a list that a CAML query selects: POST _api/web/lists/GetByTitle('t')/GetItems.</summary>
    public class ListItemCollection : ClientObject, IEnumerable<ListItem>
    {
        private readonly List m_list;
        private readonly CamlQuery m_query;
        private readonly List<ListItem> m_items = new List<ListItem>();

        internal ListItemCollection(ClientContext context, List list, CamlQuery query) : base(context)
        {
            m_list = list;
            m_query = query;
        }

        /// <summary>
        /// Before ExecuteQuery has filled the collection, this gives 0 and enumerating gives
        /// nothing, whereas the library throws because the collection has not been initialized.
        /// </summary>
        public int Count
        {
            get { return m_items.Count; }
        }

        public ListItem this[int index]
        {
            get { return m_items[index]; }
        }

        internal override void GetRequest(out string method, out string path, out JObject body)
        {
            method = "POST";
            path = "/lists/GetByTitle(" + ClientContext.Quote(m_list.Title) + ")/GetItems";
            var query = new JObject { ["ViewXml"] = m_query.ViewXml };
            if (m_query.FolderServerRelativeUrl != null)
                query["FolderServerRelativeUrl"] = m_query.FolderServerRelativeUrl;
            body = new JObject { ["query"] = query };
        }

        internal override void Fill(JToken data)
        {
            m_items.Clear();
            foreach (JObject item in data["results"] ?? new JArray())
                m_items.Add(new ListItem(item));
        }

        public IEnumerator<ListItem> GetEnumerator() { return m_items.GetEnumerator(); }

        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    /// <summary>A folder by its server-relative URL: GET _api/web/GetFolderByServerRelativeUrl('u')(/Files).</summary>
    public class Folder : ClientObject
    {
        private readonly string m_url;

        internal Folder(ClientContext context, string serverRelativeUrl) : base(context)
        {
            m_url = serverRelativeUrl;
            Files = new FileCollection(context, this);
        }

        /// <summary>
        /// This stays null until ExecuteQuery loads the folder, whereas the library throws for a
        /// property that has not been loaded; if the answer lacks ServerRelativeUrl, Fill keeps the
        /// URL that was asked for.
        /// </summary>
        public string ServerRelativeUrl { get; private set; }

        public FileCollection Files { get; private set; }

        internal string Path
        {
            get { return "/GetFolderByServerRelativeUrl(" + ClientContext.Quote(m_url) + ")"; }
        }

        internal override void GetRequest(out string method, out string path, out JObject body)
        {
            method = "GET";
            path = Path;
            body = null;
        }

        internal override void Fill(JToken data)
        {
            ServerRelativeUrl = (string)data["ServerRelativeUrl"] ?? m_url;
        }
    }

    public class FileCollection : ClientObject, IEnumerable<File>
    {
        private readonly Folder m_folder;
        private readonly List<File> m_files = new List<File>();

        internal FileCollection(ClientContext context, Folder folder) : base(context) { m_folder = folder; }

        public int Count
        {
            get { return m_files.Count; }
        }

        public File this[int index]
        {
            get { return m_files[index]; }
        }

        internal override void GetRequest(out string method, out string path, out JObject body)
        {
            method = "GET";
            path = m_folder.Path + "/Files";
            body = null;
        }

        internal override void Fill(JToken data)
        {
            m_files.Clear();
            foreach (var file in data["results"] ?? new JArray())
                m_files.Add(new File((string)file["ServerRelativeUrl"], (string)file["Name"]));
        }

        public IEnumerator<File> GetEnumerator() { return m_files.GetEnumerator(); }

        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class File
    {
        internal File(string serverRelativeUrl, string name)
        {
            ServerRelativeUrl = serverRelativeUrl;
            Name = name;
        }

        public string ServerRelativeUrl { get; private set; }

        public string Name { get; private set; }

        /// <summary>Downloads the file's content from the site's server.</summary>
        public static FileInformation OpenBinaryDirect(ClientContext context, string serverRelativeUrl)
        {
            var site = new Uri(context.Url);
            var response = context.Open(new Uri(site, serverRelativeUrl).ToString(), "GET", null);
            // The whole answer is copied into a MemoryStream that is set back to its start, so
            // Stream can seek and the response is closed before returning, whereas the library
            // hands over the response stream itself.
            var content = new MemoryStream();
            using (response)
                response.GetResponseStream().CopyTo(content);
            content.Position = 0;
            return new FileInformation(content);
        }
    }

    public class FileInformation
    {
        internal FileInformation(Stream stream) { Stream = stream; }

        public Stream Stream { get; private set; }
    }
}
