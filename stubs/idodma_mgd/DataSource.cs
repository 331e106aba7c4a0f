// Stand-in for the DMS client's data source (the client is a host program that cannot be had): a folder tree on
// disk. Root: environment variable DMS_DATASOURCE (or appSetting DMS_DATASOURCE of the calling program); every
// folder under it is a project folder with a `.project` file (id=, description=, name=); every other file is a
// document with its properties in `<folder>/.docs/<file>.props` (id=, version=, state=in|out, outuser=, outpath=,
// description=, attr.<name>=). New ids are the highest id in use plus one. A folder or file put in by hand, without
// a stored id, has one made from its path (in a range of its own) until an operation that writes its properties
// stores it: browsing writes nothing. User: DMS_USER (default `user`).
// Local copies live in the working directory DMS_WORKDIR (default <temp>/dms_workdir/<user>).
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;

namespace PwIntegrationProvider
{
    internal class Props
    {
        readonly List<KeyValuePair<string, string>> m_items = new List<KeyValuePair<string, string>>();
        public string FilePath { get; private set; }

        public Props(string filePath)
        {
            FilePath = filePath;
            if (File.Exists(filePath))
            {
                foreach (string line in File.ReadAllLines(filePath))
                {
                    int eq = line.IndexOf('=');
                    if (eq > 0) m_items.Add(new KeyValuePair<string, string>(line.Substring(0, eq).Trim(), line.Substring(eq + 1)));
                }
            }
        }

        public string this[string key]
        {
            get
            {
                foreach (var kv in m_items) if (kv.Key == key) return kv.Value;
                return null;
            }
            set
            {
                int i = m_items.FindIndex(kv => kv.Key == key);
                if (value == null) { if (i >= 0) m_items.RemoveAt(i); return; }
                if (i >= 0) m_items[i] = new KeyValuePair<string, string>(key, value);
                else m_items.Add(new KeyValuePair<string, string>(key, value));
            }
        }

        public IEnumerable<KeyValuePair<string, string>> Items { get { return m_items; } }

        public int Id { get { int id; return int.TryParse(this["id"], out id) ? id : 0; } }

