// Does the DMS client's part for the deliverables connector (007, whose native half is out): registers the client's
// callback handler with the connector (NativeCallbackHandler.RegisterCallbackHandler: the client's folders, documents
// and package lists) and hands it the client's session manager (its session on the data source, made current for each
// call), then, for the selected project, does what the client's menu does:
//   "deliverables <project id>": the package dialog of the project's packages;
//   "deliverables <project id> transmittal <subject> <recipient e-mail>...": New Transmittal: a draft with the
//     recipients made through the gateway (104), the package dialog opened on it, then the draft issued;
//   "deliverables <project id> import <file URL>[=<document id>]...": a package of the files imported into the project
//     as the portal's page starts it (each file bound to the project's document whose id follows it);
//   "deliverables <project id> warning <period in seconds> <message URL>": the server's warning dialog for the user;
//   "deliverables <project id> versions <document id>...", "... references <document id>": the portal page's questions
//     about documents of the project (their versions, a document's references), answered through the client's callbacks.
// The dialogs' window is WPF with an embedded browser, which Mono lacks: the connector's window thread cannot start (it
// hands the window's creation to WPF's dispatcher), so the host makes the window as that thread does, and the window
// stops where it needs WPF; the host prints where, the page the window would load and the navigation data it hands
// the page. The page is the portal's (a server not here): its calls of an import (StartImport, ResumeImport) and its
// questions about documents are made here on the bridge that the window creates, made as the window's constructor makes it, its questions answered as a
// user accepting them.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using System.Threading;
using System.Threading.Tasks;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Gateway;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using Bentley.Deliverables.Login;
using Bentley.Deliverables.Storage;
using Bentley.Deliverables.WebUI;
using Bentley.Deliverables.WebUI.Dialogs;
using Bentley.Deliverables.WebUI.Handlers;
using Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Transmittal;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.PackageList;
using Bentley.Deliverables.WebUI.PWCallbacks;
using BRIRIBEX.Model.Enum;
using Microsoft.Extensions.Logging.Abstractions;
using Newtonsoft.Json;
using ProjectWise;

public class DeliverablesConnector : ICallbackHandler, ISessionManager
{
    [DllImport("dmscli")]
    static extern bool aaApi_GetCurrentSession2(out long session);

    [DllImport("dmscli")]
    static extern bool aaApi_SetCurrentSession2(long session);

    [DllImport("dmscli")]
    static extern bool aaApi_GetDocumentGUIDsByIds(int count, int[] projectAndDocumentIds, out Guid documentGuid);

    private readonly long m_session;
    private readonly int m_projectId;
    private readonly List<Guid> m_selectedDocuments = new List<Guid>();

    /// <summary>The client's start of the connector for the selected project: its callback handler registered.</summary>
    public DeliverablesConnector(int projectId)
    {
        if (!aaApi_GetCurrentSession2(out m_session))
            throw new InvalidOperationException("No session is open: DMS_DATASOURCE names no data source.");
        m_projectId = projectId;
        NativeCallbackHandler.RegisterCallbackHandler(this);
    }

    public const string Usage = "usage: deliverables <project id> [transmittal <subject> <e-mail>... | import <file URL>[=<document id>]... "
        + "| warning <period in seconds> <message URL> | versions <document id>... | references <document id>]";

    public static void Run(int projectId, string[] args)
    {
        int id;
        uint period;
        Action<DeliverablesConnector> command = null;
        if (args.Length == 0)
            command = connector => connector.OpenPackageDialog(new PackageListActionData());
        else if (args[0] == "transmittal" && args.Length > 2)
            command = connector => connector.NewTransmittal(args[1], args.Skip(2));
        else if (args[0] == "import" && args.Length > 1 && args.Skip(1).All(file => IsFileAndDocument(file.Split('='))))
            command = connector => connector.Import(args.Skip(1));
        else if (args[0] == "warning" && args.Length == 3 && uint.TryParse(args[1], out period))
            command = connector => connector.ShowWarning(period, args[2]);
        else if (((args[0] == "versions" && args.Length > 1) || (args[0] == "references" && args.Length == 2)) && args.Skip(1).All(document => int.TryParse(document, out id)))
            command = connector => Console.WriteLine("page: {0}", connector.AskAboutDocuments(args[0], args.Skip(1)));
        if (command == null)
        {
            Console.Error.WriteLine(Usage);
            return;
        }
        var connector = new DeliverablesConnector(projectId);
        try
        {
            command(connector);
        }
        catch (Exception e)
        {
            // the client shows the connector's message
            Console.WriteLine("The connector: {0}", e.Message);
        }
    }

