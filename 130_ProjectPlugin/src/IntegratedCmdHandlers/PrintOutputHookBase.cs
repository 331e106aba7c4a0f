/*
 * Base for print-driver hooks that wait for printed output files to appear and then publish them.
 * A caller first runs Preprocess, which clears ViewsToPrint (a map from file path to view
 * parameters) and creates the WinHooks chain. ViewsToPrint is filled while printing, and the
 * caller then calls Postprocess with the target folder. Postprocess waits until a timeout, or
 * until every expected file exists, is non-empty and (when NeedsUnlockedFile is set) can be opened
 * exclusively, and any driver process named by DriverProcessName has exited. It then hands each
 * file to ViewPrintedHelper.PublishView. Dispose stops the progress dialog and queue monitor,
 * disposes the hook chain and clears CommandInProgress.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;
using Autodesk.Revit.DB;
using System.IO;
using System.Threading;
using Autodesk.Revit.UI;
using DmsApi.Interfaces;
using System.Windows.Forms;
using System.Windows;

using ProjectPlugin.Utils;
using ZalteRenPresentation.Editors;
using ZalteRenPresentation;
using ZalteRenPresentation.Messages;
using ZalteRen;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// PDFCreator-based base version of the print output hook. Shall be subclassed
    /// by specific drivers to provide actual queue monitoring
    /// </summary>
    public class PrintOutputHookBase : WndProcHook, ProjectPlugin.Utils.IHook, IDisposable
    {
        #region Data
        /// <summary>
        /// Defaults: separate files, 10 seconds per file, 600 seconds when one combined file is
        /// produced, no driver process to wait for, and a file that is still locked treated as
        /// unfinished.
        /// </summary>
        public PrintOutputHookBase(string name)
        {
            ViewsToPrint = new ViewParameters();

            CreateSeparateFiles = true;
            TimeoutPerFile = 10;
            TimeoutForSingle = 600;
            DriverProcessName = "";
            ApplyAttributes = true;

            monitor = new PrintQueueMonitor(name);

            PropertiesHook = new PrintPropertiesHook();

            NeedsUnlockedFile = true;

            ProgressDlg = new ProgressDialog(LocalizedStrings.PDFPublish_Title);
        }

        private readonly PrintQueueMonitor monitor = null;

        private bool _needsUnlockedFile = false;

        private string _destinationFolderPath = "";

        private string _currentDocumentPath;

        private bool _applyAttributes = false;

        /// <summary>
        /// Progress counters shown in the dialog. CheckedFiles only grows during the wait in
        /// Postprocess, and FilesToPublish counts files handed to publishing.
        /// </summary>
        private int _totalFiles = 0;

        private int _renderedFiles = 0;

        private int _publishedFiles = 0;

        private int _filesToPublish = 0;

        private int _checkedFiles = 0;

        #endregion

        #region Properties

        public bool NeedsUnlockedFile
        {
            get { return _needsUnlockedFile; }
            set { _needsUnlockedFile = value; }
        }

        public string DestinationFolderPath
        {
            get { return _destinationFolderPath; }
            set { _destinationFolderPath = value; }
        }

        public string CurrentDocumentPath
        {
            get { return _currentDocumentPath; }
            set { _currentDocumentPath = value; }
        }

        public bool ApplyAttributes
        {
            get { return _applyAttributes; }
            set { _applyAttributes = value; }
        }

        public int TotalFiles
        {
            get { return _totalFiles; }
            set { _totalFiles = value; }
        }

        public int RenderedFiles
        {
            get { return _renderedFiles; }
            set { _renderedFiles = value; }
        }

        public int PublishedFiles
        {
            get { return _publishedFiles; }
            set { _publishedFiles = value; }
        }

        public int FilesToPublish
        {
            get { return _filesToPublish; }
            set { _filesToPublish = value; }
        }

        public int CheckedFiles
        {
            get { return _checkedFiles; }
            set { _checkedFiles = value; }
        }

        #endregion

        #region General handling
        /// <summary>
        /// Starts monitoring the print queue
        /// </summary>
        public virtual void Preprocess()
        {
            using (new ScopesLogger())
            {
                ViewsToPrint.Clear();

                // The hook chain is created once and reused across runs until Dispose clears it.
                if (null == WinHook)
                    WinHook = new WinHooks(this);
            }
        }

        protected virtual void Monitor_OnJobStatusChange(object sender, PrintJobChangeEventArgs e)
        {
        }

        /// <summary>
        /// Shall be called to stop printing monitoring
        /// </summary>
        public virtual void Postprocess(ProjectFolder folder)
        {
            using (new ScopesLogger())
            {
                // try to see if one-by-one monitor finished
                if (ProgressDlg.IsCancelled)
                    return;
                // Stage 3 progress runs from 0 to TotalFiles and is advanced through CheckedFiles.
                ProgressDlg.InitStage(String.Format(LocalizedStrings.PDFPublish_Stage_3, CheckedFiles, TotalFiles), ProgressBarStyle.Blocks, TotalFiles, true);
                if (0 == ViewsToPrint.Count)   // main loop failed to provide anything
                {
                    // An empty print set only shows an error; nothing is waited for or published.
                    Ump.Provider.MsgBox(LocalizedStrings.PrintOutputHookBase_Postprocess_Nothing_is_printed,
                        LocalizedStrings.PrintOutputHookBase_Postprocess_Publish_error,
                        MessageBoxButton.OK, MessageBoxImage.Hand);
                }
                else
                {
                    // Wait for all the files to hit the ground
                    long finishWatch =  ViewsToPrint.Count * TimeoutPerFile;
                    // Example: 4 views at 10 seconds each allow 40 seconds. With one combined file
                    // the limit is TimeoutForSingle (600 by default), whatever the view count.
                    if (!CreateSeparateFiles)
                        finishWatch = TimeoutForSingle;
                    DateTime start = DateTime.Now;
                    // Polls without sleeping, pumping UI messages so the progress dialog stays
                    // responsive and Cancel is seen. The loop ends on completion, timeout or
                    // cancel.
                    while (true)
                    {
                        if (ProgressDlg.IsCancelled) return;
                        System.Windows.Forms.Application.DoEvents();
                        // try to lock all these files
                        int notLockedCount = 0;
                        foreach (string file in ViewsToPrint.Keys)
                        {
                            if (ProgressDlg.IsCancelled) return;
                            System.Windows.Forms.Application.DoEvents();
                            // Missing files are not counted, so a pass cannot complete until every
                            // file exists.
                            if (!System.IO.File.Exists(file))
                                continue;
                            try
                            {
                                // HACK: this is because AutoCad driver will
                                // create those files first, then will update their contents
                                // this leads to the create file detected immediately, even though
                                // it's still not ready
                                if (new FileInfo(file).Length == 0)
                                    continue;

                                // Opening for write with FileShare.None throws while the driver
                                // still holds the file, and the catch then ends this pass early.
                                if (NeedsUnlockedFile)
                                {
                                    using (FileStream fs = File.Open(file, FileMode.Open, FileAccess.Write, FileShare.None))
                                    {
                                    }
                                }
                                ++notLockedCount;
                                // notLockedCount restarts at zero on every pass, so only the
                                // highest count seen is kept and the progress bar never moves
                                // backwards.
                                if (notLockedCount > _checkedFiles)
                                {
                                    _checkedFiles = notLockedCount;
                                    ProgressDlg.Value = CheckedFiles;
                                    ProgressDlg.Status = String.Format(LocalizedStrings.PDFPublish_Stage_3, CheckedFiles, TotalFiles);
                                    System.Windows.Forms.Application.DoEvents();
                                }
                            }
                            catch (Exception)
                            {
                                // this file is being used
                                break;
                            }
                        }
                        // Example: with 3 expected files all ready and DriverProcessName empty,
                        // the wait ends at once. With a name set, it continues until no process
                        // with that name is running.
                        if (ViewsToPrint.Count == notLockedCount)
                        {
                            // lastly, check for the process itself
                            if (!String.IsNullOrEmpty(DriverProcessName))
                            {
                                Process[] products = Process.GetProcessesByName(DriverProcessName);
                                if (0 == products.Length)
                                {
                                    break;
                                }
                            }
                            else
                            {
                                break;
                            }
                        }
                        // check for the finish timeout
                        if ((DateTime.Now - start).Ticks > finishWatch * TimeSpan.TicksPerSecond)
                        {
                            break;
                        }
                    }

                    // now, publishing..
                    ProgressDlg.Value = CheckedFiles;
                    ProgressDlg.Status = String.Format(LocalizedStrings.PDFPublish_Stage_3, CheckedFiles, TotalFiles);
                    System.Windows.Forms.Application.DoEvents();

                    // A fixed one-second pause before publishing starts.
                    Thread.Sleep(1000);
                    if (ProgressDlg.IsCancelled) return;
                    ProgressDlg.InitStage(String.Format(LocalizedStrings.PDFPublish_Stage_4, FilesToPublish, TotalFiles, PublishedFiles), ProgressBarStyle.Blocks, TotalFiles, true);

                    // Working copy of the keys; each published file is removed from it, so the
                    // loop below ends once all of them are done.
                    List<string> files2publish = ViewsToPrint.Keys.ToList();

                    // Wait at the max 5 sec for each of the files
                    int waitForFilesExistMax = files2publish.Count * 10;
                    // Counts loop passes, not time: each pass either publishes one existing file
                    // or sleeps 500 ms. Example: 3 files allow 30 passes.
                    int waitForFilesExist = 0;

                    FileOperationDialogParams fileOperationDialogParams
                        = new FileOperationDialogParams(FileOperation.MergePdfFolder, true, true);

                    // A single file marks the parameters as not multiple-file. The same object is
                    // passed by ref to every PublishView call, so choices made for one file carry
                    // over to the next.
                    if(!(files2publish.Count > 1))
                        fileOperationDialogParams.multipleFiles = false;

                    bool featureUsageMonitored = false;

                    while (files2publish.Any() && waitForFilesExist < waitForFilesExistMax)
                    {
                        if (ProgressDlg.IsCancelled) return;
                        // Takes the first listed file that exists, which is not necessarily the
                        // first one printed.
                        String file = files2publish.FirstOrDefault(f => System.IO.File.Exists(f));
                        if (null == file)
                        {
                            Thread.Sleep(500);
                        }
                        else
                        {
                            FilesToPublish += 1;
                            ProgressDlg.Value = FilesToPublish;
                            ProgressDlg.Status = String.Format(LocalizedStrings.PDFPublish_Stage_4, FilesToPublish, TotalFiles, PublishedFiles);
                            ViewPrintedHelper.PublishView(file, this, ViewsToPrint[file], folder, ref fileOperationDialogParams);
                            files2publish.Remove(file);
                            // A Cancel from the file operation dialog stops publishing of the
                            // remaining files.
                            if(fileOperationDialogParams.lastFileOperation == FileOperation.Cancel)
                                return;
                            // Feature usage is recorded at most once per Postprocess call, the
                            // first time a merge-into-folder operation is chosen.
                            if (fileOperationDialogParams.lastFileOperation == FileOperation.MergePdfFolder && !featureUsageMonitored)
                            {
                                Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish, null);
                                featureUsageMonitored = true;
                            }
                        }
                        waitForFilesExist++;                        
                    }

                    // Files that never appeared within the pass limit are still handed to
                    // PublishView.
                    foreach (string file in files2publish)
                    {
                        if (ProgressDlg.IsCancelled) return;
                        FilesToPublish += 1;
                        ProgressDlg.Value = FilesToPublish;
                        ProgressDlg.Status = String.Format(LocalizedStrings.PDFPublish_Stage_4, FilesToPublish, TotalFiles, PublishedFiles);
                        ViewPrintedHelper.PublishView(file, this, ViewsToPrint[file], folder, ref fileOperationDialogParams);
                        if (fileOperationDialogParams.lastFileOperation == FileOperation.Cancel)
                            return;
                        if (fileOperationDialogParams.lastFileOperation == FileOperation.MergePdfFolder && !featureUsageMonitored)
                        {
                            Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish, null);
                            featureUsageMonitored = true;
                        }
                    }

                    ProgressDlg.Status = String.Format(LocalizedStrings.PDFPublish_Stage_4, FilesToPublish, TotalFiles, PublishedFiles);
                    System.Windows.Forms.Application.DoEvents();                }
            }
        }

        /// <summary>
        /// Keyed by output file path; each value holds the parameters passed to PublishView for
        /// that file.
        /// </summary>
        internal ViewParameters ViewsToPrint { get; set; }

        public string PostponedCheckinFolder { get; set; }
        #endregion

        #region IHook Implementation
        /// <summary>
        /// WinHook instance containing current active hook chain
        /// </summary>
        public WinHooks WinHook { get; set; }

        /// <summary>
        /// Processes Revit second level modal controls
        /// </summary>
        /// <param name="hwnd">Window handle to process</param>
        public virtual void ProcessWindow(IntPtr hWnd)
        {
        }


        public bool CreateSeparateFiles { get; set; }

        /// <summary>
        /// Read by Postprocess as seconds; subclasses override these to suit their driver.
        /// </summary>
        protected virtual int TimeoutPerFile { get; set; }

        protected virtual int TimeoutForSingle { get; set; }

        /// <summary>
        /// An empty name means Postprocess does not wait for any driver process to exit.
        /// </summary>
        protected virtual String DriverProcessName { get; set; }
        #endregion

        #region Properties
        public virtual PrintPropertiesHook PropertiesHook { get; set; }

        internal ProgressDialog ProgressDlg { get; set; }
        #endregion

        #region Cleanup and Tidy
        protected virtual void Cleanup()
        {
            ViewsToPrint.Clear();
        }

        /// <summary>
        /// ProgressDlg and WinHook are set to null after release, so a later call skips them. The
        /// monitor stop, Cleanup and the CommandInProgress reset run on every call.
        /// </summary>
        public virtual void Dispose()
        {
            if (null != ProgressDlg)
            {
                ProgressDlg.Stop();
                ProgressDlg = null;
            }

            if (null != monitor)
                monitor.Stop();

            if (null != WinHook)
            {
                WinHook.Dispose();
                WinHook = null;
            }
            // Cleanup is virtual, so any subclass cleanup also runs here.
            Cleanup();

            IntegrationServices.Basic.CommandInProgress = false;
        }
        #endregion

    }
}
