/*
 * Wraps native data buffers that hold rows of properties addressed by property id and row index.
 * BufferHandle owns the raw pointer and frees it once; a null pointer is accepted as an empty
 * result when the native last error is NOT_FOUND or None. Subclasses override FreeHandle and
 * GetSize for other native set kinds, so Length and Dispose keep working for them. Buffer adds
 * selection by SelectType and typed getters that throw InvalidOperationException once the handle
 * is null.
 */
using System;
using System.Runtime.ConstrainedExecution;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using Microsoft.Win32.SafeHandles;
using static ProjectWise.NativeMethods;

namespace ProjectWise
{
    public class BufferHandle
    {
        protected unsafe void* Handle;

        /// <summary>
        /// With a null handle, NOT_FOUND or None yields an empty buffer whose Length is 0; any
        /// other last error throws PwException built from that error.
        /// </summary>
        private protected unsafe BufferHandle(void* handle)
        {
            if (null == handle)
            {
                ErrorCode code = Error.GetLast();
                switch (code)
                {
                    case ErrorCode.NOT_FOUND:
                    case ErrorCode.None:
                        {
                            break;
                        }
                    default:
                        {
                            throw new PwException();
                        }
                }

            }
            Handle = handle;
        }

        private protected virtual unsafe void FreeHandle()
        {
            aaApi_DmsDataBufferFree(Handle);
        }

        private protected virtual unsafe uint GetSize()
        {
            return (uint)aaApi_DmsDataBufferGetCount(Handle);
        }

        /// <summary>
        /// A null handle reports 0 without a native call, so empty or released buffers can be
        /// looped over safely.
        /// </summary>
        public unsafe uint Length
        {
            get
            {
                if (null == Handle)
                {
                    return 0;
                }
                else
                {
                    return GetSize();
                }
            }
        }

        /// <summary>
        /// The handle is nulled after freeing, so repeated disposal frees it only once and later
        /// getters throw InvalidOperationException.
        /// </summary>
        private unsafe void releaseResources()
        {
            {
                if (null != Handle)
                {
                    FreeHandle();
                    Handle = null;
                }
            }
        }

        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose(bool fromUserCode)
        {
            releaseResources();
            
        }

    }

    public partial class Buffer : BufferHandle
    {
        /// <summary>
        /// Each value matches the Buffer.Type member of the same name, for example Project is 18 in
        /// both enums.
        /// </summary>
        private protected enum SelectType
        {
            UserList = 1, Application = 2, Environment = 44, User = 27,
            Table = 25, Group = 11,
            UserWithLogin = 93, WorkspaceProfile = 66, GUI = 40, Workflow = 29, Storage = 24, State = 23,
            RunTimeValue = 20, Project = 18, Datasource = 8, Department = 6
        }

        public enum Type
        {
            AccessControl = 0, Associations = 3, CheckoutLocation = 4, Column = 5,
            Department = 6, Document = 7, Datasource = 8, WorkflowMembers = 9, Extension = 10,
            UserList = 1, Application = 2, Group = 11, GroupMember = 12, Notice = 13, NoticeUser = 14, NoticeGroup = 15, NoticeFolder = 16,
            NoticeFolderMember = 17, Project = 18, RunTimeValue = 20, Set = 21, SubProject = 22, State = 23,
            Storage = 24, Table = 25, DBTableList = 26, User = 27, Version = 28, Workflow = 29, SQLSelect = 32,
            Link = 33, LinkData = 34, EnvAttrDef = 38, EnvAttrGUIDef = 39, GUI = 40, EvalList = 41,
            EnvTriggerDef = 42, EnvCodeRsrv = 43, Environment = 44, EnvCodeDef = 45, UserListMember = 47, AccessUser = 49,
            CustomHierarchy = 50, CustomHierarchyMember = 51, UserLink = 53, DataSourceServers = 57, SQuery = 59,
            SQueryCriteria = 60, WorkspaceProfile = 66, UserWorkspaceProfile = 67, ReferenceInfo = 68, ModelInfo = 69,
            NestedReferencesInfo = 72, SpatialLocation = 73, SpatialSRSList = 74, SpatialSRSInfo = 77,
            FileTypeAssociation = 78, ApplicationAction = 79, PropertyValue = 82, Property = 81, PropertySet = 80,
            Thumbnail = 83, ApplicationIcon = 84, View = 85, ViewColumns = 86, ProjectResources = 87, WebViewer = 88,
            MWPConfigBlock = 89, MWPVariable = 90, SpatialObjectLocation = 91, ConnectedUser = 92, UserWithLogin = 93,
            AuditConfig = 95, AuditActionConfig = 96, RenditionServiceEnum = 98, MIMEAssociation = 99, Blob = 100, ProjectProperty = 101
        }

        private protected unsafe Buffer(void* handle) : base(handle)
        {
        }

        /// <summary>
        /// Passes the enum's int value to the native select; the pointer returned goes to the
        /// constructor, which applies the null-handle rules.
        /// </summary>
        private protected static unsafe void* Select(SelectType dmsBufferType)
        {
            return aaApi_DmsDataBufferSelect((int)dmsBufferType);
        }

        /// <summary>
        /// The uint row index is cast to int for the native call; the getters below follow the same
        /// pattern for other value kinds.
        /// </summary>
        protected unsafe int GetNumericProperty(int propertyId, uint index)
        {
            void* pBuffer = Handle;
            if (null == pBuffer) { throw new InvalidOperationException(); }
            return aaApi_DmsDataBufferGetNumericProperty(pBuffer, propertyId, (int)index);
        }

        protected unsafe ulong GetUint64Property(int propertyId, uint index)
        {
            void* pBuffer = Handle;
            if (null == pBuffer) { throw new InvalidOperationException(); }
            return aaApi_DmsDataBufferGetUint64Property(pBuffer, propertyId, (int)index);
        }

        protected unsafe string GetStringProperty(int propertyId, uint index)
        {
            void* pBuffer = Handle;
            if (null == pBuffer) { throw new InvalidOperationException(); }
            // Copies the native null-terminated character string into a managed string.
            return new String(aaApi_DmsDataBufferGetStringProperty(pBuffer, propertyId, (int)index));
        }

        protected unsafe Guid GetGuidProperty(int propertyId, uint index)
        {
            void* pBuffer = Handle;
            if (null == pBuffer) { throw new InvalidOperationException(); }
            // Converts the native GUID pointer to a managed Guid through UnsafeHelpers.ToGuid.
            return UnsafeHelpers.ToGuid(aaApi_DmsDataBufferGetGuidProperty(pBuffer, propertyId, (int)index));
        }
    }
}
