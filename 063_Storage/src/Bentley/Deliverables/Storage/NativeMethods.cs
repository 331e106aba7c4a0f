/*
 * Declares the entry points into the dmscli library that the storage classes call, together with
 * enums and structs for the numeric property ids, setting ids and record layouts those calls use.
 * The selection calls return a native data buffer pointer, which is null when nothing was
 * selected. The callers in this document read such a buffer row by row through UnsafeNativeMethods
 * and then release it with aaApi_DmsDataBufferFree. ProjectWiseFolder.EnsureFolder wraps
 * subproject creation in a single call.
 */
using System;
using System.Runtime.InteropServices;

namespace Bentley.Deliverables.Storage
{
    /// <summary>The DMS client functions (dmscli) that the storage calls.</summary>
    internal static unsafe class NativeMethods
    {
        /// <summary>
        /// Both classes bind to the same library name, and on Windows the loader appends .dll when
        /// it searches for the library.
        /// </summary>
        private const string Dll = "dmscli";

        /// <summary>
        /// CharSet.Unicode makes the string parameters marshal as UTF-16. The char* results are raw
        /// pointers, which the marshaller neither copies nor frees.
        /// </summary>
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern int aaApi_SelectAllApplications();
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern int aaApi_GetApplicationId(int index);
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern char* aaApi_GetApplicationStringProperty(int propertyId, int index);
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern int aaApi_SelectAllDepartments();
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern int aaApi_GetDepartmentId(int index);
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern char* aaApi_GetDepartmentStringProperty(int propertyId, int index);
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern int aaApi_GetUserNumericSetting(int settingId);
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern int aaApi_SetDocumentFinalStatus(int projectId, int documentId, int set, int comment);
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern int aaApi_GetLastErrorId();
        /// <summary>
        /// The progress control is an opaque handle: it is created here, reset between objects, and
        /// released by aaApi_ProgressControlDestroy.
        /// </summary>
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern void* aaApi_ProgressControlCreate(void* parameters);
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern void aaApi_ProgressControlResetForNextObject(void* progress);
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern void aaApi_ProgressControlDestroy(void* progress);
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern int aaApi_CreateSubProject(int parentId, string name);
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern int aaApi_CreateDocumentFromFile(int projectId, string fileName, string name, string version, string localFile);
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern int aaApi_NewDocumentVersionFromFile(int projectId, int documentId, string version, string localFile);
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern int aaApi_ChangeDocumentFile(int projectId, int documentId, string localFile);
        /// <summary>
        /// ids is marked [Out] so that the native writes into the AADocItem array are copied back.
        /// TryGetInternalId passes a count of 1 with one-element arrays.
        /// </summary>
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern int aaApi_GetDocumentIdsByGUIDs(int count, Guid[] guids, [Out] AADocItem[] ids);
        /// <summary>
        /// These three selections each return a data buffer pointer, or null when nothing is
        /// selected, and the callers in this document free each buffer after reading it.
        /// </summary>
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern void* aaApi_SelectDocumentDataBuffer(int projectId, int documentId);
        /// <summary>
        /// The GUID is passed by reference, so callers hand it a local variable.
        /// </summary>
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern void* aaApi_GUIDSelectDocumentDataBuffer(ref Guid documentGuid);
        [DllImport(Dll, CharSet = CharSet.Unicode)] internal static extern void* aaApi_SelectDocumentDataBufferVersions(int projectId, int documentId);

        /// <summary>Frees what the storage allocated for a native result.</summary>
        internal static void delete(void* pointer, uint size)
        {
            // The pointer is released with Marshal.FreeHGlobal, which pairs with memory obtained
            // from Marshal.AllocHGlobal.
            Marshal.FreeHGlobal((IntPtr)pointer);
        }
    }

    /// <summary>The DMS client's data buffer and error functions (dmscli).</summary>
    internal static unsafe class UnsafeNativeMethods
    {
        /// <summary>
        /// No CharSet is set here; this class takes no string parameters, and its string reads come
        /// back as raw char* pointers.
        /// </summary>
        private const string Dll = "dmscli";

        [DllImport(Dll)] internal static extern int aaApi_GetLastErrorId();
        /// <summary>
        /// A buffer's rows are indexed from 0 to count - 1, and each property getter takes that row
        /// index as its last argument.
        /// </summary>
        [DllImport(Dll)] internal static extern int aaApi_DmsDataBufferGetCount(void* buffer);
        [DllImport(Dll)] internal static extern int aaApi_DmsDataBufferGetNumericProperty(void* buffer, int propertyId, int index);
        [DllImport(Dll)] internal static extern char* aaApi_DmsDataBufferGetStringProperty(void* buffer, int propertyId, int index);
        [DllImport(Dll)] internal static extern Guid* aaApi_DmsDataBufferGetGuidProperty(void* buffer, int propertyId, int index);
        [DllImport(Dll)] internal static extern void aaApi_DmsDataBufferFree(void* buffer);
    }

    /// <summary>User settings of the DMS client (aaApi_GetUserNumericSetting).</summary>
    internal enum UserSetting
    {
        CanLockDocuments = 212,
    }

    /// <summary>String properties of an application.</summary>
    internal enum ApplicationProperty
    {
        Name = 2,
        Description = 3,
    }

    /// <summary>String properties of a department.</summary>
    internal enum DepartmentProperty
    {
        Name = 2,
        Symbol = 3,
    }

    /// <summary>Properties of a document data buffer row.</summary>
    internal enum DocumentBufferProperty
    {
        /// <summary>
        /// The values are the client's numeric property ids and are cast to int at each call, so
        /// they must match the library exactly.
        /// </summary>
        DocumentId = 1,
        VersionNo = 2,
        OutToUserId = 6,
        OriginalId = 18,
        IsOutToMe = 19,
        Name = 20,
        FileName = 21,
        Version = 23,
        ProjectId = 29,
        FinalStatus = 35,
        DocumentGuid = 47,
        OriginalGuid = 49,
    }

    /// <summary>The results of a document search: their count and the data buffer that holds them.</summary>
    [StructLayout(LayoutKind.Sequential)]
    internal unsafe struct _FINDDOC_RESULTS
    {
        /// <summary>
        /// Sequential layout keeps the fields in declaration order so that the struct matches the
        /// native record. Buffer is an untyped pointer to the data buffer.
        /// </summary>
        internal int Count;
        internal void* Buffer;
    }

    /// <summary>The head of a document search: whether it is sorted, and its results.</summary>
    [StructLayout(LayoutKind.Sequential)]
    internal struct FindDocumentsHeader
    {
        /// <summary>
        /// sbyte is a one-byte flag; under default sequential packing, Results then starts at
        /// offset 4.
        /// </summary>
        internal sbyte Sorted;
        internal int Results;
    }

    /// <summary>A column of a document search: the property it shows.</summary>
    [StructLayout(LayoutKind.Sequential)]
    internal struct _ItemPropertyReference
    {
        internal int PropertyId;
    }

    public sealed partial class ProjectWiseFolder
    {
        /// <summary>Returns the id of the sub-folder name of parentId, made where it is missing (0 on failure).</summary>
        public static int EnsureFolder(int parentId, string name)
        {
            return NativeMethods.aaApi_CreateSubProject(parentId, name);
        }
    }
}
