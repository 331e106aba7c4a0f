/*
 * Reads rows of a native DMS document data buffer and serves their values by row index.
 * ResultRow's constructor pulls numeric, string and GUID properties for one row through
 * UnsafeNativeMethods and derives a locked status from three of the numeric ones.
 * ProjectWiseGetVersionsResult answers each getter from a stored row.
 * ProjectWiseFindDocumentsResult keeps the native buffer and reads from it on every call, reusing
 * ResultRow's string and GUID readers so that absent values come back the same way in both
 * classes.
 */
using System;
using Bentley.Deliverables.Common;

namespace Bentley.Deliverables.Storage
{
    public partial struct ResultRow
    {
        /// <summary>The document's id in its project.</summary>
        public int m_documentId;

        /// <summary>The document's version number in its version chain.</summary>
        public int m_versionNo;

        /// <summary>Reads row <paramref name="index"/> of a document data buffer.</summary>
        internal unsafe ResultRow(void* buffer, uint index)
        {
            // The native buffer calls take a signed row index, so the uint is cast once here and
            // every read below uses it; an index above int.MaxValue becomes negative.
            int i = (int)index;
            m_projectId = UnsafeNativeMethods.aaApi_DmsDataBufferGetNumericProperty(buffer, (int)DocumentBufferProperty.ProjectId, i);
            m_documentId = UnsafeNativeMethods.aaApi_DmsDataBufferGetNumericProperty(buffer, (int)DocumentBufferProperty.DocumentId, i);
            m_versionNo = UnsafeNativeMethods.aaApi_DmsDataBufferGetNumericProperty(buffer, (int)DocumentBufferProperty.VersionNo, i);
            m_documentName = ReadString(buffer, DocumentBufferProperty.Name, i);
            m_fileName = ReadString(buffer, DocumentBufferProperty.FileName, i);
            m_version = ReadString(buffer, DocumentBufferProperty.Version, i);
            m_documentGuid = ReadGuid(buffer, DocumentBufferProperty.DocumentGuid, i);
            m_originalGuid = ReadGuid(buffer, DocumentBufferProperty.OriginalGuid, i);
            // Both satellite flags start false, since this constructor reads no satellite property
            // from the buffer.
            m_isSatelliteMaster = false;
            m_isSatelliteChild = false;
            // checked out (out to a user) by someone else: out for editing
            bool outToOther = 0 != UnsafeNativeMethods.aaApi_DmsDataBufferGetNumericProperty(buffer, (int)DocumentBufferProperty.OutToUserId, i)
                && 0 == UnsafeNativeMethods.aaApi_DmsDataBufferGetNumericProperty(buffer, (int)DocumentBufferProperty.IsOutToMe, i);
            // Final status takes precedence over a checkout. FinalStatus 3 with OutToUserId 7 and
            // IsOutToMe 0 gives FinalStatus. FinalStatus 0 with the same checkout gives
            // OutForEditing. FinalStatus 0 with IsOutToMe 1 gives Unlocked, because a document out
            // to the current user is not locked for them.
            m_lockedStatus = 0 != UnsafeNativeMethods.aaApi_DmsDataBufferGetNumericProperty(buffer, (int)DocumentBufferProperty.FinalStatus, i)
                ? DocumentLockedStatus.FinalStatus
                : outToOther ? DocumentLockedStatus.OutForEditing : DocumentLockedStatus.Unlocked;
        }

        /// <summary>
        /// Copies the native string into a managed one. A null pointer from the buffer gives null
        /// rather than an empty string, so callers of the name getters must allow null.
        /// </summary>
        internal static unsafe string ReadString(void* buffer, DocumentBufferProperty property, int index)
        {
            char* text = UnsafeNativeMethods.aaApi_DmsDataBufferGetStringProperty(buffer, (int)property, index);
            return null == text ? null : new string(text);
        }

