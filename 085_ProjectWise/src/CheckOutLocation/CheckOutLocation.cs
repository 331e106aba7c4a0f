/*
 * Reads check-out location records from a native check-out set. Buffer overrides freeing and
 * counting with the set-specific native calls, so the inherited Length and Dispose apply to this
 * kind of handle. Its private getters read one property per row index, and public wrappers give
 * each property a typed form. Properties is a per-row view that reads lazily from a shared Buffer,
 * so that buffer must stay undisposed while the view is used; otherwise the getters throw
 * InvalidOperationException.
 */
using System;
using static ProjectWise.NativeMethods;

namespace ProjectWise.CheckOutLocation
{
    public sealed class Buffer : BufferHandle
    {
        /// <summary>
        /// A null handle is handled by the base constructor: it becomes empty on NOT_FOUND or None
        /// and throws otherwise.
        /// </summary>
        internal unsafe Buffer(void* handle) : base(handle)
        {
        }

        /// <summary>
        /// Called by the base release code only when the handle is non-null, so it always receives
        /// a live set.
        /// </summary>
        private protected sealed override unsafe void FreeHandle()
        {
            aaApi_FreeChklSet(Handle);
        }
        
        private protected sealed override unsafe uint GetSize()
        {
            return (uint)aaApi_GetChklSetItemCount(Handle);
        }

        /// <summary>
        /// These getters mirror the ones on ProjectWise.Buffer, but they call the check-out set
        /// functions, because this class derives directly from BufferHandle.
        /// </summary>
        private unsafe int GetNumericProperty(int propertyId, uint index)
        {
            void* pChkl = Handle;
            if (null == pChkl) { throw new InvalidOperationException(); }
            return aaApi_GetChklSetNumericProperty(pChkl, propertyId, (int)index);
        }

        private unsafe string GetStringProperty(int propertyId, uint index)
        {
            void* pChkl = Handle;
            if (null == pChkl) { throw new InvalidOperationException(); }
            return new String(aaApi_GetChklSetStringProperty(pChkl, propertyId, (int)index));
        }

        private unsafe Guid GetGuidProperty(int propertyId, uint index)
        {
            void* pChkl = Handle;
            if (null == pChkl) { throw new InvalidOperationException(); }
            return UnsafeHelpers.ToGuid(aaApi_GetChklSetGuidProperty(pChkl, propertyId, (int)index));
        }

        public Int32 GetProjectId(uint ulIdx)
        {
            return GetNumericProperty((int)Property.ProjectId, ulIdx);
        }

        public Int32 GetDocumentId(uint ulIdx)
        {
            return GetNumericProperty((int)Property.DocumentId, ulIdx);
        }

        public Int32 GetSetId(uint ulIdx)
        {
            return GetNumericProperty((int)Property.SetId, ulIdx);
        }

        public String GetRemoteHostName(uint ulIdx)
        {
            return GetStringProperty((int)Property.RemoteHostName, ulIdx);
        }

        public String GetRemoteDirectory(uint ulIdx)
        {
            return GetStringProperty((int)Property.RemoteDirectory, ulIdx);
        }

        public String GetRemoteFileName(uint ulIdx)
        {
            return GetStringProperty((int)Property.RemoteFileName, ulIdx);
        }

        public String GetLocalHostName(uint ulIdx)
        {
            return GetStringProperty((int)Property.LocalHostName, ulIdx);
        }

        public String GetLocalDirectory(uint ulIdx)
        {
            return GetStringProperty((int)Property.LocalDirectory, ulIdx);
        }

        public String GetLocalFileName(uint ulIdx)
        {
            return GetStringProperty((int)Property.LocalFileName, ulIdx);
        }

        public String GetLocalFileRevision(uint ulIdx)
        { 
            return GetStringProperty((int)Property.LocalFileRevision, ulIdx);
        }

        public String GetFileMimeType(uint ulIdx)
        {
            return GetStringProperty((int)Property.FileMimeType, ulIdx);
        }

        public Guid GetDocumentGuid(uint ulIdx)
        {
            return GetGuidProperty((int)Property.DocumentGuid, ulIdx);
        }

        public CheckOutLocation.Type GetCheckoutType(uint ulIdx)
        {
            // The raw integer is cast unchecked, so values not defined in CheckOutLocation.Type
            // pass through as they are.
            return (CheckOutLocation.Type)GetNumericProperty((int)Property.CheckoutType, ulIdx);
        }

        /// <summary>
        /// Property ids passed to the native getters; the values are not contiguous.
        /// </summary>
        public enum Property
        {
            ProjectId = 1, DocumentId = 2, SetId = 3, CheckoutType = 4,
            RemoteHostName = 10, RemoteDirectory = 11, RemoteFileName = 12,
            LocalHostName = 13, LocalDirectory = 14, LocalFileName = 15, 
            LocalFileRevision = 16, FileMimeType = 17, DocumentGuid = 20
        }
    }

    /// <summary>
    /// Holds only the datasource, the buffer and a row index; every property goes to the buffer on
    /// each access, so nothing is cached.
    /// </summary>
    public class Properties
    {
        private readonly Buffer Buff;
        private readonly uint Idx;
        private readonly Datasource Ds;

        internal Properties(Datasource ds, Buffer buffer, uint idx)
        {
            Ds = ds;
            Buff = buffer;
            Idx = idx;
        }

        public ProjectId Project
        {
            get
            {
                // Turns the row's local numeric project id into a ProjectId through the owning
                // datasource's Projects helper.
                return Ds.Projects.MakeFromLocalId(Buff.GetProjectId(Idx));
            }
        }

        public DocumentId Document
        {
            get
            {
                // Builds the DocumentId from the row's document GUID, not from its numeric
                // DocumentId.
                return new DocumentId(Buff.GetDocumentGuid(Idx));
            }
        }

        public int SetId
        {
            get
            {
                return Buff.GetSetId(Idx);
            }
        }

        public string RemoteHostName
        {
            get
            {
                return Buff.GetRemoteHostName(Idx);
            }
        }

        public string RemoteDirectory
        {
            get
            {
                return Buff.GetRemoteDirectory(Idx);
            }
        }

        public string RemoteFileName
        {
            get
            {
                return Buff.GetRemoteFileName(Idx);
            }
        }

        public string LocalHostName
        {
            get
            {
                return Buff.GetLocalHostName(Idx);
            }
        }

        public string LocalDirectory
        {
            get
            {
                return Buff.GetLocalDirectory(Idx);
            }
        }

        public string LocalFileName
        {
            get
            {
                return Buff.GetLocalFileName(Idx);
            }
        }

        public string LocalFileRevision
        {
            get
            {
                return Buff.GetLocalFileRevision(Idx);
            }
        }

        public string FileMimeType
        {
            get
            {
                return Buff.GetFileMimeType(Idx);
            }
        }

        public Type CheckoutType
        {
            get
            {
                return Buff.GetCheckoutType(Idx);
            }
        }
    }
}
