// The handler of the host commands that the plug-in watches (registered by the ARX's start as
// ManagedServices.CommandHandlerProvider; written from its callers and from what remains of the ARX's native command
// handlers (Module1: CompareInfoCmdHandler, CompareInsertInfoCmdHandler, PDFImportCmdHandler, the underlay form and
// publish calls), whose bodies were native). As the ARX's command reactor it hears the commands run in each drawing;
// the drawing compare of the start tab, which runs in none, reaches it through the ribbon (CompareCommandHandler).
// No remaining code names the compare information commands: their names are made from their handlers' names.
public class CommandHandlerProvider : ODMAManagedArx.ICommandHandlerProvider
{
    public const string CompareInfoCommand = "COMPAREINFO";
    public const string CompareInsertInfoCommand = "COMPAREINSERTINFO";
    public const string PdfImportCommand = "PDFIMPORT";
    public const string PublishCommand = "PUBLISH";

    // the commands that show the host's attach underlay dialog
    private static readonly string[] s_underlayAttachCommands = { "ATTACH", "DWFATTACH", "DGNATTACH", "PDFATTACH" };

    private ODMAManagedArx.MgdUtils.WinHooks m_underlayHook = null;

    public CommandHandlerProvider()
    {
        Autodesk.AutoCAD.ApplicationServices.DocumentCollection documents = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager;
        documents.DocumentCreated -= DocumentCreated;
        documents.DocumentCreated += DocumentCreated;
        foreach (Autodesk.AutoCAD.ApplicationServices.Document doc in documents)
            Watch(doc);
    }

    private static void DocumentCreated(object sender, Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs e)
    {
        Watch(e.Document);
    }

    private static void Watch(Autodesk.AutoCAD.ApplicationServices.Document doc)
    {
        doc.CommandWillStart -= CommandWillStart;
        doc.CommandWillStart += CommandWillStart;
        doc.CommandEnded -= CommandEnded;
        doc.CommandEnded += CommandEnded;
    }

    // the commands are handed to the provider that the start registered last
    private static void CommandWillStart(object sender, Autodesk.AutoCAD.ApplicationServices.CommandEventArgs e)
    {
        if (ODMAManagedArx.ManagedServices.CommandHandlerProvider != null)
            ODMAManagedArx.ManagedServices.CommandHandlerProvider.WillStart(e.GlobalCommandName);
    }

    private static void CommandEnded(object sender, Autodesk.AutoCAD.ApplicationServices.CommandEventArgs e)
    {
        if (ODMAManagedArx.ManagedServices.CommandHandlerProvider != null)
            ODMAManagedArx.ManagedServices.CommandHandlerProvider.Ended(e.GlobalCommandName);
    }

    public void WillStart(string command)
    {
        switch (command.ToUpperInvariant())
        {
            case ODMAManagedArx.DrawingCompare.CompareCommandHandler.CommandName:
                ODMAManagedArx.DrawingCompare.Hooks.SetCompareHook();
                break;
            case CompareInfoCommand:
                if (ODMAManagedArx.odmaClient.NativeMethods.isLoggedIn())
                    ODMAManagedArx.DrawingCompare.Hooks.SetInformationHook();
                break;
            case CompareInsertInfoCommand:
                ODMAManagedArx.DrawingCompare.CompareInsertInfoHandler.Instance.WillStart();
                break;
            case PdfImportCommand:
                ODMAManagedArx.DrawingCompare.Hooks.SetPDFImportHook();
                break;
            case PublishCommand:
                ODMAManagedArx.UnderlayFormProcessor.Instance.DisablePublishSaveConfirmation(true);
                break;
            default:
                if (System.Array.IndexOf(s_underlayAttachCommands, command.ToUpperInvariant()) >= 0)
                    m_underlayHook = new ODMAManagedArx.MgdUtils.WinHooks(new UnderlayFormHook());
                break;
        }
    }

    public void Ended(string command)
    {
        switch (command.ToUpperInvariant())
        {
            case ODMAManagedArx.DrawingCompare.CompareCommandHandler.CommandName:
            case CompareInfoCommand:
            case PdfImportCommand:
                ODMAManagedArx.DrawingCompare.Hooks.UnHook();
                break;
            case CompareInsertInfoCommand:
                ODMAManagedArx.DrawingCompare.CompareInsertInfoHandler.Instance.Ended();
                break;
            case PublishCommand:
                ODMAManagedArx.UnderlayFormProcessor.Instance.DisablePublishSaveConfirmation(false);
                break;
            default:
                if (m_underlayHook != null && System.Array.IndexOf(s_underlayAttachCommands, command.ToUpperInvariant()) >= 0)
                {
                    m_underlayHook.Dispose();
                    m_underlayHook = null;
                }
                break;
        }
    }

    // The ARX's hook of the attach underlay dialog: a Windows Forms window that the host activates is handed to the
    // underlay form processor, which fits the dialog it recognizes to the DMS.
    private class UnderlayFormHook : ODMAManagedArx.MgdUtils.IHook
    {
        public ODMAManagedArx.MgdUtils.WinHooks WinHook { get; set; }

        public void ProcessWindow(System.IntPtr hwnd)
        {
            if (System.Windows.Forms.Control.FromHandle(hwnd) == null || !ODMAManagedArx.UnderlayFormProcessor.Instance.IsFormRecognized(hwnd))
                return;
            ODMAManagedArx.UnderlayFormProcessor.Instance.ProcessForm(hwnd);
            WinHook.UnHook();
        }
    }
}
