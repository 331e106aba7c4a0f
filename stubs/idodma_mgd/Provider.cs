// Stand-in for the DMS client's integration provider (idodma_mgd, PwIntegrationProvider.Provider): the client is a
// host program that cannot be had. It implements IDmsProvider over the folder-tree data source (DataSource.cs).
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using DmsApi;
using DmsApi.Interfaces;
using DmsApi.Storage;

namespace PwIntegrationProvider
{
    public class Provider : IDmsProvider
    {
        internal DataSource Data { get; private set; }
        internal bool LoggedIn { get; set; }
        readonly DocumentOperations m_documents;
        readonly FolderOperations m_folders;
        readonly ReferenceOperations m_references;
        readonly DmsUI m_ui;
        readonly Connection m_connection;
        DocumentStorage m_storage;
        string m_application;

        public Provider()
        {
            Data = new DataSource();
            m_documents = new DocumentOperations(this);
            m_folders = new FolderOperations(this);
            m_references = new ReferenceOperations(this);
            m_ui = new DmsUI(this);
            m_connection = new Connection(this);
        }

        public event DocumentOpenedEventHandler DocumentOpened;

        internal void RaiseDocumentOpened(string odmaid, bool readOnly)
        {
            if (DocumentOpened != null) DocumentOpened(this, new DocumentOpenedEventArgs() { DocumentOdmaid = odmaid, IsReadOnly = readOnly });
        }

        public bool Initiliase(string application, IntPtr parentWindowHandle)
        {
            m_application = application;
            LoggedIn = Data.Exists;
            if (LoggedIn) Directory.CreateDirectory(Data.WorkDir);
            return LoggedIn;
        }

        public bool Uninitialise()
        {
            LoggedIn = false;
            return true;
        }

        public DocumentStorage Storage { get { return m_storage ?? (m_storage = new DocumentStorage(this)); } }
        public IReferenceOperations References { get { return m_references; } }
        public ISatelliteOperations Satellites { get { return m_references; } }
        public IDocumentOperations Document { get { return m_documents; } }
        public IDocumentInfo DocumentInfo { get { return m_documents; } }
        public IAttributeOperations Attributes { get { return m_folders; } }
        public IFolderOperations Folder { get { return m_folders; } }
        public IDmsUI UI { get { return m_ui; } }
        public IEnvironmentOperations Environment { get { return m_folders; } }
        public IWorkflowOperations Workflow { get { return m_references; } }

        public IPollingSet CreatePollingSet()
        {
            return new PollingSet(this);
        }

        // ---- IConnectionSettings

        public string CurrentWinCultureCode { get { return CultureInfo.CurrentUICulture.Name; } }
        public bool IsUseCaptive { get { return false; } }
        public bool IsDmsOff { get { return !Data.Exists; } }
        public bool IsAuditTrailEnabled { get { return true; } }
        public bool IsSelectReferenceDialogEnabled { get { return false; } }
        public string CurrentOperation { get; set; }

        public string GetDataSourceStringAttribute(Guid guid, int settingId)
        {
            return null;
        }

        // ---- IPathOperations

        public bool EnableCaching { get; set; }

        public string OdmaIdFromPath(string workdirPath)
        {
            string server = Data.ServerPath(workdirPath);
            if (server == null || !File.Exists(server)) return null;
            return Data.DocOdmaid(server);
        }

        public string PathFromOdmaId(string documentOdmaid)
        {
            string file = Data.DocFile(documentOdmaid);
            return file == null ? null : Data.LocalPath(file);
        }

        public DmsApi.Folder FolderFromPath(string workdirPath)
        {
            string server = Data.ServerPath(workdirPath);
            if (server == null) return DmsApi.Folder.NotDmsFolder;
            string dir = Directory.Exists(server) ? server : Path.GetDirectoryName(server);
            if (!Directory.Exists(dir)) return DmsApi.Folder.NotDmsFolder;
            return new DmsApi.Folder(Data.FolderOdmaid(dir), this);
        }

        public string RelativePathToDocument(string masterDocumentOdmaid, string documentOdmaid)
        {
            string master = PathFromOdmaId(masterDocumentOdmaid);
            string doc = PathFromOdmaId(documentOdmaid);
            if (master == null || doc == null) return null;
            Uri from = new Uri(Path.GetDirectoryName(master) + Path.DirectorySeparatorChar);
            return Uri.UnescapeDataString(from.MakeRelativeUri(new Uri(doc)).ToString()).Replace('/', Path.DirectorySeparatorChar);
        }

        public bool IsExistOnDms(string workdirPath)
        {
            string server = Data.ServerPath(workdirPath);
            return server != null && (File.Exists(server) || Directory.Exists(server));
        }

        public void InvalidateCache(string documenOdmaid)
        {
        }

        public string OdmaidFromDocumentMoniker(string moniker)
        {
            string file = Data.FromMoniker(moniker);
            return file != null && File.Exists(file) ? Data.DocOdmaid(file) : null;
        }

        public string OdmaidFromFolderMoniker(string moniker)
        {
            string dir = Data.FromMoniker(moniker);
            return dir != null && Directory.Exists(dir) ? Data.FolderOdmaid(dir) : null;
        }

        // ---- ISession

        public List<IConnection> Connections { get { return new List<IConnection>() { m_connection }; } }
        public IConnection ActiveConnection { get { return m_connection; } }

        public IConnection GetConnectionByDocument(string documentOdmaid)
        {
            return Data.DocFile(documentOdmaid) != null ? m_connection : null;
        }

        public IConnection GetConnectionByFolder(string folderOdmaid)
        {
            return Data.FolderDir(folderOdmaid) != null ? m_connection : null;
        }

        public bool Login(string datasource)
        {
            LoggedIn = Data.Exists && (string.IsNullOrEmpty(datasource) || datasource == Data.Name);
            return LoggedIn;
        }

        public bool Logout()
        {
            LoggedIn = false;
            return true;
        }

        public bool IsLoggedIn { get { return LoggedIn; } }
        public string WorkingDirectory { get { return Data.WorkDir; } }
        public string CurrentUserName { get { return Data.User; } }

        // ---- IFeatureTracking

        public void SetApplication(string aplicationName)
        {
            m_application = aplicationName;
        }

        public void RecordFeatureUsage(string featureName)
        {
            WriteTrace("feature " + m_application + ": " + featureName);
        }

        public void RecordFeatureUsageWithDocument(string featureName, string documentOdmaid)
        {
            WriteTrace("feature " + m_application + ": " + featureName + " " + documentOdmaid);
        }

        public void RecordFeatureUsageWithDocument(string appName, string featureName, string documentOdmaid)
        {
            WriteTrace("feature " + appName + ": " + featureName + " " + documentOdmaid);
        }

        // ---- ILogger

        public void WriteTrace(string message) { Trace.WriteLine(message, "trace"); }
        public void WriteDebug(string message) { Trace.WriteLine(message, "debug"); }
        public void WriteInfo(string message) { Trace.WriteLine(message, "info"); }
        public void WriteWarning(string message) { Trace.WriteLine(message, "warning"); }
        public void WriteError(string message) { Trace.WriteLine(message, "error"); }
    }
}
