using System;
using System.Runtime.InteropServices;

/// <summary>
/// The native entry points and helpers that the managed classes of the DMS client plug-in call. The decompiled native
/// module (Module1.cs) stays out of the build; these are its declarations that the managed code needs, with their
/// library named (the DMS client API, dmscli), and the helpers whose bodies were native, written against them.
/// </summary>
internal static unsafe partial class Module1
{
    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern void* aaApi_GetActiveDatasource();

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern char* aaApi_SqlSelectGetData(int row, int column);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern int aaApi_SelectProject(int projectId);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern char* aaApi_GetProjectStringProperty(int propertyId, int index);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern int aaApi_GetUserNumericSetting(int settingId);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern int aaApi_LoginDlgExt(void* parentWindow, char* title, uint flags, char* datasource, char* user,
                                                 char* password, char* schema, void* reserved);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern int aaApi_LogoutByHandle(void* datasource);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern int aaApi_Initialize(uint loadLastDatasource);

    /// <summary>The designer pane that the DMS client attached (native: the pane root of the client's window, a handle's
    /// object), so that the helpers load where the pane's WPF panels cannot.</summary>
    private static object s_designerPane;

    /// <summary>Whether the designer pane sits docked in the DMS client's window.</summary>
    private static bool s_designerAttached = true;

    internal static ObbeRix.DesignerPane GetDesignPaneObject()
    {
        return (ObbeRix.DesignerPane)s_designerPane;
    }

    internal static void SetDesignPaneObject(ObbeRix.DesignerPane pane)
    {
        s_designerPane = pane;
    }

    internal static void AttachDesignerWnd()
    {
        s_designerAttached = true;
    }

    internal static void DettachDesignerWnd()
    {
        s_designerAttached = false;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsDesignerWndAttached()
    {
        return s_designerAttached && null != s_designerPane;
    }

    /// <summary>A native GUID as a boxed System.Guid.</summary>
    internal static ValueType BoxGuid(_GUID* guid)
    {
        return *(Guid*)guid;
    }

    /// <summary>The node id of a model block below the block <paramref name="baseNodeID"/>.</summary>
    internal static string getModelNodeId(string baseNodeID, int modelID)
    {
        return baseNodeID + "|Model:" + modelID;
    }
}

/// <summary>The DMS client API functions that the repository adapter calls.</summary>
internal static unsafe class PWUtil_Globals
{
    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern void* aaApi_GetActiveDatasource();

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern char* aaApi_GetLastErrorMessage();

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern char* aaApi_GetLastErrorDetail();

    [DllImport("dmscli")]
    internal static extern int aaApi_GetLastErrorId();

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern char* aaApi_DmsDataBufferGetStringProperty(IntPtr buffer, int propertyId, int index);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern int aaApi_DmsDataBufferGetNumericProperty(IntPtr buffer, int propertyId, int index);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern Guid* aaApi_DmsDataBufferGetGuidProperty(IntPtr buffer, int propertyId, int index);

    [DllImport("dmscli")]
    internal static extern int aaApi_DmsDataBufferGetCount(IntPtr buffer);

    [DllImport("dmscli")]
    internal static extern void aaApi_DmsDataBufferFree(IntPtr buffer);

    [DllImport("dmscli")]
    internal static extern IntPtr aaApi_DmsDataBufferSelect(int type);

    [DllImport("dmscli")]
    internal static extern IntPtr aaApi_SelectUserDataBufferById(int userId);

    [DllImport("dmscli")]
    internal static extern int aaApi_GetCurrentUserId();

    [DllImport("dmscli")]
    internal static extern IntPtr aaApi_GUIDSelectProjectDataBuffer(ref Guid projectGuid);

    [DllImport("dmscli")]
    internal static extern IntPtr aaApi_SelectProjectDataBuffer(int parentId);

    [DllImport("dmscli")]
    internal static extern IntPtr aaApi_GUIDSelectDocumentDataBuffer(ref Guid documentGuid);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern IntPtr aaApi_GUIDSelectDocumentDataBufferByNameProp(ref Guid projectGuid, string fileName, string name,
                                                                               string description, string version);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern IntPtr aaApi_SelectDocumentDataBuffer(int projectId, int documentId);

