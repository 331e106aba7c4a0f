// Stand-in for the CAD host's API (RevitAPI): attributes, exceptions and event arguments the add-ins name.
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
    public class OperationCanceledException : ApplicationException
    {
        public OperationCanceledException() { }
        public OperationCanceledException(string message) : base(message) { }
    }
}

namespace Autodesk.Revit.DB.Events
{
    using Autodesk.Revit.DB;

    public enum RevitAPIEventStatus { Cancelled = -1, Succeeded = 0, Failed = 1 }

    public class RevitAPIEventArgs : EventArgs
    {
        public bool Cancellable { get; protected set; }
    }

    public class RevitAPIPreEventArgs : RevitAPIEventArgs
    {
        public RevitAPIPreEventArgs() { Cancellable = true; }
        public bool IsCancelled() => cancelled;
        public void Cancel() { cancelled = true; }
        bool cancelled;
    }

    public class RevitAPIPostEventArgs : RevitAPIEventArgs
    {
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
        public DocumentType DocumentType { get; set; }
    }
    public class ApplicationInitializedEventArgs : RevitAPIEventArgs { }
    public class DocumentOpenedEventArgs : RevitAPIPostDocEventArgs { }
    public class DocumentCreatingEventArgs : RevitAPIPreEventArgs
    {
        public DocumentType DocumentType { get; set; }
        public string Template { get; set; }
    }
    public class DocumentCreatedEventArgs : RevitAPIPostDocEventArgs { }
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
        public bool IsSavingAsMasterFile { get; set; }
    }
    public class DocumentSavedAsEventArgs : RevitAPIPostDocEventArgs
    {
        public string OriginalPath { get; set; }
        public bool IsSavingAsMasterFile { get; set; }
    }
    public class DocumentPrintingEventArgs : RevitAPIPreDocEventArgs { }
    public class DocumentPrintedEventArgs : RevitAPIPostDocEventArgs { }
    public class DocumentSynchronizingWithCentralEventArgs : RevitAPIPreDocEventArgs
    {
        public string Location { get; set; }
        public string Comments { get; set; }
    }
    public class DocumentSynchronizedWithCentralEventArgs : RevitAPIPostDocEventArgs { }
    public class DocumentChangedEventArgs : RevitAPIEventArgs
    {
        public Document Document { get; set; }
        public System.Collections.Generic.ICollection<ElementId> GetAddedElementIds() => new System.Collections.Generic.List<ElementId>();
        public System.Collections.Generic.ICollection<ElementId> GetDeletedElementIds() => new System.Collections.Generic.List<ElementId>();
        public System.Collections.Generic.ICollection<ElementId> GetModifiedElementIds() => new System.Collections.Generic.List<ElementId>();
    }
    public class ViewPrintingEventArgs : RevitAPIPreDocEventArgs
    {
        public View View { get; set; }
    }
    public class ViewPrintedEventArgs : RevitAPIPostDocEventArgs
    {
        public View View { get; set; }
        public int Index { get; set; }
        public int TotalViews { get; set; }
    }
    public class FileExportingEventArgs : RevitAPIPreDocEventArgs
    {
        public string Path { get; set; }
        public string Format { get; set; }
    }
    public class FileExportedEventArgs : RevitAPIPostDocEventArgs
    {
        public string Path { get; set; }
        public string Format { get; set; }
    }
    public class FileImportingEventArgs : RevitAPIPreDocEventArgs
    {
        public string Path { get; set; }
        public string Format { get; set; }
    }
    public class FileImportedEventArgs : RevitAPIPostDocEventArgs
    {
        public string Path { get; set; }
        public string Format { get; set; }
        public ElementId ImportedInstanceId { get; set; }
    }
    public class FamilyLoadedIntoDocumentEventArgs : RevitAPIPostDocEventArgs
    {
        public string FamilyName { get; set; }
        public string FamilyPath { get; set; }
        public ElementId NewFamilyId { get; set; }
        public ElementId OriginalFamilyId { get; set; }
    }
}