        /// <summary>
        /// Copies the GUID out of native memory. A null pointer gives Guid.Empty, so an absent GUID
        /// and an all-zero GUID cannot be told apart.
        /// </summary>
        internal static unsafe Guid ReadGuid(void* buffer, DocumentBufferProperty property, int index)
        {
            Guid* guid = UnsafeNativeMethods.aaApi_DmsDataBufferGetGuidProperty(buffer, (int)property, index);
            return null == guid ? Guid.Empty : *guid;
        }
    }

    public partial class ProjectWiseGetVersionsResult
    {
        internal void Add(ResultRow row)
        {
            AddRow(row);
        }

        /// <summary>
        /// Each getter indexes the stored rows with the same cast. The values are the ones copied
        /// when the row was read, so later changes to the native buffer do not reach them.
        /// </summary>
        public virtual int GetProjectId(uint index) { return m_rows[(int)index].m_projectId; }

        public virtual string GetDocumentName(uint index) { return m_rows[(int)index].m_documentName; }

        public virtual string GetDocumentFileName(uint index) { return m_rows[(int)index].m_fileName; }

        public virtual Guid GetDocumentId(uint index) { return m_rows[(int)index].m_documentGuid; }

        public virtual Guid GetPrimaryDocumentId(uint index) { return m_rows[(int)index].m_originalGuid; }

        public virtual string GetVersionLabel(uint index) { return m_rows[(int)index].m_version; }

        public virtual bool IsSatelliteMaster(uint index) { return m_rows[(int)index].m_isSatelliteMaster; }

        public virtual bool IsSatelliteChild(uint index) { return m_rows[(int)index].m_isSatelliteChild; }

        public virtual DocumentLockedStatus GetLockedStatus(uint index) { return m_rows[(int)index].m_lockedStatus; }
    }

    public unsafe partial class ProjectWiseFindDocumentsResult
    {
        /// <summary>Takes the results of a document search (a document data buffer) and the columns it shows.</summary>
        internal ProjectWiseFindDocumentsResult(int results, _ItemPropertyReference* columns, int columnsSize)
        {
            // Memory from AllocHGlobal is not collected by the GC. It is released only through
            // Marshal.FreeHGlobal.
            m_items = (_FINDDOC_RESULTS*)System.Runtime.InteropServices.Marshal.AllocHGlobal(sizeof(_FINDDOC_RESULTS));
            // The results handle arrives as an int and is reinterpreted as the buffer's address,
            // so a zero handle becomes a null buffer.
            m_items->Buffer = (void*)(IntPtr)results;
            // With a null buffer, Count is set to 0 without calling the native count, so an empty
            // search needs no buffer.
            m_items->Count = null == m_items->Buffer ? 0 : UnsafeNativeMethods.aaApi_DmsDataBufferGetCount(m_items->Buffer);
            m_propertyToIndex = new System.Collections.Generic.Dictionary<uint, uint>();
            // Maps each column's property id to its position in columns. A property listed twice
            // keeps its later position, and columnsSize 0 leaves the map empty.
            for (int i = 0; i < columnsSize; ++i)
            {
                m_propertyToIndex[(uint)columns[i].PropertyId] = (uint)i;
            }
        }

        public virtual int GetProjectId(uint index)
        {
            // Reads numeric property 29 of the row straight from the native buffer rather than
            // through a column position.
            return GetLongProperty(index, 29);
        }

        /// <summary>
        /// Casts the raw property id to DocumentBufferProperty so that ResultRow's rule of null for
        /// an absent string applies here too.
        /// </summary>
        private string GetProperty(uint index, uint propertyId)
        {
            return ResultRow.ReadString(m_items->Buffer, (DocumentBufferProperty)propertyId, (int)index);
        }

        private Guid GetGuidProperty(uint index, uint propertyId)
        {
            return ResultRow.ReadGuid(m_items->Buffer, (DocumentBufferProperty)propertyId, (int)index);
        }

        /// <summary>
        /// Numeric reads go straight to the native call, using the same int cast of the row index
        /// as the other readers.
        /// </summary>
        private int GetLongProperty(uint index, uint propertyId)
        {
            return UnsafeNativeMethods.aaApi_DmsDataBufferGetNumericProperty(m_items->Buffer, (int)propertyId, (int)index);
        }
    }
}
