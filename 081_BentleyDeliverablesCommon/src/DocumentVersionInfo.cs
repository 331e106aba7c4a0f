using System;
using System.Security;
using System.Security.Permissions;

namespace Bentley.Deliverables.Common
{
    /// <summary>
    /// Minimal information about a document version.
    /// </summary>
    [SecuritySafeCritical]
    public class DocumentVersionInfo
    {
        /// <summary>   Gets the Project Id of the project this document version belongs to. </summary>
        ///
        /// <value> The Project Id of the project this document version belongs to. </value>
        public int ProjectId { get; }

        /// <summary>   Gets the unique identifier (GUID) of the primary document. </summary>
        ///
        /// <value> The Document Id from ProjectWise. </value>
        public Guid PrimaryDocumentId { get; }

        /// <summary>   Gets the Guid of the Project. </summary>
        ///
        /// <value> The Guid of the Project. </value>
        public Guid ProjectGuid { get; }

        /// <summary>   Gets the locked status of the document. </summary>
        ///
        /// <value> The locked status of the document. </value>
        public DocumentLockedStatus LockedStatus { get; }

        public DocumentVersionInfo(int projectId, Guid primaryDocumentId, Guid projectGuid, DocumentLockedStatus lockedStatus)
        {
            this.ProjectId = projectId;
            this.PrimaryDocumentId = primaryDocumentId;
            this.ProjectGuid = projectGuid;
            this.LockedStatus = lockedStatus;
        }
    }
}
