// Stand-in for the CAD host's API (RevitAPI, Autodesk.Revit.ApplicationServices): the session's open documents and
// the application events, raised by the host's stand-in (examples/RevitHost) through the Raise* members.
using System;
using System.Collections;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace Autodesk.Revit.DB
{
    public class DocumentSet : IEnumerable
    {
        readonly List<Document> items = new List<Document>();
        public void Insert(Document document) { if (!items.Contains(document)) items.Add(document); }
        internal void Remove(Document document) { items.Remove(document); }
        public int Size => items.Count;
        public bool IsEmpty => items.Count == 0;
        public IEnumerator GetEnumerator() => new List<Document>(items).GetEnumerator();
        public DocumentSetIterator ForwardIterator() => new DocumentSetIterator(items);
    }

    public class DocumentSetIterator
    {
        readonly List<Document> items;
        int index = -1;
        internal DocumentSetIterator(List<Document> items) { this.items = new List<Document>(items); }
        public bool MoveNext() => ++index < items.Count;
        public object Current => items[index];
        public void Reset() { index = -1; }
    }
}

namespace Autodesk.Revit.ApplicationServices
{
    public enum ProductType { Unknown, Revit, MEP, Structure, Architecture, LT }

    public class ControlledApplication
    {
        public string VersionNumber { get; set; } = "2020";
        public string VersionName { get; set; } = "2020";
        public string VersionBuild { get; set; } = "20200101_0000(x64)";
        public string SubVersionNumber { get; set; } = "2020";
        public ProductType Product { get; set; } = ProductType.Revit;
        public string Language { get; set; } = "English_USA";
        public string SharedParametersFilename { get; set; } = "";
        public string CurrentUsersDataFolderPath { get; set; } = System.IO.Path.GetTempPath();

        public event EventHandler<DocumentOpeningEventArgs> DocumentOpening;
        public event EventHandler<DocumentOpenedEventArgs> DocumentOpened;
        public event EventHandler<DocumentCreatingEventArgs> DocumentCreating;
        public event EventHandler<DocumentCreatedEventArgs> DocumentCreated;
        public event EventHandler<ApplicationInitializedEventArgs> ApplicationInitialized;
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

        /// <summary>The host's part: raise an event to the add-ins.</summary>
        public void RaiseDocumentOpened(Document document) => DocumentOpened?.Invoke(this, new DocumentOpenedEventArgs { Document = document });
        public void RaiseDocumentCreated(Document document) => DocumentCreated?.Invoke(this, new DocumentCreatedEventArgs { Document = document });
        public void RaiseApplicationInitialized() => ApplicationInitialized?.Invoke(this, new ApplicationInitializedEventArgs());
        public void RaiseDocumentOpening(string path) => DocumentOpening?.Invoke(this, new DocumentOpeningEventArgs { PathName = path });
        public void RaiseDocumentClosing(Document document) => DocumentClosing?.Invoke(this, new DocumentClosingEventArgs { Document = document });
        public void RaiseDocumentClosed(int documentId) => DocumentClosed?.Invoke(this, new DocumentClosedEventArgs { DocumentId = documentId });
        public void RaiseDocumentSaving(Document document) => DocumentSaving?.Invoke(this, new DocumentSavingEventArgs { Document = document });
        public void RaiseDocumentSaved(Document document) => DocumentSaved?.Invoke(this, new DocumentSavedEventArgs { Document = document });
        public void RaiseDocumentSavingAs(Document document, string path) => DocumentSavingAs?.Invoke(this, new DocumentSavingAsEventArgs { Document = document, PathName = path });
        public void RaiseDocumentSavedAs(Document document, string originalPath) => DocumentSavedAs?.Invoke(this, new DocumentSavedAsEventArgs { Document = document, OriginalPath = originalPath });
        public void RaiseViewPrinted(Document document, View view) => ViewPrinted?.Invoke(this, new ViewPrintedEventArgs { Document = document, View = view });
        public void RaiseFileExported(Document document, string path, string format) => FileExported?.Invoke(this, new FileExportedEventArgs { Document = document, Path = path, Format = format });
        public void RaiseDocumentSynchronizingWithCentral(Document document) => DocumentSynchronizingWithCentral?.Invoke(this, new DocumentSynchronizingWithCentralEventArgs { Document = document });
        public void RaiseDocumentSynchronizedWithCentral(Document document) => DocumentSynchronizedWithCentral?.Invoke(this, new DocumentSynchronizedWithCentralEventArgs { Document = document });
    }

