/*
 * Connects MS Project to a document-management integrator: ribbon commands, application events and
 * keyboard shortcuts are routed into m_integrator dialogs and notifications, and MS Project's own
 * save, export and close calls are run on the user's behalf. Save, save-as and close outcomes are
 * not reported at once; the event handlers put FileInformation entries into three pending lists
 * and start m_timer, and TimerCallback later reports each entry once MS Project and the file
 * system show the operation has finished. Several instance flags carry state from one event to the
 * next, so the order in which the command handlers and OnDocumentBeforeSave run matters.
 * EnableEvents must be called with false before the COM objects are released.
 */
namespace PWOfficeAddInImpl
{
    using Microsoft.Office.Interop.MSProject;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Runtime.InteropServices;
    using System.Threading;
    using System.Windows.Forms;
    using System.Windows.Forms.VisualStyles;
    using Microsoft.Office.Core;
    using System.Globalization;
    using System.Reflection;

    /// <summary>
    /// Class MSProjectEventsProcessor represents the MS Project document events processor object
    /// </summary>
    internal partial class MSProjectEventsProcessor : EventsProcessor
    {
        #region Declarations

        /// <summary>
        /// MS Project application object; every event subscription, project lookup and save call
        /// goes through it, and Release sets it to null.
        /// </summary>
        private Microsoft.Office.Interop.MSProject.Application m_application = null;
        private OfficeKeyboardHook m_keyboardHook = null;
        /// <summary>
        /// Saves waiting for confirmation: an entry is reported by TimerCallback once its project
        /// is saved and the file's write time is later than the recorded one.
        /// </summary>
        private List<FileInformation> m_documentsToReportSaved = new List<FileInformation>();
        /// <summary>
        /// Save-as operations waiting until the original file can be opened for writing, after
        /// which the new path is reported and the original is closed in the integrator.
        /// </summary>
        private List<FileInformation> m_documentsToReportSavedAs = new List<FileInformation>();
        /// <summary>
        /// Paths waiting to be reported as closed; TimerCallback removes an entry once no open
        /// project matches it and the file is not locked.
        /// </summary>
        private List<FileInformation> m_documentsToReportClosed = new List<FileInformation>();

        /// <summary>
        /// The delegate instances are stored so that EnableEvents removes the same instances it
        /// added.
        /// </summary>
        private _EProjectApp2_ProjectBeforeSaveEventHandler m_documentBeforeSaveEventHandler = null;
        private _EProjectApp2_ProjectBeforeCloseEventHandler m_documentBeforeCloseEventHandler = null;
        private _EProjectApp2_WindowActivateEventHandler m_windowActivateEventHandler = null;
        private _EProjectApp2_ApplicationBeforeCloseEventHandler m_applicationBeforeCloseEventHandler = null;

        private OfficeKeyboardHook.OfficeShortcutEventHandler m_openDocumentHandler = null;
        private OfficeKeyboardHook.OfficeShortcutEventHandler m_saveDocumentHandler = null;
        private OfficeKeyboardHook.OfficeShortcutEventHandler m_saveAsDocumentHandler = null;

        /// <summary>
        /// Set for the whole of TimerCallback so OnBeginShutdown can wait for a callback that is
        /// still running.
        /// </summary>
        private bool m_bInTimerCallback = false;
        /// <summary>
        /// False only between OnDocumentSave and the next handled OnDocumentBeforeSave, so that a
        /// plain Save (not Save As) can prompt for read-only documents.
        /// </summary>
        private bool m_bSaveAsCmd = true;
        /// <summary>
        /// Set after the first handled before-save of a Save command, so the read-only prompt is
        /// not shown again during that command.
        /// </summary>
        private bool m_bReenter = false;
        /// <summary>
        /// Value that OnDocumentBeforeSave gives back to DisplayAlerts after OnDocumentSave has
        /// turned alerts off.
        /// </summary>
        private bool m_bDisplayAlerts = true;
        private string m_version = null;
        /// <summary>
        /// Project remembered when a close starts, only if it has a disk path and is not read-only;
        /// OnDocumentBeforeSave uses it to tell whether the save comes from that close.
        /// </summary>
        Project m_projectToBeClosed = null;
        /// <summary>
        /// Path of the active project that OnDocumentSaved should close once its save has been
        /// reported.
        /// </summary>
        string m_documentPathToCloseAfterSave = null;
        /// <summary>
        /// Original path of the document being written by pj.SaveAs in OnDocumentBeforeSave; only
        /// set while that call runs.
        /// </summary>
        private string m_CurrentlySavedAsPwDocument;
        /// <summary>
        /// Values below 100 are cast straight to PjFileFormat; exPDF and exXPS get 100 subtracted
        /// and are passed as PjDocExportType (100 becomes 0, 101 becomes 1); pjXML is not a native
        /// value and is saved as pjMPP with an XML format ID.
        /// </summary>
        private enum AllSaveFormats { pjMPP = 0, pjTXT = 3, pjCSV = 4, pjXLS = 5, pjMPT = 11, pjXLSX = 20, pjXLSB = 21, pjMPP9 = 22, pjMPP12 = 23, exPDF = 100, exXPS = 101, pjXML = 102};  

        /// <summary>
        /// Control ID that ExecuteSaveAs looks up in the "Menu Bar" command bar and runs.
        /// </summary>
        const int SAVEAS_ID = 748;