    /// <summary>The client's menu: the connector's package dialog for the project.</summary>
    public void OpenPackageDialog(IActionData action)
    {
        try
        {
            EmbeddedBrowserWindowFactory.CreatePackageDlg(action, m_projectId, IntPtr.Zero, this, false);
        }
        catch (Exception e) when (IsWpf(e))
        {
            Console.WriteLine("The connector's window thread cannot start under Mono: {0}", e.Message);
            try
            {
                EmbeddedBrowserWindowFactory.CreatePackageDlgImpl(action, m_projectId, IntPtr.Zero, this, false);
            }
            catch (Exception window) when (IsWpf(window))
            {
                Console.WriteLine("The package dialog's window stops under Mono (WPF): {0}", window.Message);
            }
        }
        Console.WriteLine("Page: {0}", NavigationUrlGenerator.NavigationEndpointUrl);
        Console.WriteLine("Navigation data: {0}", JsonConvert.SerializeObject(new NavigationDataForPortal { ClientId = ResourceRequestHandler.pwdmUserAgent, ActionData = action }));
    }

    /// <summary>New Transmittal: a draft to the recipients made, the package dialog opened on it, then issued.</summary>
    public PackageId NewTransmittal(string subject, IEnumerable<string> recipients)
    {
        PackageId id;
        var log = new LogScope("DmsClientHost").Start("New Transmittal");
        using (Activate())
        {
            string connectKey = TransmittalLibrary.GetPortalProjectBcKey(m_projectId);
            var draft = new PWDraftTransmittal(connectKey, subject, new TransmittalPurpose { Id = Guid.NewGuid(), Name = "For review" },
                new PWScheduleEntry(null, null, 0), new PWScheduleEntry(null, null, 5), new PWScheduleEntry(null, null, 10), 0);
            draft.SetFolders(new[] { new PWTrFolder { Id = 0, ParentId = -1, Name = subject } });
            draft.SetRecipients(recipients.Select(email => new PWTrRecipient
                { Person = new PWTrExternalPerson(email, null, null, true) { Membership = new PWTrOrgMember[0] }, NeedsToAcknowledge = true }).ToArray());
            var created = TransmittalLibrary.GetInstance().AddTransmittalDraft(log, m_projectId, draft);
            id = PackageId.Create(connectKey, created.Id.Value);
            Console.WriteLine("Draft {0} '{1}' to {2}", created.Id, created.Subject, string.Join(", ", created.Recipients.Select(r => r.Person.Email)));
        }
        OpenPackageDialog(new DraftTransmittalActionData { PackageId = id.Id });
        using (Activate())
        {
            TransmittalLibrary.GetInstance().IssueTransmittal(log, id);
            var tasks = TransmittalLibrary.GetInstance().CheckIssuingStatus(log, id);
            Console.WriteLine("Issued {0}; issuing tasks waiting: {1}", id.Id, tasks.Count);
        }
        return id;
    }

    /// <summary>The server's warning for the user on the project, shown once in its period.</summary>
    public bool ShowWarning(uint periodInSeconds, string messageUrl)
    {
        string key = (Environment.GetEnvironmentVariable("DMS_USER") ?? "user") + m_projectId;
        try
        {
            EmbeddedBrowserWindowFactory.CreateWarningDlg(IntPtr.Zero, key, periodInSeconds, messageUrl);
            Console.WriteLine(periodInSeconds == 0 || string.IsNullOrEmpty(messageUrl) ? "The warning dialog is not shown: a period of 0 or no message turns it off"
                : "The warning dialog is not shown: it was shown less than {0} s ago", periodInSeconds);
            return false;
        }
        catch (Exception window) when (IsWpf(window))
        {
            Console.WriteLine("The warning dialog is shown; its window stops under Mono (WPF): {0}", window.Message);
            return true;
        }
    }

    /// <summary>An import's file: its URL, and the id of the document it is bound to where one follows.</summary>
    private static bool IsFileAndDocument(string[] urlAndDocument)
    {
        int id;
        return Uri.IsWellFormedUriString(urlAndDocument[0], UriKind.Absolute)
            && (urlAndDocument.Length == 1 || (urlAndDocument.Length == 2 && int.TryParse(urlAndDocument[1], out id)));
    }

    /// <summary>Where WPF, which Mono lacks, stops the connector's window: a member or type that it does not have.</summary>
    private static bool IsWpf(Exception e)
    {
        return e is MissingMethodException || e is TypeLoadException;
    }

