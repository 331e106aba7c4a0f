/*
 * Publishes Revit views to PDF and places the output in a project repository folder.
 * PublishPdfDlgCommand checks preconditions, picks a supported PDF printer, prepares the local
 * output folder and builds a PrintDialogHook carrying that printer's output hook. It then posts
 * Revit's Print command inside a PrintHandler scope. While printing, each ViewPrinted event goes
 * through ViewPrintedHelper.Process, which records the output path and the view's attributes in
 * the hook's ViewsToPrint map, and Revit task dialogs are answered or replaced. PrintHandler.Ended
 * unsubscribes, runs the hook's Postprocess on a refreshed folder and marks the folder for update
 * when PublishedFiles, which PublishView increments, is non-zero.
 */
using System;
using System.Collections.Generic;
using ZalteRen;

using ZalteRenPresentation;

using System.Windows;
using System.Windows.Forms;
using System.IO;
using ZalteRenPresentation.Messages;
using System.Linq;
using ZalteRenPresentation.Editors;
using ProjectPlugin.Utils;
using ProjectPlugin.Properties;
using DmsApi;

using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Static helpers shared by the print pipeline; both methods change counters and collections on
    /// the PrintOutputHookBase they are given rather than returning a result.
    /// </summary>
    public static class ViewPrintedHelper
    {
        /// <summary>
        /// Publish a file to DMS repository.
        /// </summary>
        /// <param name="filepath">File path to be published.</param>
        /// <param name="printhook">Print hook.</param>
        /// <param name="attributes">Attributes to be applied to DMS document on publishing.</param>
        /// <param name="folder">Target folder in DMS.</param>
        public static void PublishView(string filepath, PrintOutputHookBase printhook, 
            Dictionary<string, string> attributes, ProjectFolder folder, ref FileOperationDialogParams dialogParams)
        {
            // The logger scope is disposed on every exit path, including the early returns below.
            using (new ScopesLogger())
            {
                // check whether the file exists
                if (!File.Exists(filepath))
                {
                    // A missing file shows a message and returns without touching PublishedFiles,
                    // so the caller's published count stays unchanged.
                    Ump.Provider.MsgBox(string.Format(LocalizedStrings.ViewPrintedHelper_PublishView_File__0__does_not_exist,
                                                Path.GetFileName(filepath)),
                                    LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                                    MessageBoxButton.OK, MessageBoxImage.Hand);
                    return;
                }

                #region Check that the file is not locked by other application
                // open file for writing (locking) to ensure the render process is done with it.
                if (printhook.NeedsUnlockedFile)
                {
                    // Probe for a finished render: opening with write access and FileShare.Read
                    // fails while another handle that conflicts with this access is still open.
                    // Any exception is swallowed and only leaves fs null.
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
                        // The message is raised from the finally block, so it appears whenever the
                        // open did not produce a stream, whether or not it threw.
                        if (null == fs)
                        {
                            Ump.Provider.MsgBox(string.Format(LocalizedStrings.ViewPrintedHelper_PublishView_File__0__is_locked_by_some_application,
                                Path.GetFileName(filepath)),
                                LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                                MessageBoxButton.OK, MessageBoxImage.Hand);
                        }
                    }
                    // The return sits after the finally, so a locked file is never published; the
                    // probe handle is closed right away so the import below can open the file.
                    if (null == fs)
                        return;
                    fs.Close();
                }
                #endregion

                // etag stays null here and is passed unchanged to the DMS import and publish
                // calls.
                string etag = null;
                string sharedFile = "";
                string desingFile = "";
                // Set by any target that accepts the file; PublishedFiles still grows by at most
                // one per call, even when both the PW and the share mapping succeed.
                bool published = false;

                // Without a project folder the destination comes from the hook's
                // DestinationFolderPath. The import runs only for a non-null DMS folder, and
                // success means a non-empty returned document name.
                if (null == folder)
                {
                    var destFolder = Utils.Extenstions.GetFolderWithConnectionSwitch(printhook.DestinationFolderPath);
                    if (!Folder.IsNullOrNotDms(destFolder))
                        desingFile = destFolder.ImportFileCreateVersion(filepath, out sharedFile, true, true, etag);
                    if (!string.IsNullOrEmpty(desingFile))
                        published = true;
                }
                else
                {
                    // Print to separate files: attribute up process. 
                    if (printhook.CreateSeparateFiles)
                    {
                        // With separate files, filepath is replaced by the name GetNameByRule
                        // builds from the view attributes, and that name is what both the PW and
                        // the share publish calls below use.
                        filepath = Utils.Extenstions.GetNameByRule(folder, filepath, attributes, true);
                    }

                    if (folder.IsPwMapped)
                    {
                        // dialogParams is passed by ref, so the choice the user makes in the file
                        // operation dialog carries back to the caller and on to later files.
                        desingFile = folder.PublishFile(filepath, out sharedFile, ref dialogParams, false, etag);
                        // Abort or Cancel ends the whole call: the share publish below is skipped
                        // and nothing is counted.
                        if (dialogParams.lastFileOperation == FileOperation.Abort || 
                            dialogParams.lastFileOperation == FileOperation.Cancel)
                            return;

                        // An empty result counts as failure; the error is logged and the call
                        // returns, which also skips the share mapping.
                        if (string.IsNullOrEmpty(desingFile))
                        {
                            Ump.Provider.WriteError(string.Format(LocalizedStrings.ViewPrintedHelper_PublishView_Failed_to_publish_to_pw_0, filepath), true);
                            return;
                        }

                        #region Check &Update revit document attributes and publish
                        // Attributes are written only when both ApplyAttributes and
                        // CreateSeparateFiles are set. A failure is logged and not rethrown, so
                        // the unlock step still runs.
                        try
                        {
                            //the document is already published, here just updates the attributes of it.
                            if (printhook.ApplyAttributes && printhook.CreateSeparateFiles)
                                Utils.RevitUtils.AttributesToDmsDocument(attributes, desingFile, folder);
                        }
                        catch
                        {
                            Ump.Provider.WriteError(LocalizedStrings.RevitUtils_AttributesToDmsDocument_Failed_to_update_environment_attributes, true);
                            Dms.Provider.WriteError("Cannot apply the attributed to:" + desingFile);
                            //ignore error, because the file will be unlocked latter - it is more important!
                        }
                        // If the application is shutting down, the call returns before the unlock
                        // and without counting the file.
                        if (!Application.Instance.IsAlive)
                        {
                            Dms.Provider.WriteError("Application was closed, cannot continue publish");
                            return;
                        }

                        // Ensure that the modified file is checked in on exit, even if the print hook was aborted
                        if (!Dms.Provider.Document.UnLock(desingFile, true))
                        {
                            // A failed unlock is only logged; execution continues and the file is
                            // still counted as published.
                            Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotCheckInFileError,
                                Path.GetFileName(filepath).ToLower(), true), false);
                            //ignore error, because the file will be unlocked latter - it is more important!
                        }
                        #endregion
                        published = true;
                    }

                    // The share mapping is independent of the PW mapping; a folder mapped to both
                    // publishes to both, and a non-null result from the share counts as success.
                    if (folder.IsProjectShareMapped)
                    {
                        if (null != folder.PublishFileToShare(filepath, ref dialogParams))
                            published = true;
                    }
                }

                if (published)
                    printhook.PublishedFiles++;
            }
        }

        /// <summary>
        /// Called once per ViewPrinted event. It builds the output path Revit's printer is expected
        /// to produce for the view, records it with the view's attributes once, and advances the
        /// progress dialog. It does not publish anything.
        /// </summary>
        public static void Process(PrintOutputHookBase printhook, Autodesk.Revit.DB.View printedview, ProjectFolder folder)
        {
            using (new ScopesLogger())
            {
                // Default extension; the first branch below overwrites it with the document path's
                // extension.
                string fileExtension = ".pdf";
                string fileNameWithoutExt = "";
                string folderPath = "";
                string separateNameAditional = "";

                // Processes queued window messages so the progress dialog stays responsive between
                // views.
                System.Windows.Forms.Application.DoEvents();

                // Without a postponed check-in folder, the path comes from CurrentDocumentPath.
                if (string.IsNullOrEmpty(printhook.PostponedCheckinFolder))
                {
                    //Original behaviour, without Publish services
                    fileExtension = Path.GetExtension(printhook.CurrentDocumentPath);
                    fileNameWithoutExt = Path.GetFileNameWithoutExtension(printhook.CurrentDocumentPath);
                    folderPath = Path.GetDirectoryName(printhook.CurrentDocumentPath);
                    // Example: "C:\out\Plan" gives folder "C:\out", name "Plan" and no extension,
                    // so ".pdf" is used; "C:\out\Plan.pdf" keeps its own ".pdf".
                    if (!string.IsNullOrEmpty(fileNameWithoutExt) && string.IsNullOrEmpty(fileExtension))
                        fileExtension = ".pdf";
                }
                else
                {
                    //When the file is located under Publish project folder.
                    fileNameWithoutExt = Path.GetFileNameWithoutExtension(string.IsNullOrEmpty(printedview.Document.PathName)
                        ? printedview.Document.Title : printedview.Document.PathName);
                    // Example: for document "C:\proj\Tower.rvt" and separate files where
                    // GetTitleForPublishing returns "A101", the path becomes
                    // "<PostponedCheckinFolder>\Tower - A101.pdf". An unsaved document (empty
                    // PathName) uses its Title instead.
                    folderPath = printhook.PostponedCheckinFolder;
                    if (printhook.CreateSeparateFiles)
                        separateNameAditional = " - " + RevitUtils.GetTitleForPublishing(printedview);
                }

                // If any of the three parts is empty the view is not recorded. The message names
                // the document path, else its title, else "unknown document".
                if (string.IsNullOrEmpty(fileExtension) || string.IsNullOrEmpty(fileNameWithoutExt) || string.IsNullOrEmpty(folderPath))
                {
                    Ump.Provider.MsgBox(string.Format(LocalizedStrings.ViewPrintedHelper_Process_Cannot_obtain_output_file_name_for__0__, 
                                                    (!string.IsNullOrEmpty(printhook.CurrentDocumentPath)) ? Path.GetFileName(printhook.CurrentDocumentPath) : 
                                                    ((!string.IsNullOrEmpty(printedview.Document.Title)) ? Path.GetFileName(printedview.Document.Title) : "unknown document")),
                                    LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                                    MessageBoxButton.OK, MessageBoxImage.Hand);
                    return;
                }

                

                string filepath = Path.Combine(folderPath,
                        fileNameWithoutExt + separateNameAditional + fileExtension);

                //Clean file name from invalid chars
                var invalidChars = Path.GetInvalidPathChars();
                // Removes every character in GetInvalidPathChars from the whole path. Directory
                // separators and the drive colon are not in that set, so they remain.
                foreach (var c in invalidChars)
                {
                    filepath = filepath.Replace(c.ToString(), "");
                }
                // The cleaned path is the key. A second view that yields the same path is skipped
                // entirely: no attributes are read and no counter moves, so RenderedFiles counts
                // distinct paths and can end below TotalFiles.
                if (!printhook.ViewsToPrint.ContainsKey(filepath))
                {
                    var attributes = RevitUtils.GetAttributes(printedview.Parameters, enableSkipRows: true);
                    printhook.ViewsToPrint.Add(filepath, attributes);

                    // TotalFiles was set by the ViewPrinted handler on the first event, so the
                    // status reads, for example, 3 of 5.
                    printhook.RenderedFiles++;
                    printhook.ProgressDlg.Value = printhook.RenderedFiles;
                    printhook.ProgressDlg.Status = string.Format(LocalizedStrings.PDFPublish_Stage_2,
                        printhook.RenderedFiles, printhook.TotalFiles);

                    // Returns activation to the Revit main window after the progress dialog has
                    // been updated.
                    Win32.SetActiveWindow(Application.MainWindow);
                }
            }
        }
    }

    /// <summary>
    /// Command that publishes the active Revit document to PDF into a project folder by driving
    /// Revit's own Print command with a prepared dialog hook.
    /// </summary>
    public class PublishPdfDlgCommand : ObservableCommand
    {
        /// <summary>
        /// _folder may later be replaced in Execute by the refreshed folder instance.
        /// </summary>
        public PublishPdfDlgCommand(ProjectFolder folder, bool printToSingle)
        {
            _folder = folder;
            _printToSingleFile = printToSingle;
        }
        /// <summary>
        /// The parameter is not read; the result depends only on _folder and application state. It
        /// requires an active UI document, a mapped repository folder of type Center or
        /// SoloNextGeneration, and RenderDlgHook.HaveRenderedView being false.
        /// </summary>
        public override bool CanExecute(object parameter)
        {
            return null != _folder &&
                null != Application.Instance.UIApp.ActiveUIDocument &&
                null != _folder.MappedRepositoryFolder &&
                (_folder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.Center ||
                _folder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.SoloNextGeneration)
                && !RenderDlgHook.HaveRenderedView;
        }
        public override void Execute(object parameter)
        {
            using (new InCommandState(Application.Instance.ProjectViewModel))
            using (new ScopesLogger())
            {
                // Rechecked here because state can change between the UI query and the actual
                // invocation.
                if (!CanExecute(_folder))
                    return;

                // The project document no longer exists, so there is nothing to publish into.
                if (!Application.Instance.ProjectDocument.Document.Exists)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted,
                        LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                        MessageBoxButton.OK, MessageBoxImage.Hand);
                    return;
                }

                var currentRevitDoc = Application.Instance.UIApp.ActiveUIDocument.Document;

                //prepare folder for publishing
                using (var folderUpdated = new ProjectFolderUpdated(Application.Instance.ProjectDocument, _folder)
                {
                    viewModelGetter = () => Application.Instance.ProjectViewModel
                })
                {
                    // _folder is replaced by the refreshed folder. If it is null,
                    // RaiseCanExecuteChanged makes the UI query again, and with _folder now null
                    // CanExecute returns false.
                    _folder = folderUpdated.Folder;
                    if (null == _folder)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.PublishPdfCommand_Execute_Cannot_find_the_folder_in_project,
                                        LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                                        MessageBoxButton.OK, MessageBoxImage.Hand);
                        base.RaiseCanExecuteChanged();
                        return;
                    }

                    Application.Instance.TrackFeatureUsage(FeatureTrackingIds.PublishPDF);

                    //get printer
                    string printerName = _folder.Project.DefaultPdfPrinter;
                    // A project default printer that is not in the supported list prompts Yes/No.
                    // No aborts; Yes falls back to the first supported printer, which is null when
                    // none is installed and then fails at the check below.
                    if (!string.IsNullOrEmpty(printerName))
                    {
                        if (!PrinterRegistry.GetSupportedPrinters().Contains(printerName))
                        {
                            if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.PublishPdfCommand_Execute_,
                                                printerName), LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                                                MessageBoxButton.YesNo, MessageBoxImage.Hand) == MessageBoxResult.No)
                                return;
                            printerName = PrinterRegistry.GetSupportedPrinters().FirstOrDefault();
                        }
                    }
                    else
                    {
                        // With no default, the first supported printer is offered for
                        // confirmation. If none exists, both variables stay null and the empty
                        // check below reports it.
                        string autoPrinter = printerName = PrinterRegistry.GetSupportedPrinters().FirstOrDefault();
                        if (!string.IsNullOrEmpty(autoPrinter))
                        {
                            if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.PublishPdfCommand_Execute_NoDefaultPrinter,
                                autoPrinter), LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                                MessageBoxButton.YesNo, MessageBoxImage.Hand) == MessageBoxResult.No)
                                return;
                            printerName = autoPrinter;
                        }
                    }

                    if (string.IsNullOrEmpty(printerName))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.PublishPdfCommand_Execute_Cannot_publish_to_PDF_because_there_are_no_supported_PDF_printers_installed_on_your_system,
                                        LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                                        MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }

                    //prepare output folder
                    string outputFolder = _folder.GetLocalPath(true);
                    // GetLocalPath(true) yields the local working path of the folder; an empty
                    // result ends the command.
                    if (string.IsNullOrEmpty(outputFolder))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist,
                                        LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                                        MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }

                    // Forward slashes are normalized to backslashes before the path is handed to
                    // Directory calls.
                    outputFolder = outputFolder.Replace('/', '\\');

                    //maybe not needed in >=Revit2015API, no exception is thrown when output folder does not exist.
                    try
                    {
                        // Any exception while creating the directory is reported with the same
                        // "does not exist" message.
                        if (!Directory.Exists(outputFolder))
                            Directory.CreateDirectory(outputFolder);
                    }
                    catch
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist,
                                        LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                                        MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }

                    //prepare the print dialog hook
                    string projectName = Path.GetFileNameWithoutExtension(Application.Instance.UIApp.ActiveUIDocument.Document.PathName);
                    // The project name is the document file name without extension, or its Title
                    // when the document has never been saved.
                    PrintDialogHook dlgHook = new PrintDialogHook()
                    {
                        ProjectName = !string.IsNullOrEmpty(projectName) ? projectName : Application.Instance.UIApp.ActiveUIDocument.Document.Title,
                        PredefinedProjectFolder = _folder,
                        PrinterToUse = printerName
                    };

                    // Any output hook already present is disposed before being replaced, so only
                    // the printer-specific hook below stays alive.
                    if (null != dlgHook.PrintOutputHook)
                    {
                        dlgHook.PrintOutputHook.Dispose();
                        dlgHook.PrintOutputHook = null;
                    }

                    // GetHook can return null. Then Preprocess is skipped, and later the
                    // ViewPrinted handler ignores events and Ended skips post-processing, since
                    // both check PrintOutputHook.
                    dlgHook.PrintOutputHook = PrinterRegistry.GetHook(printerName);
                    if (null != dlgHook.PrintOutputHook)
                        dlgHook.PrintOutputHook.Preprocess();

                    //Is OK to Show a print dialog hook
                    using (var handler = new PrintHandler()
                    {
                        Application = Application.Instance
                    })
                    using (var hook = new WinHooks(dlgHook))
                    {
                        // Passing dlgHook as a PrintDialogHook means the handler uses it as is and
                        // creates no WinHooks of its own; this call subscribes the print and
                        // dialog events.
                        handler.WillStart(dlgHook);
                        //call the PRINT command
                        var id = RevitCommandId.LookupPostableCommandId(PostableCommand.Print);

                        // SendMessage does not return until the main window has handled the
                        // WM_COMMAND carrying the Print command id, so Ended below runs only after
                        // that handling.
                        Win32.SendMessage(Application.MainWindow, Win32.WM_COMMAND,
                            new IntPtr((int)id.Id), IntPtr.Zero);

                        // Ended unsubscribes and post-processes; afterwards the using blocks
                        // dispose the WinHooks first and the handler second.
                        handler.Ended();
                    }

                    //Do not update the folder if Revit was exited, Revit APi calls return invalid state and crash Revit append!
                    if (!Application.Instance.IsAlive)
                        folderUpdated.NeedUpdate = false;

                } // folderUpdated
             } // Using
        }

        #region private data
        /// <summary>
        /// Replaced by the refreshed folder on each Execute.
        /// </summary>
        private ProjectFolder _folder;
        private bool _printToSingleFile;
        #endregion
    }

    /// <summary>
    /// Scope around one Revit print. WillStart subscribes the print and dialog events and hides the
    /// browser pane; Ended undoes this and post-processes the output hook.
    /// </summary>
    internal class PrintHandler : CommandHandler
    {
        public PrintHandler()
        {
            // The delegates are created once and stored, so the very same instances are added in
            // WillStart and removed in Ended; a new delegate would not unsubscribe.
            _viewPrintedHandler = new EventHandler<ViewPrintedEventArgs>(ControlledApplication_ViewPrinted);
            _revitDlgShowingHandler = new EventHandler<DialogBoxShowingEventArgs>(RevitDlgShowingHandler);
            _hidePanel = false;
            _ignoreOwnMessage = false;
        }

        /// <summary>
        /// Always returns null. Without a ProjectDocument nothing is subscribed, and Ended returns
        /// early under the same condition.
        /// </summary>
        public override bool? WillStart(object parameter)
        {
            if (null == ProjectPlugin.Application.Instance.ProjectDocument)
                return null;

            using (new ScopesLogger())
            {
                _hidePanel = false;
                var dp = ProjectPlugin.Application.Instance.UIApp.GetDockablePane(ProjectPlugin.Application.Instance.ZalteRenBrowserId);

                // Any parameter that is not a PrintDialogHook gets a fresh hook named after the
                // active document, plus a WinHooks that this handler owns and disposes in Ended or
                // Dispose.
                if (parameter is PrintDialogHook)
                {
                    _printDlgHook = parameter as PrintDialogHook;
                }
                else
                {
                    string projectName = Path.GetFileNameWithoutExtension(this.Application.UIApp.ActiveUIDocument.Document.PathName);
                    _printDlgHook = new PrintDialogHook()
                    {
                        ProjectName = !string.IsNullOrEmpty(projectName) ? projectName
                        : this.Application.UIApp.ActiveUIDocument.Document.Title
                    };
                    _hook = new WinHooks(_printDlgHook);
                }

                // The pane is hidden only if it is shown, and _hidePanel records this so Ended
                // shows it again.
                if (null != dp && dp.IsShown())
                {
                    dp.Hide();
                    _hidePanel = true;
                }

                this.Application.Documents.ViewPrinted += _viewPrintedHandler;
                ProjectPlugin.Application.Instance.DialogBoxShowing += _revitDlgShowingHandler;

                return null;
            }
        }

        public override void Ended(object parameter = null)
        {
            if (null == ProjectPlugin.Application.Instance.ProjectDocument)
                return;
            using (new InCommandState(ProjectPlugin.Application.Instance.ProjectViewModel))
            using (new ScopesLogger())
            {
                // Events are removed first, so prompts raised during post-processing no longer
                // reach these handlers.
                this.Application.Documents.ViewPrinted -= _viewPrintedHandler;
                ProjectPlugin.Application.Instance.DialogBoxShowing -= _revitDlgShowingHandler;

                // Post-processing needs both an output hook and a selected project folder; without
                // them only cleanup runs.
                if (null != _printDlgHook.PrintOutputHook &&
                    null != _printDlgHook.SelectedProjectFolder)
                {
                    using (var folderUpdated = new ProjectFolderUpdated(ProjectPlugin.Application.Instance.ProjectDocument,
                        _printDlgHook.SelectedProjectFolder)
                    {
                        viewModelGetter = () => ProjectPlugin.Application.Instance.ProjectViewModel
                    })
                    {
                        _printDlgHook.SelectedProjectFolder = folderUpdated.Folder;

                        if (null != _printDlgHook.SelectedProjectFolder)
                        {
                            // After Postprocess, cancelling is disabled. If any file was
                            // published, a marquee stage is shown and NeedUpdate is set, leaving
                            // the folder refresh to the ProjectFolderUpdated scope.
                            _printDlgHook.PrintOutputHook.Postprocess(_printDlgHook.SelectedProjectFolder);
                            _printDlgHook.PrintOutputHook.ProgressDlg.EnableCancelling = false;
                            if (0 != _printDlgHook.PrintOutputHook.PublishedFiles)
                            {
                                _printDlgHook.PrintOutputHook.ProgressDlg.InitStage(LocalizedStrings.UpdatingFolderContent,
                                    ProgressBarStyle.Marquee, 0, false);
                                folderUpdated.NeedUpdate = true;
                            }
                        }
                        else
                            Ump.Provider.MsgBox(LocalizedStrings.PublishPdfCommand_Execute_Cannot_find_the_folder_in_project,
                                            LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                                            MessageBoxButton.OK, MessageBoxImage.Hand);
                    } // folderUpdated

                    // The output hook is disposed only after the folderUpdated scope has closed.
                    if (null != _printDlgHook.PrintOutputHook)
                    {
                        _printDlgHook.PrintOutputHook.Dispose();
                        _printDlgHook.PrintOutputHook = null;
                    }
                }

                // _hook is non-null only when WillStart created its own PrintDialogHook.
                if (null != _hook)
                {
                    _hook.Dispose();
                    _hook = null;
                }

                // The pane is shown again only if WillStart hid it and it is still hidden,
                // followed by SetupPanels.
                if (_hidePanel)
                {
                    var dp = ProjectPlugin.Application.Instance.UIApp.GetDockablePane(ProjectPlugin.Application.Instance.ZalteRenBrowserId);
                    if (null != dp && !dp.IsShown())
                    {
                        dp.Show();
                        ProjectPlugin.Application.Instance.SetupPanels();
                    }
                }
            }
        }

        #region Revit UI event handlers
        /// <summary>
        /// A failed status marks the progress as cancelled, and events with zero views are ignored.
        /// The first useful event sets TotalFiles; for example, 5 views set the bar maximum to 5,
        /// and each Process call then moves RenderedFiles from 1 to 5. Once cancelled, later views
        /// are skipped.
        /// </summary>
        internal void ControlledApplication_ViewPrinted(Object sender, ViewPrintedEventArgs e)
        {
            using (new ScopesLogger())
            {
                if (null == _printDlgHook.PrintOutputHook)
                    return;

                if (RevitAPIEventStatus.Succeeded != e.Status)
                {
                    _printDlgHook.PrintOutputHook.ProgressDlg.IsCancelled = true;
                    return;
                }

                if (0 == e.TotalViews)
                    return;

                if (0 == _printDlgHook.PrintOutputHook.TotalFiles)
                {
                    _printDlgHook.PrintOutputHook.TotalFiles = e.TotalViews;
                    //instead of Max=0, Marquee it could be changed on ViewPrintedEventHandler
                    _printDlgHook.PrintOutputHook.ProgressDlg.InitStage(string.Format(LocalizedStrings.PDFPublish_Stage_2,
                        _printDlgHook.PrintOutputHook.RenderedFiles, _printDlgHook.PrintOutputHook.TotalFiles),
                        ProgressBarStyle.Blocks, _printDlgHook.PrintOutputHook.TotalFiles, true);
                }
                
                if (_printDlgHook.PrintOutputHook.ProgressDlg.IsCancelled)
                    return;

                ViewPrintedHelper.Process(_printDlgHook.PrintOutputHook, e.View, _printDlgHook.SelectedProjectFolder);
            }
        }
        /// <summary>
        /// Intercepts Revit dialogs during the print: it answers the separate-files prompt,
        /// replaces the file-exists prompts with translated ones, and reacts to cancel-related
        /// messages that arrive without a DialogId.
        /// </summary>
        private void RevitDlgShowingHandler(object sender, DialogBoxShowingEventArgs e)
        {
            const string showSeparatedFilesMsg = "TaskDialog_Printing_Separate_Files";
            const string alreadyExistMsg = "TaskDialog_Replace_File";
            const string alreadyExistMultipleMsg = "TaskDialog_Replace_Multiple_Files";

            // _ignoreOwnMessage is true while this handler shows its own task dialog, so a showing
            // event raised by that dialog passes through untouched.
            if (null == _printDlgHook.PrintOutputHook || _ignoreOwnMessage)
                return;

            string msgId = "";
            int result = (int)TaskDialogResult.No;

            TaskDialogShowingEventArgs taskDialog = e as TaskDialogShowingEventArgs;
            msgId = e.DialogId;

            // The separate-files prompt is answered Yes automatically; there is no return, but its
            // id matches none of the later checks.
            if (msgId.Equals(showSeparatedFilesMsg))
                e.OverrideResult((int)TaskDialogResult.Yes);

            if (msgId.Equals(alreadyExistMsg) || msgId.Equals(alreadyExistMultipleMsg))
            {
                Dictionary<string, string> translation = new Dictionary<string, string>();

                // The file name is taken from the first "\n" up to ".pdf ". Example: for
                // "Exists:\nC:\out\A.pdf already", the start is 7 and the end 16, giving
                // "\nC:\out\A" with the newline kept and the extension dropped.
                if (msgId.Equals(alreadyExistMsg))
                {
                    translation["filename"] = "";

                    //Yield file name to translator
                    int len_start = taskDialog.Message.IndexOf("\n");
                    int len_end = taskDialog.Message.IndexOf(".pdf ");
                    if (len_start > 0 && len_end > 0 && len_end > len_start)
                        translation["filename"] = taskDialog.Message.Substring(len_start, len_end - len_start);
                }
                else
                {
                    // The list holds every file in DestinationFolderPath matching
                    // "<projectName>*.pdf", each followed by CRLF, where projectName is the file
                    // name of the document path, or its Title when it is unsaved.
                    translation["filelist"] = "";

                    string projectName = ProjectPlugin.Application.Instance.UIApp.ActiveUIDocument.Document.Title;
                    if (!string.IsNullOrEmpty(ProjectPlugin.Application.Instance.UIApp.ActiveUIDocument.Document.PathName))
                        projectName = Path.GetFileNameWithoutExtension(ProjectPlugin.Application.Instance.UIApp.ActiveUIDocument.Document.PathName);
                    //Yield list of files to translator
                    var files = Directory.GetFiles(_printDlgHook.PrintOutputHook.DestinationFolderPath, projectName + "*.pdf");
                    for (int fi = 0; fi < files.Length; fi++)
                    {
                        var filepath = files[fi];
                        translation["filelist"] += filepath + "\r\n";
                    }
                }

                _ignoreOwnMessage = true; //look for our message in the next iteration, but dont translate it
                // The translated dialog's answer replaces Revit's. No also stops the progress
                // dialog, which ends the print run.
                result = (int)UIFrameworkServices.TaskDialogService.showStdTaskDialog(msgId, translation, false);
                _ignoreOwnMessage = false;
                //If user clicks not now - stop the prints
                if ((int)TaskDialogResult.No == result)
                    _printDlgHook.PrintOutputHook.ProgressDlg.Stop();
                e.OverrideResult(result);
            }

            // Dialogs without an id are matched by the end of their message text against Revit
            // resource strings looked up by key.
            if (string.IsNullOrEmpty(msgId) && taskDialog != null && !string.IsNullOrEmpty(taskDialog.Message))
            {
                //Find confirmation for the print cancel
                const int keyCancelPrint = 39292; /*"Do you want to cancel the printing or publishing process?"*/
                const int keyCancelLink = 7644; /*"Publishing has stopped"*/

                string cancelPrintResource = RevitUtils.GetRevitResourceString("revit.dll", keyCancelPrint);
                if (taskDialog.Message.EndsWith(cancelPrintResource))
                {
                    // SuppressCancelConfirmation answers Yes without asking. Otherwise the user is
                    // asked, and Yes marks the run as cancelled. The flag is reset afterwards, so
                    // it covers only one confirmation.
                    if (_printDlgHook.PrintOutputHook.SuppressCancelConfirmation)
                        result = (int)TaskDialogResult.Yes;
                    else
                    {
                        result = (int)Ump.Provider.MsgBox(LocalizedStrings.CancelPublishConfirmationMsg,
                            LocalizedStrings.Confirmation, MessageBoxButton.YesNo, MessageBoxImage.Question);
                        if ((int)TaskDialogResult.Yes == result)
                            _printDlgHook.PrintOutputHook.ProgressDlg.IsCancelled = true;
                    }
                    _printDlgHook.PrintOutputHook.SuppressCancelConfirmation = false;
                    e.OverrideResult(result);
                }
                else
                {
                    //"Publishing has stopped" + Link - stop the progress bar
                    if (taskDialog.Message.Length > 1)
                    {
                        // LastIndexOf starts at Length-2, so a period in the final position is
                        // skipped. Example: "Stopped. See log." (length 17) finds the period at 7,
                        // and the message must end with ". See log." for the progress to stop.
                        string cancelLinkResource = RevitUtils.GetRevitResourceString("revitres.dll", keyCancelLink);
                        int twoDots = cancelLinkResource.LastIndexOf(".", cancelLinkResource.Length - 2);
                        if (twoDots > 0)
                        {
                            string result_status_link = cancelLinkResource.Substring(twoDots, cancelLinkResource.Length - twoDots);
                            if (taskDialog.Message.EndsWith(result_status_link))
                            {
                                _printDlgHook.PrintOutputHook.ProgressDlg.Stop();
                            }
                        }
                    }
                }
            }
        }
        #endregion

        #region IDisposable members
        /// <summary>
        /// Releases the WinHooks and the output hook. After Ended has run, both are already null,
        /// so this does nothing then.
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
        #endregion

        #region private data
        /// <summary>
        /// Created only when WillStart builds its own PrintDialogHook.
        /// </summary>
        private WinHooks _hook;
        private bool _hidePanel;

        /// <summary>
        /// The same delegate instance must be used in += and -=, which is why it is kept.
        /// </summary>
        private readonly EventHandler<ViewPrintedEventArgs> _viewPrintedHandler;
        private EventHandler<DialogBoxShowingEventArgs> _revitDlgShowingHandler;
        /// <summary>
        /// Re-entrancy guard around showStdTaskDialog in RevitDlgShowingHandler.
        /// </summary>
        private bool _ignoreOwnMessage;
        /// <summary>
        /// Assigned in WillStart and read by both event handlers and Ended, which run only after
        /// WillStart has subscribed them.
        /// </summary>
        private PrintDialogHook _printDlgHook;
        #endregion
    }
}
