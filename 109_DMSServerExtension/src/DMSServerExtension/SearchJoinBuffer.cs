/*
 * Presents a single search result row through the IDmsBuffer interface instead of wrapping a
 * native DMS buffer. GetBuffer and the string and GUID accessors return null here, and GetCount
 * reports one row. The constructor allocates a native property map that is freed on Dispose or
 * finalization; the row pointer set by SetRow is only stored and never freed by this class.
 */
using System;

namespace DMSServerExtension
{
    using System;
    using System.CodeDom.Compiler;
    using System.Runtime.CompilerServices;
    using Bentley.ECSystem.Extensibility;

    /// <summary>
    /// Helper class to enable searchjoin property query
    /// </summary>
    [ECExtension]
    public unsafe partial class SearchJoinBuffer : IDmsBuffer, IDisposable
    {
        private fk* m_propIdToIndex;
        private _FINDDOC_RESULT* m_result;

        /// <summary>
        /// Allocates 12 bytes through Module1 and initializes them as the property map. The finally
        /// block deletes the raw allocation only if initialization threw, so a failed
        /// InitPropertyMap does not leak it. A null allocation leaves the map null, and the
        /// teardown methods then skip it.
        /// </summary>
        public SearchJoinBuffer()
        {
            fk* propIdToIndexPtr = (fk*)(Module1.@new(12u));
            bool constructed = false;
            fk* propIdToIndex;

            try
            {
                if (propIdToIndexPtr != null)
                {
                    propIdToIndex = Module1.InitPropertyMap(propIdToIndexPtr);
                }
                else
                {
                    propIdToIndex = null;
                }
                constructed = true;
            }
            finally
            {
                if (!constructed)
                {
                    Module1.delete((void*)propIdToIndexPtr);
                }
            }
            this.m_propIdToIndex = propIdToIndex;
            this.m_result = null;
        }

        ~SearchJoinBuffer()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Clearing the field after freeing means a repeated call finds null and frees nothing.
        /// </summary>
        private void DestroyPropertyMap()
        {
            fk* propIdToIndex = this.m_propIdToIndex;
            if (propIdToIndex != null)
            {
                Module1.FreePropertyMapEntries((fw*)propIdToIndex);
                Module1.delete((void*)propIdToIndex);
            }
            this.m_propIdToIndex = null;
        }

        private void FinalizePropertyMap()
        {
            fk* propIdToIndex = this.m_propIdToIndex;
            if (propIdToIndex != null)
            {
                Module1.FreePropertyMapEntries((fw*)propIdToIndex);
                Module1.delete((void*)propIdToIndex);
            }
            this.m_propIdToIndex = null;
        }

        public virtual _DMSBUFFER* GetBuffer()
        {
            return null;
        }

        /// <summary>
        /// One because this buffer exposes just the row given to SetRow.
        /// </summary>
        public virtual uint GetCount()
        {
            return 1;
        }

        public virtual char* GetStringProperty(int lPropId, uint ulIdx)
        {
            return null;
        }

        public virtual _GUID* GetGuidProperty(int lPropId, uint ulIdx)
        {
            return null;
        }

        /// <summary>
        /// The pointer is stored as is, so the caller must keep the row alive while it is read
        /// through this buffer.
        /// </summary>
        public void SetRow(_FINDDOC_RESULT* result)
        {
            this.m_result = result;
        }

        /// <summary>
        /// Both paths free the property map identically; only the method name differs.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                DestroyPropertyMap();
            }
            else
            {
                FinalizePropertyMap();
            }
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
