// Stand-in for the CAD host's API (RevitAPI, Autodesk.Revit.ApplicationServices and .Creation): the session's open
// documents, opening files (with the links they hold), shared parameter files and the application events (raised by
// the host).
using System;
using System.Collections;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("RevitAPIUI")]

namespace Autodesk.Revit.DB
{
    public class DocumentSet : IEnumerable
    {
        readonly List<Document> items = new List<Document>();
        public void Insert(Document document) { if (!items.Contains(document)) items.Add(document); }
        internal void Remove(Document document) { items.Remove(document); }
        public int Size => items.Count;
        public IEnumerator GetEnumerator() => new List<Document>(items).GetEnumerator();
        public DocumentSetIterator ForwardIterator() => new DocumentSetIterator(new List<Document>(items));
    }

    public class DocumentSetIterator : IEnumerator
    {
        readonly List<Document> items;
        int index = -1;
        internal DocumentSetIterator(List<Document> items) { this.items = items; }
        public object Current => items[index];
        public bool MoveNext() => ++index < items.Count;
        public void Reset() { index = -1; }
    }

    public enum DetachFromCentralOption { DoNotDetach, DetachAndPreserveWorksets, DetachAndDiscardWorksets, ClearTransmittedSaveAsNewCentral }

    public class OpenOptions
    {
        public DetachFromCentralOption DetachFromCentralOption { get; set; }
    }
}

namespace Autodesk.Revit.ApplicationServices
{
    /// <summary>The session as add-ins see it at start: the application in its private field (which add-ins read)
    /// and the document events.</summary>
    public class ControlledApplication
    {
        private readonly Application m_application;
        internal ControlledApplication(Application application) { m_application = application; }

        public string VersionNumber => m_application.VersionNumber;
        public string VersionName => m_application.VersionName;

        public event EventHandler<DocumentOpeningEventArgs> DocumentOpening { add => m_application.DocumentOpening += value; remove => m_application.DocumentOpening -= value; }
        public event EventHandler<DocumentOpenedEventArgs> DocumentOpened { add => m_application.DocumentOpened += value; remove => m_application.DocumentOpened -= value; }
        public event EventHandler<DocumentClosingEventArgs> DocumentClosing { add => m_application.DocumentClosing += value; remove => m_application.DocumentClosing -= value; }
        public event EventHandler<DocumentClosedEventArgs> DocumentClosed { add => m_application.DocumentClosed += value; remove => m_application.DocumentClosed -= value; }
        public event EventHandler<DocumentSavingEventArgs> DocumentSaving { add => m_application.DocumentSaving += value; remove => m_application.DocumentSaving -= value; }
        public event EventHandler<DocumentSavedEventArgs> DocumentSaved { add => m_application.DocumentSaved += value; remove => m_application.DocumentSaved -= value; }
        public event EventHandler<DocumentSavingAsEventArgs> DocumentSavingAs { add => m_application.DocumentSavingAs += value; remove => m_application.DocumentSavingAs -= value; }
        public event EventHandler<DocumentSavedAsEventArgs> DocumentSavedAs { add => m_application.DocumentSavedAs += value; remove => m_application.DocumentSavedAs -= value; }
        public event EventHandler<DocumentPrintingEventArgs> DocumentPrinting { add => m_application.DocumentPrinting += value; remove => m_application.DocumentPrinting -= value; }
        public event EventHandler<DocumentPrintedEventArgs> DocumentPrinted { add => m_application.DocumentPrinted += value; remove => m_application.DocumentPrinted -= value; }
        public event EventHandler<DocumentChangedEventArgs> DocumentChanged { add => m_application.DocumentChanged += value; remove => m_application.DocumentChanged -= value; }
        public event EventHandler<DocumentSynchronizingWithCentralEventArgs> DocumentSynchronizingWithCentral { add => m_application.DocumentSynchronizingWithCentral += value; remove => m_application.DocumentSynchronizingWithCentral -= value; }
        public event EventHandler<DocumentSynchronizedWithCentralEventArgs> DocumentSynchronizedWithCentral { add => m_application.DocumentSynchronizedWithCentral += value; remove => m_application.DocumentSynchronizedWithCentral -= value; }
        public event EventHandler<ViewPrintingEventArgs> ViewPrinting { add => m_application.ViewPrinting += value; remove => m_application.ViewPrinting -= value; }
        public event EventHandler<ViewPrintedEventArgs> ViewPrinted { add => m_application.ViewPrinted += value; remove => m_application.ViewPrinted -= value; }
        public event EventHandler<FileExportingEventArgs> FileExporting { add => m_application.FileExporting += value; remove => m_application.FileExporting -= value; }
        public event EventHandler<FileExportedEventArgs> FileExported { add => m_application.FileExported += value; remove => m_application.FileExported -= value; }
        public event EventHandler<FileImportingEventArgs> FileImporting { add => m_application.FileImporting += value; remove => m_application.FileImporting -= value; }
        public event EventHandler<FileImportedEventArgs> FileImported { add => m_application.FileImported += value; remove => m_application.FileImported -= value; }
        public event EventHandler<FamilyLoadedIntoDocumentEventArgs> FamilyLoadedIntoDocument { add => m_application.FamilyLoadedIntoDocument += value; remove => m_application.FamilyLoadedIntoDocument -= value; }

