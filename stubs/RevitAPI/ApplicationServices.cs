// Stand-in for the CAD host's API (RevitAPI, Autodesk.Revit.ApplicationServices and .Creation): the session's open
// documents, opening files, shared parameter files and the application events (raised by the host).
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

        /// <summary>The host's part: a document of the session was opened.</summary>
        public void RaiseDocumentOpened(Document document) => DocumentOpened?.Invoke(this, new DocumentOpenedEventArgs { Document = document });
    }

    public class Application
    {
        public Application() { Controlled = new ControlledApplication(this); }
        internal ControlledApplication Controlled { get; }
        public string VersionNumber { get; set; } = "2020";
        public string VersionName { get; set; } = "Autodesk Revit 2020";
        public string SharedParametersFilename { get; set; } = "";
        public DocumentSet Documents { get; } = new DocumentSet();
        /// <summary>The user signed in to the host's cloud services (none unless the host sets one).</summary>
        public string LoginUserId { get; set; } = "";
        public Autodesk.Revit.Creation.Application Create { get; } = new Autodesk.Revit.Creation.Application();

        /// <summary>Opens an existing file as a document of the session (its content is not read here).</summary>
        public Document OpenDocumentFile(string path)
        {
            if (!System.IO.File.Exists(path)) throw new Autodesk.Revit.Exceptions.FileNotFoundException(path);
            var document = new Document { PathName = path, Title = System.IO.Path.GetFileNameWithoutExtension(path), Application = this,
                IsFamilyDocument = string.Equals(System.IO.Path.GetExtension(path), ".rfa", StringComparison.OrdinalIgnoreCase) };
            Documents.Insert(document);
            Controlled.RaiseDocumentOpened(document);
            return document;
        }

        public Document OpenDocumentFile(ModelPath path, OpenOptions options) => OpenDocumentFile(ModelPathUtils.ConvertModelPathToUserVisiblePath(path));

        /// <summary>Opens the shared-parameter file named by SharedParametersFilename (its groups are kept in memory).</summary>
        public DefinitionFile OpenSharedParameterFile()
        {
            if (string.IsNullOrEmpty(SharedParametersFilename) || !System.IO.File.Exists(SharedParametersFilename)) return null;
            lock (sharedFiles)
                return sharedFiles.TryGetValue(SharedParametersFilename, out var file) ? file
                    : sharedFiles[SharedParametersFilename] = new DefinitionFile();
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