    /// <summary>
    /// The portal page's import of a package: the page calls the bridge that the package dialog's window creates
    /// (StartImport) with the files at the URLs, each bound to the document whose id follows it, and answers its
    /// questions (ResumeImport); the bridge imports them into the project's import folder on a thread of its own.
    /// </summary>
    public void Import(IEnumerable<string> files)
    {
        var attachments = new List<PackageAttachment>();
        foreach (string file in files)
        {
            string[] urlAndDocument = file.Split('=');
            var bindings = new List<PackageAttachmentBinding>();
            Guid document;
            if (urlAndDocument.Length > 1 && aaApi_GetDocumentGUIDsByIds(1, new[] { m_projectId, int.Parse(urlAndDocument[1]) }, out document))
                bindings.Add(new PackageAttachmentBinding { BindingId = Guid.NewGuid(), BindingType = FileSourceType.ProjectWiseExternal, BindingUrl = document.ToString() });
            var request = WebRequest.Create(urlAndDocument[0]);
            request.Method = "HEAD";
            using (var response = request.GetResponse())
                attachments.Add(new PackageAttachment { Uri = urlAndDocument[0], FileName = Path.GetFileName(new Uri(urlAndDocument[0]).LocalPath), FileSize = response.ContentLength, FileId = Guid.NewGuid(), Bindings = bindings });
        }
        var importData = new PackageImportData { Attachments = attachments, VersionPostfix = "-imported" };
        var page = new PortalPage();
        page.Bridge = CreateBridge(page);
        page.Bridge.StartImport("import-1", Guid.NewGuid().ToString(), "IncomingTransmittal", false, JsonConvert.SerializeObject(importData));
        page.Forgotten.WaitOne();
    }

    /// <summary>
    /// The portal page's questions about documents of the project, asked on the bridge that the package dialog's window
    /// creates: the versions of the documents, or the references of a document; the bridge's answer.
    /// </summary>
    public string AskAboutDocuments(string question, IEnumerable<string> documentIds)
    {
        var documents = new List<Guid>();
        foreach (string id in documentIds)
        {
            Guid document;
            documents.Add(aaApi_GetDocumentGUIDsByIds(1, new[] { m_projectId, int.Parse(id) }, out document) ? document : Guid.Empty);
        }
        CallbackFromJSHandler bridge = CreateBridge(new PortalPage());
        return question == "versions" ? bridge.DocumentsGetVersions(JsonConvert.SerializeObject(documents)) : bridge.DocumentGetAllReferences(documents[0].ToString());
    }

