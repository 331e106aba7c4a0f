/*
 * Publishes Revit views as PDF files into a DMS project folder. PublishPdfDlgCommand picks a
 * supported PDF printer and prepares the local output folder. It builds a PrintDialogHook that
 * carries the printer's output hook from PrinterRegistry, then brackets a posted Revit Print
 * command between PrintHandler.WillStart and PrintHandler.Ended. While printing, PrintHandler
 * listens to ViewPrinted and passes each successful view to ViewPrintedHelper.Process, which
 * records a target file path with the view's attributes and advances the progress dialog. Ended
 * runs the output hook's Postprocess against the selected folder and requests a folder refresh
 * when PublishedFiles, which PublishView increments, is non-zero.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using DmsApi;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using ProjectPlugin.IntegratedCmdHandlers;
using App = ProjectPlugin.Application;
using ZalteRen;
using ZalteRenPresentation;
using ZalteRenPresentation.Editors;
using ProjectPlugin.Utils;
using ZalteRenPresentation.Messages;
using ProjectPlugin;
using ZalteRenPresentation.ViewModels;
using Autodesk.Revit;
using Autodesk.Revit.Attributes;
using System.Diagnostics;
using Autodesk.Revit.DB.Analysis;
using Point = Autodesk.Revit.DB.Point;
using ZalteRenPresentation.Folder;

// ReSharper  disable once CheckNamespace
 






namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Utility class to publish views into DMS
    /// </summary>
    public static class ViewPrintedHelper
    {
        /// <summary>
        /// Publishes one finished output file. With no folder, it imports the file as a new version
        /// into the hook's DestinationFolderPath. With a folder, it publishes to the mapped
        /// repository, the project share, or both. PublishedFiles rises by at most one per call,
        /// even when both targets succeed.
        /// </summary>
        public static void PublishView(string filepath, PrintOutputHookBase printhook, Dictionary<string, string> attributes, ProjectFolder folder,
            ref FileOperationDialogParams dialogParams)
        {
            using (new ScopesLogger())
            {
                // A missing file only shows an error; no counter changes.
                if (!File.Exists(filepath))
                {
                    Ump.Provider.MsgBox(string.Format(LocalizedStrings.ViewPrintedHelper_PublishView_File__0__does_not_exist, Path.GetFileName(filepath)), LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                        MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // Opening for write while sharing only reads fails if another process still holds
                // the file. The exception is swallowed, fs stays null, and the finally block
                // reports the lock.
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
                        if (null == fs)
                        {
                            Ump.Provider.MsgBox(string.Format(LocalizedStrings.ViewPrintedHelper_PublishView_File__0__is_locked_by_some_application, Path.GetFileName(filepath)),
                                LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }

                    if (null == fs)
                        return;
                    // The probe handle is closed right away so it does not hold the file during
                    // publishing.
                    fs.Close();
                }

                string dmsobj;
                string errorMessage;
                // Stays null and is passed unchanged to both import and publish calls.
                string sourceSessionId = null;
                bool eventLaunched = false;
                if (null == folder)
                {
                    var destFolder = printhook.DestinationFolderPath.GetFolderWithConnectionSwitch();

                    // A null or non-DMS destination imports nothing, so dmsobj stays null and
                    // nothing is counted.
                    if (!Folder.IsNullOrNotDms(destFolder))
                        dmsobj = destFolder.ImportFileCreateVersion(filepath, out errorMessage, true, true,
                            sourceSessionId);
                    else
                    {
                        dmsobj = null;
                        errorMessage = null;
                    }

                    // A non-empty returned object id is the only success signal on this path.
                    if (!string.IsNullOrEmpty(dmsobj))
                        eventLaunched = true;
                }
                else
                {
                    if (printhook.CreateSeparateFiles)
                    {
                        // In separate-files mode the path is replaced by the folder's naming rule
                        // applied to this view's attributes, and that name is what gets published.
                        filepath = folder.GetNameByRule(filepath, attributes, false);
                    }

                    if (folder.IsPwMapped)
                    {
                        dmsobj = folder.PublishFile(filepath, out errorMessage, ref dialogParams, false,
                            sourceSessionId);
                        // A cancelled or closed dialog returns here, so the project-share publish
                        // below is skipped and nothing is counted.
                        if (dialogParams.lastFileOperation == FileOperation.CANCEL ||
                            dialogParams.lastFileOperation == FileOperation.CLOSE)
                            return; // could not prepare output
                        // An empty id logs an error and returns, which also skips the share
                        // branch.
                        if (string.IsNullOrEmpty(dmsobj))
                        {
                            Ump.Provider.WriteError(string.Format(LocalizedStrings.ViewPrintedHelper_PublishView_Failed_to_publish_, filepath),
                                true);
                            return;
                        }

                        try
                        {
                            // Attributes are written only when both flags are set; a failure is
                            // logged and publishing still continues.
                            if (printhook.ApplyAttributes && printhook.CreateSeparateFiles)
                                attributes.AttributesToDmsDocument(dmsobj, folder, null);
                        }
                        catch
                        {
                            Dms.Provider.WriteError("Cannot apply the attributed to:" + dmsobj);
                        }

                        // If the application has shut down, the document is left locked and not
                        // counted.
                        if (!App.Instance.IsAlive)
                        {
                            Dms.Provider.WriteError("Application was closed, cannot continue publish");
                            return;
                        }
                        Dms.Provider.Document.UnLock(dmsobj, true);

                        eventLaunched = true;
                    }

                    // Share mapping is checked on its own, so a folder mapped both ways publishes
                    // twice; a non-null result counts as success.
                    if (folder.IsProjectShareMapped)
                    {
                        if (null != folder.PublishFileToShare(filepath, ref dialogParams))
                            eventLaunched = true;
                    }
                }

                if (eventLaunched)
                    printhook.PublishedFiles++;
            }
        }

        /// <summary>
        /// Called once per printed view. It derives the output file path, records it once in
        /// ViewsToPrint with the view's attributes, and advances the progress dialog.
        /// </summary>
        public static void Process(PrintOutputHookBase printhook, Autodesk.Revit.DB.View printedview, ProjectFolder folder)
        {
            using (new ScopesLogger())
            {
                const string defaultOutputExtension = ".pdf";
                const string defaultProduct = "";
                string prodExtension = defaultOutputExtension;
                string productId = defaultProduct;
                string path = "";
                string versionDesc = "";
                // Pumps pending Windows Forms messages so the progress dialog can repaint between
                // printed views.
                System.Windows.Forms.Application.DoEvents();
                // Without PostponedCheckinFolder the whole name comes from CurrentDocumentPath,
                // e.g. "C:\out\Plan.pdf" gives path "C:\out", id "Plan", extension ".pdf". A path
                // with a name but no extension gets ".pdf".
                if (string.IsNullOrEmpty(printhook.PostponedCheckinFolder))
                {
                    prodExtension = Path.GetExtension(printhook.CurrentDocumentPath);
                    productId = Path.GetFileNameWithoutExtension(printhook.CurrentDocumentPath);
                    path = Path.GetDirectoryName(printhook.CurrentDocumentPath);
                    if (!string.IsNullOrEmpty(productId) && string.IsNullOrEmpty(prodExtension))
                        prodExtension = defaultOutputExtension;
                }
                else
                {
                    // Uses the document path, or the title for an unsaved document. For
                    // "C:\p\Tower.rvt", folder "D:\tmp" and a view titled "Level 1" in
                    // separate-files mode, the result is "D:\tmp\Tower - Level 1.pdf".
                    productId =
                        Path.GetFileNameWithoutExtension(string.IsNullOrEmpty(printedview.Document.PathName)
                            ? printedview.Document.Title
                            : printedview.Document.PathName);
                    path = printhook.PostponedCheckinFolder;
                    if (printhook.CreateSeparateFiles)
                        versionDesc = " - " + printedview.GetTitleForPublishing();
                }

                // Any empty part means no usable name; the message names the document and nothing
                // is recorded for this view.
                if (string.IsNullOrEmpty(prodExtension) || string.IsNullOrEmpty(productId) || string.IsNullOrEmpty(path))
                {
                    Ump.Provider.MsgBox(
                        string.Format(LocalizedStrings.ViewPrintedHelper_Process_Cannot_obtain_output_file_name_for__0__,
                            string.IsNullOrEmpty(printhook.CurrentDocumentPath)
                                ? string.IsNullOrEmpty(printedview.Document.Title)
                                    ? "unknown document"
                                    : Path.GetFileName(printedview.Document.Title)
                                : Path.GetFileName(printhook.CurrentDocumentPath)),
                        LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK,
                        MessageBoxImage.Error);
                    return;
                }

                string filepath = Path.Combine(path, productId + versionDesc + prodExtension);

                // Cleaning happens before the duplicate check, so the cleaned path is the
                // dictionary key.
                var invalids = Path.GetInvalidPathChars();
                // Replace invalid characters with empty strings.
                foreach (char c in invalids)
                {
                    filepath = filepath.Replace(c.ToString(), "");
                }

                // In the CurrentDocumentPath mode every view yields the same path, so only the
                // first view adds an entry and bumps RenderedFiles; later views are ignored.
                if (!printhook.ViewsToPrint.ContainsKey(filepath))
                {
                    // The view's parameters, gathered with these flags, travel with the path so
                    // they can later be applied to the published document.
                    var attributes = printedview.Parameters.GetAttributes(false, true);
                    printhook.ViewsToPrint.Add(filepath, attributes);
                    printhook.RenderedFiles++;
                    printhook.ProgressDlg.Value = printhook.RenderedFiles;

                    printhook.ProgressDlg.Status = string.Format(LocalizedStrings.PDFPublish_Stage_2,
                        printhook.RenderedFiles, printhook.TotalFiles);
                    // Returns focus to Revit's main window after the progress update.
                    Win32.SetActiveWindow(Application.MainWindow);
                }
            }
        }
    }

    /// <summary>
    /// Revit command handler class to publish selected items in DMS to PDF
    /// </summary>
    public class PublishPdfDlgCommand : ObservableCommand
    {
        #region Members

        /// <summary>
        /// Replaced in Execute by the folder that ProjectFolderUpdated resolves, so later calls use
        /// the refreshed instance.
        /// </summary>
        ProjectFolder _folder;
        readonly bool _printToSingleFile; // print all to a single file

        #endregion

        #region Constructor

        public PublishPdfDlgCommand(ProjectFolder folder, bool printToSingle) 
        {
            _folder = folder;
            _printToSingleFile = printToSingle;
        }

        #endregion


        #region Overridden methods

        /// <summary>
        /// Enabled only with a folder, an active document, and a mapped repository folder of one of
        /// the two accepted repository types, and only while RenderDlgHook reports no rendered
        /// view.
        /// </summary>
        public override bool CanExecute(object parameter)
        {
            return (null != _folder && null != Application.Instance.UIApp.ActiveUIDocument &&
                    null != _folder.MappedRepositoryFolder &&
                    (_folder.MappedRepositoryFolder.Repository.RepositoryType ==
                     ZalteRen.RepositoryType.PwdisConnector ||
                     _folder.MappedRepositoryFolder.Repository.RepositoryType ==
                     ZalteRen.RepositoryType.DesignWorks) &&
                    !RenderDlgHook.HaveRenderedView);
        }

        public override void Execute(object parameter)
        {
            using (new InCommandState(App.Instance.ProjectViewModel))
            using (new ScopesLogger())
            {
                // Rechecked because project or document state can change between enabling the
                // command and running it.
                if (!CanExecute(_folder))
                    return;

                if (!Application.Instance.ProjectDocument.Document.Exists)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK,
                        MessageBoxImage.Error);
                    return;
                }

                Document doc = Application.Instance.UIApp.ActiveUIDocument.Document;
                // Resolves the folder again from the project; a null result means it is no longer
                // in the project. RaiseCanExecuteChanged lets bound UI re-evaluate the command.
                using (ProjectFolderUpdated projectFolder = new ProjectFolderUpdated(Application.Instance.ProjectDocument, _folder))
                {
                    projectFolder.viewModelGetter = () => Application.Instance.ProjectViewModel;
                    _folder = projectFolder.Folder;
                    if (null == _folder)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.PublishPdfCommand_Execute_Cannot_find_the_folder_in_project,
                            LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK,
                            MessageBoxImage.Error);
                        RaiseCanExecuteChanged();
                        return;
                    }

                    Application.Instance.TrackFeatureUsage(FeatureTrackingIds.PublishPDF);

                    // let's get the printer
                    string printer = _folder.Project.DefaultPdfPrinter;
                    // Printer choice: the project's default printer if it is supported. Otherwise
                    // the user may accept the first supported printer; declining stops the
                    // command.
                    if (!string.IsNullOrEmpty(printer))
                    {
                        if (!PrinterRegistry.GetSupportedPrinters().Contains(printer))
                        {
                            if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.PublishPdfCommand_Execute_, printer), LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.YesNo, MessageBoxImage.Error) == MessageBoxResult.No)
                                return;

                            // With no supported printers this is null, which the empty check below
                            // reports.
                            printer = (PrinterRegistry.GetSupportedPrinters()).FirstOrDefault(); 
                        }
                    }
                    else
                    {
                        // With no project default, the first supported printer is offered the same
                        // way, and declining stops the command.
                        var defaultPrinter = printer = (PrinterRegistry.GetSupportedPrinters()).FirstOrDefault(); 
                        if (!string.IsNullOrEmpty(defaultPrinter))
                        {
                            if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.PublishPdfCommand_Execute_NoDefaultPrinter, defaultPrinter),
                                    LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.YesNo, MessageBoxImage.Error) ==
                                MessageBoxResult.No)
                                return;
                            printer = defaultPrinter;
                        }
                    }

                    if (string.IsNullOrEmpty(printer))
                    {
                        Ump.Provider.MsgBox(
                            LocalizedStrings.PublishPdfCommand_Execute_Cannot_publish_to_PDF_because_there_are_no_supported_PDF_printers_installed_on_your_system, 
                            LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }


                    // The local mirror path is normalized to backslashes and created if missing; a
                    // creation failure is reported like a missing folder.
                    string output = _folder.GetLocalPath(true);
                    if (string.IsNullOrEmpty(output))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist,
                            LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK,
                            MessageBoxImage.Error);
                        return;
                    }

                    output = output.Replace("/", "\\");
                    try
                    {
                        if (!Directory.Exists(output))
                            Directory.CreateDirectory(output);
                    }
                    catch
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist,
                            LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK,
                            MessageBoxImage.Error);
                        return;
                    }

                    string originalDocName =
                        Path.GetFileNameWithoutExtension(Application.Instance.UIApp.ActiveUIDocument.Document.PathName);
                    // The project name falls back to the document title when the document has
                    // never been saved.
                    var printhook = new PrintDialogHook
                    {
                        ProjectName = !string.IsNullOrEmpty(originalDocName) ? originalDocName : Application.Instance.UIApp.ActiveUIDocument.Document.Title,
                        PredefinedProjectFolder = _folder,
                        PrinterToUse = printer
                    };
                    // Disposes any output hook the new dialog hook already holds before assigning
                    // the printer's hook.
                    if (null != printhook.PrintOutputHook)
                    {
                        printhook.PrintOutputHook.Dispose();
                        printhook.PrintOutputHook = null;
                    }

                    // GetHook may return null; then Preprocess is skipped, and both the
                    // ViewPrinted handler and Ended do no publishing for this run.
                    printhook.PrintOutputHook = PrinterRegistry.GetHook(printer);
                    if (null != printhook.PrintOutputHook)
                        printhook.PrintOutputHook.Preprocess();

                    // Order matters: WillStart subscribes to ViewPrinted and hides the browser
                    // pane, WinHooks attaches to printhook, and SendMessage returns only after the
                    // main window has handled the Print command, so Ended runs after that
                    // handling.
                    using (PrintHandler handler = new PrintHandler() { Application = Application.Instance })
                    {
                        using (ProjectPlugin.Utils.WinHooks hook = new ProjectPlugin.Utils.WinHooks(printhook))
                        {
                            handler.WillStart(printhook);
                            var postCommand = RevitCommandId.LookupPostableCommandId(PostableCommand.Print);
                            Win32.SendMessage(Application.MainWindow, Win32.WM_COMMAND,
                                new IntPtr((int) postCommand.Id), IntPtr.Zero);
                            handler.Ended(null);
                        }
                    }

                    // When the application is no longer alive, NeedUpdate is cleared so no folder
                    // update is requested.
                    if (!App.Instance.IsAlive)
                        projectFolder.NeedUpdate = false;
                }
            }
        }

        #endregion
    }

    /// <summary>
    /// Drives one print run: WillStart subscribes to ViewPrinted, each printed view is routed to
    /// ViewPrintedHelper.Process, Ended publishes and cleans up, and Dispose releases whatever
    /// Ended left.
    /// </summary>
    class PrintHandler : CommandHandler
    {
        /// <summary>
        /// Created and owned here only when WillStart receives no PrintDialogHook; otherwise the
        /// caller owns its WinHooks.
        /// </summary>
        ProjectPlugin.Utils.WinHooks _hook;
        /// <summary>
        /// Records whether WillStart hid the browser pane, so Ended shows it again only in that
        /// case.
        /// </summary>
        bool  _hidePanel;
        /// <summary>
        /// Kept as one delegate instance so Ended can remove the same handler it added.
        /// </summary>
        readonly EventHandler<ViewPrintedEventArgs> _viewPrintedHandler;
        private PrintDialogHook _printDlgHook;

        public PrintHandler()
        {
            _viewPrintedHandler = ControlledApplication_ViewPrinted;
            _hidePanel = false;
        }

        /// <summary>
        /// Always returns null. Without a project document it returns before subscribing or hiding
        /// anything.
        /// </summary>
        public override bool? WillStart(object parameter)
        {
            if (null == App.Instance.ProjectDocument)
                return null;

            using (new ScopesLogger())
            {
                _hidePanel = false;
                DockablePane dock = App.Instance.UIApp.GetDockablePane(App.Instance.ZalteRenBrowserId);
                if (parameter is PrintDialogHook)
                {
                    _printDlgHook = parameter as PrintDialogHook;
                }
                else
                {
                    // With no supplied hook it builds its own, named from the document file or
                    // title, and attaches its own WinHooks.
                    string fileName =
                        Path.GetFileNameWithoutExtension(this.Application.UIApp.ActiveUIDocument.Document.PathName);

                    _printDlgHook = new PrintDialogHook
                    {
                        ProjectName = !string.IsNullOrEmpty(fileName) ? fileName : this.Application.UIApp.ActiveUIDocument.Document.Title
                    };
                    _hook =
                        new ProjectPlugin.Utils.WinHooks(_printDlgHook);
                }

                if (null != dock && dock.IsShown())
                {
                    dock.Hide();
                    _hidePanel = true;
                }

                // Subscribed last, after the hook is set, since the handler reads _printDlgHook.
                this.Application.Documents.ViewPrinted += _viewPrintedHandler;
                return null;
            }
        }

        /// <summary>
        /// Unsubscribes first so no more views reach Process, then publishes through the output
        /// hook and disposes it, releases its own WinHooks, and restores the pane.
        /// </summary>
        public override void Ended(object parameter)
        {
            if (null == App.Instance.ProjectDocument)
                return;
            using (new InCommandState(App.Instance.ProjectViewModel))
            using (new ScopesLogger())
            {
                this.Application.Documents.ViewPrinted -= _viewPrintedHandler;

                if (_printDlgHook.PrintOutputHook != null && null != _printDlgHook.SelectedProjectFolder)
                {
                    using (ProjectFolderUpdated projectFolder = new ProjectFolderUpdated(App.Instance.ProjectDocument, _printDlgHook.SelectedProjectFolder))
                    {
                        projectFolder.viewModelGetter = () => App.Instance.ProjectViewModel;
                        // The selected folder is replaced by the refreshed instance before
                        // Postprocess uses it.
                        _printDlgHook.SelectedProjectFolder = projectFolder.Folder;
                        if (null != _printDlgHook.SelectedProjectFolder)
                        {
                            _printDlgHook.PrintOutputHook.Postprocess(_printDlgHook.SelectedProjectFolder);

                            // Cancelling is turned off before the folder refresh stage; a marquee
                            // stage and NeedUpdate follow only when at least one file was
                            // published.
                            _printDlgHook.PrintOutputHook.ProgressDlg.EnableCancelling = false;
                            if (0 != _printDlgHook.PrintOutputHook.PublishedFiles)
                            {
                                _printDlgHook.PrintOutputHook.ProgressDlg.InitStage(
                                    LocalizedStrings.UpdatingFolderContent, System.Windows.Forms.ProgressBarStyle.Marquee, 0,
                                    false);
                                projectFolder.NeedUpdate = true;
                            }
                        }
                        else
                            Ump.Provider.MsgBox(LocalizedStrings.PublishPdfCommand_Execute_Cannot_find_the_folder_in_project,
                                LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK,
                                MessageBoxImage.Error);
                    }

                    if (null != _printDlgHook.PrintOutputHook)
                    {
                        _printDlgHook.PrintOutputHook.Dispose();
                        _printDlgHook.PrintOutputHook = null;
                    }
                }

                if (null != _hook)
                {
                    _hook.Dispose();
                    _hook = null;
                }

                if (_hidePanel)
                {
                    DockablePane dock = App.Instance.UIApp.GetDockablePane(App.Instance.ZalteRenBrowserId);
                    if (null != dock && !dock.IsShown())
                        dock.Show();
                }
            }
        }

        /// <summary>
        /// Skips events when there is no output hook, the print did not succeed, or there are no
        /// views. The first event sets TotalFiles, e.g. 12 views give a bar of 12 blocks reading 0
        /// of 12, with cancelling enabled.
        /// </summary>
        internal void ControlledApplication_ViewPrinted(object sender, ViewPrintedEventArgs e)
        {
            using (new ScopesLogger())
            {
                if (null == _printDlgHook.PrintOutputHook)
                    return;

                if (RevitAPIEventStatus.Succeeded != e.Status)
                    return;

                if (0 == e.TotalViews)
                    return;

                if (0 == _printDlgHook.PrintOutputHook.TotalFiles)
                {
                    _printDlgHook.PrintOutputHook.TotalFiles = e.TotalViews;
                    _printDlgHook.PrintOutputHook.ProgressDlg.InitStage(
                        string.Format(LocalizedStrings.PDFPublish_Stage_2, 
                        _printDlgHook.PrintOutputHook.RenderedFiles, _printDlgHook.PrintOutputHook.TotalFiles),
                        System.Windows.Forms.ProgressBarStyle.Blocks, _printDlgHook.PrintOutputHook.TotalFiles, true);
                }

                // After the user cancels, remaining views are still printed but are no longer
                // recorded.
                if (_printDlgHook.PrintOutputHook.ProgressDlg.IsCancelled)
                    return;

                ViewPrintedHelper.Process(_printDlgHook.PrintOutputHook, e.View, _printDlgHook.SelectedProjectFolder);
            }
        }

        /// <summary>
        /// Both references are nulled when released, so anything Ended already disposed is not
        /// disposed a second time.
        /// </summary>
        public override void Dispose()
        {
            using (new ScopesLogger())
            {
                if (null != _hook)
                {
                    _hook.Dispose();
                    _hook = null;
                }

                if (null != _printDlgHook && null != _printDlgHook.PrintOutputHook)
                {
                    _printDlgHook.PrintOutputHook.Dispose();
                    _printDlgHook.PrintOutputHook = null;
                }
            }
        }

    }
}
