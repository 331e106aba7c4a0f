using System;
using System.Security.Permissions;
using System.Collections.Generic;
using Bentley.Deliverables.Common;

namespace Bentley.Deliverables.Storage
{
    /// <summary>
    /// Resolves document revisions to specific document ids.
    /// </summary>
    public class DocumentRevisionResolver
    {
        private IProjectWiseStorage m_api;
        private IEnumerable<Guid> m_boundDocumentIds;
        private bool m_forgetMissing;
        private bool m_cacheInitialized;
        private Dictionary<Guid, DocumentPrimaryRevision> m_cache;

        /// <summary>
        /// The factory method.
        /// </summary>
        /// <param name="boundDocumentIds">The bound document IDs</param>
        /// <param name="forgetMissing">Set this to true in order to get Guid.Empty if a document or a revision could not be resolved</param>
        public static DocumentRevisionResolver Create(IEnumerable<Guid> boundDocumentIds, bool forgetMissing)
        {
            // initialize m_api
            DocumentRevisionResolver resolver = new DocumentRevisionResolver(boundDocumentIds, forgetMissing);
            resolver.m_api = new ProjectWiseApi();
            return resolver;
        }

        /// <summary>
        /// Resolves a given document, revision pair to a specific DocumentId.
        /// </summary>
        /// <param name="document">the primary document revision</param>
        /// <param name="revision">the desired revision</param>
        /// <returns>the document guid, Guid.Empty if not found and ForgetMissing is true, the given document guid otherwise</returns>
        private Guid Resolve
            (DocumentPrimaryRevision document, int revision)
        {
            if ((document.Revision != revision) &&
                (document.DocumentId == document.PrimaryDocumentId))
            {
                var revisions = document.SelectDocumentRevisions();

                // sanity check this; standalone documents may not have revisions...
                if (null == revisions)
                {
                    return (m_forgetMissing == false) ? document.DocumentId : Guid.Empty;
                }

                foreach (DocumentPrimaryRevision other in revisions)
                {
                    if (other.Revision == revision)
                    {
                        return other.DocumentId;
                    }
                }

                return (m_forgetMissing == false) ? document.DocumentId : Guid.Empty;
            }

            return document.DocumentId;
        }


        /// <summary>
        /// Resolves DocumentId, revision pair to a specific DocumentId.
        /// </summary>
        /// <param name="documentId">the document guid</param>
        /// <param name="revision">the desired revision</param>
        /// <returns>the document guid, Guid.Empty if not found and ForgetMissing is true, the given document guid otherwise</returns>
        public Guid Resolve(Guid documentId, int revision)
        {
            DocumentPrimaryRevision document = SelectCurrentRevisionId(documentId);

            if (null == document)
                return (m_forgetMissing == false) ? documentId : Guid.Empty;

            return Resolve(document, revision);
        }

        internal DocumentRevisionResolver(IEnumerable<Guid> boundDocumentIds, bool forgetMissing)
        {
            m_boundDocumentIds = boundDocumentIds;
            m_forgetMissing = forgetMissing;
            m_cacheInitialized = false;
            m_cache = new Dictionary<Guid, DocumentPrimaryRevision>();
        }

        internal bool ForgetMissing { get { return m_forgetMissing; } }


        /// <summary>
        /// Gets basic (primary id, current revision) data for a document
        /// </summary>
        /// <param name="documentId">the document guid</param>
        /// <returns>the document revision info</returns>
        private DocumentPrimaryRevision SelectCurrentRevisionId(Guid documentId)
        {
            DocumentPrimaryRevision document = null;
            
            if (m_cache.TryGetValue(documentId, out document))
                return document; // already in cache

            if (!m_cacheInitialized)
            {
                // perform single API call to initialize the cache with a bunch of responses
                IEnumerable<Guid> forCacheInitialization = m_boundDocumentIds;

                // need the conditional because we can't call constructor with a null argument
                if (null != forCacheInitialization)
                {
                    IEnumerable<DocumentPrimaryRevision> responses =
                        m_api.SelectCurrentRevisionIds(new List<Guid>(forCacheInitialization));

                    if (null != responses)
                    {
                        foreach (DocumentPrimaryRevision response in responses)
                        {
                            Guid qidx = response.DocumentId;
                            m_cache[qidx] = response;
                        }
                    }
                }

                m_cacheInitialized = true;

                if (m_cache.TryGetValue(documentId, out document))
                    return document; // got it
            }
            // perform a single API query anyway: inverse relationships can only be derived from bound docs
            var result = m_api.SelectCurrentRevisionIds(new List<Guid>(new Guid[] { documentId }));
            document = null;
            foreach (DocumentPrimaryRevision response in result)
            {
                Guid qidx = response.DocumentId;
                m_cache[qidx] = response;

                if (response.DocumentId == documentId)
                    document = response;
            }

            return document;
        }

        /// <summary>
        /// Handles the document not found issue.
        /// </summary>
        /// <param name="documentId">the guid that cannot be resolved</param>
        /// <returns>Empty if ForgetMissing, the passed value otherwise</returns>
        private Guid HandleNotFound(Guid documentId)
        {
            return (m_forgetMissing == false) ? documentId : Guid.Empty;
        }
    }
}