    /// <summary>
    /// The bridge made as the package dialog window's constructor makes it, the page its script executor, for the window
    /// as far as that constructor runs before WPF stops it (its project set), which the bridge's import reads.
    /// </summary>
    private CallbackFromJSHandler CreateBridge(PortalPage page)
    {
        var window = (EmbeddedBrowserWindow)FormatterServices.GetUninitializedObject(typeof(EmbeddedBrowserWindow));
        typeof(EmbeddedBrowserWindow).GetField("<PWProjectId>k__BackingField", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(window, m_projectId);
        var navData = new NavigationDataForPortal { ClientId = ResourceRequestHandler.pwdmUserAgent, ActionData = new PackageListActionData() };
        return new CallbackFromJSHandler(NullLogger.Instance, OidcLogin.Instance, window, navData, null, null, this, page, null, null, null);
    }

    /// <summary>The portal's page in the import: prints what the import tells it and accepts what it asks.</summary>
    private class PortalPage : IJavascriptSafeExecutor
    {
        public CallbackFromJSHandler Bridge;
        public readonly ManualResetEvent Forgotten = new ManualResetEvent(false);

        public bool ExecuteJsAsync(string methodName, params object[] args)
        {
            string method = methodName.Replace("pwePluginImportHandler.", "");
            if (method != "setProgress")
                Console.WriteLine("page: {0}({1})", method, string.Join(", ", args.Skip(1)));
            if (method.StartsWith("can") || method == "showImportWarnings")
                Bridge.ResumeImport((string)args[0], "Overwrite");
            if (method == "forget")
                Forgotten.Set();
            return true;
        }

        public bool ExecuteJsAsync(string script)
        {
            return true;
        }
    }

    // The client's session on the data source, made current for the connector's calls.

    private class Session : ISession
    {
        private readonly long m_previous;

        public Session(long previous)
        {
            m_previous = previous;
        }

        public void Dispose()
        {
            aaApi_SetCurrentSession2(m_previous);
        }
    }

    public ISession Activate()
    {
        long previous;
        if (!aaApi_GetCurrentSession2(out previous) || !aaApi_SetCurrentSession2(m_session))
            throw new InvalidOperationException("The session on the data source is closed.");
        return new Session(previous);
    }

    // The client's answers to the connector.

    public TaskCompletionSource<IEnumerable<Guid>> BrowseDocuments(ISession session, IntPtr parentWindow)
    {
        var selected = new TaskCompletionSource<IEnumerable<Guid>>();
        selected.SetResult(m_selectedDocuments.ToArray());
        return selected;
    }

    public bool SelectDocument(ISession session, Guid documentId)
    {
        m_selectedDocuments.Clear();
        m_selectedDocuments.Add(documentId);
        Console.WriteLine("Document list: {0} selected", documentId);
        return true;
    }

    public bool ShowFolderContents(ISession session, Guid projectId, ICollection<Guid> documentIds, bool highlightDocuments)
    {
        Console.WriteLine("Folder {0} shown{1}", projectId, highlightDocuments ? ", its documents " + string.Join(", ", documentIds) + " highlighted" : "");
        return true;
    }

    public void SelectIssuedPackage(ISession session, long projectId, Guid packageId)
    {
        Console.WriteLine("Package list of project {0}: issued package {1} selected", projectId, packageId);
    }

    public void ReloadPackageList(ISession session, long projectId, PackageListType listType)
    {
        Console.WriteLine("Package list of project {0}: {1} reloaded", projectId, listType);
    }

    public void RefreshPackageInformationInList(ISession session, long projectId, PackageListType listType, Guid packageId)
    {
        Console.WriteLine("Package list of project {0}: {1}, package {2} refreshed", projectId, listType, packageId);
    }

    public void RemovePackageFromDraftsList(ISession session, long projectId, Guid packageId)
    {
        Console.WriteLine("Package list of project {0}: draft {1} removed", projectId, packageId);
    }

    /// <summary>The project's folder, or its sub-folder of the package's root path.</summary>
    public ImportFolder EnsureImportFolder(ISession session, long projectId, bool isIncomming, string rootSubpath, bool isFirstLinkedProject)
    {
        int folderId = string.IsNullOrEmpty(rootSubpath) ? (int)projectId : EnsureImportSubfolder(session, (int)projectId, rootSubpath);
        var ds = Datasource.CreateFromActive();
        ProjectWise.Project.Properties folder = folderId > 0 ? ds.Projects.Select(ds.Projects.MakeFromLocalId(folderId)) : null;
        return folder == null
            ? new ImportFolder { Error = "No folder " + rootSubpath + " in project " + projectId }
            : new ImportFolder { TargetFolderId = folderId, TargetFolderGuid = folder.Id.PersistentId, TargetFolderPath = folder.Name };
    }

    public int EnsureImportSubfolder(ISession session, int projectId, string packageSubpath)
    {
        foreach (string name in packageSubpath.Split(new[] { '/', '\\' }, StringSplitOptions.RemoveEmptyEntries))
            projectId = projectId > 0 ? ProjectWiseFolder.EnsureFolder(projectId, name) : 0;
        return projectId;
    }

    public Guid GetExistingFolderGuid(ISession session, int projectId, string subpath)
    {
        var ds = Datasource.CreateFromActive();
        ProjectId folder = ds.Projects.MakeFromLocalId(projectId);
        foreach (string name in (subpath ?? "").Split(new[] { '/', '\\' }, StringSplitOptions.RemoveEmptyEntries))
        {
            ProjectWise.Project.Properties[] found = ds.Projects.SelectChilds(folder, name, false);
            if (found.Length == 0)
                return Guid.Empty;
            folder = found[0].Id;
        }
        return folder.PersistentId;
    }

    public string GetRegistryKeyPositionsPath()
    {
        return @"HKEY_CURRENT_USER\Software\Bentley\ProjectWise Deliverables Management connector for ProjectWise\Positions\";
    }

    /// <summary>Each document's versions in the data source (its original and the versions made of it), with their numbers.</summary>
    public Dictionary<Guid, IEnumerable<DocumentVersion>> DocumentsGetVersions(ISession session, ICollection<Guid> documentIds)
    {
        var storage = new ProjectWiseDocumentStorage(false, false);
        var versions = new Dictionary<Guid, IEnumerable<DocumentVersion>>();
        foreach (Guid documentId in documentIds)
        {
            IStorageDocuments found = storage.GetDocumentVersions(documentId);
            var ids = new Guid[found.GetCount()];
            for (uint i = 0; i < ids.Length; i++)
                ids[i] = found.GetDocumentId(i);
            versions[documentId] = storage.GetDocumentVersionNumbers(ids).Select(v => new DocumentVersion { DocumentId = v.Key, VersionNumber = v.Value }).ToList();
        }
        return versions;
    }

    /// <summary>The documents that the document references in the data source.</summary>
    public IEnumerable<Guid> DocumentGetAllReferences(ISession session, Guid documentId)
    {
        return Datasource.CreateFromActive().Documents.References.Select(new DocumentId(documentId), -1, 0).Select(r => r.ReferencedDocument.PersistentId).ToList();
    }
}