    public class Application : ControlledApplication
    {
        public DocumentSet Documents { get; } = new DocumentSet();
        public string Username { get; set; } = Environment.UserName;
        /// <summary>The user signed in to the host's cloud services (none unless the host's stand-in sets one).</summary>
        public string LoginUserId { get; set; } = "";
        public Autodesk.Revit.Creation.Application Create { get; } = new Autodesk.Revit.Creation.Application();

        /// <summary>Opens the shared-parameter file named by SharedParametersFilename (kept in memory by name).</summary>
        public DefinitionFile OpenSharedParameterFile()
        {
            if (string.IsNullOrEmpty(SharedParametersFilename) || !System.IO.File.Exists(SharedParametersFilename)) return null;
            lock (sharedFiles)
                return sharedFiles.TryGetValue(SharedParametersFilename, out var file) ? file
                    : sharedFiles[SharedParametersFilename] = new DefinitionFile { Filename = SharedParametersFilename };
        }
        static readonly Dictionary<string, DefinitionFile> sharedFiles = new Dictionary<string, DefinitionFile>();

        /// <summary>Opens an IFC file as a new document (its content is not read here).</summary>
        public Document OpenIFCDocument(string path, IFCImportOptions options)
        {
            if (!System.IO.File.Exists(path)) throw new Autodesk.Revit.Exceptions.FileNotFoundException(path);
            var document = new Document { Title = System.IO.Path.GetFileNameWithoutExtension(path), Application = this };
            Documents.Insert(document);
            return document;
        }

        public Document OpenDocumentFile(string path)
        {
            if (!System.IO.File.Exists(path)) throw new Autodesk.Revit.Exceptions.ArgumentException("The file does not exist: " + path);
            var document = new Document { PathName = path, Title = System.IO.Path.GetFileNameWithoutExtension(path), Application = this,
                IsFamilyDocument = string.Equals(System.IO.Path.GetExtension(path), ".rfa", StringComparison.OrdinalIgnoreCase) };
            Documents.Insert(document);
            RaiseDocumentOpened(document);
            return document;
        }

        public Document OpenDocumentFile(ModelPath path, OpenOptions options) => OpenDocumentFile(ModelPathUtils.ConvertModelPathToUserVisiblePath(path));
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

namespace Autodesk.Revit.DB
{
    public class OpenOptions
    {
        public bool Audit { get; set; }
        public bool AllowOpeningLocalByWrongUser { get; set; }
        public DetachFromCentralOption DetachFromCentralOption { get; set; }
        WorksetConfiguration worksets;
        public void SetOpenWorksetsConfiguration(WorksetConfiguration configuration) { worksets = configuration; }
        public WorksetConfiguration GetOpenWorksetsConfiguration() => worksets;
    }

    public enum DetachFromCentralOption { DoNotDetach, DetachAndPreserveWorksets, DetachAndDiscardWorksets, ClearTransmittedSaveAsNewCentral }
    public enum WorksetConfigurationOption { OpenAllWorksets, CloseAllWorksets, OpenLastViewed }

    public class WorksetConfiguration
    {
        public WorksetConfiguration() { }
        public WorksetConfiguration(WorksetConfigurationOption option) { Option = option; }
        public WorksetConfigurationOption Option { get; }
    }
}
