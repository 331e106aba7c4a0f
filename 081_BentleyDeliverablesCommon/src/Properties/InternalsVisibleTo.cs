using System.Runtime.CompilerServices;

// The storage implements the internal contracts (IProjectWiseStorage, DocumentPrimaryRevision, IDocumentAttributeSheet).
[assembly: InternalsVisibleTo("Bentley.Deliverables.Storage")]