        /// <summary>
        /// Parallel arrays: the format at index i belongs with the dialog label at index i of the
        /// matching strings array.
        /// </summary>
        static readonly AllSaveFormats[] SAVE_FORMATS_2007 = { AllSaveFormats.pjMPP, AllSaveFormats.pjMPT, AllSaveFormats.pjXLS, AllSaveFormats.pjCSV, AllSaveFormats.pjTXT };
        static readonly string[] SAVE_FORMATS_STRINGS_2007 = { 
            "Project 2007 (*.mpp)", 
            "Project Template (*.mpt)", 
            "Excel Workbook (*.xls)", 
            "CSV Comma delimited (*.csv)", 
            "Text Tab delimited (*.txt)" };
        static readonly AllSaveFormats[] SAVE_FORMATS_2010 = { AllSaveFormats.pjMPP, AllSaveFormats.pjMPP12, AllSaveFormats.pjMPP9, AllSaveFormats.pjMPT, AllSaveFormats.exPDF, AllSaveFormats.exXPS, AllSaveFormats.pjXLSX, AllSaveFormats.pjXLSB, AllSaveFormats.pjXLS, AllSaveFormats.pjTXT, AllSaveFormats.pjCSV, AllSaveFormats.pjXML };
        static readonly string[] SAVE_FORMATS_STRINGS_2010 = {
            "Project (*.mpp)", 
            "Microsoft Project 2007 (*.mpp)",
            "Microsoft Project 2000 - 2003 (*.mpp)",
            "Project Template (*.mpt)",
            "PDF Files (*.pdf)",
            "XPS Files (*.xps)",
            "Excel Workbook (*.xlsx)",
            "Excel Binary Workbook (*.xlsb)",
            "Excel 97-2003 Workbook (*.xls)",
            "Text Tab delimited (*.txt)",
            "CSV Comma delimited (*.csv)", 
            "XML Format (*.xml)" };

        /// <summary>
        /// Format list and labels that OnDocumentBeforeSave uses; nOutputFormat from the dialog
        /// indexes both, so the two arrays must stay the same length and order.
        /// </summary>
        static AllSaveFormats[] saveFormats = null;
        static string[] saveFormatsStrings = null;
        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="MSProjectEventsProcessor"/> class.
        /// </summary>
        public MSProjectEventsProcessor()
        {
            // Identifies this processor as the MS Project integration to the base class.
            m_applicationID = "PW MS Project";
        }

        /// <summary>
        /// Enables or disables document events for MS Project application.
        /// </summary>
        /// <param name="state">Indicates if document events should be enabled or not.</param>
        protected override void EnableEvents(bool state)
        {
            using (new ScopesLogger())
            {
                // Subscribes only when both DMSOFF switches are off; any other call takes the
                // unsubscribe path.
                if (state && !m_DMSOFF && !m_generalDMSOFF)
                {
                    m_application.ProjectBeforeSave += m_documentBeforeSaveEventHandler;
                    m_application.ProjectBeforeClose += m_documentBeforeCloseEventHandler;
                    m_application.WindowActivate += m_windowActivateEventHandler;
                    // ApplicationBeforeClose is only hooked for versions whose string starts with
                    // "15" or "16"; the removal below checks the same condition so the two stay
                    // paired.
                    if( m_application.Version.StartsWith("15") || m_application.Version.StartsWith("16"))
                        m_application.ApplicationBeforeClose += m_applicationBeforeCloseEventHandler;

                    m_keyboardHook.OpenShortcutDown += m_openDocumentHandler;
                    m_keyboardHook.SaveShortcutDown += m_saveDocumentHandler;
                    m_keyboardHook.SaveAsShortcutDown += m_saveAsDocumentHandler;
                }
                else
                {
                    // A NullReferenceException here, for example when the hook or application has
                    // not been set up, is ignored so that disabling can always be called.
                    try
                    {
                        m_application.ProjectBeforeSave -= m_documentBeforeSaveEventHandler;
                        m_application.ProjectBeforeClose -= m_documentBeforeCloseEventHandler;
                        m_application.WindowActivate -= m_windowActivateEventHandler;
                        if (m_application.Version.StartsWith("15") || m_application.Version.StartsWith("16"))
                            m_application.ApplicationBeforeClose -= m_applicationBeforeCloseEventHandler;

                        m_keyboardHook.OpenShortcutDown -= m_openDocumentHandler;
                        m_keyboardHook.SaveShortcutDown -= m_saveDocumentHandler;
                        m_keyboardHook.SaveAsShortcutDown -= m_saveAsDocumentHandler;
                    }
                    catch (NullReferenceException)
                    {
                        //not debugged - do nothing
                    }
                }
            }
        }

        /// <summary>
        /// Checks if any document is currently opened.
        /// <returns>True if any document is opened in MS Project. False otherwise.</returns>
        /// </summary>
        public override bool IsAnyPWDocumentOpened()
        {
            using (new ScopesLogger())
            {
                // Returns true on the first project whose full name the integrator accepts; no
                // projects gives false.
                foreach (Project project in m_application.Projects)
                {
                    if (m_integrator.IsProjectWiseDocument(project.FullName))
                        return true;
                }

                return false;
            }
        }

        /// <summary>
        /// Reacts to the add-in unloading.
        /// </summary>
        public override void OnBeginShutdown()
        {
            using (new ScopesLogger())
            {
                m_isAppShuttingDown = true;

                // The wait loop below lasts at most 1000 × 10 ms, about 10 seconds, and pumps
                // messages so a callback in progress can finish before projects are closed.
                m_timer.Stop();
                //Although the m_timer.Stop() should cause the Timer to be stoped, sometimes Timer does not recognize this and
                //continues it's work in the TimerCallback. Thus, we've implemented the improvisation - loop that will not close
                //the document shown in the method for closing the output file while the Timer is active.
                int tries = 1000;
                while ((m_timer.Enabled || m_bInTimerCallback) && tries > 0)
                {
                    Thread.Sleep(10);
                    tries--;

                    System.Windows.Forms.Application.DoEvents();
                }

                CloseAllProjects();
            }
        }

