// Does the DMS client's part for the design-map designer pane of the ObbeRix plug-in (082, whose native half is out):
// gives the pane its place in the client's window, where the plug-in's start creates it, and opens each design map
// document named on the command line in it as the client's Open command does; then shows the plug-in's check-in
// dialog of the first map's document, as the client's check-in of a design map does, and answers it with its default
// button (Check In). The client's document list drags documents onto a window (Drag, Enter): the client keeps them
// while the drag runs. The pane's property and block-filter panels are 038's WPF controls, which Mono lacks: there the
// start stops (the pane's type names them), and no map is opened.
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ObbeRix;

public static class DesignerPaneHost
{
    [StructLayout(LayoutKind.Sequential)]
    struct DocumentItem
    {
        public int ProjectId;
        public int DocumentId;
    }

    [DllImport("dmscli")]
    static extern bool aaApi_GetDocumentGUIDsByIds(int count, DocumentItem[] ids, [Out] Guid[] guids);

    [DllImport("dmscli")]
    static extern bool aaApi_DragDocuments(int count, DocumentItem[] items);

    /// <summary>The client's window gives the pane its place, where the plug-in's start creates it; null where the
    /// pane cannot be made (why is printed).</summary>
    public static DesignerPane Start(Form window)
    {
        var place = new Panel { Dock = DockStyle.Fill };
        window.Controls.Add(place);
        try
        {
            return DMPWClient.CreateDesignerPane(place);
        }
        catch (TypeLoadException e)
        {
            Console.WriteLine("designer pane: not made: " + e.Message);
            return null;
        }
    }

    /// <summary>The plug-in's check-in dialog of a design map's document of the folder, as the client's check-in shows
    /// it.</summary>
    public static CheckInDlg CheckIn(IWin32Window window, int folderId, int documentId)
    {
        Guid[] guids = new Guid[1];
        aaApi_GetDocumentGUIDsByIds(1, new[] { new DocumentItem { ProjectId = folderId, DocumentId = documentId } }, guids);
        return new CheckInDlg(guids[0], window);
    }

    /// <summary>The client's document list drags documents of the folder (none: the drag ended); the client keeps them
    /// while the drag runs.</summary>
    public static void Drag(int folderId, params int[] documentIds)
    {
        DocumentItem[] items = Array.ConvertAll(documentIds, id => new DocumentItem { ProjectId = folderId, DocumentId = id });
        aaApi_DragDocuments(items.Length, items);
    }

    /// <summary>The drag enters a window (a map of the pane), as the window system hands it on: what the window answers
    /// (Copy: it takes the drop; None: it refuses it).</summary>
    public static DragDropEffects Enter(Control window)
    {
        var drag = new DragEventArgs(new DataObject(), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.None);
        typeof(Control).GetMethod("OnDragEnter", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(window, new object[] { drag });
        return drag.Effect;
    }

    /// <summary>"designer &lt;folder id&gt; &lt;map document id&gt; ...": the pane, the maps opened in it, the check-in
    /// of the first map's document.</summary>
    public static void Run(string[] args)
    {
        int folderId = int.Parse(args[1]);
        var window = new Form { Text = "DMS client", Width = 900, Height = 650 };
        LandmarkDataMenu.Connect();   // the plug-in's dependency system over the data source, which its pane shares
        DesignerPane pane = Start(window);
        window.Show();
        for (int i = 2; null != pane && i < args.Length; i++)
        {
            bool opened = null != pane.OpenExistingDesignMap(Datasource(), folderId, int.Parse(args[i]), false);
            Console.WriteLine("design map {0}: {1}, tabs {2}", args[i], opened ? "opened" : "not opened", pane.GetOpenTabCount());
        }
        using (CheckInDlg dialog = CheckIn(window, folderId, int.Parse(args[2])))
        {
            dialog.Shown += delegate
            {
                ListView maps = (ListView)dialog.Controls.Find("listViewDMaps", true)[0];
                foreach (ListViewItem item in maps.Items)
                    Console.WriteLine("window {0}: {1} ({2}, {3})", dialog.Text, item.Text, item.SubItems[1].Text, item.SubItems[2].Text);
                dialog.BeginInvoke((Action)(() => ((Button)dialog.AcceptButton).PerformClick()));
            };
            if (DialogResult.OK == dialog.ShowDialog(window))
                Console.WriteLine("check-in of design map {0}: {1}, commit {2}", args[2], dialog.Type, dialog.DoCommit);
            else
                Console.WriteLine("check-in of design map {0}: cancelled", args[2]);
        }
        window.Close();
    }

    /// <summary>The active data source's name, as the client names it (the data source folder's name).</summary>
    static string Datasource()
    {
        string folder = Environment.GetEnvironmentVariable("DMS_DATASOURCE") ?? "";
        return System.IO.Path.GetFileName(folder.TrimEnd('/', '\\'));
    }
}
