// Example host of the session file manager (034): does the host application's part. It opens two documents of
// the DMS data source ($DMS_DATASOURCE) as a host opens them (the first checked out, the second copied out),
// hands them to the session file manager under the host's categories, and shows the control in a form.
// Arguments: [projectId documentId documentId] (default: 1 1 2).
using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using aaCmdTarget;
using SessionFileMgr;

namespace SessionFileMgrHost
{
    static class Program
    {
        [StructLayout(LayoutKind.Sequential)]
        struct AADOC_ITEM
        {
            public int lProjectId;
            public int lDocumentId;
        }

        [DllImport("dmscli.dll", EntryPoint = "aaApi_GetDocumentGUIDsByIds", CharSet = CharSet.Unicode)]
        static extern bool GetDocumentGUIDsByIds(int docCount, AADOC_ITEM[] docIds, [Out] Guid[] docGuids);

        [DllImport("dmscli.dll", EntryPoint = "aaApi_GUIDCheckOutDocument", CharSet = CharSet.Unicode)]
        static extern bool GUIDCheckOutDocument(ref Guid pDocGuid, string lpctstrWorkdir, StringBuilder lptstrFileName, int lBufferSize);

        [DllImport("dmscli.dll", EntryPoint = "aaApi_GUIDCopyOutDocument", CharSet = CharSet.Unicode)]
        static extern bool GUIDCopyOutDocument(ref Guid pDocGuid, string lpctstrWorkdir, StringBuilder lptstrFileName, int lBufferSize);

        /// <summary>The host lets every command run and learns when one has ended.</summary>
        class CommandHandler : ISFMCommandHandler
        {
            public CmdHandleResult CommandWillStart(int cmdID, Guid documentID, CmdExecutionType execType) { return CmdHandleResult.CmdAllowed; }
            public void CommandEnded(int cmdID, Guid documentID, CmdExecutionType execType) { Console.WriteLine("command " + cmdID + " done on " + documentID); }
            public void CommandFailed(int cmdID, Guid documentID, CmdExecutionType execType) { Console.WriteLine("command " + cmdID + " failed on " + documentID); }
        }

        [STAThread]
        static void Main(string[] args)
        {
            int projectId = args.Length >= 3 ? int.Parse(args[0]) : 1;
            AADOC_ITEM[] items = new AADOC_ITEM[2];
            for (int i = 0; i < 2; ++i)
            {
                items[i].lProjectId = projectId;
                items[i].lDocumentId = args.Length >= 3 ? int.Parse(args[1 + i]) : 1 + i;
            }
            Guid[] guids = new Guid[2];
            if (!GetDocumentGUIDsByIds(2, items, guids))
            {
                Console.Error.WriteLine("The documents were not found in the data source (DMS_DATASOURCE).");
                return;
            }

            Application.EnableVisualStyles();
            ISessionFileMgr sfm = (ISessionFileMgr)SFMFactory.getSFMnet();
            sfm.AddEventHandler(new CommandHandler());

            Form form = new Form();
            form.Text = SFMFactory.getSFMnet().GetName();
            form.ClientSize = new System.Drawing.Size(420, 560);
            Control control = (Control)sfm;
            control.Dock = DockStyle.Fill;
            form.Controls.Add(control);

            // the host opens its documents once its window is up
            form.Shown += delegate
            {
                for (int i = 0; i < 2; ++i)
                {
                    StringBuilder localFile = new StringBuilder(1024);
                    if (i == 0)
                        GUIDCheckOutDocument(ref guids[i], null, localFile, localFile.Capacity);
                    else
                        GUIDCopyOutDocument(ref guids[i], null, localFile, localFile.Capacity);
                    sfm.AddManagedDocument(ref guids[i], "ODMA", items[i].lProjectId + ":" + items[i].lDocumentId);
                    sfm.AddManagedDocument(ref guids[i], "ACAD", "0");
                }
                sfm.Refresh();
            };
            Application.Run(form);
        }
    }
}
