using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows.Input;
using Bentley.ProjectWise.ConnectIntegration.PortalPreview.API;

/// <summary>
/// The native functions that the managed classes of this assembly call: the DMS client (dmscli), Windows (user32)
/// and the helpers of the assembly's native half.
/// </summary>
internal static unsafe partial class Module1
{
    [DllImport("dmscli")]
    internal static extern int aaApi_GetLastErrorId();

    [DllImport("dmscli", EntryPoint = "aaApi_GetLastErrorMessage")]
    private static extern IntPtr GetLastErrorMessage();

    [DllImport("dmscli", EntryPoint = "aaApi_GetLastErrorDetail")]
    private static extern IntPtr GetLastErrorDetail();

    [DllImport("dmscli")]
    internal static extern void* aaApi_SelectRichProjectOfFolder(int folderId);

    [DllImport("dmscli")]
    internal static extern Guid* aaApi_DmsDataBufferGetGuidProperty(void* buffer, int propertyId, int index);

    [DllImport("dmscli")]
    internal static extern void aaApi_DmsDataBufferFree(void* buffer);

    [DllImport("dmscli")]
    internal static extern int aaApi_GetConnectedProjectAssociationByGUID(Guid* projectGuid, Guid* connectedProjectGuid);

    [DllImport("dmscli", EntryPoint = "aaApi_GetWinCultureCode")]
    private static extern IntPtr GetWinCultureCode();

    [DllImport("user32")]
    internal static extern short GetKeyState(int virtualKey);

    [DllImport("user32")]
    internal static extern int PostMessageW(HWND__* window, uint message, uint wParam, int lParam);

    /// <summary>The project GUID property of a project data buffer.</summary>
    internal const int PROJ_PROP_GUID = 25;

    internal static string aaApi_GetLastErrorMessage() { return Marshal.PtrToStringUni(GetLastErrorMessage()); }

    internal static string aaApi_GetLastErrorDetail() { return Marshal.PtrToStringUni(GetLastErrorDetail()); }

    internal static string aaApi_GetWinCultureCode() { return Marshal.PtrToStringUni(GetWinCultureCode()); }

    /// <summary>
    /// The CONNECT project that the rich project of the folder is associated with; empty where there is none.
    /// </summary>
    internal static Guid GetConnectedProjectIdOfFolder(int folderId)
    {
        void* buffer = aaApi_SelectRichProjectOfFolder(folderId);
        if (buffer == null)
            return Guid.Empty;
        try
        {
            Guid* projectGuid = aaApi_DmsDataBufferGetGuidProperty(buffer, PROJ_PROP_GUID, 0);
            Guid connected = Guid.Empty;
            if (projectGuid == null || 0 == aaApi_GetConnectedProjectAssociationByGUID(projectGuid, &connected))
                return Guid.Empty;
            return connected;
        }
        finally
        {
            aaApi_DmsDataBufferFree(buffer);
        }
    }

    /// <summary>
    /// Converts a native window message to WPF's.
    /// </summary>
    internal static System.Windows.Interop.MSG ConvertMsg(tagMSG* nativeMessage)
    {
        return new System.Windows.Interop.MSG
        {
            hwnd = nativeMessage->hwnd,
            message = (int)nativeMessage->message,
            wParam = (IntPtr)(long)(ulong)nativeMessage->wParam,
            lParam = nativeMessage->lParam,
            time = (int)nativeMessage->time,
            pt_x = nativeMessage->ptX,
            pt_y = nativeMessage->ptY,
        };
    }

    /// <summary>
    /// The modifier keys that are down now.
    /// </summary>
    internal static ModifierKeys GetCurrentModifiers()
    {
        ModifierKeys modifiers = ModifierKeys.None;
        if (0 != (GetKeyState(0x12) & 0x8000)) modifiers |= ModifierKeys.Alt;      // VK_MENU
        if (0 != (GetKeyState(0x11) & 0x8000)) modifiers |= ModifierKeys.Control;  // VK_CONTROL
        if (0 != (GetKeyState(0x10) & 0x8000)) modifiers |= ModifierKeys.Shift;    // VK_SHIFT
        if (0 != (GetKeyState(0x5B) & 0x8000) || 0 != (GetKeyState(0x5C) & 0x8000)) modifiers |= ModifierKeys.Windows;
        return modifiers;
    }

    private static readonly List<IPortalPreviewCore> s_previewPaneTabs = new List<IPortalPreviewCore>();

    /// <summary>
    /// The tabs of the DMS client's preview pane, in the order they were added.
    /// </summary>
    internal static IList<IPortalPreviewCore> PreviewPaneTabs
    {
        get { lock (s_previewPaneTabs) return s_previewPaneTabs.ToArray(); }
    }

    /// <summary>
    /// Adds a portal preview tab to the preview pane; a second tab of the same type is not added.
    /// </summary>
    internal static bool AddPreviewPaneTab(IPortalPreviewCore portalPreviewCore)
    {
        if (portalPreviewCore == null)
            return false;
        lock (s_previewPaneTabs)
        {
            foreach (IPortalPreviewCore tab in s_previewPaneTabs)
                if (tab.GetTypeName() == portalPreviewCore.GetTypeName())
                    return false;
            s_previewPaneTabs.Add(portalPreviewCore);
            return true;
        }
    }
}
