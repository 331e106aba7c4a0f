namespace Bentley.Deliverables.Common
{
    using System;

    internal abstract class DocumentPrimaryRevision
    {
        /// <summary>    Initializes a new instance of the <see cref="DocumentPrimaryRevision"/> class. </summary>
        ///
        /// <param name="documentId">   Original unique identifier of the document. </param>
        /// <param name="originalId">   Unique identifier of the original. </param>
        /// <param name="revision">     The revision. </param>
        internal DocumentPrimaryRevision(Guid documentId, Guid originalId, int revision)
        {
            DocumentId = documentId;
            PrimaryDocumentId = originalId;
            Revision = revision;
        }

        /// <summary>    Gets the document identifier. </summary>
        ///
        /// <value>    The original unique identifier of the document. </value>
        internal Guid DocumentId { get; }

        /// <summary>    Gets the revision. </summary>
        ///
        /// <value>    The revision. </value>
        internal int Revision { get; }

        /// <summary>    Gets the identifier of the primary document. </summary>
        ///
        /// <value>    The identifier of the primary document. </value>
        internal Guid PrimaryDocumentId { get; }

        /// <summary>    Select document revisions. </summary>
        ///
        /// <returns>    An enumerator that allows foreach to be used to process the document revisions. </returns>
        abstract internal System.Collections.Generic.IEnumerable<DocumentPrimaryRevision> SelectDocumentRevisions();
    }
}