        /// <summary>
        /// Closes all opened projects and creates new empty once.
        /// </summary>
        public void CloseAllProjects()
        {
            using (new ScopesLogger())
            {
                // The projects are copied first because closing them changes
                // m_application.Projects while it is being enumerated.
                List<Project> projects = new List<Project>();
                foreach (Project project in m_application.Projects)
                    projects.Add(project);

                foreach (Project project in projects)
                {
                    // Activation is needed because both IsProjectWiseDocument() and FileCloseEx
                    // act on the active project; only integrator documents are closed, without
                    // saving.
                    project.Activate();
                    if (IsProjectWiseDocument())
                        m_application.FileCloseEx(PjSaveType.pjDoNotSave,  false , false  );
                }

                // A new blank project is added and its window hidden, so the application keeps a
                // project open after the managed ones are closed.
                m_application.Projects.Add(false, "", false);
                m_application.ActiveWindow.Visible = false;
            }
        }

        /// <summary>
        /// Releases the COM objects used in this class.
        /// </summary>
        public override void Release()
        {
            using (new ScopesLogger())
            {
                // Order: base release, keyboard unhook, event removal, then the COM objects, so no
                // handler runs against an application object that is already released.
                base.Release();
                m_keyboardHook.Unhook();
                EnableEvents(false);

                if (null != m_application)
                {
                    // The add-in's own COMAddIn entry is looked up by its ProgID so that the
                    // object it exposes, the entry and the collection can each be released.
                    object addinProgId = m_parent.GetAddinProgId();
                    COMAddIns pComAddIns = m_application.COMAddIns;
                    COMAddIn pAddIn = pComAddIns.Item(ref addinProgId);

                    Marshal.ReleaseComObject(pAddIn.Object);
                    Marshal.ReleaseComObject(pAddIn);
                    Marshal.ReleaseComObject(pComAddIns);
                    Marshal.ReleaseComObject(m_application);

                    m_application = null;
                }

                // Forces collection so that runtime callable wrappers still holding the
                // application are finalized.
                GC.Collect();
            }
        }

        #region Events

        /// <summary>
        /// Handles application close on versions 15 and 16 the same way OnDocumentBeforeClose
        /// handles a single project, remembering the active project so a save prompted by the close
        /// can be recognized.
        /// </summary>
        public void OnApplicationBeforeClose(Microsoft.Office.Interop.MSProject.EventInfo ei)
        {
            using (new ScopesLogger())
            {
                // Turns on command handling so the before-save event raised by the close is
                // processed by OnDocumentBeforeSave, with a cancelled dialog not blocking the
                // close.
                LocalDialogOnCancel = true;
                CommandHandling_Enabled = true;
                //If there are not user project files opened, active project the global one - PM wants to see there document name,
                //that is the reason we recognize here if it is true at all.
                if (m_application.ActiveProject != null)
                {
                    // Only projects already stored on disk and writable are remembered; new or
                    // read-only projects leave the field null.
                    m_projectToBeClosed = !string.IsNullOrEmpty(m_application.ActiveProject.Path) && !m_application.ActiveProject.ReadOnly ? m_application.ActiveProject : null;
                    if (m_projectToBeClosed != null)
                        ScopesLogger.WriteTrace("MSProjectEventsProcessor.OnApplicationBeforeClose: recognized active project to be closed");
                }
            }
        }

        /// <summary>
        /// Reacts to the command for document opening.
        /// </summary>
        /// <param name="control">Parameter that allows determining which command has triggered this method.</param>
        /// <param name="cancelDefault">Ref parameter that when set to 'true' stops the further execution of the command by MS Project.</param>
        public override void OnDocumentOpen(IRibbonControl control, ref bool cancelDefault)
        {
            using (ScopesLogger sl = new ScopesLogger())
            {
                string filePath = "";
                bool readOnly = false;

                // The dialog sets cancelDefault to true when it has chosen a document, in which
                // case this method opens it and the native command is skipped.
                m_integrator.OpenDocumentDlg(ref filePath, ref readOnly, ref cancelDefault);

                //Open document only if needed
                if (!cancelDefault || string.IsNullOrEmpty(filePath))
                    return;

                sl.ContextInfo("Document opening: " + filePath);

                OpenMSProjectProject(filePath, readOnly);
            }
        }

        /// <summary>
        /// Runs the Save command as the Save As command, so the integrator's save dialog handles it
        /// through OnDocumentBeforeSave.
        /// </summary>
        public override void OnDocumentSave(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                //Stick with the native behavior
                m_bSaveAsCmd = false;
                m_bReenter = false;
                m_projectToBeClosed = null;
                // DisplayAlerts is turned off for versions 15.0 and 16.0 only;
                // OnDocumentBeforeSave restores it from m_bDisplayAlerts.
                if (m_version.StartsWith("15.0") || m_version.StartsWith("16.0"))
                //Hack to enable the "Save As" dialog SilentMode_StartCapture() to properly take the
                // focus on top of Protected View
                    SetDisplayAlerts(false);

                //If we are in Protected View document open mode (Enable Editing banner is on),
                //here the control will immediately be returned despite the fact that we are in save PW document context (the above code activated SaveAs code path).
                //Also, with the above code, the "Save As" dialog SilentMode_StartCapture() often don't take the focus on top of Protected View
                ExecuteSaveAs();
            }
        }

