// Does the DMS client's part for the CONNECT preview tabs (080 and 015, whose native halves are out): loads the two
// plug-ins as their DllMain did (each adds its tab through 080's PreviewPane.AddNewTab), and for a selected folder
// shows each tab that can display it, with the page it opens (through 080's PortalUrlProxy). The tab's WPF browser
// view is not run (WPF cannot run under Mono): the host prints the title and URL it would load.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Bentley.ProjectWise.ConnectIntegration.FormsIntegration;
using Bentley.ProjectWise.ConnectIntegration.PortalPreview;
using Bentley.ProjectWise.ConnectIntegration.PortalPreview.API;

public static class PreviewPaneHost
{
    [DllImport("dmscli")]
    static extern IntPtr aaApi_GetActiveDatasource();

    /// <summary>The plug-ins' start when the client loads them: each adds its tab to the preview pane.</summary>
    public static void LoadPlugins()
    {
        PreviewPane.AddNewTab(new ProjectPortalPreviewCore());
        PreviewPane.AddNewTab(new FormsPortalPreviewCore());
    }

    /// <summary>The tabs that the preview pane shows for the selected folder: each one's title and page.</summary>
    public static List<KeyValuePair<string, Uri>> SelectFolder(int folderId)
    {
        var item = new PortalPreviewTab.SelectedItem(ISelectedItem.Type.Folder, aaApi_GetActiveDatasource(), folderId, 0);
        var tabs = new List<KeyValuePair<string, Uri>>();
        foreach (IPortalPreviewCore tab in Module1.PreviewPaneTabs)
            if (tab.CanDisplay(item))
                tabs.Add(new KeyValuePair<string, Uri>(tab.GetTabTitle(item), new PortalPreviewTab.PortalUrlProxy(tab, item).GetPortalUrl()));
        return tabs;
    }
}
