// The DMS server API functions that the extension's managed classes call (their declarations stood in the decompiled
// Module1, which stays out), with the library they belong to: the DMS server API (stand-in: stubs/native/dmssrv).
// The native layouts below are the handles those functions hand out.
using System.Runtime.InteropServices;

/// <summary>A data buffer of the DMS server API (rows of numbered columns).</summary>
public struct _DMSBUFFER
{
}

/// <summary>A GUID as the DMS server API lays it out.</summary>
[StructLayout(LayoutKind.Sequential)]
public struct _GUID
{
    public uint Data1;
    public ushort Data2;
    public ushort Data3;
    public unsafe fixed byte Data4[8];
}

internal static unsafe partial class Module1
{
    private const string DmsServerApi = "dmssrv";

    [DllImport(DmsServerApi)] internal static extern int aaApi_Initialize(int flags);
    [DllImport(DmsServerApi)] internal static extern void aaApi_Uninitialize();
    [DllImport(DmsServerApi)] internal static extern void aaApi_UninitializeLogging();
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern System.IntPtr aaApi_Login(string datasource, string user, string password);
    [DllImport(DmsServerApi)] internal static extern int aaApi_Logout(System.IntPtr session);
    [DllImport(DmsServerApi)] internal static extern _DMSBUFFER* aaApi_SelectProjectDataBuffer(int parentId, int projectId);
    [DllImport(DmsServerApi)] internal static extern _DMSBUFFER* aaApi_SelectDocumentDataBuffer(int projectId, int documentId);
    [DllImport(DmsServerApi)] internal static extern int aaApi_DmsDataBufferGetCount(_DMSBUFFER* buffer);
    [DllImport(DmsServerApi)] internal static extern int aaApi_DmsDataBufferGetNumericProperty(_DMSBUFFER* buffer, int propertyId, int index);
    [DllImport(DmsServerApi)] internal static extern char* aaApi_DmsDataBufferGetStringProperty(_DMSBUFFER* buffer, int propertyId, int index);
    [DllImport(DmsServerApi)] internal static extern _GUID* aaApi_DmsDataBufferGetGuidProperty(_DMSBUFFER* buffer, int propertyId, int index);
    [DllImport(DmsServerApi)] internal static extern void aaApi_DmsDataBufferFree(_DMSBUFFER* buffer);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern int aaApi_CopyOutDocument(int projectId, int documentId, string workdir, char* outPath, int size);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern int aaApi_NewDocumentVersion(int projectId, int documentId, string version);
    [DllImport(DmsServerApi)] internal static extern void* dmsChklSetCreate();
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern int dmsChklSetAdd(void* set, int projectId, int documentId, string localPath, int type);
    [DllImport(DmsServerApi)] internal static extern int dmsChklSetGetCount(void* set);
    [DllImport(DmsServerApi)] internal static extern int dmsChklSetGetProjectId(void* set, int row);
    [DllImport(DmsServerApi)] internal static extern int dmsChklSetGetDocumentId(void* set, int row);
    [DllImport(DmsServerApi)] internal static extern int dmsChklSetGetCheckOutType(void* set, int row);
    [DllImport(DmsServerApi)] internal static extern _GUID* dmsChklSetGetDocumentGuid(void* set, int row);
    [DllImport(DmsServerApi)] internal static extern char* dmsChklSetGetLocalDirectory(void* set, int row);
    [DllImport(DmsServerApi)] internal static extern char* dmsChklSetGetLocalFileName(void* set, int row);
    [DllImport(DmsServerApi)] internal static extern char* dmsChklSetGetLocalSubDirectoryPart(void* set, int row);
    [DllImport(DmsServerApi)] internal static extern void dmsChklSetFree(void* set);
}
