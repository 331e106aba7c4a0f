using System;

namespace Bentley.Deliverables.Common
{
    internal class CreatedDocument
    {
        internal bool IsSuccess { get; } = false;
        internal Guid DocumentGuid { get; } = Guid.Empty;
        internal int DocumentId { get; } = -1;
        internal int AttributeId { get; } = -1;
        internal ProjectWiseErrorCategory Error { get; }

        /// <summary>
        /// Error Constructor.
        /// </summary>
        ///
        /// <param name="error">    The error. </param>
        internal CreatedDocument(ProjectWiseErrorCategory error)
        {
            IsSuccess = false;
            Error = error;
        }

        /// <summary>
        /// Success constructor.
        /// </summary>
        ///
        /// <param name="documentGuid"> The DocumentGuid of the Document. </param>
        /// <param name="documentId">   The DocumentId of the Document. </param>
        /// <param name="attributeId">  The AtttributeId of the Document. </param>
        internal CreatedDocument(Guid documentGuid, int documentId, int attributeId)
        {
            IsSuccess = true;
            DocumentGuid = documentGuid;
            DocumentId = documentId;
            AttributeId = attributeId;
        }
    }
}
