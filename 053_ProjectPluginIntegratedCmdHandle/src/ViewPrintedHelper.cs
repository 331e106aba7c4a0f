/*
 * Publishes PDF output from the host's print or PDF-export commands into a project folder.
 * PublishPdfDlgCommand picks a supported printer and prepares a dialog hook with an output hook.
 * It then runs a PrintHandler around a WM_COMMAND that starts the host's Print or ExportPDF
 * command. While that command runs, the handler listens to ViewPrinted, FileExported and
 * DialogBoxShowing: it records printed or exported files in the output hook's ViewsToPrint map
 * with their view attributes, and it answers known host task dialogs or turns them into progress
 * stops or cancels. When the command ends, the handler unsubscribes, asks the output hook to
 * postprocess the selected folder and marks the folder for update if PublishedFiles is above zero.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Diagnostics;
using System.Windows.Forms;
using System.Windows.Interop;


using PwdiProject;
using DmsApi;
using DmsApi.Interfaces;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Editors;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;

using System.Windows;
using ProjectPlugin.Utils;
using ProjectWise.Integrations.Common.Utils;
using System.Linq;

using MessageBox = System.Windows.MessageBox;
using MessageBoxButtons = System.Windows.MessageBoxButton;
using MessageBoxIcon = System.Windows.MessageBoxImage;
using DialogResult = System.Windows.MessageBoxResult;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Static helpers for the print flow: Process turns one printed view into an entry in the
    /// hook's ViewsToPrint, and PublishView sends one finished file to its destination and counts
    /// it in PublishedFiles.
    /// </summary>
    internal static class ViewPrintedHelper
    {
        /// <summary>
        /// Published the file to the destination folder.
        /// </summary>
        /// <param name="filepath">The filepath.</param>
        /// <param name="printhook">The print hook.</param>
        /// <param name="attributes">The attributes.</param>
        /// <param name="folder">The folder.</param>
        /// <param name="dialogParams">The dialog parameters.</param>
        /// <returns></returns>
        public static bool PublishView(string filepath, PrintOutputHookBase printhook, Dictionary<string, string> attributes, ProjectFolder folder, ref FileOperationDialogParams dialogParams)
        {
            using (new ScopesLogger())
            {
                // A missing file is reported to the user and yields false, without touching the
                // destination or the PublishedFiles count.
                if (!File.Exists(filepath))
                {
                    Ump.Provider.MsgBox(string.Format(LocalizedStrings.ViewPrintedHelper_PublishView_File__0__does_not_exist, Path.GetFileName(filepath)), LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    return false;
                }

                // When the hook needs an unlocked file, the file is probed by opening it for
                // writing with only read sharing. The open fails if another process holds a
                // conflicting handle, and fs then stays null.
                if (printhook.NeedsUnlockedFile)
                {
                    FileStream fs = null;
                    try
                    {
                        fs = File.Open(filepath, FileMode.Open, FileAccess.Write, FileShare.Read);
                    }
                    catch (Exception)
                    {
                    }
                    finally
                    {
                        // The finally block shows the locked-file message whenever the probe left
                        // fs null; the exception is discarded, so any open error ends here, not
                        // only a lock.
                        if (fs == null)
                        {
                            Ump.Provider.MsgBox(string.Format(LocalizedStrings.ViewPrintedHelper_PublishView_File__0__is_locked_by_some_application, Path.GetFileName(filepath)), LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }
                    }
                    if (fs == null)
                    {
                        return false;
                    }
                    // The probe handle is closed at once, so this process no longer holds the file
                    // during the publish below.
                    fs.Close();
                }

                // filepathSource stays null and is passed through to both import calls below.
                string filepathSource = null;
                string origVersion = string.Empty;
                string docid = string.Empty;
                bool ret = false;
                // With no project folder, the file goes to the hook's DestinationFolderPath.
                // Success there is judged only by a non-empty document id, and dialogParams keeps
                // the value the caller passed in.
                if (folder == null)
                {
                    var folderDms = ProjectPlugin.Utils.Extenstions.GetFolderWithConnectionSwitch(printhook.DestinationFolderPath);
                    if (!Folder.IsNullOrNotDms(folderDms))
                    {
                        docid = folderDms.ImportFileCreateVersion(filepath, out origVersion, true, true, filepathSource);
                    }
                    if (!string.IsNullOrEmpty(docid))
                    {
                        ret = true;
                    }
                }
                else
                {
                    // With separate files, the published path is rebuilt by the folder's naming
                    // rule from the view attributes; the existence and lock checks above ran on
                    // the path as passed in.
                    if (printhook.CreateSeparateFiles)
                    {
                        filepath = ProjectPlugin.Utils.Extenstions.GetFilePathByRule(folder, filepath, attributes);
                    }

                    // One mapping branch runs; a folder with none of the three mappings leaves ret
                    // false.
                    if (folder.IsPwMapped)
                    {
                        docid = DmsExtenstions.PublishFile(folder, filepath, out origVersion, out dialogParams, false, filepathSource);
                        // The publish call reports through dialogParams what the user chose; None
                        // or Cancel returns false here, and nothing is counted.
                        if (dialogParams.lastFileOperation == FileOperation.None || dialogParams.lastFileOperation == FileOperation.Cancel)
                        {
                            return false;
                        }

                        // An empty document id after a publish that was not cancelled is logged as
                        // a failure and returns false.
                        if (string.IsNullOrEmpty(docid))
                        {
                            Ump.Provider.WriteError(string.Format(LocalizedStrings.ViewPrintedHelper_PublishView_Failed_to_publish_to_pw_0, filepath));
                            return false;
                        }

                        try
                        {
                            // Attributes are pushed onto the document only when both
                            // ApplyAttributes and CreateSeparateFiles are set. A failure here is
                            // logged to both providers but does not stop the file from counting as
                            // published.
                            if (printhook.ApplyAttributes && printhook.CreateSeparateFiles)
                            {
                                RevitUtils.AttributesToDmsDocument(attributes, docid, folder);
                            }
                        }
                        catch
                        {
                            Ump.Provider.WriteError(LocalizedStrings.RevitUtils_AttributesToDmsDocument_Failed_to_update_environment_attributes);
                            Dms.Provider.WriteError("Cannot apply the attributed to:" + docid);
                        }

                        // If the application is no longer alive, the method returns false before
                        // unlocking, so the file is not counted.
                        if (!ProjectPlugin.Application.Instance.IsAlive)
                        {
                            Dms.Provider.WriteError("Application was closed, cannot continue publish");
                            return false;
                        }

                        // A failed unlock is only logged; ret is still set to true, so the file
                        // counts as published.
                        if (!Dms.Provider.Document.UnLock(docid))
                        {
                            Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotCheckInFileError, Path.GetFileName(filepath).ToLower(), true));
                        }
                        ret = true;
                    }
                    else if (folder.IsProjectShareMapped)
                    {
                        // The share branch counts success by a non-null result.
                        var publishedFile = DmsExtenstions.PublishFileToShare(folder, filepath, out dialogParams);
                        if (publishedFile != null)
                        {
                            ret = true;
                        }
                    }
                    else if (folder.IsLocallyMapped)
                    {
                        // The local branch counts success by a non-empty returned string.
                        ret = !string.IsNullOrEmpty(DmsExtenstions.PublishFileToLocal(folder, filepath, out dialogParams));
                    }
                }

                // PublishedFiles is read by PrintHandler.Ended after Postprocess to decide whether
                // the folder needs an update.
                if (ret)
                {
                    printhook.PublishedFiles++;
                }

                return ret;
            }
        }

        /// <summary>
        /// Processes the specified printed view.
        /// </summary>
        /// <param name="printhook">The printhook.</param>
        /// <param name="printedview">The printed view.</param>
        /// <param name="folder">The folder.</param>
        public static void Process(
            PrintOutputHookBase printhook,
            Autodesk.Revit.DB.View printedview,
            ProjectFolder folder)
        {
            using (new ScopesLogger())
            {
                // The output path is built from three parts: a directory, a file name and an
                // extension. The extension starts as .pdf, and an empty part aborts with a message
                // further down.
                string ext = ".pdf";
                string filename = "";
                string dirname = "";
                string viewpostfix = "";

                // Pumps pending Windows Forms messages, so queued window work such as progress
                // dialog painting is handled between views.
                System.Windows.Forms.Application.DoEvents();

                // Without a postponed check-in folder, the output path comes straight from
                // CurrentDocumentPath and keeps its extension. The extension becomes .pdf only
                // when a file name exists but has none; for example, C:\Out\Tower gives
                // C:\Out\Tower.pdf.
                if (string.IsNullOrEmpty(printhook.PostponedCheckinFolder))
                {
                    ext = Path.GetExtension(printhook.CurrentDocumentPath);
                    filename = Path.GetFileNameWithoutExtension(printhook.CurrentDocumentPath);
                    dirname = Path.GetDirectoryName(printhook.CurrentDocumentPath);

                    if (!string.IsNullOrEmpty(filename) && string.IsNullOrEmpty(ext))
                    {
                        ext = @".pdf";
                    }
                }
                else
                {
                    // With a postponed check-in folder, the name comes from the model's path, or
                    // from its title for an unsaved model, and the file lands in that folder.
                    filename = Path.GetFileNameWithoutExtension(string.IsNullOrEmpty(printedview.Document.PathName) ? printedview.Document.Title : printedview.Document.PathName);
                    dirname = printhook.PostponedCheckinFolder;
                    if (printhook.CreateSeparateFiles)
                    {
                        // Separate files get a suffix per view, so each printed view maps to its
                        // own path. For example, dirname C:\Out, filename Tower and a title of
                        // A101 give C:\Out\Tower - A101.pdf.
                        viewpostfix = @" - " + printedview.GetTitleForPublishing();
                    }
                }

                // The message names the best name available: the current document path, then the
                // model title, else a fixed text.
                if (string.IsNullOrEmpty(ext) || string.IsNullOrEmpty(filename) || string.IsNullOrEmpty(dirname))
                {
                    Ump.Provider.MsgBox(string.Format(LocalizedStrings.ViewPrintedHelper_Process_Cannot_obtain_output_file_name_for__0__,
                            !string.IsNullOrEmpty(printhook.CurrentDocumentPath) ? Path.GetFileName(printhook.CurrentDocumentPath) :
                                !string.IsNullOrEmpty(printedview.Document.Title) ? Path.GetFileName(printedview.Document.Title) :
                                    "unknown document" ), LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    return;
                }

                var path = Path.Combine(dirname, filename + viewpostfix + ext);
                // Characters from Path.GetInvalidPathChars are removed from the whole combined
                // path, not only from the file name part.
                foreach (var c in Path.GetInvalidPathChars())
                {
                    path = path.Replace(c.ToString(), "");
                }
                // ViewsToPrint is keyed by path. A view whose path was already recorded is
                // ignored, and neither RenderedFiles nor the progress bar advances for it.
                if (!printhook.ViewsToPrint.ContainsKey(path))
                {
                    // Attributes are taken now from the view's parameters and stored with the path
                    // for the later publish step.
                    var attrs = RevitUtils.GetAttributes(printedview.Parameters, false, true);
                    printhook.ViewsToPrint.Add(path, attrs);
                    printhook.RenderedFiles += 1;
                    printhook.ProgressDlg.Value = printhook.RenderedFiles;
                    printhook.ProgressDlg.Status = string.Format(LocalizedStrings.PDFPublish_Stage_2, printhook.RenderedFiles, printhook.TotalFiles);
                    // Focus is handed back to the host main window after each progress update.
                    Win32.SetActiveWindow(ProjectPlugin.Application.MainWindow);
                }
            }
        }
    }

    /// <summary>
    /// Class PublishPdfDlgCommand. Runs dialog for non-revit publish PDg
    /// </summary>
    public class PublishPdfDlgCommand : ObservableCommand
    {
        /// <summary>
        /// Target project folder. Execute replaces it with the folder resolved by
        /// ProjectFolderUpdated, which may be null.
        /// </summary>
        private ProjectFolder _folder;
        private System.Boolean _printToSingleFile;
        public PublishPdfDlgCommand(ProjectFolder folder, bool printToSingle)
        {
            this._folder = folder;
            this._printToSingleFile = printToSingle;
        }

        /// <summary>
        /// Determines whether this instance can execute.
        /// </summary>
        /// <param name="parameter">The parameter.</param>
        /// <returns><c>true</c> if this instance can execute; otherwise, <c>false</c>.</returns>
        public override bool CanExecute(object parameter)
        {
            // The command is enabled only when all of these hold: there is a folder mapped to a
            // repository, a document is open, the repository type is PWDMS, PWDMS_WSG or SHARE,
            // and RenderDlgHook holds no rendered view.
            if (_folder != null && Application.Instance.UIApp.ActiveUIDocument != null && _folder.MappedRepositoryFolder!= null)
            {
                if (_folder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.PWDMS
                    || _folder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.PWDMS_WSG
                    || _folder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.SHARE)
                {
                    return ! RenderDlgHook.HaveRenderedView;
                }
            }
            return false;
        }

        /// <summary>
        /// Executes this instance.
        /// </summary>
        /// <param name="parameter">The parameter.</param>
        public override void Execute(object parameter)
        {
            using (new InCommandState(Application.Instance.ProjectViewModel))
            {
                using (new ScopesLogger())
                {
                    // CanExecute is checked again when the command runs, inside the InCommandState
                    // scope.
                    if (!CanExecute(_folder))
                    {
                        return;
                    }

                    // A deleted project document stops the command before any printer or folder
                    // work.
                    if (!Application.Instance.ProjectDocument.Document.Exists)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        return;
                    }
                    var doc = Application.Instance.UIApp.ActiveUIDocument.Document;

                    // ProjectFolderUpdated re-resolves the folder within the project. On a null
                    // result the user is told, and RaiseCanExecuteChanged refreshes the command
                    // state.
                    using (var proj = new ProjectFolderUpdated(Application.Instance.ProjectDocument, _folder) { viewModelGetter = () => Application.Instance.ProjectViewModel })
                    {
                        _folder = proj.Folder;
                        if (_folder == null)
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.PublishPdfCommand_Execute_Cannot_find_the_folder_in_project, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                            RaiseCanExecuteChanged();
                            return;
                        }

                        Application.Instance.TrackFeatureUsage(FeatureTrackingIds.PublishPDF);
                        // The project's default PDF printer is used when it is among the supported
                        // printers; otherwise the user may accept the first supported one. For
                        // example, a default printer X that is not installed, answered Yes, gives
                        // the first entry, or null if the list is empty, which the check below
                        // then reports.
                        var printerToUse = _folder.Project.DefaultPdfPrinter;
                        var availablePrinters = PrinterRegistry.GetSupportedPrinters();
                        if (!string.IsNullOrEmpty(printerToUse))
                        {
                            if(!availablePrinters.Contains(printerToUse))
                            {
                                var useOtherPrinter = Ump.Provider.MsgBox(string.Format(LocalizedStrings.PublishPdfCommand_Execute_, printerToUse), LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButtons.YesNo, MessageBoxIcon.Hand);
                                if (useOtherPrinter == MessageBoxResult.No)
                                {
                                    return;
                                }
                                else
                                {
                                    printerToUse = availablePrinters.FirstOrDefault();
                                }
                            }
                        }
                        else
                        {
                            // With no project default, the first supported printer is offered.
                            // Declining ends the command, and an empty list leaves printerToUse
                            // empty for the check below.
                            var defaultPrinter = printerToUse = availablePrinters.FirstOrDefault();
                            if (!string.IsNullOrEmpty(defaultPrinter))
                            {
                                var useDefaultPrinter = Ump.Provider.MsgBox(string.Format(LocalizedStrings.PublishPdfCommand_Execute_NoDefaultPrinter, defaultPrinter), LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButtons.YesNo, MessageBoxIcon.Hand);
                                if (useDefaultPrinter == MessageBoxResult.No)
                                {
                                    return;
                                }
                                else
                                {
                                    printerToUse = defaultPrinter;
                                }
                            }
                        }
                       
                        if(string.IsNullOrEmpty(printerToUse))
                        { 
                            Ump.Provider.MsgBox(LocalizedStrings.PublishPdfCommand_Execute_Cannot_publish_to_PDF_because_there_are_no_supported_PDF_printers_installed_on_your_system, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                            return;
                        }

                        // The folder's local path is the output location. Forward slashes are
                        // turned into backslashes, and the directory is created when missing; any
                        // failure is reported as a missing output folder.
                        string outputFolder = DmsExtenstions.GetLocalPath(_folder, true);
                        if (string.IsNullOrEmpty(outputFolder))
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                            return;
                        }
                        outputFolder = outputFolder.Replace("/", @"\");

                        try
                        {
                            if (!Directory.Exists(outputFolder))
                            {
                                Directory.CreateDirectory(outputFolder);
                            }
                        }
                        catch
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                            return;
                        }

                        // An unsaved model has an empty path, so the dialog's project name falls
                        // back to the document title.
                        string filename = Path.GetFileNameWithoutExtension(Application.Instance.UIApp.ActiveUIDocument.Document.PathName);
                        // The printer name picks the hook. A name equal to
                        // RevitNativeExportPdfLocationHook.PrinterName uses the export-PDF dialog
                        // hook and later the ExportPDF command; any other name uses the print
                        // dialog hook and the Print command.
                        var hookDlg = (printerToUse == RevitNativeExportPdfLocationHook.PrinterName ? new ExportPdfDialogHook() as PrintPdfWndHook: 
                            new PrintDialogHook());
                        
                        hookDlg.ProjectName = !string.IsNullOrEmpty(filename) ? filename : Application.Instance.UIApp.ActiveUIDocument.Document.Title;
                        hookDlg.PredefinedProjectFolder = _folder;
                        hookDlg.PrinterToUse = printerToUse;

                        // Any output hook already on the dialog hook is disposed before a new one
                        // is taken from PrinterRegistry for the chosen printer. The new hook, when
                        // there is one, is preprocessed before the command starts.
                        if (hookDlg.PrintOutputHook != null)
                        {
                            hookDlg.PrintOutputHook.Dispose();
                            hookDlg.PrintOutputHook = null;
                        }
                        hookDlg.PrintOutputHook = PrinterRegistry.GetHook(printerToUse);
                        if (hookDlg.PrintOutputHook != null)
                        {
                            hookDlg.PrintOutputHook.Preprocess();
                        }

                        // The order matters. WillStart subscribes the event handlers and hides the
                        // browser pane, WinHooks wraps the dialog hook for the span of the
                        // command, and the postable command id is sent to the main window as
                        // WM_COMMAND. Ended runs as soon as SendMessage returns, unsubscribing and
                        // postprocessing.
                        using (var handler = new PrintHandler{Application = Application.Instance})
                        {
                            using (new WinHooks(hookDlg))
                            {
                                handler.WillStart(hookDlg);

                                var postableCmdId = RevitCommandId.LookupPostableCommandId(printerToUse == RevitNativeExportPdfLocationHook.PrinterName ?
                                    PostableCommand.ExportPDF : PostableCommand.Print);

                                Win32.SendMessage(Application.MainWindow, (uint)Win32.WM_COMMAND,
        new IntPtr(postableCmdId.Id), IntPtr.Zero);

                                handler.Ended(null);
                            }
                        }

                        // If the application stopped being alive during the command, NeedUpdate is
                        // cleared on the folder tracker before it is disposed.
                        if(!Application.Instance.IsAlive)
                        {
                            proj.NeedUpdate = false;
                        }
                    } // publishPDF
                }
            }
        }
    }

    /// <summary>
    /// PrintHandler class
    /// </summary>
    class PrintHandler : CommandHandler
    {
        /// <summary>
        /// WinHooks created only when WillStart gets no dialog hook; Dispose and Ended release it.
        /// </summary>
        private WinHooks _hook;
        /// <summary>
        /// Set when WillStart hid the project browser pane, so Ended shows it again only in that
        /// case.
        /// </summary>
        private bool _hidePanel;
        /// <summary>
        /// Set while this handler shows its own standard task dialog, so DialogBoxShowing events
        /// raised meanwhile return at once instead of re-entering the handler.
        /// </summary>
        private bool _ignoreOwnMessage;
        /// <summary>
        /// Delegates built once in the constructor, so the same instances are added in WillStart
        /// and removed in Ended.
        /// </summary>
        readonly EventHandler<ViewPrintedEventArgs> _viewPrintedHandler;
        readonly EventHandler<FileExportedEventArgs> _fileExportedHandler;
        private EventHandler<Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs> _revitDlgShowingHandler;
        /// <summary>
        /// The dialog hook whose PrintOutputHook every event handler reads. WillStart sets it
        /// before subscribing the handlers that use it.
        /// </summary>
        private PrintPdfWndHook _printDlgHook;

        /// <summary>
        /// Initializes a new instance of the <see cref="PrintHandler"/> class.
        /// </summary>
        public PrintHandler()
        {
            _viewPrintedHandler = ControlledApplication_ViewPrinted;
            _fileExportedHandler = ControlledApplication_FileExported;
            _revitDlgShowingHandler = RevitDlgShowingHandler;
            _hidePanel = false;
            _ignoreOwnMessage = false;
        }

        public override bool? WillStart(object parameter)
        {
            // With no project document, nothing is subscribed, and Ended also returns early for
            // the same reason.
            if(Application.Instance.ProjectDocument == null)
                return null;

            using (new ScopesLogger())
            {
                _hidePanel = false;

                var pane = Application.Instance.UIApp.GetDockablePane(Application.Instance.PwdiProjectBrowserId);

                // A passed PrintDialogHook or ExportPdfDialogHook is used as is. Anything else
                // gets a fresh print dialog hook named after the model, wrapped in a WinHooks that
                // this handler owns.
                if (parameter is PrintDialogHook)
                {
                    _printDlgHook = parameter as PrintDialogHook;
                }
                else if (parameter is ExportPdfDialogHook)
                {
                    _printDlgHook = parameter as ExportPdfDialogHook;
                }
                else
                {
                    var filename = Path.GetFileNameWithoutExtension(this.Application.UIApp.ActiveUIDocument.Document.PathName);
                    _printDlgHook = new PrintDialogHook
                    {
                        ProjectName = !string.IsNullOrEmpty(filename) ? filename : this.Application.UIApp.ActiveUIDocument.Document.Title,
                    };
                    _hook = new WinHooks(_printDlgHook);
                }

                // The project browser pane is hidden while printing if it is visible, and that
                // fact is remembered for Ended.
                if (pane != null && pane.IsShown())
                {
                    pane.Hide();
                    _hidePanel = true;
                }
                // These subscriptions are removed in Ended, so the three handlers are active only
                // between WillStart and Ended.
                this.Application.Documents.ViewPrinted += _viewPrintedHandler;
                this.Application.Documents.FileExported += _fileExportedHandler;
                ProjectPlugin.Application.Instance.DialogBoxShowing += _revitDlgShowingHandler;
            }
            return null;
        }

        /// <summary>
        /// Handles the ViewPrinted event of the ControlledApplication control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="Autodesk.Revit.DB.Events.ViewPrintedEventArgs"/> instance containing the event data.</param>
        internal void ControlledApplication_ViewPrinted(object sender, ViewPrintedEventArgs e)
        {
            using (new ScopesLogger())
            {
                // With no output hook there is nothing to record.
                if (_printDlgHook.PrintOutputHook == null)
                {
                    return;
                }

                // A failed print of a view marks the progress dialog cancelled, and that flag also
                // makes later views return early below.
                if (e.Status != RevitAPIEventStatus.Succeeded)
                {
                    // Just hide progress dialog. Revit handles next processing by itself.
                    _printDlgHook.PrintOutputHook.ProgressDlg.IsCancelled = true;
                    return;
                }

                // An event with zero total views carries nothing to count.
                if (e.TotalViews == 0)
                {
                    return;
                }

                // TotalFiles is taken once, from the first ViewPrinted event, and the progress
                // stage is set up with that maximum; later events keep it.
                if (_printDlgHook.PrintOutputHook.TotalFiles == 0)
                {
                    _printDlgHook.PrintOutputHook.TotalFiles = e.TotalViews;
                    _printDlgHook.PrintOutputHook.ProgressDlg.InitStage(
                        string.Format(LocalizedStrings.PDFPublish_Stage_2, _printDlgHook.PrintOutputHook.RenderedFiles, _printDlgHook.PrintOutputHook.TotalFiles),
                        ProgressBarStyle.Blocks,
                        _printDlgHook.PrintOutputHook.TotalFiles,
                        true);
                }

                if (_printDlgHook.PrintOutputHook.ProgressDlg.IsCancelled)
                {
                    return;
                }

                // Process builds the view's output path and records it with its attributes.
                ViewPrintedHelper.Process(
                    _printDlgHook.PrintOutputHook,
                    e.View,
                    _printDlgHook.SelectedProjectFolder);
            }
        }

        /// <summary>
        /// Handles the FileExported event of the ControlledApplication control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="Autodesk.Revit.DB.Events.FileExportedEventArgs"/> instance containing the event data.</param>
        internal void ControlledApplication_FileExported(object sender, Autodesk.Revit.DB.Events.FileExportedEventArgs e)
        {
            using (new ScopesLogger())
            {
                // Only PDF exports are handled, and only while an output hook exists.
                if (e.Format != ImportExportFileFormat.PDF || _printDlgHook.PrintOutputHook == null)
                {
                    return;
                }

                if (e.Status != RevitAPIEventStatus.Succeeded)
                {
                    // Just hide progress dialog. Revit handles next processing by itself.
                    _printDlgHook.PrintOutputHook.ProgressDlg.IsCancelled = true;
                    return;
                }

                // The progress dialog is started with an indeterminate stage while files are
                // gathered, and CommandInProgress is set.
                _printDlgHook.PrintOutputHook.ProgressDlg.Start();
                _printDlgHook.PrintOutputHook.ProgressDlg.InitStage(LocalizedStrings.PDFPublish_Stage_1, ProgressBarStyle.Marquee, 0, false);

                Utils.IntegrationServices.Basic.CommandInProgress = true;

                // PDFs are collected from the top level of the export location. That is e.Path
                // itself when its attributes equal Directory, else the directory containing
                // e.Path. TotalFiles becomes their count, and zero returns here.
                FileAttributes attr = File.GetAttributes(e.Path);

                var pdfFiles = Directory.GetFiles(attr == FileAttributes.Directory ? e.Path : Path.GetDirectoryName(e.Path), "*.pdf", SearchOption.TopDirectoryOnly);
                _printDlgHook.PrintOutputHook.TotalFiles = pdfFiles.Length;

                if (_printDlgHook.PrintOutputHook.TotalFiles == 0)
                {
                    return;
                }

                _printDlgHook.PrintOutputHook.ProgressDlg.InitStage(
                    string.Format(LocalizedStrings.PDFPublish_Stage_2, _printDlgHook.PrintOutputHook.RenderedFiles, _printDlgHook.PrintOutputHook.TotalFiles), 
                    ProgressBarStyle.Blocks, 
                    _printDlgHook.PrintOutputHook.TotalFiles, 
                    true);

                foreach (var file in pdfFiles)
                {
                    var srcFile = file;
                    var attrs = new Dictionary<string, string>();
                    if (_printDlgHook.PrintOutputHook.CreateSeparateFiles)
                    {
                        var doc = ProjectPlugin.Application.Instance.UIApp.ActiveUIDocument.Document;
                        var viewsFilter = new ElementClassFilter(typeof(Autodesk.Revit.DB.View));
                        var vcol = new FilteredElementCollector(doc);
                        vcol = vcol.WherePasses(viewsFilter);
                        // With separate files, each exported name is split at its first hyphen
                        // into a sheet number and a name; for example, A101-Floor Plan gives A101
                        // and Floor Plan. A name with no hyphen is skipped entirely, so it is
                        // neither recorded nor counted.
                        var exportName = Path.GetFileNameWithoutExtension(file);
                        var fileParts = exportName.Split(new[] { '-' }, 2);
                        if (fileParts.Length < 2) continue;

                        var sheetNumber = fileParts[0];
                        var sheetName = fileParts[1];

                        // Attributes come from the first printable view whose name ends the export
                        // name after a hyphen; with no match the dictionary stays empty.
                        foreach ( Autodesk.Revit.DB.View v in vcol)
                        {
                            if (v.CanBePrinted && exportName.EndsWith("-" + v.Name, StringComparison.Ordinal))
                            {
                                attrs = RevitUtils.GetAttributes(v.Parameters, false, true);
                                break;
                            }
                        }

                        // The file is renamed to model-number-name in the same directory; for
                        // example, model Tower gives Tower-A101-Floor Plan.pdf. An existing file
                        // with that name is deleted first, and if the move fails the export is
                        // copied instead, leaving the original in place.
                        var filename = string.IsNullOrEmpty(doc.PathName) ? doc.Title : Path.GetFileNameWithoutExtension(doc.PathName);
                        string viewpostfix = filename + @"-" + sheetNumber + @"-" + sheetName;

                        var exportFile = new FileInfo(file);
                        if (exportFile.Directory != null)
                        {
                            srcFile = Path.Combine(exportFile.Directory.FullName, viewpostfix + exportFile.Extension);
                            if (exportFile.Exists)
                            {
                                if (File.Exists(srcFile))
                                {
                                    File.Delete(srcFile);
                                }
                                try
                                {
                                    exportFile.MoveTo(srcFile);
                                }
                                catch
                                {
                                    exportFile.CopyTo(srcFile);
                                }
                            }
                        }
                    }

                    // Each gathered file, renamed or not, is recorded with its attributes and
                    // advances the progress count and status text.
                    _printDlgHook.PrintOutputHook.ViewsToPrint.Add(srcFile, attrs);
                    _printDlgHook.PrintOutputHook.RenderedFiles += 1;
                    _printDlgHook.PrintOutputHook.ProgressDlg.Value = _printDlgHook.PrintOutputHook.RenderedFiles;
                    _printDlgHook.PrintOutputHook.ProgressDlg.Status = string.Format(LocalizedStrings.PDFPublish_Stage_2, 
                        _printDlgHook.PrintOutputHook.RenderedFiles, _printDlgHook.PrintOutputHook.TotalFiles);
                    Win32.SetActiveWindow(ProjectPlugin.Application.MainWindow);
                }
            }
        }

        /// <summary>
        /// Houses the dlg showing handler.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs"/> instance containing the event data.</param>
        void RevitDlgShowingHandler(object sender, Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs e)
        {
            // Known host dialog ids handled below; a dialog with any other non-empty id gets no
            // handling from this method.
            string rptDoTaskDlg3 = "TaskDialog_Printing_Separate_Files";
            string rptDoTaskDlg5 = "TaskDialog_Replace_File";
            string rptDoTaskDlg6 = "TaskDialog_Replace_Multiple_Files";
            string rptDoTaskDlg7 = "TaskDialog_No_Views_Or_Sheets_Selected";

            // Returns at once when there is no output hook, or while this handler's own task
            // dialog is showing.
            if (_printDlgHook.PrintOutputHook == null || _ignoreOwnMessage)
            {
                return;
            }                

            string dlgID = "";
            int taskDlgResult = (int)TaskDialogResult.No;

            // taskdlgArgs is null for dialog events that are not task dialogs; the final branch
            // checks for that.
            var taskdlgArgs = e as TaskDialogShowingEventArgs;
            
            dlgID = e.DialogId;
            // The no-views-selected dialog stops the progress dialog, and the dialog itself is
            // left to the host.
            if (dlgID.Equals(rptDoTaskDlg7))
            {
                _printDlgHook.PrintOutputHook.ProgressDlg.Stop();
                return;
            }

            // The separate-files prompt is answered Yes through OverrideResult.
            if (dlgID.Equals(rptDoTaskDlg3))
            {
                e.OverrideResult((int)TaskDialogResult.Yes);
            }

            // Replace prompts are shown again through the standard task dialog service, with
            // arguments built here, and its answer becomes the result of the host's dialog; No
            // also stops the progress dialog.
            if (dlgID.Equals(rptDoTaskDlg5) || dlgID.Equals(rptDoTaskDlg6))
            {
                var dlgArgs = new Dictionary<string, string>();
                if (dlgID.Equals(rptDoTaskDlg5))
                {
                    // The single-file name is cut from the message between the first newline and
                    // the first ".pdf ". The text keeps the newline and drops the extension; for
                    // example, "Replace\nC:\Out\A.pdf exists" gives "\nC:\Out\A". A missing
                    // marker, markers out of order, or a newline at index 0 leaves the name empty.
                    dlgArgs["filename"] = "";
                    int startOpenPos = taskdlgArgs.Message.IndexOf("\n");
                    int stopOpenPos = taskdlgArgs.Message.IndexOf(".pdf ");
                    if (startOpenPos > 0 && stopOpenPos > 0 && stopOpenPos > startOpenPos)
                    {
                        dlgArgs["filename"] = taskdlgArgs.Message.Substring(startOpenPos, stopOpenPos - startOpenPos);
                    }                    
                }
                else
                {
                    // The multi-file list names every PDF in DestinationFolderPath that starts
                    // with the model file name, or with the title for an unsaved model, one per
                    // line with CRLF.
                    dlgArgs["filelist"] = "";
                    var filenameForMask = Application.Instance.UIApp.ActiveUIDocument.Document.Title;
                    if (!string.IsNullOrEmpty(Application.Instance.UIApp.ActiveUIDocument.Document.PathName))
                    {
                        filenameForMask = Path.GetFileNameWithoutExtension(Application.Instance.UIApp.ActiveUIDocument.Document.PathName);
                    }
                    var foundFiles = Directory.GetFiles(_printDlgHook.PrintOutputHook.DestinationFolderPath, filenameForMask + "*.pdf");
                    foreach (var fexists in foundFiles)
                    {
                        dlgArgs["filelist"] += fexists + "\r\n";
                    }
                }

                // The flag brackets the call to the task dialog service, so a DialogBoxShowing
                // event raised by that dialog is ignored by this handler.
                _ignoreOwnMessage = true;
                taskDlgResult = (int)UIFrameworkServices.TaskDialogService.showStdTaskDialog(dlgID, dlgArgs);
                _ignoreOwnMessage = false;
                if ((int)TaskDialogResult.No == taskDlgResult)
                {
                    _printDlgHook.PrintOutputHook.ProgressDlg.Stop();
                }
                e.OverrideResult(taskDlgResult);
            }

            // Dialogs with an empty id but a message are matched by how their text ends, against
            // strings loaded from host resource files.
            if (string.IsNullOrEmpty(dlgID) && taskdlgArgs != null && !string.IsNullOrEmpty(taskdlgArgs.Message))
            {
                const int IDS_EXPORT_PRINT_CANCEL_PUBLISH = 0x997C;
                const int IDS_EXPORT_PRINT_CANCEL_PUBLISH2 = 0x1ddc;
                // A message ending with the first resource text is answered without the host's own
                // prompt. The result is 6 when SuppressCancelConfirmation is set, else the user's
                // answer, and an answer of 6 also marks the progress dialog cancelled. The
                // suppress flag is reset after each use.
                var fmt = RevitUtils.GetRevitResourceString("revit.dll", IDS_EXPORT_PRINT_CANCEL_PUBLISH, "");
                if (taskdlgArgs.Message.EndsWith(fmt))
                {
                    if (_printDlgHook.PrintOutputHook.SuppressCancelConfirmation)
                    {
                        taskDlgResult = 6;
                    }
                    else
                    {
                        taskDlgResult = (int)Ump.Provider.MsgBox(LocalizedStrings.CancelPublishConfirmationMsg, LocalizedStrings.Confirmation, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                        if (6 == taskDlgResult)
                        {
                            _printDlgHook.PrintOutputHook.ProgressDlg.IsCancelled = true;
                        }
                    }
                    _printDlgHook.PrintOutputHook.SuppressCancelConfirmation = false;
                    e.OverrideResult(taskDlgResult);
                }
                else if (taskdlgArgs.Message.Length > 1)
                {
                    // Otherwise the tail of a second resource string is the marker. The search for
                    // the last "." starts one before its final character, so a trailing period is
                    // skipped; for example, "A. B." gives ". B.". A message ending that way stops
                    // the progress dialog.
                    var restOfCantSave = RevitUtils.GetRevitResourceString("revitres.dll", IDS_EXPORT_PRINT_CANCEL_PUBLISH2, "");
                    var lastDot = restOfCantSave.LastIndexOf(".", restOfCantSave.Length - 2);
                    if (lastDot > 0)
                    {
                        string cp = restOfCantSave.Substring(lastDot, restOfCantSave.Length - lastDot);

                        if (taskdlgArgs.Message.EndsWith(cp))
                        {
                            _printDlgHook.PrintOutputHook.ProgressDlg.Stop();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        public override void Dispose()
        {
            using (new ScopesLogger())
            {
                // Releases the WinHooks created by WillStart and the output hook. Ended also
                // releases and nulls these two, so calling both does not dispose either twice.
                if (_hook != null)
                {
                    _hook.Dispose();
                    _hook = null;
                }

                if (_printDlgHook != null && _printDlgHook.PrintOutputHook != null)
                {
                    _printDlgHook.PrintOutputHook.Dispose();
                    _printDlgHook.PrintOutputHook = null;
                }
            }
        }

        /// <summary>
        /// Ends the specified parameter.
        /// </summary>
        /// <param name="parameter">The parameter.</param>
        public override void Ended(object parameter)
        {
            // Mirrors WillStart's early return when there is no project document.
            if (ProjectPlugin.Application.Instance.ProjectDocument == null)
                return;

            using (new InCommandState(Application.Instance.ProjectViewModel))
            {
                using (new  ScopesLogger())
                {
                    // Unsubscribing first keeps events from reaching the output hook while it is
                    // postprocessed and disposed.
                    this.Application.Documents.ViewPrinted -= _viewPrintedHandler;
                    this.Application.Documents.FileExported -= _fileExportedHandler;
                    ProjectPlugin.Application.Instance.DialogBoxShowing -= _revitDlgShowingHandler;

                    // Postprocessing needs both an output hook and a selected folder; the folder
                    // is re-resolved through ProjectFolderUpdated first.
                    if (_printDlgHook.PrintOutputHook != null && _printDlgHook.SelectedProjectFolder != null)
                    {
                        using (var proj = new ProjectFolderUpdated(ProjectPlugin.Application.Instance.ProjectDocument, _printDlgHook.SelectedProjectFolder) { viewModelGetter = () => Application.Instance.ProjectViewModel })
                        {
                            _printDlgHook.SelectedProjectFolder = proj.Folder;
                            if (_printDlgHook.SelectedProjectFolder != null)
                            {
                                // After Postprocess, cancelling is disabled. When PublishedFiles
                                // is above zero, a marquee stage is shown and NeedUpdate is set on
                                // the folder tracker before it is disposed.
                                _printDlgHook.PrintOutputHook.Postprocess(_printDlgHook.SelectedProjectFolder);
                                _printDlgHook.PrintOutputHook.ProgressDlg.EnableCancelling = false;
                                if (_printDlgHook.PrintOutputHook.PublishedFiles > 0)
                                {
                                    _printDlgHook.PrintOutputHook.ProgressDlg.InitStage(
                                        LocalizedStrings.UpdatingFolderContent,
                                        ProgressBarStyle.Marquee,
                                        0, false);
                                    proj.NeedUpdate = true;
                                }
                            }
                            else
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.PublishPdfCommand_Execute_Cannot_find_the_folder_in_project, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                            }
                        }

                        // The output hook is disposed after the tracker's using block ends,
                        // whether or not the folder was found.
                        if (_printDlgHook.PrintOutputHook != null)
                        {
                            _printDlgHook.PrintOutputHook.Dispose();
                            _printDlgHook.PrintOutputHook = null;
                        }
                    }

                    if (_hook != null)
                    {
                        _hook.Dispose();
                        _hook = null;
                    }

                    // The browser pane is shown again only if WillStart hid it and it is still
                    // hidden, after which the panels are set up again.
                    if (_hidePanel)
                    {
                        var pane = Application.Instance.UIApp.GetDockablePane(Application.Instance.PwdiProjectBrowserId);
                        if (pane != null && !pane.IsShown())
                        {
                            pane.Show();
                            Application.Instance.SetupPanels();
                        }
                    }
                }
            }
        }
    }
}
