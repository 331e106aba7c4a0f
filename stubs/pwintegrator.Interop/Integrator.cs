// Stand-in for pwintegrator.Interop, the interop assembly of the DMS client's integrator COM server (a host program
// that cannot be had here): the members that DS (124) calls, beside the Office add-in's in OfficeIntegrator.cs (the
// other part of the same partial types, whose data-source helpers these use). Over the same folder-tree data source:
// locking checks a document out to $DMS_USER, unlocking frees it (copying the local file back where changes are kept);
// data source settings of components come from "<root>/.attributes"; a master's satellites are its "sat.<ODMA id>="
// lines, as the managed provider (stubs/idodma_mgd) keeps them, locked and unlocked all together; a folder is named by
// the id of its ".project" (ODMA id "::ODMA\PWise\F<id>"), and the files of a local folder go into it as documents.
// The client's dialogs answer as cancelled, except that the open dialog and the dialog picking a document to attach
// pick the one ChooseDocument names where their filter shows it; references and polling have nothing to report. Locks
// and dialogs answer with the integer codes of DS's FileDialogResult (PWIntegratorNet, 116's PWTypes.cs); the
// reference polling sink comes in as a COM object.
using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace pwintegrator.Interop
{
    [Flags]
    public enum OdmaFileModes : uint
    {
        odmaREAD = 1,
        odmaWRITE = 2
    }

    public enum PW_API_ERROR
    {
        PW_API_USER_CANCELLED = unchecked((int)0x80040001)
    }

    public interface _DDEServerEvents2 : IwpsWOdm_DDEServerEvents2
    {
    }

    /// <summary>A reference of a master document as the integrator lists it.</summary>
    public interface IReferenceInfo
    {
        ulong ElementID { get; }
        Guid DocumentGuid { get; }
        int Type { get; }
    }

    public interface IPollingSetCallback
    {
        void DocumentsChanged(Guid docGuid);
    }

    public interface PollingSet
    {
        void SetCallback(IPollingSetCallback callback);
        void AddDocument(string localPath);
        void RemoveDocument(string localPath);
        void Start();
        void Stop();
        void SetTimeToWait(uint milliseconds);
        void Clear();
    }

    /// <summary>A set of documents watched for changes on the server: nothing changes while no one is signed in.</summary>
    public class PollingSetClass : PollingSet
    {
        private IPollingSetCallback callback;
        private readonly System.Collections.Generic.List<string> documents = new System.Collections.Generic.List<string>();

        public void SetCallback(IPollingSetCallback callback) { this.callback = callback; }
        public void AddDocument(string localPath) { documents.Add(localPath); }
        public void RemoveDocument(string localPath) { documents.Remove(localPath); }
        public void Start() { }
        public void Stop() { }
        public void SetTimeToWait(uint milliseconds) { }
        public void Clear() { documents.Clear(); }
    }

    public partial interface IPWIntegrator2
    {
        string ProjectWiseRegistryKeyPath { get; }
        string ProjectWiseInstallPath { get; }
        void InitializeEx(string applicationName, IwpsWOdm_DDEServerEvents events, long hwnd);
        void Login(long hwnd);
        void LogoutEx(string message);
        void DisableDSSwitchOnRelogin(bool value);
        void DisableProgressBar();
        void StopDDEServer();
        void FinishClosing();
        bool IsUseCaptive();
        string GetCurrentUserName();
        string GetWorkingDirectory();
        int GetMaxFileName();
        string GetDataSourceStringAttribute(Guid componentGuid, int settingId);
        void WriteOdmaLogMessage(int severity, string message);

        string GetODMAIDbyLocalPath(string localFilePath);
        string GetODMAIdByGUID(Guid docGuid);
        string GetDocumentMoniker(string odmaId);
        string GetDocumentOwner(string odmaId);
        string GetFolderMoniker(string folderOdmaId);
        string GetFolderOdmaidFromPath(string localFolderPath);
        string GetFolderPath(string folderOdmaId);
        bool IsDocumentExists(string filePath);
        bool IsDocumentOutToMe(string odmaId);
        bool IsDocumentReadOnly(string odmaId);
        void IsDocumentModifiedLocally(string odmaId, out bool modified);
        void IsDocumentUpToDate(string odmaId, out bool upToDate);
        void GetDocumentPermissions(string odmaId, out uint mode);
        void GetDocumentStatus(string odmaId, out string status);
        void GetDocumentReferences(string masterOdmaId, ref object[] references);
        void GetProjectStringPropertyByFilePath(string localFilePath, Guid propertyGuid, int propertyId, bool findInRichProject, out string value);
        void SetProjectStringPropertyByFilePath(string localFilePath, Guid propertyGuid, int propertyId, string value, bool setForRichProject);

        void OpenDocumentEx2(string odmaId, out string path, ref bool readOnly, bool silent, bool forceWriteOpen);
        void CreateDocumentEx(string localFilePath, out string odmaId, out string folderOdmaId, int applicationId);
        void CloseDocumentAndCheckIn(string odmaId);
        void PurgeDocumentCopy(string odmaId);
        void UpdateLocalCopyEx(string odmaId, ref string documentPath, bool updateReferences);
        void AddAuditRecord(string odmaId, string record);
        void AddSatellitesToDocument(string masterOdmaId, string satelliteOdmaId);
        void ImportLocalFolderToPW(string folderPath, string localFolderPath);
        int LockDocument(string odmaId);
        int UnlockDocument(string odmaId, bool acceptChanges);
        int LockSatellites(string masterOdmaId);
        int UnlockSatellites(string masterOdmaId, bool acceptChanges);

        void ReferenceAttach(string masterDocumentPath, string refOdmaId, ulong refElementId, int referenceType);
        void ReferenceAttachSelected(string masterOdmaId, string refPath, ulong refElementId, int referenceType);
        void DetachReference(string masterOdmaId, string refOdmaId, ulong refElementId);
        void DoReloadReferences(string masterDocumentPath, ref string[] finalReferences, bool silent);
        void OpenReference(string linkOdmaId, out string path);
        void OpenReferenceAsNewDocument(string masterPath, string linkPath, ulong linkId, ref bool readOnly);
        void ReferenceOpen(string masterPath, ref string refPath, ulong refElementId, int openNonSelected, int allowReload, int doNotFetch);
        void SetReferenceType(string masterPath, ulong linkId, int referenceType);
        void UpdateReferenceCache(string masterOdmaId);
        void StartReferencePolling(string masterDocumentPath, object listener, int minutesBetweenPolling);
        void StopReferencePolling(string masterDocumentPath);

        int SelectFolderEx(string extraButtonText, out string folderOdmaId);
        int ReferenceSelectToAttachEx(string title, string filter, string highlightOdmaId, out string path, out string odmaId);
        void SelectDocumentDlgEx(out string odmaId, out bool readOnly, out bool openLocalExist, string title, string filter, uint flags);
        void OpenDocumentDlgEx(out string localPath, ref bool readOnly, out bool openLocal, string title, string filter);
        void CopyOutDocumentDlg(out string localPath, out bool openLocal, string title, string filter, bool multiple);
        void SelectAndOpenDocuments(out string paths, out bool localOpen, string title, string filter);
        void SaveDocumentAsDlg(string name, ref uint filterIndex, ref string extension, ref string description, uint flags, ref string relativePath, out bool oked);
    }

    public partial class PWIntegratorClass
    {
        // The codes of DS's FileDialogResult.
        private const int DialogOK = 0, DialogCancel = 1, DialogProcessInApplication = 2, DialogFail = 3;

        private const string FolderPrefix = OdmaPrefix + "F";

        private static Exception Failed(string what)
        {
            return new System.Runtime.InteropServices.COMException(what, unchecked((int)0x80004005));
        }

        private static string OutUser(Doc doc)
        {
            string state, user;
            return doc != null && doc.Values.TryGetValue("state", out state) && state == "out" && doc.Values.TryGetValue("outuser", out user) ? user : "";
        }

        // ---- session and settings ----

        public string ProjectWiseRegistryKeyPath { get { return @"SOFTWARE\DMS"; } }
        public string ProjectWiseInstallPath { get { return AppDomain.CurrentDomain.BaseDirectory; } }

        public void InitializeEx(string applicationName, IwpsWOdm_DDEServerEvents events, long hwnd)
        {
            ApplicationId = applicationName;
            m_events = events as IwpsWOdm_DDEServerEvents2;
        }

        public void Login(long hwnd) { }
        public void LogoutEx(string message) { }
        public void DisableDSSwitchOnRelogin(bool value) { }
        public void DisableProgressBar() { }
        public void StopDDEServer() { }
        public void FinishClosing() { }
        public bool IsUseCaptive() { return false; }
        public string GetCurrentUserName() { return User; }
        public string GetWorkingDirectory() { return WorkDir; }
        public int GetMaxFileName() { return 260; }
        /// <summary>A component's data source setting: "&lt;root&gt;/.attributes", lines "&lt;component GUID&gt;/&lt;setting id&gt;=value" ("" where none).</summary>
        public string GetDataSourceStringAttribute(Guid componentGuid, int settingId)
        {
            string value;
            return Read(System.IO.Path.Combine(Root, ".attributes")).TryGetValue(componentGuid.ToString("D").ToUpperInvariant() + "/" + settingId, out value) ? value : "";
        }
        public void WriteOdmaLogMessage(int severity, string message) { System.Diagnostics.Trace.WriteLine(message); }

        // ---- documents ----

        public string GetODMAIDbyLocalPath(string localFilePath) { return GetDocumentODMAId(localFilePath); }

        /// <summary>The document of a GUID of the native stand-in's form (Data1: document id; last bytes "DMSDOC").</summary>
        public string GetODMAIdByGUID(Guid docGuid)
        {
            byte[] bytes = docGuid.ToByteArray();
            if (System.Text.Encoding.ASCII.GetString(bytes, 8, 6) != "DMSDOC")
                return "";
            Doc doc = ById(OdmaPrefix + BitConverter.ToInt32(bytes, 0));
            return doc == null ? "" : OdmaPrefix + doc.Id;
        }

        public string GetDocumentMoniker(string odmaId) { Doc doc = ById(odmaId); return doc == null ? "" : doc.Path; }
        public string GetDocumentOwner(string odmaId) { return OutUser(ById(odmaId)); }
        public string GetFolderMoniker(string folderOdmaId) { return folderOdmaId ?? ""; }

        /// <summary>A folder's ODMA id: "::ODMA\PWise\F&lt;id&gt;", the id of its ".project"; "" for a folder of
        /// the working directory (or of the data source) that stands for none.</summary>
        public string GetFolderOdmaidFromPath(string localFolderPath)
        {
            string id, folder = ServerFolder(localFolderPath);
            return folder != null && Read(System.IO.Path.Combine(folder, ".project")).TryGetValue("id", out id) ? FolderPrefix + id : "";
        }

        /// <summary>The folder's place in the working directory; "" for no folder.</summary>
        public string GetFolderPath(string folderOdmaId)
        {
            string folder = System.IO.Directory.Exists(Root) ? System.IO.Directory.GetDirectories(Root, "*", System.IO.SearchOption.AllDirectories)
                .FirstOrDefault(d => GetFolderOdmaidFromPath(d) == folderOdmaId) : null;
            return folder == null ? "" : System.IO.Path.Combine(WorkDir, folder.Substring(Root.Length).TrimStart('/', '\\'));
        }

        /// <summary>The data source folder of a folder of the working directory (or of the data source itself).</summary>
        private static string ServerFolder(string localFolderPath)
        {
            string full = System.IO.Path.GetFullPath(localFolderPath).TrimEnd('/', '\\');
            foreach (string top in new[] { Root, WorkDir })
                if (full.StartsWith(System.IO.Path.GetFullPath(top).TrimEnd('/', '\\') + "/", StringComparison.Ordinal))
                    return System.IO.Path.Combine(Root, full.Substring(System.IO.Path.GetFullPath(top).TrimEnd('/', '\\').Length + 1));
            return null;
        }
        public bool IsDocumentExists(string filePath) { return IsProjectWiseDocument(filePath); }
        public bool IsDocumentOutToMe(string odmaId) { return OutUser(ById(odmaId)) == User; }
        public bool IsDocumentReadOnly(string odmaId) { return !IsDocumentWriteable(odmaId); }

        public void IsDocumentModifiedLocally(string odmaId, out bool modified)
        {
            Doc doc = ById(odmaId);
            string local = GetDocumentPathByODMAId(odmaId);
            modified = doc != null && local != null && System.IO.File.Exists(local)
                       && !System.IO.File.ReadAllBytes(local).SequenceEqual(System.IO.File.ReadAllBytes(doc.Path));
        }

        public void IsDocumentUpToDate(string odmaId, out bool upToDate)
        {
            Doc doc = ById(odmaId);
            string local = GetDocumentPathByODMAId(odmaId);
            upToDate = doc == null || local == null || !System.IO.File.Exists(local)
                       || System.IO.File.GetLastWriteTimeUtc(local) >= System.IO.File.GetLastWriteTimeUtc(doc.Path);
        }

        /// <summary>The ODMA file modes the user has: read, and write where no one else has the document out.</summary>
        public void GetDocumentPermissions(string odmaId, out uint mode)
        {
            mode = ById(odmaId) == null ? 0 : (uint)OdmaFileModes.odmaREAD | (IsDocumentWriteable(odmaId) ? (uint)OdmaFileModes.odmaWRITE : 0);
        }

        public void GetDocumentStatus(string odmaId, out string status)
        {
            string state;
            Doc doc = ById(odmaId);
            status = doc != null && doc.Values.TryGetValue("state", out state) && state == "out" ? "CO" : "CI";
        }

        public void GetDocumentReferences(string masterOdmaId, ref object[] references) { references = new object[0]; }
        public void GetProjectStringPropertyByFilePath(string localFilePath, Guid propertyGuid, int propertyId, bool findInRichProject, out string value) { value = ""; }
        public void SetProjectStringPropertyByFilePath(string localFilePath, Guid propertyGuid, int propertyId, string value, bool setForRichProject) { throw Failed("The data source holds no project properties."); }

        public void OpenDocumentEx2(string odmaId, out string path, ref bool readOnly, bool silent, bool forceWriteOpen)
        {
            OpenDocument(odmaId, out path, ref readOnly);
        }

        public void CreateDocumentEx(string localFilePath, out string odmaId, out string folderOdmaId, int applicationId)
        {
            throw Failed("Documents are made in the client's dialogs, which can't be had here.");
        }

        public void CloseDocumentAndCheckIn(string odmaId) { CloseAndCheckInDocument(GetDocumentPathByODMAId(odmaId)); }
        public void PurgeDocumentCopy(string odmaId) { CloseDocument(GetDocumentPathByODMAId(odmaId), 0); }

        public void UpdateLocalCopyEx(string odmaId, ref string documentPath, bool updateReferences)
        {
            Doc doc = ById(odmaId);
            if (doc == null)
                throw Failed("No such document: " + odmaId);
            documentPath = GetDocumentPathByODMAId(odmaId) ?? LocalPath(doc);
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(documentPath));
            System.IO.File.Copy(doc.Path, documentPath, true);
        }

        public void AddAuditRecord(string odmaId, string record) { }
        /// <summary>Records the satellite on the master: a "sat.&lt;satellite ODMA id&gt;=" line of the master's props.</summary>
        public void AddSatellitesToDocument(string masterOdmaId, string satelliteOdmaId)
        {
            Doc master = ById(masterOdmaId), satellite = ById(satelliteOdmaId);
            if (master == null || satellite == null)
                throw Failed("No such document: " + (master == null ? masterOdmaId : satelliteOdmaId));
            master.Values[SatellitePrefix + OdmaPrefix + satellite.Id] = "";
            Write(master);
        }
        /// <summary>Puts the files of a local folder into the data source folder (named by its place in the working
        /// directory) as documents, checked in: new ones, or new server copies of the documents already there.</summary>
        public void ImportLocalFolderToPW(string folderPath, string localFolderPath)
        {
            string folder = ServerFolder(folderPath);
            if (folder == null || !System.IO.Directory.Exists(folder) || !System.IO.Directory.Exists(localFolderPath))
                throw Failed("No such folder: " + folderPath);
            foreach (string file in System.IO.Directory.GetFiles(localFolderPath))
            {
                var doc = new Doc { Folder = folder, File = System.IO.Path.GetFileName(file) };
                doc.Props = System.IO.Path.Combine(folder, ".docs", doc.File + ".props");
                doc.Values = Read(doc.Props);
                if (!doc.Values.ContainsKey("id"))
                    doc.Values = new System.Collections.Generic.Dictionary<string, string> { ["id"] = (Documents().Select(d => d.Id).DefaultIfEmpty(0).Max() + 1).ToString(), ["version"] = "1", ["state"] = "in" };
                System.IO.File.Copy(file, doc.Path, true);
                Write(doc);
            }
        }

        /// <summary>Checks the document out to the user (the lock); fails where another user has it out.</summary>
        public int LockDocument(string odmaId)
        {
            Doc doc = ById(odmaId);
            if (doc == null)
                return DialogFail;
            if (!IsDocumentWriteable(odmaId))
                return DialogFail;
            doc.Values["state"] = "out";
            doc.Values["outuser"] = User;
            Write(doc);
            return DialogOK;
        }

        /// <summary>Frees the user's lock, copying the local file back first where the changes are kept.</summary>
        public int UnlockDocument(string odmaId, bool acceptChanges)
        {
            Doc doc = ById(odmaId);
            if (doc == null || OutUser(doc) != User)
                return DialogFail;
            string local = GetDocumentPathByODMAId(odmaId);
            if (acceptChanges && local != null)
                SaveDocument(local);
            doc.Values["state"] = "in";
            doc.Values.Remove("outuser");
            Write(doc);
            return DialogOK;
        }

        private const string SatellitePrefix = "sat.";

        /// <summary>The ODMA ids of the master's satellites; null where the master or one of them is not in the data source.</summary>
        private static string[] Satellites(string masterOdmaId)
        {
            Doc master = ById(masterOdmaId);
            string[] satellites = master == null ? null : master.Values.Keys.Where(k => k.StartsWith(SatellitePrefix)).Select(k => k.Substring(SatellitePrefix.Length)).ToArray();
            return satellites == null || satellites.Any(s => ById(s) == null) ? null : satellites;
        }

        /// <summary>Checks all the master's satellites out to the user (fetching the server copies); refused, with
        /// none taken, where another user has one out.</summary>
        public int LockSatellites(string masterOdmaId)
        {
            string[] satellites = Satellites(masterOdmaId);
            if (satellites == null || !satellites.All(IsDocumentWriteable))
                return DialogFail;
            foreach (string satellite in satellites)
            {
                string path;
                bool readOnly = false;
                OpenDocument(satellite, out path, ref readOnly);
            }
            return DialogOK;
        }

        /// <summary>Checks the satellites in with the local changes, or gives the checkout back leaving the server
        /// copies as they were; refused, with none changed, where one is not out to the user.</summary>
        public int UnlockSatellites(string masterOdmaId, bool acceptChanges)
        {
            string[] satellites = Satellites(masterOdmaId);
            if (satellites == null || !satellites.All(IsDocumentOutToMe))
                return DialogFail;
            foreach (string satellite in satellites)
                UnlockDocument(satellite, acceptChanges);
            return DialogOK;
        }

        // ---- references: the data source holds none ----

        public void ReferenceAttach(string masterDocumentPath, string refOdmaId, ulong refElementId, int referenceType) { throw Failed("The data source holds no references."); }
        public void ReferenceAttachSelected(string masterOdmaId, string refPath, ulong refElementId, int referenceType) { throw Failed("The data source holds no references."); }
        public void DetachReference(string masterOdmaId, string refOdmaId, ulong refElementId) { }
        public void DoReloadReferences(string masterDocumentPath, ref string[] finalReferences, bool silent) { finalReferences = new string[0]; }
        public void OpenReference(string linkOdmaId, out string path) { bool readOnly = true; OpenDocument(linkOdmaId, out path, ref readOnly); }
        public void OpenReferenceAsNewDocument(string masterPath, string linkPath, ulong linkId, ref bool readOnly) { throw Failed("The data source holds no references."); }
        public void ReferenceOpen(string masterPath, ref string refPath, ulong refElementId, int openNonSelected, int allowReload, int doNotFetch) { }
        public void SetReferenceType(string masterPath, ulong linkId, int referenceType) { throw Failed("The data source holds no references."); }
        public void UpdateReferenceCache(string masterOdmaId) { }
        public void StartReferencePolling(string masterDocumentPath, object listener, int minutesBetweenPolling) { }
        public void StopReferencePolling(string masterDocumentPath) { }

        // ---- the client's dialogs: cancelled, except those that pick the document ChooseDocument names ----

        public int SelectFolderEx(string extraButtonText, out string folderOdmaId) { folderOdmaId = ""; return DialogCancel; }
        public void SelectDocumentDlgEx(out string odmaId, out bool readOnly, out bool openLocalExist, string title, string filter, uint flags) { odmaId = ""; readOnly = openLocalExist = false; }
        /// <summary>The document (ODMA id) that the client's open dialog picks: named by a test or the host's
        /// stand-in; when none is named, or the dialog's filter does not show it, the dialog answers Cancel.</summary>
        public static Func<string, string, string> ChooseDocument;

        /// <summary>The document that ChooseDocument names, unless it is one of the data source whose file fits none of
        /// the filter's patterns (separated by | or ;).</summary>
        private static string Choose(string title, string filter)
        {
            string odmaId = ChooseDocument?.Invoke(title, filter);
            Doc doc = ById(odmaId);
            if (doc != null && !string.IsNullOrEmpty(filter) && !filter.Split('|', ';').Any(pattern =>
                    Regex.IsMatch(doc.File, "^" + Regex.Escape(pattern.Trim()).Replace("\\*", ".*").Replace("\\?", ".") + "$", RegexOptions.IgnoreCase)))
                return null;
            return odmaId;
        }

        /// <summary>The client's open dialog: the picked document is copied out (checked out unless read-only);
        /// cancelled, no path and no local open.</summary>
        public void OpenDocumentDlgEx(out string localPath, ref bool readOnly, out bool openLocal, string title, string filter)
        {
            string odmaId = Choose(title, filter);
            openLocal = string.IsNullOrEmpty(odmaId);
            localPath = null;
            if (!openLocal)
                OpenDocument(odmaId, out localPath, ref readOnly);
        }
        /// <summary>The client's dialog that picks a document to attach: the one ChooseDocument names, copied out
        /// read-only for the application to link; cancelled where none is named or the filter does not show it.</summary>
        public int ReferenceSelectToAttachEx(string title, string filter, string highlightOdmaId, out string path, out string odmaId)
        {
            odmaId = Choose(title, filter) ?? "";
            path = "";
            if (odmaId == "")
                return DialogCancel;
            bool readOnly = true;
            OpenDocument(odmaId, out path, ref readOnly);
            return DialogProcessInApplication;
        }
        public void CopyOutDocumentDlg(out string localPath, out bool openLocal, string title, string filter, bool multiple) { localPath = ""; openLocal = false; }
        public void SelectAndOpenDocuments(out string paths, out bool localOpen, string title, string filter) { paths = ""; localOpen = false; }
        public void SaveDocumentAsDlg(string name, ref uint filterIndex, ref string extension, ref string description, uint flags, ref string relativePath, out bool oked) { oked = false; }
    }
}
