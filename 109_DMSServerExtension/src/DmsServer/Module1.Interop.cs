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
    [DllImport(DmsServerApi)] internal static extern int aaApi_GetDatasourceName(char* name, int size);
    [DllImport(DmsServerApi)] internal static extern _DMSBUFFER* aaApi_SelectProjectDataBuffer(int parentId, int projectId);
    [DllImport(DmsServerApi)] internal static extern _DMSBUFFER* aaApi_SelectDocumentDataBuffer(int projectId, int documentId);
    [DllImport(DmsServerApi)] internal static extern int aaApi_DmsDataBufferGetCount(_DMSBUFFER* buffer);
    [DllImport(DmsServerApi)] internal static extern int aaApi_DmsDataBufferGetNumericProperty(_DMSBUFFER* buffer, int propertyId, int index);
    [DllImport(DmsServerApi)] internal static extern char* aaApi_DmsDataBufferGetStringProperty(_DMSBUFFER* buffer, int propertyId, int index);
    [DllImport(DmsServerApi)] internal static extern _GUID* aaApi_DmsDataBufferGetGuidProperty(_DMSBUFFER* buffer, int propertyId, int index);
    [DllImport(DmsServerApi)] internal static extern void aaApi_DmsDataBufferFree(_DMSBUFFER* buffer);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern int aaApi_CopyOutDocument(int projectId, int documentId, string workdir, char* outPath, int size);
    [DllImport(DmsServerApi)] internal static extern int aaApi_GetDocumentStoragePath(int projectId, int documentId, char* path, int size);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern int aaApi_NewDocumentVersion(int projectId, int documentId, string version);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern _DMSBUFFER* aaApi_SelectTable(string table);
    [DllImport(DmsServerApi)] internal static extern int aaApi_GetNumericSetting(int settingId);
    [DllImport(DmsServerApi)] internal static extern int aaApi_SetNumericSetting(int settingId, int value);
    [DllImport(DmsServerApi)] internal static extern int aaApi_GetStringSetting(int settingId, char* text, int size);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern int aaApi_ChangeUserPassword(string oldPassword, string newPassword);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern _DMSBUFFER* aaApi_SelectTableFiltered(string table, string filter);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern int aaApi_TableReplaceRow(string table, string key, string line);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern int aaApi_CreateProject(int parentId, string name, string description);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern int aaApi_ModifyProject(int projectId, string name, string description);
    [DllImport(DmsServerApi)] internal static extern int aaApi_DeleteProject(int projectId);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern int aaApi_CreateDocument(int projectId, string fileName, string name, string description, string localFile);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern int aaApi_ModifyDocument(int projectId, int documentId, string name, string description);
    [DllImport(DmsServerApi)] internal static extern int aaApi_DeleteDocument(int projectId, int documentId);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern char* aaApi_GetDocumentAttribute(int projectId, int documentId, string attribute);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern int aaApi_SetDocumentAttribute(int projectId, int documentId, string attribute, string value);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern int aaApi_CheckOutDocument(int projectId, int documentId, string workdir, char* outPath, int size);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern int aaApi_CheckInDocument(int projectId, int documentId, string localFile, int release);
    [DllImport(DmsServerApi)] internal static extern int aaApi_RemoveDocumentFile(int projectId, int documentId);
    [DllImport(DmsServerApi)] internal static extern void* aaOApi_FindClassPtrById(int classId);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern void* aaOApi_FindClassPtrByECName(string ecName);
    [DllImport(DmsServerApi)] internal static extern int aaOApi_GetClassId(void* odsClass);
    [DllImport(DmsServerApi)] internal static extern char* aaOApi_GetClassECName(void* odsClass);
    [DllImport(DmsServerApi)] internal static extern void* aaOApi_HrchyGetFirstChildPtr(void* odsClass);
    [DllImport(DmsServerApi)] internal static extern void* aaOApi_HrchyGetNextSiblingPtr(void* odsClass);
    [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern int aaApi_GetIconFile(string name, char* path, int size);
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

/// <summary>A growable native array of the find's pending rows (column values or their offsets).</summary>
public unsafe struct _FINDDOC_PENDING_COLUMNS
{
    public int* pData;
    public uint dwSize;
    public uint dwCapacity;
}

/// <summary>A growable native block of the find's pending text values.</summary>
public unsafe struct _FINDDOC_PENDING_DATA
{
    public char* pData;
    public uint dwSize;
    public uint dwCapacity;
}

/// <summary>One row that a document or item find hands back: where the item stands and the buffer row it is.</summary>
public unsafe struct _FINDDOC_RESULT
{
    public int lProjectId;
    public int lItemId;
    public _DMSBUFFER* hBuffer;
    public int iRow;
}

/// <summary>The rows of an item find.</summary>
public unsafe struct _FINDDOC_RESULTS
{
    public uint ulCount;
    public _FINDDOC_RESULT* pResults;
}

/// <summary>A column of an item find's results (16 bytes): the item type and environment it belongs to, the property id it holds.</summary>
public struct _ItemPropertyReference
{
    public int lItemType;
    public int lEnvironmentId;
    public int lPropertyId;
    public int lFlags;
}

/// <summary>A document of a set: its folder's id and its own.</summary>
public struct dms_docid_stc
{
    public int proj;
    public int item;
}

/// <summary>A column of an ODS custom view: the column it shows and how.</summary>
public unsafe struct odscustomviewitem
{
    public int col;
    public int displayType;
    /// <summary>The format of the category's name (ODS format: #attribute, @name or @"name").</summary>
    public char* col1Formula;
    /// <summary>For a category per instance: the ODS class whose related instances make the categories.</summary>
    public int lRelatedClassId;
}

/// <summary>A GUID as the DMS server hands it between processes.</summary>
public struct TRANSMITTEDGUID
{
    public _GUID guid;
}

/// <summary>The native allocator of the decompiled classes: blocks of unmanaged memory.</summary>
internal static unsafe class new_delete
{
    public static void* operator_new(uint size) => (void*)System.Runtime.InteropServices.Marshal.AllocHGlobal((int)size);

    public static void operator_delete(void* block)
    {
        if (null != block)
            System.Runtime.InteropServices.Marshal.FreeHGlobal((System.IntPtr)block);
    }

    public static void* operator_new_array(uint size) => operator_new(size);

    public static void operator_delete_array(void* block) => operator_delete(block);
}

/// <summary>The native map of a search join: property id to column index (its 12-byte header holds the map's number).</summary>
public struct fk
{
    public int id;
    public int size;
    public int reserved;
}

/// <summary>The base of the native map's tree, as its destructor takes it.</summary>
public struct fw
{
    public int id;
}

internal static unsafe partial class Module1
{
    private static readonly System.Collections.Generic.Dictionary<int, System.Collections.Generic.Dictionary<int, int>> s_maps =
        new System.Collections.Generic.Dictionary<int, System.Collections.Generic.Dictionary<int, int>>();
    private static int s_lastMap;

    internal static void* @new(uint size) => new_delete.operator_new(size);

    internal static void delete(void* block) => new_delete.operator_delete(block);

    /// <summary>Makes an empty map in the header given.</summary>
    internal static fk* InitPropertyMap(fk* map)
    {
        lock (s_maps)
        {
            map->id = ++s_lastMap;
            map->size = 0;
            s_maps[map->id] = new System.Collections.Generic.Dictionary<int, int>();
        }
        return map;
    }

    /// <summary>Frees the entries of a map.</summary>
    internal static void FreePropertyMapEntries(fw* map)
    {
        lock (s_maps)
            s_maps.Remove(map->id);
    }

    /// <summary>The entries of a map.</summary>
    internal static System.Collections.Generic.Dictionary<int, int> MapOf(fk* map)
    {
        lock (s_maps)
            return s_maps[map->id];
    }
}
