/*
 * Reads document identities and revisions through the DMS client's data buffers, and gives
 * fallback behaviour for a data source that has no environments or attribute tables.
 * SelectCurrentRevisionIds and SelectDocumentRevisions each select a buffer, turn its rows into
 * ResultRow values, and free the buffer in a finally block. The attribute sheet keeps the values
 * it is given in memory, but reports each save as failed (false or 0). The progress control takes
 * its shared lock only on the first step, guarded by m_obtainedLock.
 */
using System;
using System.Collections.Generic;
using Bentley.Deliverables.Common;

namespace Bentley.Deliverables.Storage
{
    unsafe partial class ProjectWiseApi
    {
        /// <summary>The environment of a project (0: none; the data source has no environments).</summary>
        public virtual int GetProjectEnvironmentId(int projectId)
        {
            int environmentId;
            // TryGetValue leaves environmentId at 0 on a miss, so a project missing from the map
            // looks the same as one mapped to 0.
            return m_environmentByProjectId.TryGetValue(projectId, out environmentId) ? environmentId : 0;
        }

        public virtual EnvironmentInfo SelectEnvironment(int environmentId)
        {
            return new EnvironmentInfo(environmentId);
        }

        public virtual IEnumerable<DocumentPrimaryRevision> SelectCurrentRevisionIds(List<Guid> documentIds)
        {
            var revisions = new List<DocumentPrimaryRevision>();
            foreach (Guid id in documentIds)
            {
                // The GUID is copied to a local because a foreach iteration variable cannot be
                // passed by ref to the native call.
                Guid guid = id;
                void* buffer = NativeMethods.aaApi_GUIDSelectDocumentDataBuffer(ref guid);
                // A null buffer means the GUID selected nothing; that id is left out of the result
                // instead of failing the whole call.
                if (null == buffer)
                {
                    continue;
                }
                try
                {
                    if (UnsafeNativeMethods.aaApi_DmsDataBufferGetCount(buffer) > 0)
                    {
                        var row = new ResultRow(buffer, 0);
                        // A document with an empty OriginalGuid is its own primary, so its own
                        // GUID is used; otherwise the original's GUID is the primary.
                        Guid primary = Guid.Empty == row.m_originalGuid ? row.m_documentGuid : row.m_originalGuid;
                        // The original's numeric id is read straight from row 0. A value of 0 or
                        // less means there is no original, and the document's own id is used
                        // instead.
                        int primaryId = UnsafeNativeMethods.aaApi_DmsDataBufferGetNumericProperty(buffer, (int)DocumentBufferProperty.OriginalId, 0);
                        revisions.Add(new DocumentPrimaryRevisionImplementation(row.m_documentGuid, primary, row.m_versionNo,
                            row.m_projectId, primaryId > 0 ? primaryId : row.m_documentId));
                    }
                }
                finally
                {
                    // The buffer is freed in finally, so it is released even if reading a row or
                    // building the revision throws.
                    UnsafeNativeMethods.aaApi_DmsDataBufferFree(buffer);
                }
            }
            return revisions;
        }

        private partial class DocumentPrimaryRevisionImplementation
        {
            /// <summary>
            /// Lists every version of this document. Each row becomes a revision that shares this
            /// object's PrimaryDocumentId and takes this document's id as its primary numeric id.
            /// </summary>
            internal override IEnumerable<DocumentPrimaryRevision> SelectDocumentRevisions()
            {
                var revisions = new List<DocumentPrimaryRevision>();
                void* buffer = NativeMethods.aaApi_SelectDocumentDataBufferVersions(m_projectId, m_documentId);
                if (null == buffer)
                {
                    // A null selection returns null rather than an empty list, so callers must
                    // tell "no buffer" apart from "no versions".
                    return null;
                }
                try
                {
                    int count = UnsafeNativeMethods.aaApi_DmsDataBufferGetCount(buffer);
                    for (int i = 0; i < count; ++i)
                    {
                        var row = new ResultRow(buffer, (uint)i);
                        revisions.Add(new DocumentPrimaryRevisionImplementation(row.m_documentGuid, PrimaryDocumentId, row.m_versionNo, row.m_projectId, m_documentId));
                    }
                }
                finally
                {
                    UnsafeNativeMethods.aaApi_DmsDataBufferFree(buffer);
                }
                return revisions;
            }
        }

        private partial class ProjectWiseDocumentList
        {
            // The document list is the DMS client's window; without the client there is no list to show a folder in.
            public bool LocateFolder(Guid projectId)
            {
                return IntPtr.Zero != m_documentList;
            }

            public bool SelectDocument(IDocumentForDisplay document)
            {
                return IntPtr.Zero != m_documentList;
            }
        }
    }

    public partial class ExceptionHandlerImpl
    {
        public void LogAndThrow(bool condition, string message, string parameterName)
        {
            // Throws only when condition is false, so callers pass the condition that must hold,
            // not the failure.
            if (!condition)
            {
                throw new ArgumentException(message, parameterName);
            }
        }
    }

    partial class DocumentAttributeSheet
    {
        /// <summary>Starts a sheet: no values set yet.</summary>
        public void Start()
        {
            // New dictionaries drop any values left from a previous sheet, so Start must run
            // before SetValue.
            m_requiredFieldValues = new Dictionary<int, string>();
            m_optionalFieldValues = new Dictionary<int, string>();
            // Diagnostics for this sheet follow the m_diagnosticsMode setting as it stands when
            // Start is called.
            m_enableDiagnostics = m_diagnosticsMode;
        }

        /// <summary>
        /// The flag chooses which map receives the value. Setting the same column twice keeps the
        /// last value, and the method returns true in every case.
        /// </summary>
        public bool SetValue(int columnId, string value, bool isRequired)
        {
            (isRequired ? m_requiredFieldValues : m_optionalFieldValues)[columnId] = value;
            return true;
        }

        // The data source has no attribute tables (no project has an environment): nothing can be saved in one.
        public bool SaveExisting()
        {
            return false;
        }

        /// <summary>
        /// Returns 0 because no sheet is created, in line with SaveExisting returning false.
        /// </summary>
        public int CreateNew(int projectId, int documentId)
        {
            return 0;
        }
    }

    /// <summary>A step of the progress: its name, size and what has been transferred.</summary>
    internal class ProgressStage
    {
        internal ProgressStage(string name, long totalSize)
        {
            Name = name;
            TotalSize = totalSize;
        }

        internal string Name { get; }

        internal long TotalSize { get; }
    }

    public unsafe partial class ProjectWiseProgressControl
    {
        /// <summary>Starts the next step; one step at a time holds the DMS client's progress control.</summary>
        public virtual Guid StartNextStep(string stageName, long totalSize)
        {
            // The lock is taken only on the first step; m_obtainedLock keeps later steps of the
            // same control from waiting on a lock it already holds.
            if (!m_obtainedLock)
            {
                m_lock.Wait();
                m_obtainedLock = true;
            }
            // The native progress handle is created once and reused for as long as m_hProgress
            // stays set.
            if (null == m_hProgress)
            {
                m_hProgress = NativeMethods.aaApi_ProgressControlCreate(null);
            }
            // The per-step counters restart at zero, so transfers are measured against this step's
            // totalSize.
            m_totalTransferred = 0;
            m_totalSize = totalSize;
            m_currentStageId = m_progressUI.StartNextStep(stageName, (ulong)totalSize);
            // The stage id comes from the UI and keys m_stages, so a repeated id replaces the
            // earlier stage's entry.
            m_stages[m_currentStageId] = new ProgressStage(stageName, totalSize);
            return m_currentStageId;
        }
    }
}