        /// <summary>
        /// Lets MS Project's native Save As run and clears the close and re-entry state left from
        /// earlier commands.
        /// </summary>
        public override void OnDocumentSaveAs(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                m_projectToBeClosed = null;
                cancelDefault = false;
                m_bReenter = false;
            }
        }

        /// <summary>
        /// Reacts to the command for documents properties reviewing.
        /// </summary>
        /// <param name="control">Parameter that allows determining which command has triggered this method.</param>
        /// <param name="cancelDefault">Ref parameter that when set to 'true' stops the further execution of the command by MS   Project.</param>
        protected override void OnDocumentProperties(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                // Shows the integrator's properties dialog for the active project; the dialog sets
                // cancelDefault.
                String sFileLocation = m_application.ActiveProject.FullName;
                m_integrator.PropertiesDlg(sFileLocation, out cancelDefault);
            }
        }

        /// <summary>
        /// Reacts to the document closing event.
        /// </summary>
        /// <param name="pj">Document that is about to be closed.</param>
        /// <param name="cancelDefault">Parameter that when set to true will cancel this command.</param>
        public void OnDocumentBeforeClose(Project pj, ref bool cancelDefault)
        {
            using (ScopesLogger sl = new ScopesLogger())
            {
                // Sets the same one-shot flags as OnApplicationBeforeClose so that a save prompted
                // by this close is handled, and cancelling its dialog does not block the close.
                LocalDialogOnCancel = true;
                CommandHandling_Enabled = true;
                sl.ContextInfo("Document closing: " + pj.FullName);

                m_projectToBeClosed = !string.IsNullOrEmpty(pj.Path) && !pj.ReadOnly ? pj : null;

                // If the path cannot be added to the MRU list, the close is not queued for
                // reporting.
                if (!AddDocumentToPWMRU(pj.FullName, pj.Name, pj.ReadOnly))
                    return;

                if (m_integrator.IsProjectWiseDocument(pj.FullName))
                {
                    // The close is queued rather than reported because the project is still open
                    // here; TimerCallback reports it once the project is gone and its file is no
                    // longer locked.
                    m_documentsToReportClosed.Add(new FileInformation(pj.FullName, m_application.Caption, false));
                    m_timer.Start();
                }
            }
        }

        /// <summary>
        /// Reacts to the windowActivate event.
        /// </summary>
        /// <param name="window">Window that was activated.</param>
        public void OnWindowActivate(Window window)
        {
            using (new ScopesLogger())
            {
                // A window switch means a later save is not part of the pending close, so the
                // remembered project is cleared.
                UpdateRibbonCtls();
                m_projectToBeClosed = null;
            }
        }

        /// <summary>
        /// Central save handler: passes unhandled saves through, handles plain saves and read-only
        /// prompts, replaces the Save As UI with the integrator dialog, writes the file through
        /// SaveAs or DocumentExport, and queues the matching reports for TimerCallback.
        /// </summary>
        public void OnDocumentBeforeSave(Project pj, bool saveAsUI, ref bool cancelDefault)
        {
            using (ScopesLogger sl = new ScopesLogger())
            {
                // LocalDialogOnCancel is one-shot: it is read here and reset at once, whichever
                // path follows.
                bool localDialogOnCancel = LocalDialogOnCancel;
                LocalDialogOnCancel = false;

                // Only true when the remembered project is both this project and the active one;
                // either way the remembered project is cleared.
                bool isProjectToBeClosed = (m_projectToBeClosed == pj && m_projectToBeClosed == m_application.ActiveProject);
                m_projectToBeClosed = null;
                m_documentPathToCloseAfterSave = null;
                string filePath = pj.FullName;
                sl.ContextInfo("Document saving: " + filePath);

                // Saves that were not started through a handled command are passed to MS Project
                // unchanged.
                if (!CommandHandling_Enabled)
                {
                    // ensures that SaveAs documents via File tab - MS Project already opened - will be closed in PW as well
                    if (m_integrator.IsProjectWiseDocument(filePath) && m_CurrentlySavedAsPwDocument != filePath)
                    {
                        m_documentsToReportClosed.Add(new FileInformation(filePath, m_application.Caption, true, filePath));
                        m_timer.Start();
                    }
                    return;
                }

                // Resets command handling, so later before-save events reach the branch above
                // until a command enables it again.
                CommandHandling_SetDefault();
                SetDisplayAlerts(m_bDisplayAlerts); // back to the normal... necessary for non English version!

                // Plain Save path: the first before-save of the command prompts for read-only
                // documents; answering No cancels the save and marks the command as handled.
                if (!m_bSaveAsCmd)
                {
                    if (!m_bReenter)
                    {
                        if (pj.ReadOnly && !m_bSaveAsCmd)
                        {
                            if (System.Windows.Forms.DialogResult.No == MessageBox.Show(
                                    string.Format(EventsProcessor.m_resManager.GetLocalizedString("Save read-only document"), Path.GetFileName(filePath)),
                                    EventsProcessor.m_resManager.GetLocalizedString("PW MessageBox Title"), MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                            {
                                cancelDefault = true;
                                m_bSaveAsCmd = true;
                                return;
                            }
                        }
                        m_bReenter = true;
                    }
                    // From here on any re-entry within the same command is treated as Save As.
                    m_bSaveAsCmd = true;
                }

                // Without a Save As UI the save is native: MS Project writes the file and
                // integrator documents are queued with the current write time, so the report waits
                // until the file is newer.
                if (!saveAsUI)
                {
                    cancelDefault = false;
                    if (!m_integrator.IsProjectWiseDocument(filePath))
                        return;

                    m_documentsToReportSaved.Add(new FileInformation(filePath, new FileInfo(filePath).LastWriteTime));
                    m_timer.Start();
                    return;
                }

                List<string> sa_filter = new List<string>(0);
                List<string> sa_formats = new List<string>(0);

                // Turns each label into an extension: "Excel Workbook (*.xlsx)" is cut after "("
                // to "*.xlsx)", loses ")" and "*" and becomes ".xlsx"; a label listing several
                // patterns separated by ";" keeps only the first.
                int i = 0;
                foreach (string strSaveFormat in saveFormatsStrings)
                {
                    int pos1 = strSaveFormat.IndexOf("(");
                    string ext = strSaveFormat.Substring(pos1 + 1);
                    ext = ext.Replace(")", "");
                    int semicPos = ext.IndexOf(';');
                    if (0 < semicPos)
                        ext = ext.Substring(0, semicPos);
                    sa_filter.Add(ext.Replace("*", ""));
                    sa_formats.Add(strSaveFormat);
                    i++;
                }
                string[] filters = sa_filter.ToArray();
                string[] formats = sa_formats.ToArray();

                string origFilePath = filePath;
                // Preselects the dialog format from the current file extension; the dialog may
                // change nOutputFormat and filePath.
                UInt32 nOutputFormat = FindCurrentSaveFormatIdx(filePath, pj.Name, filters);


                m_integrator.SaveDocumentAsDlg2(pj.Name, ref nOutputFormat, ref filters, ref formats, ref filePath, out cancelDefault);

                // A null path means no file was chosen; if the save came from a close, the cancel
                // is dropped so the close can continue.
                if (null == filePath && localDialogOnCancel && cancelDefault) cancelDefault = false;

                // With no path and no cancel, the document is queued as closed against its
                // original path.
                if (null == filePath)
                {
                    if (cancelDefault)
                        return;

                    m_documentsToReportClosed.Add(new FileInformation(pj.FullName, m_application.Caption, true, origFilePath));
                    m_timer.Start();
                    return;
                }

                // An existing file at the chosen path is deleted before MS Project writes it.
                if (File.Exists(filePath))
                    File.Delete(filePath);

                try
                {
                    // Lets the before-save event raised by pj.SaveAs for the original path pass
                    // without being queued as closed; the finally block clears it even if saving
                    // fails.
                    m_CurrentlySavedAsPwDocument = origFilePath;
                    // PDF and XPS go through DocumentExport; XML goes through SaveAs with pjMPP
                    // and the "MSProject.xml" format ID; every other format is cast directly to
                    // PjFileFormat.
                    if (AllSaveFormats.exPDF == saveFormats[nOutputFormat] || AllSaveFormats.exXPS == saveFormats[nOutputFormat])
                        m_application.DocumentExport(filePath, (PjDocExportType)saveFormats[nOutputFormat] - 100);
                    else if (AllSaveFormats.pjXML == saveFormats[nOutputFormat])
                    {
                        pj.SaveAs(filePath, PjFileFormat.pjMPP, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, "MSProject.xml", Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing);
                    }
                    else
                        pj.SaveAs(filePath, (PjFileFormat)saveFormats[nOutputFormat], Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing);
                    
                    // If no file was written, or SaveAs threw, the integrator is told to delete
                    // the document at the target path and nothing is queued.
                    if (!File.Exists(filePath))
                    {
                        m_integrator.DeleteDocument(filePath);
                        return;
                    }
                }
                catch (Exception ex) 
                {
                    ScopesLogger.WriteWarnException(ex, "MSProjectEventsProcessor.OnDocumentBeforeSave, Exception on project.SaveAs");
                    m_integrator.DeleteDocument(filePath);
                    return;
                }
                finally
                {
                    m_CurrentlySavedAsPwDocument = null;
                }

                if (m_integrator.IsProjectWiseDocument(filePath))
                {
                    // The server copy is updated right away; if the original file no longer
                    // exists, a save report is queued with DateTime.MinValue so any write time on
                    // disk is enough to report it.
                    m_integrator.UpdateServerCopy(filePath, false);
                    if (!File.Exists(origFilePath))
                    {
                        m_documentsToReportSaved.Add(new FileInformation(filePath, DateTime.MinValue));
                        m_timer.Start();
                    }
                }
                // Exports and non-project formats leave MS Project on the original project, so the
                // new file is queued as closed with the original path; native project formats are
                // queued as save-as only when the original file still exists.
                if (AllSaveFormats.pjCSV == saveFormats[nOutputFormat] ||
                    AllSaveFormats.pjTXT == saveFormats[nOutputFormat] ||
                    AllSaveFormats.pjXLS == saveFormats[nOutputFormat] ||
                    AllSaveFormats.pjXLSB == saveFormats[nOutputFormat] ||
                    AllSaveFormats.pjXLSX == saveFormats[nOutputFormat] ||
                    AllSaveFormats.exPDF == saveFormats[nOutputFormat] ||
                    AllSaveFormats.exXPS == saveFormats[nOutputFormat] ||
                    AllSaveFormats.pjXML == saveFormats[nOutputFormat])
                {
                    m_documentsToReportClosed.Add(new FileInformation(filePath, m_application.Caption, true, origFilePath));
                    m_timer.Start();
                }
                else
                {
                    if (File.Exists(origFilePath))
                    {
                        m_documentsToReportSavedAs.Add(new FileInformation(filePath, m_application.Caption, false, origFilePath));
                        m_timer.Start();
                    }
                }

                AddDocumentToPWMRU(filePath, pj.Name, pj.ReadOnly);
                UpdateRibbonCtls();

                //DN 275671 - For Save As case new document in protected view not opened again
                if (isProjectToBeClosed)
                {
                    m_documentPathToCloseAfterSave = m_application.ActiveProject.FullName;
                    ScopesLogger.WriteTrace("MSProjectEventsProcessor.OnDocumentBeforeSave: schedule close for " + m_documentPathToCloseAfterSave);
                }
            }
        }

        /// <summary>
        /// Called from TimerCallback once a queued save is confirmed; reports it to the integrator
        /// and, when a close was scheduled for this path, closes the active window.
        /// </summary>
        private void OnDocumentSaved(string documentPath)
        {
            using (ScopesLogger sl = new ScopesLogger().ParamTrace("documentPath", documentPath))
            {
                ScopesLogger.WriteTrace("MSProjectEventsProcessor.OnDocumentSaved: " + documentPath);
                m_integrator.SaveDocument(documentPath);

                //DN 275671 - For Save As case new document in protected view not opened again
                if (m_documentPathToCloseAfterSave != null &&  m_documentPathToCloseAfterSave.ToLower() == documentPath.ToLower() && m_documentPathToCloseAfterSave == m_application.ActiveProject.FullName)
                {
                    ScopesLogger.WriteTrace("MSProjectEventsProcessor.OnDocumentSaved: document should be closed");
                    m_documentPathToCloseAfterSave = null;
                    if (m_application.ActiveProject.Saved)
                        //Causes: DN 279392 - Integration error closing document in MSProject 2013
                        m_application.ActiveWindow.Close();
                    else
                        ScopesLogger.WriteTrace("MSProjectEventsProcessor.OnDocumentSaved: document cannot be closed because not saved");
                }

                UpdateRibbonCtls();
                sl.ContextInfo("Document saved: " + documentPath);
            }
        }

        /// <summary>
        /// Called from TimerCallback once the original file can be opened for writing; reports the
        /// new path and closes the original in the integrator if it is an integrator document.
        /// </summary>
        private void OnDocumentSavedAs(string documentPath, string origDocumentPath)
        {
            using (ScopesLogger sl = new ScopesLogger().ParamTrace("documentPath", documentPath))
            {
                m_integrator.DocumentSavedAs(documentPath);
                if (!string.IsNullOrEmpty(origDocumentPath) && m_integrator.IsProjectWiseDocument(origDocumentPath))
                   m_integrator.CloseDocument(origDocumentPath, (int)CloseFlags.HIDE_FRAME_WINDOW);
                UpdateRibbonCtls();
                sl.ContextInfo("Document saved as: " + documentPath);
            }
        }

        /// <summary>
        /// Reports the close and resets command handling, ending the sequence started by a close or
        /// a save that left MS Project.
        /// </summary>
        private void OnDocumentClosed(string documentPath)
        {
            using (ScopesLogger sl = new ScopesLogger().ParamTrace("documentPath", documentPath))
            {
                m_integrator.CloseDocument(documentPath, (int)CloseFlags.HIDE_FRAME_WINDOW);
                UpdateRibbonCtls();
                CommandHandling_SetDefault();
                sl.ContextInfo("Document closed: " + documentPath);
            }
        }

        /// <summary>
        /// Opens the MS Project project.
        /// </summary>
        /// <param name="filePath">The file path.</param>
        /// <param name="readOnly">if set to <c>true</c> the document is opened in read-only mode.</param>
        public void OpenMSProjectProject(string filePath, bool readOnly)
        {
            // Opens a file already resolved to a local path, then notifies the integrator; if
            // opening fails the integrator's document is closed and freed so it is not left
            // checked out to nobody.
            using (ScopesLogger sl = new ScopesLogger().ParamTrace("filePath", filePath))
            {
                Project pj = null;
                // The application is made visible before opening, in case it was started hidden.
                m_application.Visible = true;

                try
                {
                    // FileOpenEx returns false when the open does not happen, for example when the
                    // user cancels an MS Project prompt.
                    if (!m_application.FileOpenEx(filePath, readOnly))
                    {
                        m_integrator.CloseDocumentAndFree(filePath);
                        return;
                    }

                    pj = m_application.ActiveProject;
                }

                catch (COMException com)
                {
                    // The message box is shown only for COM errors whose text contains
                    // StringErrorTemplateHR; every COM error is logged and frees the document.
                    if (com.Message.Contains(StringErrorTemplateHR))
                        MessageBox.Show(EventsProcessor.m_resManager.GetLocalizedString("Could not open messagebox text"), EventsProcessor.m_resManager.GetLocalizedString("PW MessageBox Title"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);

                    ScopesLogger.WriteErrorException(com, "MSProjectEventsProcessor.OpenMSProjectProject, Exception on application.FileOpenEx");
                    m_integrator.CloseDocumentAndFree(filePath);
                    return;
                }

                string recentOdmaPath = "";

                try
                {
                    // A failure in the integrator notification is only logged; the project stays
                    // open.
                    m_integrator.DocumentOpened(filePath, readOnly, out recentOdmaPath);
                    RecordFeature("open", filePath);
                }
                catch (COMException com)
                {
                    ScopesLogger.WriteWarnException(com, "MSProjectEventsProcessor.OpenMSProjectProject, Exception on integrator.DocumentOpened");
                }

                sl.ContextInfo("Document opened: " + filePath);

                // pj is null only if ActiveProject was null after a successful open, in which case
                // no MRU entry is added.
                if (null != pj)
                    AddDocumentToPWMRU(filePath, pj.Name, pj.ReadOnly);

                UpdateRibbonCtls();
            }
        }

        /// <summary>
        /// Makes the ribbon query the switch and properties controls again so their state follows
        /// the active document; does nothing if the ribbon is not loaded yet.
        /// </summary>
        protected override void UpdateRibbonCtls()
        {
            using (new ScopesLogger())
            {
                IRibbonUI ribbonUI = m_parent.GetRibbonUI();
                if (null == ribbonUI)
                    return;

                ribbonUI.InvalidateControl("PWIntegrationSwitch");
                ribbonUI.InvalidateControl("PWDocumentProperties");
                m_parent.UpdateTitleblockRibbon();
            }
        }

        public override string CustomRibbonUI(string ribbonID)
        {
            using (new ScopesLogger())
            {
                // Any version not starting with "16.0" gets the version 15 ribbon markup.
                string resourceName = "Microsoft_MSProject_Project_15";

                if (m_application.Version.StartsWith("15.0"))
                    resourceName = "Microsoft_MSProject_Project_15";
                else if (m_application.Version.StartsWith("16.0"))
                    resourceName = "Microsoft_MSProject_Project_16";

                return EventsProcessor.m_resManager.GetParsedString(resourceName);
            }
        }

        /// <summary>
        /// Reacts to the callback method from the timer.
        /// </summary>
        /// <param name="source">Object that invoked the callback method.</param>
        /// <param name="e">Timer event.</param>
        public override void TimerCallback(object source, EventArgs e)
        {
            // Runs on each timer tick: stops the timer, reports pending operations whose
            // conditions are met, then restarts the timer unless the lists are empty or the
            // application is shutting down.
            using (new ScopesLogger())
            {
                m_bInTimerCallback = true;
                bool startAgain = true;

                try
                {
                    m_timer.Stop();

                    foreach (Project project in m_application.Projects)
                    {
                        // After a removal the loop breaks, since the list has shifted; at most one
                        // save entry is reported for each project on each tick.
                        for (int i = 0; i < m_documentsToReportSaved.Count; i++)
                        {
                            string fileName = m_documentsToReportSaved[i].fileName;

                            if (fileName.ToLower() == project.FullName.ToLower())
                            {
                                FileInfo fileInfo = new FileInfo(fileName);
                                if (project.Saved && fileInfo.LastWriteTime > m_documentsToReportSaved[i].LastWriteTime)
                                {
                                    m_documentsToReportSaved.RemoveAt(i);
                                    OnDocumentSaved(fileName);
                                    break;
                                }
                            }
                        }

                        for (int i = 0; i < m_documentsToReportSavedAs.Count; i++)
                        {
                            string fileName = m_documentsToReportSavedAs[i].fileName;
                            string origFileName = m_documentsToReportSavedAs[i].origFileName;

                            if (fileName.ToLower() == project.FullName.ToLower())
                            {
                                // taking into account to close only the document with active doc.name
                                if (m_application.ActiveProject.FullName == project.FullName)
                                {
                                    if (IsWindowEnabled(m_documentsToReportSavedAs[i].hWnd))
                                    {
                                        FileStream fs = null;
                                        try
                                        {
                                            fs = File.Open(origFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.Read);
                                        }
                                        catch (IOException) { } // still in use, check again on the next tick
                                        if (fs != null)
                                        {
                                            fs.Close();
                                            m_documentsToReportSavedAs.RemoveAt(i);
                                            OnDocumentSavedAs(fileName, origFileName);
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // Walks backward because entries are removed by index inside the loop.
                    for (int i = m_documentsToReportClosed.Count - 1; i >= 0; i--) // from the last: a report removes its entry
                    {
                        string fileName = m_documentsToReportClosed[i].fileName;
                        bool projectFound = false;
                        foreach (Project project in m_application.Projects)
                        {
                            if (fileName.ToLower() != project.FullName.ToLower())
                                continue;

                            projectFound = true;
                            try
                            {
                                // For an open, active project whose window is enabled: an entry
                                // flagged as saving to disk is replaced by one holding only the
                                // path and window handle and kept; otherwise it is dropped unless
                                // a save report for the same path is still pending.
                                if (m_application.ActiveProject.FullName.ToLower() == project.FullName.ToLower() && IsWindowEnabled(m_documentsToReportClosed[i].hWnd))
                                {
                                    if (m_documentsToReportClosed[i].savingToFS)
                                    {
                                        m_documentsToReportClosed[i] = new FileInformation(fileName, m_documentsToReportClosed[i].hWnd);
                                        break;
                                    }
                                    bool sameFileSaved = false;
                                    foreach (var item in m_documentsToReportSaved)
                                        if (item.fileName == fileName)
                                        {
                                            sameFileSaved = true;
                                            break;
                                        }
                                    if (sameFileSaved)
                                        continue;

                                    m_documentsToReportClosed.RemoveAt(i);
                                    break;
                                }
                            }
                            catch (Exception ze)
                            {
                                m_documentsToReportClosed.RemoveAt(i);
                            }
                            break;
                        }

                        // When no open project has this path, the file is opened exclusively: an
                        // IOException means it is still locked and the entry stays; any other
                        // exception reports the close at once.
                        if (!projectFound)
                        {
                            FileInfo fi = new FileInfo(fileName);
                            if (fi.Exists)
                            {
                                try
                                {
                                    FileStream fs = fi.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None);
                                    fs.Close();
                                }
                                catch (IOException)
                                {
                                    projectFound = true;
                                }
                                catch (Exception ze)
                                {
                                    m_documentsToReportClosed.RemoveAt(i);
                                    OnDocumentClosed(fileName);
                                    projectFound = true;
                                }
                            }
                        }

                        // A project that is not open and whose file is missing or can be opened
                        // exclusively is reported as closed.
                        if (!projectFound)
                        {
                            m_documentsToReportClosed.RemoveAt(i);
                            OnDocumentClosed(fileName);
                        }
                    }


                    // Returning here goes through the finally block with startAgain false, so the
                    // timer stays stopped; exceptions keep startAgain true and the timer restarts.
                    if (m_isAppShuttingDown || m_documentsToReportClosed.Count == 0 && m_documentsToReportSaved.Count == 0 && 0 == m_documentsToReportSavedAs.Count)
                    {
                        startAgain = false;
                        return;
                    }
                }
                catch (Exception ex)
                {
                }
                finally
                {
                    if (startAgain)
                    {
                        m_timer.Start();
                    }
                    m_bInTimerCallback = false;
                }
            }
        }

        /// <summary>
        /// Opens the specified document in the MS Project.
        /// </summary>
        /// <param name="documentName">Document that should be opened.</param>
        /// <param name="readOnly">Specifies if document should be opened in read only mode.</param>
        /// <param name="byDDE">False if document opening is initiated by opening MRU from PW task pane, true if the DDE was used to open the docment.</param>
        public override void Open(string documentName, bool readOnly, bool byDDE = false)
        {
            using (new ScopesLogger().ParamTrace("documentName", documentName))
            {
                string filePath = "";

                try
                {
                    // The integrator turns the document name into a local file path and may change
                    // readOnly; a COM exception, such as a cancelled operation, ends the open.
                    m_integrator.OpenDocument(documentName, out filePath, ref readOnly);
                }
                catch (COMException canceled)
                {
                    ScopesLogger.WriteErrorException(canceled, "MSProjectEventsProcessor.Open, Exception on integrator.OpenDocument");
                    return;
                }

                if (null != filePath && 0 != filePath.Length)
                {
                    OpenMSProjectProject(filePath, readOnly);
                }
            }

        }

        /// <summary>
        /// Activates an MRU document that is already open instead of opening it again; otherwise
        /// opens it by its ID through Open.
        /// </summary>
        protected override void OpenMRUItem(string odmaId, string filePath, bool readOnly)
        {
            using (ScopesLogger sl = new ScopesLogger().ParamTrace("odmaId", odmaId).ParamTrace("filePath", filePath))
            {
                if (null != filePath && 0 != filePath.Length)
                {
                    // MS Project collections are 1-based, so the index runs from 1 to Count; paths
                    // are compared without regard to case.
                    for (int nIndex = 1; nIndex <= m_application.Projects.Count; nIndex++)
                    {
                        Project pj = m_application.Projects[nIndex];

                        if (pj.FullName.ToLower() == filePath.ToLower() && pj.Windows != null && 0 != pj.Windows.Count)
                        {
                            pj.Windows[1].Activate();  // documents should have only one window
                            AddDocumentToPWMRU(pj.FullName, pj.Name, pj.ReadOnly);
                            return;
                        }
                    }
                }

                sl.ContextInfo("Document opening: " + odmaId);

                Open(odmaId, readOnly);
            }
        }

        private UInt32 FindCurrentSaveFormatIdx(string sFilePath, string sDocName, string[] arrExtensions)
        {
            using (new ScopesLogger())
            {
                // A project never saved has a FullName equal to its Name, and gets index 0;
                // otherwise the first matching extension wins, so a ".mpp" file gets 0 although
                // later labels also end in ".mpp", and "plan.xml" with the 2010 list gets 11.
                if (sFilePath == sDocName)
                    return 0;

                UInt32 nFormat = 0;
                foreach (string sExt in arrExtensions)
                {
                    if (Path.GetExtension(sFilePath).ToLower() == sExt.ToLower())
                        return nFormat;

                    nFormat++;
                }

                return 0;
            }
        }

        public override bool IsProjectWiseDocument()
        {
            using (new ScopesLogger())
            {
                // Returns false when there are no projects or no active project, so the integrator
                // check never gets a null path.
                if (0 == m_application.Projects.Count || null == m_application.ActiveProject)
                    return false;

                return m_integrator.IsProjectWiseDocument(m_application.ActiveProject.FullName);
            }
        }

        public override void ExecuteSaveAs()
        {
            using (new ScopesLogger())
            {
                //We use SAVE command in MS project as a SAVE AS
                CommandHandling_Enabled = true;
                CommandBar commandBar = m_application.CommandBars["Menu Bar"];
                CommandBarButton cbrButton = (CommandBarButton)commandBar.FindControl(MsoControlType.msoControlButton, SAVEAS_ID, Missing.Value, Missing.Value, true);
                cbrButton.Execute();
            }
        }

        /// <summary>
        /// True for a project with no disk path or one opened read-only, which need a new location
        /// instead of a plain save.
        /// </summary>
        public override bool UseIntegratedSaveAsInsteadSave
        {
            get
            {
                if (string.IsNullOrEmpty(m_application.ActiveProject.Path) || m_application.ActiveProject.ReadOnly)
                    return true;
                else
                    return false;
            }
        }

        private void SetDisplayAlerts(bool bDisplayAlerts)
        {
            using (new ScopesLogger())
            {
                // The thread culture is switched to en-US only for the property assignment and
                // restored in finally, even if the COM call throws.
                CultureInfo currentCulture = System.Threading.Thread.CurrentThread.CurrentCulture;
                try
                {
                    System.Threading.Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
                    m_application.DisplayAlerts = bDisplayAlerts;
                }
                finally
                {
                    System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture;
                }
            }
        }

        /// <summary>
        /// Read-only projects return false and leave cancelDefault unchanged; otherwise the native
        /// Backstage Save As is allowed.
        /// </summary>
        public override bool ShowBackstageSaveAs(ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                if (m_application.ActiveProject.ReadOnly)
                    return false;
                cancelDefault = false;
                return true;
            }
        }

        /// <summary>
        /// Returns null when the application is missing, hidden or has no command bars.
        /// </summary>
        public CommandBar GetAppCommandBar()
        {
            using (new ScopesLogger())
            {
                if (null != m_application && m_application.Visible)
                {
                    if (null != m_application.CommandBars)
                    {
                        return m_application.CommandBars["Menu Bar"];
                    }
                }
                return null;
            }
        }

        #endregion
    }
}
