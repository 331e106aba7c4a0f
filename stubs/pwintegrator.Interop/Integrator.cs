// Stand-in for pwintegrator.Interop, the interop assembly of the DMS client's integrator COM server (a host program
// that cannot be had here): the members that DS (124) calls, beside the Office add-in's in OfficeIntegrator.cs (the
// other part of the same partial types, whose data-source helpers these use). Over the same folder-tree data source:
// locking checks a document out to $DMS_USER, unlocking frees it (copying the local file back where changes are kept);
// data source settings of components come from "<root>/.attributes"; a master's satellites are its "sat.<ODMA id>="
// lines, as the managed provider (stubs/idodma_mgd) keeps them, locked and unlocked all together; a folder is named by
// the id of its ".project" (ODMA id "::ODMA\PWise\F<id>"), and the files of a local folder go into it as documents.
// The client's dialogs answer as cancelled, except that the open, copy-out and attach dialogs pick the document
// ChooseDocument names where their filter shows it, the folder dialog the folder it names, and the save-as dialog
// (OfficeIntegrator.cs) makes the new document in that folder. A master's references
// are its "ref.<element id>=" lines, as the ODMA client stand-in keeps them; a reload or the polling answers those
// whose document has a version other than the one the master took. Locks and dialogs answer with the integer codes of
// DS's FileDialogResult (PWIntegratorNet, 116's PWTypes.cs); the reference polling sink comes in as a COM object.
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

        public string GetODMAIDbyLocalPath(string localFilePath) { return GetDocumentODMAId(localFilePath) ?? ""; }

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
        /// directory) as documents, checked in: new ones, or new versions of the documents already there.</summary>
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
                    doc.Values = new System.Collections.Generic.Dictionary<string, string> { ["id"] = (Documents().Select(d => d.Id).DefaultIfEmpty(0).Max() + 1).ToString(), ["state"] = "in" };
                int version;
                int.TryParse(Version(doc), out version);
                doc.Values["version"] = (version + 1).ToString();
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

        // ---- references: a master's lines "ref.<element id>=<document id>" (as the ODMA client stand-in keeps
        // them), with the reference type ("reftype.<element id>=") and the version the master took
        // ("refversion.<element id>=") ----

        private const string RefPrefix = "ref.", RefTypePrefix = "reftype.", RefVersionPrefix = "refversion.";

        /// <summary>A reference of a master as GetDocumentReferences lists it.</summary>
        private sealed class ReferenceInfo : IReferenceInfo
        {
            public ulong ElementID { get; set; }
            public Guid DocumentGuid { get; set; }
            public int Type { get; set; }
        }

        private static string Version(Doc doc)
        {
            string version;
            return doc.Values.TryGetValue("version", out version) ? version : "";
        }

        /// <summary>The master of a local path or ODMA id; refused where the data source does not hold it.</summary>
        private static Doc Master(string masterPathOrOdmaId)
        {
            Doc master = ById(masterPathOrOdmaId) ?? (masterPathOrOdmaId != null && !masterPathOrOdmaId.StartsWith(OdmaPrefix) ? ByLocalPath(masterPathOrOdmaId) : null);
            if (master == null)
                throw Failed("No such document: " + masterPathOrOdmaId);
            return master;
        }

        /// <summary>The master's references: element id, document id.</summary>
        private static System.Collections.Generic.Dictionary<ulong, string> References(Doc master)
        {
            var references = new System.Collections.Generic.Dictionary<ulong, string>();
            ulong element;
            foreach (var line in master.Values)
                if (line.Key.StartsWith(RefPrefix) && ulong.TryParse(line.Key.Substring(RefPrefix.Length), out element))
                    references[element] = line.Value;
            return references;
        }

        /// <summary>The document of the master's reference of that element; refused where there is none.</summary>
        private static Doc Reference(Doc master, ulong element)
        {
            string id;
            Doc reference = References(master).TryGetValue(element, out id) ? ById(OdmaPrefix + id) : null;
            if (reference == null)
                throw Failed("No reference " + element + " of " + master.File);
            return reference;
        }

        /// <summary>Records the reference on the master, with its type and the version the master takes.</summary>
        private static void Attach(Doc master, Doc reference, ulong element, int referenceType)
        {
            if (reference == null)
                throw Failed("No such reference document");
            master.Values[RefPrefix + element] = reference.Id.ToString();
            master.Values[RefTypePrefix + element] = referenceType.ToString();
            master.Values[RefVersionPrefix + element] = Version(reference);
            Write(master);
        }

        /// <summary>The references of the master whose document has a version other than the one it took: element
        /// id, document.</summary>
        private static System.Collections.Generic.Dictionary<ulong, Doc> ChangedReferences(Doc master)
        {
            var changed = new System.Collections.Generic.Dictionary<ulong, Doc>();
            string taken;
            foreach (var reference in References(master))
            {
                Doc doc = ById(OdmaPrefix + reference.Value);
                if (doc != null && (!master.Values.TryGetValue(RefVersionPrefix + reference.Key, out taken) || taken != Version(doc)))
                    changed[reference.Key] = doc;
            }
            return changed;
        }

        public void ReferenceAttach(string masterDocumentPath, string refOdmaId, ulong refElementId, int referenceType)
        {
            Attach(Master(masterDocumentPath), ById(refOdmaId), refElementId, referenceType);
        }

        public void ReferenceAttachSelected(string masterOdmaId, string refPath, ulong refElementId, int referenceType)
        {
            Attach(Master(masterOdmaId), ByLocalPath(refPath), refElementId, referenceType);
        }

        /// <summary>Removes the master's reference of the element (with no element, its references of the document).</summary>
        public void DetachReference(string masterOdmaId, string refOdmaId, ulong refElementId)
        {
            Doc master = Master(masterOdmaId), reference = ById(refOdmaId);
            foreach (var line in References(master))
                if (line.Key == refElementId || (refElementId == 0 && reference != null && line.Value == reference.Id.ToString()))
                    foreach (string prefix in new[] { RefPrefix, RefTypePrefix, RefVersionPrefix })
                        master.Values.Remove(prefix + line.Key);
            Write(master);
        }

        public void GetDocumentReferences(string masterOdmaId, ref object[] references)
        {
            Doc master = Master(masterOdmaId);
            var list = new System.Collections.Generic.List<object>();
            string type;
            foreach (var reference in References(master))
                list.Add(new ReferenceInfo
                {
                    ElementID = reference.Key,
                    DocumentGuid = new Guid(int.Parse(reference.Value), 0, 0, System.Text.Encoding.ASCII.GetBytes("DMSDOC\0\0")),
                    Type = master.Values.TryGetValue(RefTypePrefix + reference.Key, out type) ? int.Parse(type) : 0
                });
            references = list.ToArray();
        }

        /// <summary>Fetches the new server copies of the master's references that changed since it took them, which
        /// it takes now; their local copies (the silent flag concerns the client's dialog that lists them).</summary>
        public void DoReloadReferences(string masterDocumentPath, ref string[] finalReferences, bool silent)
        {
            Doc master = Master(masterDocumentPath);
            var reloaded = new System.Collections.Generic.List<string>();
            foreach (var reference in ChangedReferences(master))
            {
                reloaded.Add(Fetch(reference.Value));
                master.Values[RefVersionPrefix + reference.Key] = Version(reference.Value);
            }
            Write(master);
            finalReferences = reloaded.ToArray();
        }

        /// <summary>The reference's server copy into its local copy, which stays read-only (not checked out).</summary>
        private static string Fetch(Doc reference)
        {
            string path = GetLocalCopy(reference);
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(path));
            System.IO.File.Copy(reference.Path, path, true);
            return path;
        }

        private static string GetLocalCopy(Doc doc)
        {
            string path;
            return doc.Values.TryGetValue("outpath", out path) ? path : LocalPath(doc);
        }

        public void OpenReference(string linkOdmaId, out string path) { bool readOnly = true; OpenDocument(linkOdmaId, out path, ref readOnly); }

        /// <summary>Opens the document of the master's link for itself, checked out unless read-only.</summary>
        public void OpenReferenceAsNewDocument(string masterPath, string linkPath, ulong linkId, ref bool readOnly)
        {
            string path;
            OpenDocument(OdmaPrefix + Reference(Master(masterPath), linkId).Id, out path, ref readOnly);
        }

        /// <summary>The local copy of the master's reference (fetched unless doNotFetch); with allowReload the master
        /// takes the reference's version now.</summary>
        public void ReferenceOpen(string masterPath, ref string refPath, ulong refElementId, int openNonSelected, int allowReload, int doNotFetch)
        {
            Doc master = Master(masterPath), reference = Reference(master, refElementId);
            refPath = doNotFetch != 0 ? GetLocalCopy(reference) : Fetch(reference);
            if (allowReload != 0)
            {
                master.Values[RefVersionPrefix + refElementId] = Version(reference);
                Write(master);
            }
        }

        public void SetReferenceType(string masterPath, ulong linkId, int referenceType)
        {
            Doc master = Master(masterPath);
            Reference(master, linkId);
            master.Values[RefTypePrefix + linkId] = referenceType.ToString();
            Write(master);
        }

        public void UpdateReferenceCache(string masterOdmaId) { Master(masterOdmaId); }

        /// <summary>The masters polled, by local path: when polling starts (on the caller's thread) and then every given
        /// number of minutes (on the timer's) the references whose document changed since the master took them (and
        /// since they were last told) go to the listener's sink
        /// (IwpsWOdm_ReferencePollingSinkModified, found on the COM object by its IID) as ODMA ids.</summary>
        private static readonly System.Collections.Generic.Dictionary<string, System.Threading.Timer> s_polling = new System.Collections.Generic.Dictionary<string, System.Threading.Timer>();
        private static readonly Guid ReferencePollingSinkIID = new Guid("C226C952-E92E-442A-87BC-C7BC487113FD");

        public void StartReferencePolling(string masterDocumentPath, object listener, int minutesBetweenPolling)
        {
            Master(masterDocumentPath);
            var sink = listener.GetType().GetInterfaces().FirstOrDefault(i => i.GUID == ReferencePollingSinkIID);
            if (sink == null || minutesBetweenPolling <= 0)
                throw Failed("No reference polling sink");
            var told = new System.Collections.Generic.Dictionary<ulong, string>();
            StopReferencePolling(masterDocumentPath);
            Poll(masterDocumentPath, listener, sink, told);
            lock (s_polling)
                s_polling[System.IO.Path.GetFullPath(masterDocumentPath)] = new System.Threading.Timer(state => Poll(masterDocumentPath, listener, sink, told), null,
                    minutesBetweenPolling * 60000, minutesBetweenPolling * 60000);
        }

        /// <summary>Taken by the polling, which reads the data source on its own thread, and by a request that writes
        /// a document's properties: the server answers one at a time.</summary>
        private static readonly object StorageLock = new object();

        private static void Poll(string masterDocumentPath, object listener, Type sink, System.Collections.Generic.Dictionary<ulong, string> told)
        {
            var changed = new System.Collections.Generic.List<string>();
            lock (StorageLock)
            {
                Doc master = ByLocalPath(masterDocumentPath);
                if (master == null)
                    return;
                string version;
                foreach (var reference in ChangedReferences(master))
                    if (!told.TryGetValue(reference.Key, out version) || version != Version(reference.Value))
                    {
                        told[reference.Key] = Version(reference.Value);
                        changed.Add(OdmaPrefix + reference.Value.Id);
                    }
            }
            if (changed.Count == 0)
                return;
            IntPtr[] strings = changed.Select(id => System.Runtime.InteropServices.Marshal.StringToHGlobalAnsi(id)).ToArray();
            IntPtr array = System.Runtime.InteropServices.Marshal.AllocHGlobal(IntPtr.Size * strings.Length);
            try
            {
                System.Runtime.InteropServices.Marshal.Copy(strings, 0, array, strings.Length);
                sink.GetMethod("Changed").Invoke(listener, new object[] { array, strings.Length });
            }
            finally
            {
                foreach (IntPtr s in strings)
                    System.Runtime.InteropServices.Marshal.FreeHGlobal(s);
                System.Runtime.InteropServices.Marshal.FreeHGlobal(array);
            }
        }

        public void StopReferencePolling(string masterDocumentPath)
        {
            System.Threading.Timer timer;
            lock (s_polling)
                if (s_polling.TryGetValue(System.IO.Path.GetFullPath(masterDocumentPath), out timer))
                {
                    timer.Dispose();
                    s_polling.Remove(System.IO.Path.GetFullPath(masterDocumentPath));
                }
        }

        // ---- the client's dialogs: cancelled, except those that pick the document ChooseDocument names ----

        /// <summary>The client's folder dialog: the folder ChooseDocument names ("::ODMA\PWise\F&lt;id&gt;"), where the
        /// data source holds it; else cancelled.</summary>
        public int SelectFolderEx(string extraButtonText, out string folderOdmaId)
        {
            string pick = ChooseDocument?.Invoke(extraButtonText, null);
            folderOdmaId = pick != null && pick.StartsWith(FolderPrefix) && GetFolderPath(pick) != "" ? pick : "";
            return folderOdmaId == "" ? DialogCancel : DialogOK;
        }
        public void SelectDocumentDlgEx(out string odmaId, out bool readOnly, out bool openLocalExist, string title, string filter, uint flags) { odmaId = ""; readOnly = openLocalExist = false; }
        /// <summary>The document (ODMA id) that the client's open dialog picks (its folder and save-as dialogs: the
        /// folder): named by a test or the host's stand-in; when none is named, or the dialog's filter does not show
        /// it, the dialog answers Cancel.</summary>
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
        /// <summary>The client's copy-out dialog: the picked document is copied out read-only; cancelled, no path.</summary>
        public void CopyOutDocumentDlg(out string localPath, out bool openLocal, string title, string filter, bool multiple)
        {
            bool readOnly = true;
            OpenDocumentDlgEx(out localPath, ref readOnly, out openLocal, title, filter);
        }
        public void SelectAndOpenDocuments(out string paths, out bool localOpen, string title, string filter) { paths = ""; localOpen = false; }
        public void SaveDocumentAsDlg(string name, ref uint filterIndex, ref string extension, ref string description, uint flags, ref string relativePath, out bool oked) { oked = false; }
    }
}