        public event EventHandler<ApplicationInitializedEventArgs> ApplicationInitialized { add => m_application.ApplicationInitialized += value; remove => m_application.ApplicationInitialized -= value; }
        /// <summary>
        /// Revit's ControlledApplication has no such method; here it lets the host raise
        /// DocumentOpened on the session's application.
        /// </summary>
        public void RaiseDocumentOpened(Document document) => m_application.RaiseDocumentOpened(document);
    }

    public class Application
    {
        public Application() { Controlled = new ControlledApplication(this); }
        public event EventHandler<DocumentOpeningEventArgs> DocumentOpening;
        public event EventHandler<DocumentOpenedEventArgs> DocumentOpened;
        public event EventHandler<DocumentClosingEventArgs> DocumentClosing;
        public event EventHandler<DocumentClosedEventArgs> DocumentClosed;
        public event EventHandler<DocumentSavingEventArgs> DocumentSaving;
        public event EventHandler<DocumentSavedEventArgs> DocumentSaved;
        public event EventHandler<DocumentSavingAsEventArgs> DocumentSavingAs;
        public event EventHandler<DocumentSavedAsEventArgs> DocumentSavedAs;
        public event EventHandler<DocumentPrintingEventArgs> DocumentPrinting;
        public event EventHandler<DocumentPrintedEventArgs> DocumentPrinted;
        public event EventHandler<DocumentChangedEventArgs> DocumentChanged;
        public event EventHandler<DocumentSynchronizingWithCentralEventArgs> DocumentSynchronizingWithCentral;
        public event EventHandler<DocumentSynchronizedWithCentralEventArgs> DocumentSynchronizedWithCentral;
        public event EventHandler<ViewPrintingEventArgs> ViewPrinting;
        public event EventHandler<ViewPrintedEventArgs> ViewPrinted;
        public event EventHandler<FileExportingEventArgs> FileExporting;
        public event EventHandler<FileExportedEventArgs> FileExported;
        public event EventHandler<FileImportingEventArgs> FileImporting;
        public event EventHandler<FileImportedEventArgs> FileImported;
        public event EventHandler<FamilyLoadedIntoDocumentEventArgs> FamilyLoadedIntoDocument;
        public event EventHandler<DocumentCreatingEventArgs> DocumentCreating;
        public event EventHandler<DocumentCreatedEventArgs> DocumentCreated;
        public event EventHandler<ApplicationInitializedEventArgs> ApplicationInitialized;