        public void Save()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath));
            File.WriteAllLines(FilePath, m_items.Select(kv => kv.Key + "=" + kv.Value).ToArray());
        }
    }

    internal class DataSource
    {
        public const string FolderPrefix = @"::ODMA\DMS\F";
        public const string DocumentPrefix = @"::ODMA\DMS\D";
        const string ProjectFile = ".project";
        const string DocsFolder = ".docs";

        public string Root { get; private set; }
        public string User { get; private set; }
        public string WorkDir { get; private set; }

        public DataSource()
        {
            Root = System.Environment.GetEnvironmentVariable("DMS_DATASOURCE");
            if (string.IsNullOrEmpty(Root)) Root = ConfigurationManager.AppSettings["DMS_DATASOURCE"];
            if (!string.IsNullOrEmpty(Root)) Root = Path.GetFullPath(Root);
            User = System.Environment.GetEnvironmentVariable("DMS_USER");
            if (string.IsNullOrEmpty(User)) User = "user";
            WorkDir = System.Environment.GetEnvironmentVariable("DMS_WORKDIR");
            if (string.IsNullOrEmpty(WorkDir)) WorkDir = Path.Combine(Path.GetTempPath(), "dms_workdir", User);
            WorkDir = Path.GetFullPath(WorkDir);
        }

        public bool Exists { get { return !string.IsNullOrEmpty(Root) && Directory.Exists(Root); } }

        public string Name { get { return Exists ? Path.GetFileName(Root.TrimEnd(Path.DirectorySeparatorChar)) : null; } }

        // ---- folders

        public IEnumerable<string> AllFolders()
        {
            if (!Exists) yield break;
            var stack = new Stack<string>();
            stack.Push(Root);
            while (stack.Count > 0)
            {
                string dir = stack.Pop();
                foreach (string sub in Directory.GetDirectories(dir))
                {
                    if (Path.GetFileName(sub).StartsWith(".")) continue;
                    yield return sub;
                    stack.Push(sub);
                }
            }
        }

        public Props FolderProps(string dir) { return WithId(new Props(Path.Combine(dir, ProjectFile)), dir); }

        public string FolderOdmaid(string dir)
        {
            return FolderOdmaid(IsRoot(dir) ? 0 : FolderProps(dir).Id);
        }

        const int UnstoredIds = 0x40000000;

        static int StoredId(Props p) { return p.Id < UnstoredIds ? p.Id : 0; }

        // the stored id, else one from the path (FNV-1a of the path below the root)
        Props WithId(Props p, string path)
        {
            if (p.Id != 0 || IsRoot(path)) return p;
            uint hash = 2166136261;
            foreach (char c in RelativePath(path)) hash = (hash ^ c) * 16777619;
            p["id"] = (UnstoredIds | (int)(hash & 0x3FFFFFFF)).ToString();
            return p;
        }

        public bool IsRoot(string dir)
        {
            return string.Equals(Path.GetFullPath(dir).TrimEnd(Path.DirectorySeparatorChar), Root.TrimEnd(Path.DirectorySeparatorChar), StringComparison.Ordinal);
        }

        int NextFolderId()
        {
            int max = 0;
            foreach (string dir in AllFolders()) max = Math.Max(max, StoredId(FolderProps(dir)));
            return max + 1;
        }

        public string FolderDir(string folderOdmaid)
        {
            int id = ParseId(folderOdmaid, FolderPrefix);
            if (id < 0 || !Exists) return null;
            if (id == 0) return Root;
            foreach (string dir in AllFolders()) if (FolderProps(dir).Id == id) return dir;
            return null;
        }

        public string FolderDir(int id)
        {
            return FolderDir(FolderOdmaid(id));
        }

        /// <summary>Odmaid of a folder: ::ODMA\DMS\F&lt;id&gt;!C&lt;datasource&gt;</summary>
        public string FolderOdmaid(int id)
        {
            return FolderPrefix + id + "!C" + Name;
        }

        /// <summary>Odmaid of a document: ::ODMA\DMS\D&lt;id&gt;!C&lt;datasource&gt;</summary>
        public string DocOdmaid(int id)
        {
            return DocumentPrefix + id + "!C" + Name;
        }

        public string CreateFolder(string parentDir, string name)
        {
            string dir = Path.Combine(parentDir, name);
            if (Directory.Exists(dir)) return FolderOdmaid(dir);
            int id = NextFolderId();
            Directory.CreateDirectory(dir);
            Props p = FolderProps(dir);
            p["id"] = id.ToString();
            p["name"] = name;
            p.Save();
            return FolderOdmaid(id);
        }

        // ---- documents

        public IEnumerable<string> FilesOf(string dir)
        {
            return Directory.GetFiles(dir).Where(f => !Path.GetFileName(f).StartsWith(".")).OrderBy(f => f, StringComparer.Ordinal);
        }

        public IEnumerable<string> AllDocuments()
        {
            if (!Exists) yield break;
            foreach (string f in FilesOf(Root)) yield return f;
            foreach (string dir in AllFolders()) foreach (string f in FilesOf(dir)) yield return f;
        }

        public Props DocProps(string file)
        {
            return WithId(new Props(Path.Combine(Path.GetDirectoryName(file), DocsFolder, Path.GetFileName(file) + ".props")), file);
        }

        public string DocOdmaid(string file)
        {
            return DocOdmaid(DocProps(file).Id);
        }

        public int NextDocumentId()
        {
            int max = 0;
            foreach (string f in AllDocuments()) max = Math.Max(max, StoredId(DocProps(f)));
            return max + 1;
        }

        /// <summary>Server file of the document</summary>
        public string DocFile(string documentOdmaid)
        {
            int id = ParseId(documentOdmaid, DocumentPrefix);
            if (id <= 0) return null;
            foreach (string f in AllDocuments()) if (DocProps(f).Id == id) return f;
            return null;
        }

        public string RelativePath(string serverPath)
        {
            string full = Path.GetFullPath(serverPath);
            string root = Root.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            if (full.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar == root) return "";
            return full.StartsWith(root, StringComparison.Ordinal) ? full.Substring(root.Length) : null;
        }

        /// <summary>Local copy in the working directory of a server file or folder</summary>
        public string LocalPath(string serverPath)
        {
            string rel = RelativePath(serverPath);
            return rel == null ? null : Path.Combine(WorkDir, rel);
        }

        /// <summary>Server file or folder of a path in the working directory (or of a server path itself)</summary>
        public string ServerPath(string path)
        {
            if (string.IsNullOrEmpty(path) || !Exists) return null;
            string full = Path.GetFullPath(path);
            if (RelativePath(full) != null) return full;
            string work = WorkDir.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            if (full.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar == work) return Root;
            if (!full.StartsWith(work, StringComparison.Ordinal)) return null;
            return Path.Combine(Root, full.Substring(work.Length));
        }

        public string Moniker(string serverPath)
        {
            string rel = RelativePath(serverPath);
            return rel == null ? null : (Name + "\\" + rel.Replace(Path.DirectorySeparatorChar, '\\')).TrimEnd('\\');
        }

        public string FromMoniker(string moniker)
        {
            if (string.IsNullOrEmpty(moniker) || !Exists) return null;
            string rel = moniker.Replace('\\', '/');
            if (rel == Name) return Root;
            if (rel.StartsWith(Name + "/", StringComparison.Ordinal)) rel = rel.Substring(Name.Length + 1);
            return Path.Combine(Root, rel.Replace('/', Path.DirectorySeparatorChar));
        }

        public static int ParseId(string odmaid, string prefix)
        {
            int id;
            if (odmaid == null || !odmaid.StartsWith(prefix, StringComparison.Ordinal)) return -1;
            string rest = odmaid.Substring(prefix.Length);
            int datasource = rest.IndexOf("!C", StringComparison.Ordinal);
            if (datasource >= 0) rest = rest.Substring(0, datasource);
            return int.TryParse(rest, out id) ? id : -1;
        }
    }
}
