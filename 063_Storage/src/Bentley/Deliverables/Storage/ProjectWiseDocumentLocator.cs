using System;
using System.Collections.Generic;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.Support;

namespace Bentley.Deliverables.Storage
{
    /// <summary>
    /// Simple ProjectWise document locator.
    /// </summary>
    public class ProjectWiseDocumentLocator
    {
        private IProjectWiseStorage m_api;

        /// <summary>
        /// The factory method.
        /// </summary>
        public static ProjectWiseDocumentLocator Create()
        {
            ProjectWiseDocumentLocator locator = new ProjectWiseDocumentLocator();
            locator.m_api = new ProjectWiseApi();
            return locator;
        }
        
        /// <summary>
        /// Locate a set of documents in ProjectWise using the given project id and a list of documents.
        /// </summary>
        /// <param name="projectId">the project id</param>
        /// <param name="documents">the shortforms of the document to locate</param>
        /// <returns>true if the locate succeeded, false otherwise</returns>
        private bool LocateDocuments(Guid projectId, List<IDocumentForDisplay> documents, bool highlightDocuments)
        {
            IProjectWiseDocumentList list = m_api.FindDocumentList();

            if (null == list)
                return false;

            if (list.LocateFolder(projectId))
            {
                if (null == documents)
                    return false;

                if (highlightDocuments)
                {
                    bool documentFound = false;
                    foreach (IDocumentForDisplay document in documents)
                    {
                        documentFound |= list.SelectDocument(document);
                    }

                    return documentFound;
                }
                return true;
            }

            return false;
        }
    }
}
