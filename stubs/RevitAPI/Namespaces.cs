// Stand-in for the CAD host's API (RevitAPI): command attributes, exceptions and event arguments the add-ins name.
using System;

namespace Autodesk.Revit.Attributes
{
    public enum TransactionMode { Automatic, Manual, ReadOnly }
    public enum RegenerationOption { Automatic, Manual }
    public enum JournalingMode { UsingCommandData, NoCommandData }

    [AttributeUsage(AttributeTargets.Class)]
    public class TransactionAttribute : Attribute
    {
        public TransactionAttribute(TransactionMode mode) { Mode = mode; }
        public TransactionMode Mode { get; }
    }

    [AttributeUsage(AttributeTargets.Class)]
    public class RegenerationAttribute : Attribute
    {
        public RegenerationAttribute(RegenerationOption option) { Option = option; }
        public RegenerationOption Option { get; }
    }

    [AttributeUsage(AttributeTargets.Class)]
    public class JournalingAttribute : Attribute
    {
        public JournalingAttribute(JournalingMode mode) { Mode = mode; }
        public JournalingMode Mode { get; }
    }
}

namespace Autodesk.Revit.Exceptions
{
    public class ApplicationException : System.ApplicationException
    {
        public ApplicationException() { }
        public ApplicationException(string message) : base(message) { }
    }
    public class InvalidOperationException : ApplicationException
    {
        public InvalidOperationException() { }
        public InvalidOperationException(string message) : base(message) { }
    }
    public class ArgumentException : ApplicationException
    {
        public ArgumentException() { }
        public ArgumentException(string message) : base(message) { }
    }
}

namespace Autodesk.Revit.DB.Events
{
    using Autodesk.Revit.DB;

    public enum RevitAPIEventStatus { Cancelled = -1, Succeeded = 0, Failed = 1 }

    public class RevitAPIEventArgs : EventArgs { }
    public class RevitAPIPreEventArgs : RevitAPIEventArgs
    {
        bool cancelled;
        /// <summary>
        /// Fixed at true here for every pre-event, and Cancel never checks it; in Revit,
        /// Cancellable depends on the event and not every pre-event can be cancelled.
        /// </summary>
        public bool Cancellable => true;
        public void Cancel() { cancelled = true; }
        public bool IsCancelled() => cancelled;
    }
    public class RevitAPIPostEventArgs : RevitAPIEventArgs
    {
        /// <summary>
        /// Status, like the Document and PathName properties of these arguments, can be set here;
        /// in Revit these properties are read-only.
        /// </summary>
        public RevitAPIEventStatus Status { get; set; }
    }
    public class RevitAPIPreDocEventArgs : RevitAPIPreEventArgs
    {
        public Document Document { get; set; }
    }
    public class RevitAPIPostDocEventArgs : RevitAPIPostEventArgs
    {
        public Document Document { get; set; }
    }

    public class DocumentOpeningEventArgs : RevitAPIPreEventArgs
    {
        public string PathName { get; set; }
    }
    public class DocumentOpenedEventArgs : RevitAPIPostDocEventArgs { }
    public class DocumentClosingEventArgs : RevitAPIPreDocEventArgs
    {
        public int DocumentId { get; set; }
    }
    public class DocumentClosedEventArgs : RevitAPIPostEventArgs
    {
        public int DocumentId { get; set; }
    }
    public class DocumentSavingEventArgs : RevitAPIPreDocEventArgs { }
    public class DocumentSavedEventArgs : RevitAPIPostDocEventArgs { }
    public class DocumentSavingAsEventArgs : RevitAPIPreDocEventArgs
    {
        public string PathName { get; set; }
    }
    public class DocumentSavedAsEventArgs : RevitAPIPostDocEventArgs { }
    public class DocumentPrintingEventArgs : RevitAPIPreDocEventArgs { }
    public class DocumentPrintedEventArgs : RevitAPIPostDocEventArgs { }
    /// <summary>
    /// Carries nothing here; in Revit these arguments give the document and the ids of the elements
    /// added, deleted and modified.
    /// </summary>
    public class DocumentChangedEventArgs : RevitAPIEventArgs { }
    public class ViewPrintingEventArgs : RevitAPIPreDocEventArgs { }
    public class ViewPrintedEventArgs : RevitAPIPostDocEventArgs
    {
        public View View { get; set; }
        public int TotalViews { get; set; }
    }
    public class FileExportingEventArgs : RevitAPIPreDocEventArgs { }
    public class FileExportedEventArgs : RevitAPIPostDocEventArgs { }
    public class FileImportingEventArgs : RevitAPIPreDocEventArgs { }
    public class FileImportedEventArgs : RevitAPIPostDocEventArgs { }
    public class FamilyLoadedIntoDocumentEventArgs : RevitAPIPostDocEventArgs { }
}

namespace Autodesk.Revit.DB.Events
{
    public class DocumentSynchronizingWithCentralEventArgs : RevitAPIPreDocEventArgs { }
    public class DocumentSynchronizedWithCentralEventArgs : RevitAPIPostDocEventArgs { }
    public enum DocumentType { Project, Family, Template, Other }
    public class DocumentCreatingEventArgs : RevitAPIPreEventArgs
    {
        public DocumentType DocumentType { get; set; }
        public string Template { get; set; }
    }
    public class DocumentCreatedEventArgs : RevitAPIPostDocEventArgs { }
    public class ApplicationInitializedEventArgs : RevitAPIPostEventArgs { }
}


// Namespaces the add-ins name in usings only.
namespace Autodesk.Revit.DB.Structure { internal class NamespaceMarker { } }
namespace Autodesk.Revit.DB.ExtensibleStorage { internal class NamespaceMarker { } }
namespace Autodesk.Revit.DB.ExternalService { internal class NamespaceMarker { } }
