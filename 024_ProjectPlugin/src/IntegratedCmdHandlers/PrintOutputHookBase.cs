/*
 * Base for printer hooks that publish printed views as documents. The constructor sets timeouts
 * and creates the queue monitor, a properties hook and the progress dialog. Preprocess starts a
 * run by clearing ViewsToPrint and creating WinHooks; subclasses use ProcessWindow to redirect
 * output. Postprocess first waits until every expected file is finished, then publishes each one
 * into the given folder. Dispose releases the hooks and dialog, runs the subclass Cleanup, and
 * clears the global command-in-progress flag.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Forms;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Editors;
using ProjectPlugin.Utils;
using ProjectWise.Integrations.Common.Utils;
using FileMode = System.IO.FileMode;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    internal abstract class PrintOutputHookBase : WndProcHook, IHook
    {
        private readonly PrintQueueMonitor monitor;
        internal readonly ProgressDialog ProgressDlg = null;

        public abstract string OutputDocExt { get; }

        /// <summary>
        /// The defaults give 10 seconds per file, or 600 seconds in total when CreateSeparateFiles
        /// is false. Subclasses can change these after the base constructor returns.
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
            SuppressCancelConfirmation = false;
            ProgressDlg.OnCancelButton += OnCancel;
            StatusBarHook = new RevitStatusBarHook(ProgressDlg);
        }

        /// <summary>
        /// Determines if to wait for file to be unlocked before going forward 
        /// last part of publish process. Depends on the printer.
        /// </summary>
        public bool NeedsUnlockedFile
        {
            get; set;
        }

        public string DestinationFolderPath { get; set; }

        public string CurrentDocumentPath { get; set; }

        public bool ApplyAttributes { get; set; }

        public int TotalFiles { get; set; }
        public int RenderedFiles { get; set; }
        public int PublishedFiles { get; set; }
        public int FilesToPublish { get; set; }
        public int CheckedFiles { get; set; }

        internal bool SuppressCancelConfirmation { get; set; }

        /// <summary>
        /// Call back from progress bar dialog through its Cancel button.
        /// Asks for confirmation and then presses Cancel in the spooler progress dialog of the main window.
        /// </summary>
        public bool OnCancel()
        {
            const int SpoolFileProgressDlg = 0xE801;
            const int Cancel_Doc = 0x8361;

            if (MessageBoxResult.No == PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(
                LocalizedStrings.CancelPublishConfirmationMsg,
                        LocalizedStrings.Confirmation,
                        MessageBoxButton.YesNo, MessageBoxImage.Question))
                return false;

            IntPtr pd = Win32.GetDlgItem(Application.MainWindow, SpoolFileProgressDlg);
            if (IntPtr.Zero != pd)
            {
                IntPtr button = Win32.GetDlgItem(pd, Cancel_Doc);
                if (IntPtr.Zero != button)
                {
                    SuppressCancelConfirmation = true;
                    Win32.SendMessage(button, 0xf5, IntPtr.Zero, IntPtr.Zero);
                }
            }
            return true;
        }


        public virtual void Preprocess()
        {
            using (new ScopesLogger())
            {
                ViewsToPrint.Clear();
                // The WinHooks instance is created only once and reused on later runs of the same
                // hook.
                if (null == WinHook) WinHook = new WinHooks(this);

            }
        }

        protected virtual void Monitor_OnJobStatusChange(object sender, PrintQueueMonitor.PrintJobChangeEventArgs e) { }

        /// <summary>
        /// If ViewsToPrint is empty, an error is shown and the method stops. Cancelling at any
        /// check returns without a summary.
        /// </summary>
        public virtual void Postprocess(ProjectFolder folder)
        {
            using (new ScopesLogger())
            {
                if (ProgressDlg.IsCancelled) return;

                ProgressDlg.InitStage(string.Format(LocalizedStrings.PDFPublish_Stage_3, CheckedFiles, TotalFiles),
                                      ProgressBarStyle.Blocks, TotalFiles, true);

                if (0 == ViewsToPrint.Count)
                {
                    PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(LocalizedStrings.PrintOutputHookBase_Postprocess_Nothing_is_printed,
                                    LocalizedStrings.PrintOutputHookBase_Postprocess_Publish_error,
                                    MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                // The deadline is in seconds. For example, 3 views with TimeoutPerFile 10 give 30
                // seconds, which is compared as 30 × 10,000,000 ticks of 100 ns each.
                long till = ViewsToPrint.Count * TimeoutPerFile;
                if (!CreateSeparateFiles) till = TimeoutForSingle;

                DateTime from = DateTime.Now;

                // Each pass counts files that exist, are not empty, and, if NeedsUnlockedFile is
                // set, can be opened for exclusive write. The loop ends when every file counts and
                // the driver process is gone or unnamed, or when the deadline passes.
                while (true)
                {
                    if (ProgressDlg.IsCancelled) return;
                    System.Windows.Forms.Application.DoEvents();

                    int currentlyChecked = 0;

                    foreach (string f in ViewsToPrint.Keys)
                    {
                        if (ProgressDlg.IsCancelled) return;
                        System.Windows.Forms.Application.DoEvents();

                        if (!File.Exists(f)) continue;

                        try
                        {
                            if (0 == new FileInfo(f).Length) continue;//не опубликован еще

                            if (NeedsUnlockedFile)
                                using (FileStream stream = File.Open(f, FileMode.Open, FileAccess.Write, FileShare.None)) ;
                            currentlyChecked++;
                            // CheckedFiles only ever goes up, so the progress bar never moves back
                            // when a later pass counts fewer files.
                            if (currentlyChecked > CheckedFiles)
                            {
                                CheckedFiles = currentlyChecked;
                                ProgressDlg.Value = CheckedFiles;
                                ProgressDlg.Status = string.Format(
                                    LocalizedStrings.PDFPublish_Stage_3, CheckedFiles, TotalFiles
                                    );

                                System.Windows.Forms.Application.DoEvents();
                            }
                        }
                        catch (Exception)
                        {
                            // Leaves the whole pass, not just this file, so the count falls short
                            // and the outer loop tries again.
                            break;
                            //file locked
                        }
                    }
                    if (ViewsToPrint.Count == currentlyChecked)
                    {
                        if (String.IsNullOrEmpty(DriverProcessName))
                            break;
                        Process[] processes = Process.GetProcessesByName(DriverProcessName);
                        if (0 == processes.Length)
                            break;
                    }

                    DateTime now = DateTime.Now;
                    if (now.Ticks - from.Ticks > till * 10000000L) break;
                }
                ProgressDlg.Value = CheckedFiles;
                ProgressDlg.Status = string.Format(LocalizedStrings.PDFPublish_Stage_3, CheckedFiles, TotalFiles);

                System.Windows.Forms.Application.DoEvents();


                Thread.Sleep(1000);//delay for revit to clean up and update locks

                if (ProgressDlg.IsCancelled) return;
                ProgressDlg.InitStage(string.Format(LocalizedStrings.PDFPublish_Stage_4, FilesToPublish, TotalFiles, PublishedFiles),
                                      ProgressBarStyle.Blocks, TotalFiles, true);

                // Publishes the keys in their original order, each time taking the first one whose
                // file exists. If none exists yet, it waits 500 ms. Each wait and each publish
                // uses one try out of count × 10; for example, 4 files allow 40 tries.
                List<string> vals = ViewsToPrint.Keys.ToList();

                // publish files in their original order.
                var unpublishedDocs = new List<string>();
                var maxTries = vals.Count*10;
                var tries = 0;

                FileOperationDialogParams fileOperationDialogParams = new FileOperationDialogParams(FileOperation.CreateVersion, true, true);
                // Tells the file-operation dialog that a single file is being handled.
                if (vals.Count <= 1)
                    fileOperationDialogParams.multipleFiles = false;

                var trackedFeatureVersionUsage = false;

                while (vals.Any() && tries < maxTries)
                {
                    if (ProgressDlg.IsCancelled) return;

                    string s = vals.FirstOrDefault(f => File.Exists(f));
                    if (null == s)
                    {
                        Thread.Sleep(500);
                        tries++;
                        continue;
                    }

                    FilesToPublish++;
                    ProgressDlg.Value = FilesToPublish;
                    ProgressDlg.Status = string.Format(LocalizedStrings.PDFPublish_Stage_4, FilesToPublish, TotalFiles, PublishedFiles);

                    if (!ViewPrintedHelper.PublishView(s, this, ViewsToPrint[s], folder, ref fileOperationDialogParams))
                        unpublishedDocs.Add(Path.GetFileName(s));
                    vals.Remove(s);

                    if (fileOperationDialogParams.lastFileOperation == FileOperation.Cancel)
                        return;
                    // Usage is recorded only once per run, the first time a file is saved as a
                    // version.
                    if (fileOperationDialogParams.lastFileOperation == FileOperation.CreateVersion && !trackedFeatureVersionUsage)
                    {
                        Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish, null);
                        trackedFeatureVersionUsage = true;
                    }

                    tries++;
                }
                // Files left over because they never appeared or the tries ran out are passed to
                // PublishView without checking that they exist.
                foreach (string s in vals)
                {
                    if (ProgressDlg.IsCancelled) return;

                    FilesToPublish++;
                    ProgressDlg.Value = FilesToPublish;
                    ProgressDlg.Status = string.Format(LocalizedStrings.PDFPublish_Stage_4, FilesToPublish, TotalFiles, PublishedFiles);

                    if (!ViewPrintedHelper.PublishView(s, this, ViewsToPrint[s], folder, ref fileOperationDialogParams)) unpublishedDocs.Add(Path.GetFileName(s));

                    if (fileOperationDialogParams.lastFileOperation == FileOperation.Cancel)
                        return;
                    if (fileOperationDialogParams.lastFileOperation == FileOperation.CreateVersion && !trackedFeatureVersionUsage)
                    {
                        Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish, null);
                        trackedFeatureVersionUsage = true;
                    }
                }

                ProgressDlg.Status = string.Format(LocalizedStrings.PDFPublish_Stage_4, FilesToPublish, TotalFiles, PublishedFiles);
                System.Windows.Forms.Application.DoEvents();

                // Lists the names of the files PublishView reported as failed.
                if (unpublishedDocs.Count > 0)
                    PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(LocalizedStrings.UnpublishedDocs,
                                    unpublishedDocs,
                                    LocalizedStrings.PrintOutputHookBase_Postprocess_Publish_error,
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Error);
            }
        }

        internal ViewParameters ViewsToPrint { get; set; }
        public string PostponedCheckinFolder { get; set; }
        public WinHooks WinHook { get; set; }

        public virtual void ProcessWindow(IntPtr hWnd)
        {    
        }

        public bool CreateSeparateFiles { get; set; }
        protected int TimeoutPerFile { get; set; }
        protected int TimeoutForSingle { get; set; }
        protected string DriverProcessName { get; set; }

        public PrintPropertiesHook PropertiesHook { get; set; }
        internal RevitStatusBarHook StatusBarHook { get; set; }

        /// <summary>
        /// Subclasses that override this must call it last, because it empties the list their own
        /// cleanup reads.
        /// </summary>
        protected virtual void Cleanup()
        {
            ViewsToPrint.Clear();
        }

        // Perform your specific cleanup here
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Free managed objects
                ProgressDlg.Dispose();
                if (null != StatusBarHook)
                {
                    StatusBarHook.Detach();
                    StatusBarHook = null;
                }
                monitor.Dispose();
                if (WinHook != null)
                {
                    WinHook.Dispose();
                    WinHook = null;
                }

                Cleanup();

                IntegrationServices.Basic.CommandInProgress = false;
            }
            base.Dispose(disposing);
        }
    }
}