        /// <summary>The host's part: a document of the session was opened.</summary>
        public void RaiseDocumentOpened(Document document) => DocumentOpened?.Invoke(this, new DocumentOpenedEventArgs { Document = document });
        /// <summary>The host's part: the session has started.</summary>
        public void RaiseApplicationInitialized() => ApplicationInitialized?.Invoke(this, new ApplicationInitializedEventArgs());
        /// <summary>The host's part: a document is about to be opened.</summary>
        public bool RaiseDocumentOpening(string path)
        {
            var e = new DocumentOpeningEventArgs { PathName = path };
            DocumentOpening?.Invoke(this, e);
            return !e.IsCancelled();
        }
        /// <summary>The host's part: a document is being saved (before) and was saved (after).</summary>
        public void RaiseDocumentSaving(Document document) => DocumentSaving?.Invoke(this, new DocumentSavingEventArgs { Document = document });
        public void RaiseDocumentSaved(Document document) => DocumentSaved?.Invoke(this, new DocumentSavedEventArgs { Document = document });
        /// <summary>The host's part: a document is closing (before) and was closed (after).</summary>
        public void RaiseDocumentClosing(Document document) => DocumentClosing?.Invoke(this, new DocumentClosingEventArgs { Document = document, DocumentId = document.GetHashCode() });
        public void RaiseDocumentClosed(int documentId) => DocumentClosed?.Invoke(this, new DocumentClosedEventArgs { DocumentId = documentId });
        internal ControlledApplication Controlled { get; }
        /// <summary>
        /// A fixed default here, unlike Revit, which reports the version that is running;
        /// VersionName is fixed the same way.
        /// </summary>
        public string VersionNumber { get; set; } = "2020";
        public string VersionName { get; set; } = "Autodesk Revit 2020";
        /// <summary>The user of the session (the host's stand-in: the signed-in system user).</summary>
        public string Username { get; set; } = Environment.UserName;
        public string SharedParametersFilename { get; set; } = "";
        public DocumentSet Documents { get; } = new DocumentSet();
        /// <summary>The user signed in to the host's cloud services (none unless the host sets one).</summary>
        public string LoginUserId { get; set; } = "";
        public Autodesk.Revit.Creation.Application Create { get; } = new Autodesk.Revit.Creation.Application();

        /// <summary>Opens an existing file as a document of the session (its content is not read here).</summary>
        public Document OpenDocumentFile(string path)
        {
            if (!System.IO.File.Exists(path)) throw new Autodesk.Revit.Exceptions.FileNotFoundException(path);
            if (!RaiseDocumentOpening(path)) throw new Autodesk.Revit.Exceptions.OperationCanceledException(path);
            // IsFamilyDocument is decided by an .rfa extension alone, not by what the file holds
            // as in Revit.
            var document = new Document { PathName = path, Title = System.IO.Path.GetFileNameWithoutExtension(path), Application = this,
                IsFamilyDocument = string.Equals(System.IO.Path.GetExtension(path), ".rfa", StringComparison.OrdinalIgnoreCase) };
            document.ReadLinks(path);
            Documents.Insert(document);
            Controlled.RaiseDocumentOpened(document);
            return document;
        }

        /// <summary>
        /// The options are ignored, so nothing is detached from central, unlike Revit, which
        /// applies them when it opens the file.
        /// </summary>
        public Document OpenDocumentFile(ModelPath path, OpenOptions options) => OpenDocumentFile(ModelPathUtils.ConvertModelPathToUserVisiblePath(path));

        /// <summary>Opens the shared-parameter file named by SharedParametersFilename (its groups are kept in memory).</summary>
        public DefinitionFile OpenSharedParameterFile()
        {
            // An unnamed or missing file gives null. The DefinitionFile is kept per file name in a
            // static table that all Application objects share, and nothing is read from or written
            // to the file, unlike Revit, which keeps the groups in the file itself.
            if (string.IsNullOrEmpty(SharedParametersFilename) || !System.IO.File.Exists(SharedParametersFilename)) return null;
            lock (sharedFiles)
                return sharedFiles.TryGetValue(SharedParametersFilename, out var file) ? file
                    : sharedFiles[SharedParametersFilename] = new DefinitionFile();
        }
        static readonly Dictionary<string, DefinitionFile> sharedFiles = new Dictionary<string, DefinitionFile>();

        /// <summary>Opens an IFC file as a new document (its content is not read here).</summary>
        public Document OpenIFCDocument(string path, IFCImportOptions options)
        {
            // The options are ignored here, unlike Revit, which uses them to import the IFC file.
            if (!System.IO.File.Exists(path)) throw new Autodesk.Revit.Exceptions.FileNotFoundException(path);
            var document = new Document { Title = System.IO.Path.GetFileNameWithoutExtension(path), Application = this };
            Documents.Insert(document);
            return document;
        }
    }
}

namespace Autodesk.Revit.Creation
{
    public class Application
    {
        public CategorySet NewCategorySet() => new CategorySet();
        public InstanceBinding NewInstanceBinding(CategorySet categories) => new InstanceBinding(categories);
    }
}
