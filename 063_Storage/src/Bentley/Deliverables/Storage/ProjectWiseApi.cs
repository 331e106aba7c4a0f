/*
 * Serves as the ProjectWise storage access point. It hands out attribute sheets that have already
 * been started, and empty document lists. It turns the native API's last error id into a
 * ProjectWiseErrorCategory. It also declares nested holder types that pair the public GUID
 * identities of documents and projects with the integer ids used on the native side.
 */
using System;
using System.Security.Permissions;
using System.Collections.Generic;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.Exceptions;

namespace Bentley.Deliverables.Storage
{
    partial class ProjectWiseApi : IProjectWiseStorage
    {
        private Dictionary<int, int> m_environmentByProjectId =
            new Dictionary<int, int>();

        public virtual IDocumentAttributeSheet CreateAttributeSheet(int tableId, int attributeId, string fileName)
        {
            DocumentAttributeSheet sheet =
                new DocumentAttributeSheet(tableId, attributeId, fileName);
            // Start runs before the sheet is returned, so callers get a started sheet. A null
            // fileName makes the constructor put the sheet into diagnostics mode.
            sheet.Start();
            return sheet;
        }

        public virtual IProjectWiseDocumentList FindDocumentList()
        {
            return new ProjectWiseDocumentList();
        }

        private ProjectWiseErrorCategory ExtractErrorCategory()
        {
            // The category is derived from whatever error id the native layer reports as its last
            // one, so it only describes a failure when called right after that failing call.
            int errorIdCode = UnsafeNativeMethods.aaApi_GetLastErrorId();

            if (50001 == errorIdCode)
                return ProjectWiseErrorCategory.FileNotFound;
            else if (58040 == errorIdCode)
                return ProjectWiseErrorCategory.InsufficientRights;
            else if (58028 == errorIdCode)
                return ProjectWiseErrorCategory.ObjectLocked;
            else if (58057 == errorIdCode)
                return ProjectWiseErrorCategory.StringTooLong;
            else if (58015 == errorIdCode)
                return ProjectWiseErrorCategory.ServerUnavailable;
            else if (58085 == errorIdCode)
                return ProjectWiseErrorCategory.DatabaseUnavailable;
            else if (50000 == errorIdCode)
                return ProjectWiseErrorCategory.DatabaseConflict;

            // Any id not listed above falls through to Unspecified, and that includes zero.
            return ProjectWiseErrorCategory.Unspecified;
        }
        
        private partial class ProjectWiseDocumentList : IProjectWiseDocumentList
        {
            private IntPtr m_documentList;

            public ProjectWiseDocumentList()
            {
                // IntPtr.Zero means no native list handle is held yet.
                m_documentList = IntPtr.Zero;
            }
        }
        
        private partial class DocumentPrimaryRevisionImplementation : DocumentPrimaryRevision
        {
            private int m_projectId;
            private int m_documentId;

            /// <summary>
            /// The GUIDs and revision go to the base type, while the integer project id and primary
            /// document id are kept here for native lookups.
            /// </summary>
            public DocumentPrimaryRevisionImplementation(Guid documentGuid, Guid originalGuid,
                int revision, int projectId, int primaryDocumentId)
                :
                base(documentGuid, originalGuid, revision)
            {
                m_projectId         = projectId;
                m_documentId        = primaryDocumentId;
            }
        }

        private class DocumentForDisplay : IDocumentForDisplay
        {
            private Guid m_id;
            private Guid m_projectGuid;
            public int m_projectId;
            public int m_documentId;
            public int m_attributeId;

            public virtual Guid Id { get { return m_id; } }

            public virtual Guid ProjectId { get { return m_projectGuid; } }

            /// <summary>
            /// Only the two GUIDs are exposed through the interface properties. The integer
            /// project, document and attribute ids are reachable only through the public fields.
            /// </summary>
            public DocumentForDisplay(Guid id, Guid projectGuid, int projectId, int documentId, int attributeId)
            {
                m_id = id;
                m_projectGuid = projectGuid;
                m_projectId = projectId;
                m_documentId = documentId;
                m_attributeId = attributeId;
            }
        }
    }
}
