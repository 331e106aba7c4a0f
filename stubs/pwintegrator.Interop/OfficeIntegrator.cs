// Stand-in for the DMS client's Office integrator (COM library pwintegrator), the part that the Office add-in (045)
// calls (124's members are in Integrator.cs, the other part of the same partial types): IPWIntegrator2 and its class
// PWIntegratorClass, the DDE-server events interface that an add-in implements, and the document info types.
// Works over the folder-tree data source of the DMS client stand-ins (root $DMS_DATASOURCE; documents' properties in
// <folder>/.docs/<file>.props; local copies in $DMS_WORKDIR, default ~/dms_work, below the folder path relative to the
// root). A document's ODMA id is "::ODMA\PWise\<document id>". The client's own dialogs (open, save as, insert,
// select, properties) are its user interface, which can't be had here: they answer as if cancelled, except that the
// Revit open dialog picks the document that ChooseDocument names, the save-as dialog (also ODMA's save-as) makes the
// new document in the folder it names and the properties dialog reports itself (DialogShown).
namespace pwintegrator.Interop
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;

    public enum OdmaDocumentInfoTypes
    {
        odmTitle = 5,
        odmaDocumentInfo3 = 6,
        ODM_DOCINFO_OPERATIONS = 7,
        ODM_PW_VAULT = 1000,
        ODM_PW_DOCNAME = 1001,
        ODM_PW_ATTRIBVALUES = 1002,
        ODM_PW_SAVEAS_TITLE = 1003,
    }

    public interface IwpsWOdm_DDEServerEvents
    {
        void OnDDEOpenDocument(string odmaId);
    }

    /// <summary>What the integrator calls back in the add-in: documents opened through DDE.</summary>
    public interface IwpsWOdm_DDEServerEvents2 : IwpsWOdm_DDEServerEvents
    {
        void OnDDEOpenDocument2(string odmaId, int isReadOnly);
    }

    public partial interface IPWIntegrator2
    {
        void Initialize(string applicationId, IwpsWOdm_DDEServerEvents2 events);
        void Uninitialize();
        string ApplicationKey { get; set; }
        string CurrentWinCultureCode { get; }
        bool GeneralDMSOFF { get; }
        bool DMSOFF { get; set; }

        bool IsProjectWiseDocument(string filePath);
        bool IsDocumentWriteable(string odmaId);
        string GetDocumentODMAId(string filePath);
        string GetDocumentPathByODMAId(string odmaId);
        void OpenDocument(string odmaId, out string filePath, ref bool readOnly);
        void DocumentOpened(string filePath, bool readOnly, out string odmaId);
        void SaveDocument(string filePath);
        void UpdateServerCopy(string filePath, bool showCommentDialog);
        void DocumentSavedAs(string filePath);
        void CloseDocument(string filePath, int flags);
        void CloseDocumentAndFree(string filePath);
        void CloseAndCheckInDocument(string filePath);
        void SilentCheckin(string filePath, string comment);
        void DeleteDocument(string filePath);
        string NewDocument(uint flags, string format, string name);
        string OdmaSaveAs(string odmaId, int flags);
        void GetDocumentInfo(string odmaId, OdmaDocumentInfoTypes item, ref string value);
        void SetDocumentInfo(string odmaId, OdmaDocumentInfoTypes item, string value);
        void EnableCurrThreadWindows(bool enable);
        void RecordFeatureCommandUsage(string featureId);
        void RecordFeatureCommandUsageByDocPath(string featureId, string filePath);

        void OpenDocumentDlg(ref string odmaId, ref bool readOnly, ref bool cancel);
        void SaveDocumentAsDlg2(string documentName, ref uint formatIndex, ref string[] extensions, ref string[] descriptions, ref string filePath, out bool cancel);
        void InsertFileDlgEx(ref string odmaId, ref bool readOnly, string title, uint flags);
        void SelectDocumentDlg(ref string odmaId, string title, uint flags);
        void PropertiesDlg(string filePath, out bool cancel);
    }

    public partial class PWIntegratorClass : IPWIntegrator2
    {
        public const string OdmaPrefix = "::ODMA\\PWise\\";

        private IwpsWOdm_DDEServerEvents2 m_events;
        private readonly Dictionary<string, Dictionary<OdmaDocumentInfoTypes, string>> m_info = new Dictionary<string, Dictionary<OdmaDocumentInfoTypes, string>>();
        private readonly List<string> m_newDocuments = new List<string>();

        public string ApplicationId { get; private set; }
        public string ApplicationKey { get; set; }
        public bool DMSOFF { get; set; }

        /// <summary>Integration switched off by the administrator: $DMS_INTEGRATION_OFF=1.</summary>
        public bool GeneralDMSOFF
        {
            get { return Environment.GetEnvironmentVariable("DMS_INTEGRATION_OFF") == "1"; }
        }

        public string CurrentWinCultureCode
        {
            get { return System.Globalization.CultureInfo.CurrentUICulture.Name.Length > 0 ? System.Globalization.CultureInfo.CurrentUICulture.Name : "en"; }
        }

        /// <summary>The features recorded as used (feature tracking), in order.</summary>
        public List<string> RecordedFeatures { get; } = new List<string>();

        public void Initialize(string applicationId, IwpsWOdm_DDEServerEvents2 events)
        {
            ApplicationId = applicationId;
            m_events = events;
        }

        public void Uninitialize()
        {
            m_events = null;
        }

        /// <summary>Hands a document to the add-in as the DMS client does when a user opens it there (through DDE).</summary>
        public void OpenThroughDde(string odmaId, bool readOnly)
        {
            m_events.OnDDEOpenDocument2(odmaId, readOnly ? 1 : 0);
        }

        // ---- the data source ----

        private sealed class Doc
        {
            public string Folder, File, Props;
            public Dictionary<string, string> Values;
            public int Id { get { return int.Parse(Values["id"]); } }
            public string Path { get { return System.IO.Path.Combine(Folder, File); } }
        }

        private static string Root
        {
            get { return Environment.GetEnvironmentVariable("DMS_DATASOURCE") ?? ""; }
        }

        private static string WorkDir
        {
            get
            {
                string dir = Environment.GetEnvironmentVariable("DMS_WORKDIR");
                return string.IsNullOrEmpty(dir) ? Path.Combine(Environment.GetEnvironmentVariable("HOME") ?? "/tmp", "dms_work") : dir;
            }
        }

        private static string User
        {
            get { return Environment.GetEnvironmentVariable("DMS_USER") ?? "user"; }
        }

        private static Dictionary<string, string> Read(string file)
        {
            var values = new Dictionary<string, string>();
            if (System.IO.File.Exists(file))
                foreach (string line in System.IO.File.ReadAllLines(file))
                {
                    int eq = line.IndexOf('=');
                    if (eq > 0)
                        values[line.Substring(0, eq)] = line.Substring(eq + 1);
                }
            return values;
        }

        private static void Write(Doc doc)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(doc.Props));
            lock (StorageLock)
                System.IO.File.WriteAllLines(doc.Props, doc.Values.Select(v => v.Key + "=" + v.Value));
        }

        private static IEnumerable<Doc> Documents()
        {
            if (!Directory.Exists(Root))
                yield break;
            foreach (string folder in new[] { Root }.Concat(Directory.GetDirectories(Root, "*", SearchOption.AllDirectories)))
            {
                if (Path.GetFileName(folder) == ".docs")
                    continue;
                foreach (string file in Directory.GetFiles(folder))
                {
                    string fileName = Path.GetFileName(file);
                    if (fileName == ".project")
                        continue;
                    string props = Path.Combine(folder, ".docs", fileName + ".props");
                    var values = Read(props);
                    if (values.ContainsKey("id"))
                        yield return new Doc { Folder = folder, File = fileName, Props = props, Values = values };
                }
            }
        }

        private static Doc ById(string odmaId)
        {
            if (odmaId == null || !odmaId.StartsWith(OdmaPrefix, StringComparison.OrdinalIgnoreCase))
                return null;
            return Documents().FirstOrDefault(d => d.Values["id"] == odmaId.Substring(OdmaPrefix.Length));
        }

        private static bool SamePath(string a, string b)
        {
            return !string.IsNullOrEmpty(a) && !string.IsNullOrEmpty(b) && string.Equals(RealPath(a), RealPath(b), StringComparison.Ordinal);
        }

        [System.Runtime.InteropServices.DllImport("libc", EntryPoint = "realpath")]
        private static extern IntPtr NativeRealPath(string path, IntPtr resolved);

        [System.Runtime.InteropServices.DllImport("libc", EntryPoint = "free")]
        private static extern void NativeFree(IntPtr pointer);

        /// <summary>The full path of a file, its folder's symbolic links resolved (a folder mapped to the working directory,
        /// as a drive letter mapped to it names the same files on Windows); a Windows path's backslashes as separators.</summary>
        private static string RealPath(string path)
        {
            string full = Path.GetFullPath(path.Replace('\\', '/'));
            IntPtr folder = NativeRealPath(Path.GetDirectoryName(full), IntPtr.Zero);
            if (folder == IntPtr.Zero)
                return full;
            string real = System.Runtime.InteropServices.Marshal.PtrToStringAnsi(folder);
            NativeFree(folder);
            return Path.Combine(real, Path.GetFileName(full));
        }

        /// <summary>The document whose local copy is at the path: where it has none, its place in the working directory.</summary>
        private static Doc ByLocalPath(string filePath)
        {
            string value;
            return Documents().FirstOrDefault(d => SamePath(d.Values.TryGetValue("outpath", out value) ? value : LocalPath(d), filePath));
        }

        private static string LocalPath(Doc doc)
        {
            string relative = doc.Folder.Length > Root.Length ? doc.Folder.Substring(Root.Length).TrimStart('/', '\\') : "";
            return Path.Combine(WorkDir, relative, doc.File);
        }

        // ---- documents ----

        public bool IsProjectWiseDocument(string filePath)
        {
            return ByLocalPath(filePath) != null;
        }

        public bool IsDocumentWriteable(string odmaId)
        {
            Doc doc = ById(odmaId);
            string state, user;
            return doc != null && (!doc.Values.TryGetValue("state", out state) || state != "out"
                                   || (doc.Values.TryGetValue("outuser", out user) && user == User));
        }

        public string GetDocumentODMAId(string filePath)
        {
            Doc doc = ByLocalPath(filePath);
            return doc == null ? null : OdmaPrefix + doc.Id;
        }

        public string GetDocumentPathByODMAId(string odmaId)
        {
            Doc doc = ById(odmaId);
            string path;
            return doc != null && doc.Values.TryGetValue("outpath", out path) ? path : null;
        }

        /// <summary>Copies the document out to the working directory; checked out to the user unless read-only.</summary>
        public void OpenDocument(string odmaId, out string filePath, ref bool readOnly)
        {
            Doc doc = ById(odmaId);
            if (doc == null)
                throw new System.Runtime.InteropServices.COMException("No such document: " + odmaId, unchecked((int)0x80004005));
            if (!readOnly && !IsDocumentWriteable(odmaId))
                readOnly = true;
            filePath = LocalPath(doc);
            Directory.CreateDirectory(Path.GetDirectoryName(filePath));
            System.IO.File.Copy(doc.Path, filePath, true);
            if (!IsDocumentWriteable(odmaId))
                return; // a read-only copy of a document out to another user: the check-out stays as it was
            doc.Values["outpath"] = filePath;
            if (!readOnly)
            {
                doc.Values["state"] = "out";
                doc.Values["outuser"] = User;
            }
            Write(doc);
        }

        public void DocumentOpened(string filePath, bool readOnly, out string odmaId)
        {
            odmaId = GetDocumentODMAId(filePath);
        }

        /// <summary>Copies the local file back to the data source: a copy checked out to the user only.</summary>
        public void SaveDocument(string filePath)
        {
            Doc doc = ByLocalPath(filePath);
            string state, user;
            if (doc != null && doc.Values.TryGetValue("state", out state) && state == "out"
                && doc.Values.TryGetValue("outuser", out user) && user == User
                && System.IO.File.Exists(filePath) && !SamePath(doc.Path, filePath))
                System.IO.File.Copy(filePath, doc.Path, true);
        }

        public void UpdateServerCopy(string filePath, bool showCommentDialog)
        {
            SaveDocument(filePath);
        }

        /// <summary>The application saved a document as the file (the local copy of a new document of the Save As
        /// dialog): it goes to the data source.</summary>
        public void DocumentSavedAs(string filePath)
        {
            SaveDocument(filePath);
        }

        /// <summary>Closing a document checked out to the user checks it in (with its local changes), as the client
        /// does when an application closes a document it opened (the flags, 1 hiding the application's frame window,
        /// concern the client's windows); a document checked out to another stays so and a read-only copy is
        /// forgotten.</summary>
        public void CloseDocument(string filePath, int flags)
        {
            Doc doc = ByLocalPath(filePath);
            string state, user;
            if (doc != null && doc.Values.TryGetValue("state", out state) && state == "out"
                && doc.Values.TryGetValue("outuser", out user) && user == User)
                CloseAndCheckInDocument(filePath);
            else if (doc != null && (!doc.Values.TryGetValue("state", out state) || state != "out"))
            {
                doc.Values.Remove("outpath");
                Write(doc);
            }
        }

        public void CloseDocumentAndFree(string filePath)
        {
            Free(ByLocalPath(filePath));
        }

        public void CloseAndCheckInDocument(string filePath)
        {
            SaveDocument(filePath);
            Free(ByLocalPath(filePath));
        }

        public void SilentCheckin(string filePath, string comment)
        {
            CloseAndCheckInDocument(filePath);
        }

        private static void Free(Doc doc)
        {
            if (doc == null)
                return;
            doc.Values["state"] = "in";
            doc.Values.Remove("outuser");
            doc.Values.Remove("outpath");
            Write(doc);
        }

        /// <summary>Removes a document that was made for a save that did not happen.</summary>
        public void DeleteDocument(string filePath)
        {
            Doc doc = ByLocalPath(filePath);
            if (doc != null && m_newDocuments.Remove(OdmaPrefix + doc.Id))
            {
                System.IO.File.Delete(doc.Props);
                System.IO.File.Delete(doc.Path);
            }
        }

        /// <summary>A new document in the data source's root folder, checked out to the user; its ODMA id.</summary>
        public string NewDocument(uint flags, string format, string name)
        {
            string file = string.IsNullOrEmpty(name) ? "Document" : string.Concat(name.Split(Path.GetInvalidFileNameChars()));
            int id = Documents().Select(d => d.Id).DefaultIfEmpty(0).Max() + 1;
            Place(new Doc { Values = new Dictionary<string, string> { ["id"] = id.ToString(), ["version"] = "1", ["state"] = "out", ["outuser"] = User } }, Root, file);
            m_newDocuments.Add(OdmaPrefix + id);
            return OdmaPrefix + id;
        }

        /// <summary>Puts the document into the folder, empty, under the file name ("_" put before it while the folder
        /// holds one of that name); its local copy goes to its place in the working directory.</summary>
        private static void Place(Doc doc, string folder, string file)
        {
            Directory.CreateDirectory(folder);
            while (System.IO.File.Exists(Path.Combine(folder, file)))
                file = "_" + file;
            System.IO.File.WriteAllBytes(Path.Combine(folder, file), new byte[0]);
            doc.Folder = folder;
            doc.File = file;
            doc.Props = Path.Combine(folder, ".docs", file + ".props");
            doc.Values["outpath"] = LocalPath(doc);
            Write(doc);
        }

        /// <summary>Whether a dialog's pick names a folder of the data source ("::ODMA\PWise\F&lt;id&gt;").</summary>
        private bool IsFolder(string pick)
        {
            return pick != null && pick.StartsWith(FolderPrefix) && GetFolderPath(pick) != "";
        }

        /// <summary>A new document moved into the folder of its ODMA id, as the file named.</summary>
        private void Move(Doc doc, string folderOdmaId, string file)
        {
            System.IO.File.Delete(doc.Props);
            System.IO.File.Delete(doc.Path);
            Place(doc, ServerFolder(GetFolderPath(folderOdmaId)), file);
        }

        /// <summary>ODMA's save-as of a new document: the client's Save As dialog, with the title the caller set
        /// (ODM_PW_SAVEAS_TITLE), puts it into the folder ChooseDocument names ("::ODMA\PWise\F&lt;id&gt;"), which is
        /// then its vault (ODM_PW_VAULT); with flag 1 and a vault set, the document goes there without the dialog. The
        /// ODMA id of the document saved (where the document is none of the data source's, none); cancelled, the
        /// document is not made and the call fails with ODMA's ODM_E_CANCEL (2).</summary>
        public string OdmaSaveAs(string odmaId, int flags)
        {
            Doc doc = ById(odmaId);
            if (doc == null)
                return "";
            string title = null, folder = "";
            GetDocumentInfo(odmaId, OdmaDocumentInfoTypes.ODM_PW_SAVEAS_TITLE, ref title);
            GetDocumentInfo(odmaId, OdmaDocumentInfoTypes.ODM_PW_VAULT, ref folder);
            if ((flags & 1) == 0 || folder == "")
                folder = ChooseDocument?.Invoke(title, null);
            if (!IsFolder(folder))
            {
                DeleteDocument(GetDocumentPathByODMAId(odmaId));
                throw new System.Runtime.InteropServices.COMException("Cancelled", unchecked((int)0x80040002));
            }
            Move(doc, folder, doc.File);
            SetDocumentInfo(odmaId, OdmaDocumentInfoTypes.ODM_PW_VAULT, folder);
            return odmaId;
        }

        public void GetDocumentInfo(string odmaId, OdmaDocumentInfoTypes item, ref string value)
        {
            Dictionary<OdmaDocumentInfoTypes, string> info;
            string stored;
            if (odmaId != null && m_info.TryGetValue(odmaId, out info) && info.TryGetValue(item, out stored))
                value = stored;
        }

        public void SetDocumentInfo(string odmaId, OdmaDocumentInfoTypes item, string value)
        {
            Dictionary<OdmaDocumentInfoTypes, string> info;
            if (!m_info.TryGetValue(odmaId ?? "", out info))
                m_info[odmaId ?? ""] = info = new Dictionary<OdmaDocumentInfoTypes, string>();
            info[item] = value;
        }

        public void EnableCurrThreadWindows(bool enable)
        {
        }

        public void RecordFeatureCommandUsage(string featureId)
        {
            RecordedFeatures.Add(featureId);
        }

        public void RecordFeatureCommandUsageByDocPath(string featureId, string filePath)
        {
            RecordedFeatures.Add(featureId);
        }

        // ---- the client's dialogs: cancelled, except Save As in the folder ChooseDocument names ----

        public void OpenDocumentDlg(ref string odmaId, ref bool readOnly, ref bool cancel)
        {
            odmaId = null;
            cancel = true;
        }

        /// <summary>The client's Save As dialog, which takes the save from the application (the flag set): in the folder
        /// ChooseDocument names ("::ODMA\PWise\F&lt;id&gt;"), a new document checked out to the user (the one the
        /// dialog was handed, by its ODMA id, where it was), named after the proposed name with the extension of the
        /// chosen format (the format index into the extensions, each an extension or "extension/description"), copied
        /// out empty: its local copy's path. Where no folder is picked, cancelled: no path, and the new document the
        /// dialog was handed is not made.</summary>
        public void SaveDocumentAsDlg2(string documentName, ref uint formatIndex, ref string[] extensions, ref string[] descriptions, ref string filePath, out bool cancel)
        {
            string pick = ChooseDocument?.Invoke(documentName, null);
            cancel = true;
            if (!IsFolder(pick))
            {
                DeleteDocument(GetDocumentPathByODMAId(filePath));
                filePath = null;
                return;
            }
            string name = string.IsNullOrEmpty(documentName) ? "Document" : Path.GetFileName(documentName);
            if (extensions.Any(e => string.Equals(e.Split('/')[0], Path.GetExtension(name), StringComparison.OrdinalIgnoreCase)))
                name = Path.GetFileNameWithoutExtension(name);
            Doc doc = ById(filePath) ?? ById(NewDocument(0, null, null));
            Move(doc, pick, string.Concat(name.Split(Path.GetInvalidFileNameChars())) + extensions[formatIndex].Split('/')[0]);
            filePath = doc.Values["outpath"];
            Directory.CreateDirectory(Path.GetDirectoryName(filePath));
            System.IO.File.WriteAllBytes(filePath, new byte[0]);
        }

        public void InsertFileDlgEx(ref string odmaId, ref bool readOnly, string title, uint flags)
        {
            odmaId = "";
        }

        public void SelectDocumentDlg(ref string odmaId, string title, uint flags)
        {
            odmaId = "";
        }

        /// <summary>The client's dialogs that were asked for, with the document they show (raised for the host's
        /// stand-in or a test; no window is shown).</summary>
        public static event Action<string, string> DialogShown;

        /// <summary>The properties dialog of a document of the data source: closed without changes.</summary>
        public void PropertiesDlg(string filePath, out bool cancel)
        {
            Doc doc = ByLocalPath(filePath);
            if (doc == null)
                throw new System.Runtime.InteropServices.COMException("No such document: " + filePath, unchecked((int)0x80004005));
            DialogShown?.Invoke("Properties", GetDocumentODMAId(filePath));
            cancel = true;
        }
    }
}