    [DllImport("dmscli")]
    internal static extern int aaApi_GUIDSelectDocument(ref Guid documentGuid);

    [DllImport("dmscli")]
    internal static extern int aaApi_GetDocumentNumericProperty(int propertyId, int index);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern bool aaApi_GUIDGetDocumentFileName(ref Guid documentGuid, char* fileName, int bufferSize);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern bool aaApi_GUIDCheckOutDocument(ref Guid documentGuid, string workdir, char* fileName, int bufferSize);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern bool aaApi_GUIDCopyOutDocument(ref Guid documentGuid, string workdir, char* fileName, int bufferSize);

    [DllImport("dmscli")]
    internal static extern bool aaApi_GUIDCheckInDocument(ref Guid documentGuid);

    [DllImport("dmscli")]
    internal static extern bool aaApi_GUIDFreeDocument(ref Guid documentGuid, uint userId);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern bool aaApi_GUIDChangeDocumentFile(ref Guid documentGuid, string newFile);

    [DllImport("dmscli")]
    internal static extern bool aaApi_GUIDDeleteDocument(uint datasource, ref Guid documentGuid);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern int aaApi_CreateDocumentFromFile(int projectId, string fileName, string name, string version, string localFile);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern bool aaApi_GetProjectNamePath2(int projectId, bool useDescription, char separator, char* buffer, int bufferLength);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern int aaApi_CreateSubProject(int parentId, string name);

    [DllImport("dmscli")]
    internal static extern bool aaApi_GetDocumentGUIDsByIds(int count, int* ids, Guid* guids);

    [DllImport("dmscli")]
    internal static extern bool aaApi_GetDocumentMonikersByGuids(int count, ref Guid guids, out IntPtr monikers);

    [DllImport("dmscli")]
    internal static extern bool aaApi_GetProjectMonikersByGuids(int count, ref Guid guids, out IntPtr monikers);

    [DllImport("dmscli")]
    internal static extern bool aaApi_MonikersToStrings(int count, ref IntPtr monikers, out char** strings, uint flags);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern bool aaApi_StringsToMonikers(int count, out int moniker, IntPtr[] paths, uint flags);

    [DllImport("dmscli")]
    internal static extern Guid* aaApi_GetDocumentGuidFromMoniker(IntPtr moniker);

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern bool aaApi_GetUserStringSetting(int param, char* value, int length);

    [DllImport("dmscli")]
    internal static extern void aaApi_Free(void* memory);

    /// <summary>The documents that the DMS client's document list is dragging: their number, the GUIDs of the first
    /// <paramref name="max"/> of them in <paramref name="guids"/>.</summary>
    [DllImport("dmscli")]
    internal static extern int aaApi_GetDraggedDocuments(int max, [Out] Guid[] guids);

    /// <summary>The DMS client's project chooser (its window library): the chosen project's id, -1 when cancelled.</summary>
    [DllImport("dmawin", CharSet = CharSet.Unicode)]
    internal static extern int aaApi_SelectProjectDlg(IntPtr parentWindow, string title, int projectId);
}

/// <summary>A native GUID (its layout is System.Guid's).</summary>
[StructLayout(LayoutKind.Sequential)]
internal struct _GUID
{
    public uint Data1;
    public ushort Data2;
    public ushort Data3;
    public ulong Data4;
}

/// <summary>A native window handle's target (only its address is used).</summary>
internal struct HWND__
{
}

/// <summary>A native holder of a DMS client user data buffer.</summary>
internal struct CUserBuffer
{
    public nint m_dataBufferP;
}

/// <summary>Property ids of a user data buffer.</summary>
internal enum DMS_BUFF_TAG_ENUM
{
    DMS_TAG_USERID = 1,
    DMS_TAG_USERNAME = 2,
    DMS_TAG_EMAIL = 5,
}

namespace aac
{
    /// <summary>A native holder of a DMS client project (vault) data buffer.</summary>
    internal struct CVaultBuffer
    {
        public nint m_dataBufferP;
    }
}

namespace ObbeRix
{
    /// <summary>What a check-in does with the document (CheckInDlg's buttons; me_Explicit: asked for explicitly).</summary>
    public enum CheckInType
    {
        CHECK_IN,
        CHECK_IN_USC,
        UNDO_CHECK_OUT,
        me_Explicit,
    }
}
