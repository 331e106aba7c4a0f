using System;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Core;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;

 namespace PWOfficeAddInImpl
{
    [System.Runtime.InteropServices.ComVisible(false)]
    partial class ExcelEventsProcessor : EventsProcessor
    {
        /// <summary>
        /// Excel FileFormat codes passed to Workbook.SaveAs, indexed by the save-format index that
        /// FindCurrentSaveFormatIdx and the integrator's SaveDocumentAsDlg2 work with. Position i
        /// here is the format used for position i of the extension list built from Excel's Save As
        /// filters, so reordering or inserting entries changes which format a chosen dialog entry
        /// saves as. Index 0 is also the fallback chosen through EXCEL_DEFAULT_FORMAT.
        /// </summary>
        private static readonly int[] EXCEL_SAVE_FORMATS = new int[]
        { 
            Convert.ToInt32(XlFileFormat.xlOpenXMLWorkbook),                //"Excel Workbook (*.xlsx)", 
            Convert.ToInt32(XlFileFormat.xlOpenXMLWorkbookMacroEnabled),    //"Excel Macro-Enabled Workbook (*.xlsm)",
            Convert.ToInt32(XlFileFormat.xlExcel12),                        //"Excel Binary Workbook (*.xlsb)",
            Convert.ToInt32(XlFileFormat.xlExcel8),                         //"Excel 97-2003 Workbook (*.xls)",
            Convert.ToInt32(XlFileFormat.xlWebArchive),                     //"Single File Web Page (*.mht; *.mhtml)",
            Convert.ToInt32(XlFileFormat.xlOpenXMLTemplate),                //"Excel Template (*.xltx)",
            Convert.ToInt32(XlFileFormat.xlOpenXMLTemplateMacroEnabled),    //"Excel Macro-Enabled Template (*.xltm)",
            Convert.ToInt32(XlFileFormat.xlTemplate8),                      //"Excel 97-2003 Template (*.xlt)",
            Convert.ToInt32(XlFileFormat.xlCurrentPlatformText),            //"Text (Tab delimited) (*.txt)",
            Convert.ToInt32(XlFileFormat.xlUnicodeText),                    //"Unicode Text (*.txt)",
            Convert.ToInt32(XlFileFormat.xlXMLSpreadsheet),                 //"XML Spreadsheet 2003 (*.xml)",
            Convert.ToInt32(XlFileFormat.xlExcel7),                         //"Excel 5.0/95 Workbook (*.xls)", 
            Convert.ToInt32(XlFileFormat.xlCSV),                            //"CSV (Comma delimited) (*.csv)",
            Convert.ToInt32(XlFileFormat.xlTextPrinter),                    //"Formatted Text (Space delimited) (*.prn)",
            Convert.ToInt32(XlFileFormat.xlTextMac),                        //"Text (Macintosh) (*.txt)",
            Convert.ToInt32(XlFileFormat.xlTextMSDOS),                      //"Text (MS-DOS) (*.txt)",
            Convert.ToInt32(XlFileFormat.xlCSVMac),                         //"CSV (Macintosh) (*.csv)", 
            Convert.ToInt32(XlFileFormat.xlCSVMSDOS),                       //"CSV (MS-DOS) (*.csv)",
            Convert.ToInt32(XlFileFormat.xlDIF),                            //"DIF (Data Interchange Format) (*.dif)",
            Convert.ToInt32(XlFileFormat.xlSYLK),                           //"SYLK (Symbolic Link) (*.slk)",
            Convert.ToInt32(XlFileFormat.xlOpenXMLAddIn),                   //"Excel Add-In (*.xlam)",
            Convert.ToInt32(XlFileFormat.xlAddIn8),                         //"Excel 97-2003 Add-In (*.xla)",
            Convert.ToInt32(ExtraSaveFormats.xlPDF),                        //"PDF (*.pdf)",
            Convert.ToInt32(ExtraSaveFormats.xlXPS),                        //"XPS (*.xps)", 
            Convert.ToInt32(ExtraSaveFormats.xlOpenXMLStrictWorkbook),      //"Excel Strict Open XML Workbook (*.xlsx)"
            Convert.ToInt32(ExtraSaveFormats.xlODS),                        //"OpenDocument Spreadsheet (*.ods)"
        };

        /// <summary>
        /// 1-based positions in Excel's own Save As filter list that OnDocumentBeforeSave leaves
        /// out when it builds the extension and description arrays for the integrator's dialog; the
        /// filter counter there starts at 1 to match these values.
        /// </summary>
        private static readonly List<int> m_lNotSupportedSaveFormatIndex = new List<int> { 5,7 };

        /// <summary>
        /// Fallback index into EXCEL_SAVE_FORMATS, returned by FindCurrentSaveFormatIdx when
        /// neither the default save format nor the file extension matches; it selects the first
        /// table entry.
        /// </summary>
        private static readonly uint EXCEL_DEFAULT_FORMAT = 0;

        /// <summary>
        /// Full paths whose save Excel is still carrying out; TimerCallback removes an entry and
        /// calls OnDocumentSaved once a workbook with that path, compared case-insensitively,
        /// reports Saved.
        /// </summary>
        private List<string>     m_documentsToReportSaved     = new List<string>();
        /// <summary>
        /// Save-as entries holding the new path and the original path; TimerCallback reports one
        /// through OnDocumentSavedAs only after the new workbook is saved and active, its window is
        /// enabled and the old file can be opened for writing.
        /// </summary>
        private List<FileInformation> m_documentsToReportSavedAs = new List<FileInformation>();
        /// <summary>
        /// Workbooks expected to close; TimerCallback calls OnDocumentClosed when no open workbook
        /// has the entry's path, and drops entries whose workbook turns out to stay open.
        /// </summary>
        private List<FileInformation> m_documentsToReportClosed  = new List<FileInformation>();
		/// <summary>
		/// Lower-cased file names of documents embedded with AddOLEObject; CloseTmpOLEDocDocuments
		/// closes hidden workbooks of these names even when they have a path, a code name or
		/// unsaved changes, then removes the name.
		/// </summary>
		private List<string>     m_insertedDocuments          = new List<string>();
		
        private Microsoft.Office.Interop.Excel.Application  m_application = null;
        /// <summary>
        /// Cached Open control from the worksheet menu bar; IsPossibleToOpenFile and
        /// IsPossibleToInsertObject read its Enabled state as the sign that Excel can take
        /// commands, and InitFileOPenMenuButton fetches it again after a specific COM error.
        /// </summary>
        private CommandBarButton m_fileOpenMnuBtn = null;
		/// <summary>
		/// Keyboard hook whose shortcut events EnableEvents wires to the handler fields below;
		/// Release unhooks it.
		/// </summary>
		private OfficeKeyboardHook m_keyboardHook = null;
        /// <summary>
        /// Shortcut handlers are kept in fields so EnableEvents can remove exactly the delegate
        /// instances it added.
        /// </summary>
        private OfficeKeyboardHook.OfficeShortcutEventHandler m_openDocumentHandler = null;
        private OfficeKeyboardHook.OfficeShortcutEventHandler m_saveDocumentHandler = null;
        private OfficeKeyboardHook.OfficeShortcutEventHandler m_saveasDocumentHandler = null;
        private OfficeKeyboardHook.OfficeShortcutEventHandler m_closeDocumentHandler = null;

        /// <summary>
        /// OnDocumentSave and OnDocumentClose set this false so the next WorkbookBeforeSave takes
        /// the reentered Save path; OnDocumentBeforeSave sets it back to true.
        /// </summary>
        private bool m_bSaveAsCmd = true; // item selecteds standard Save As cmd in "Save As" dialog
        /// <summary>
        /// Set true after the first pass through the reentered Save path so the read-only prompt
        /// appears once; OnDocumentSave, OnDocumentSaveAs and OnDocumentClose clear it.
        /// </summary>
        private bool m_bReenter   = false; // variable to control reentrancy on "Save" cmd handling
        private bool m_bDisplayAlerts  = true; // standard Excel's response to alert during Save, Save As and other procedure
        /// <summary>
        /// Set by OnDocumentClose for an unsaved workbook that has no path or is read-only;
        /// OnDocumentBeforeSave then queues close entries instead of a save-as entry and clears the
        /// flag on each return.
        /// </summary>
        private bool m_bNeedCloseAfterSave = false; // Close cmd was selected after sqied-in file was modified

        /// <summary>
        /// Excel version string compared by prefix ("15", "16", "15.0", "16.0") to choose backstage
        /// handling, the deferred open path and the ribbon XML; Open, OpenExcelDocument and Release
        /// call StartsWith on it directly, so it must be set before they run.
        /// </summary>
        private string m_version = null;

        /// <summary>
        /// Excel application event handlers attached and detached together by EnableEvents; the
        /// deactivate handler is not part of that pair and is removed only in Release.
        /// </summary>
        private AppEvents_WorkbookBeforeSaveEventHandler  m_workbookBeforeSaveEventHandler  = null;
        private AppEvents_WorkbookBeforeCloseEventHandler m_workbookBeforeCloseEventHandler = null;
        private AppEvents_WindowActivateEventHandler      m_windowActivateEventHandler      = null;
        private AppEvents_WorkbookActivateEventHandler    m_workbookActivateEventHandler    = null;
        private AppEvents_WorkbookDeactivateEventHandler  m_workbookDeactivateEventHandler  = null;

		/// <summary>
		/// Timer behind OLETmpDocCollectorTimerCallback; CloseTmpOLEDocDocuments stops it before
		/// rethrowing an unexpected COM error, and Release disposes it.
		/// </summary>
		protected System.Windows.Forms.Timer m_oleTmpDocCollectorTimer = null;
        protected System.Windows.Forms.Timer m_uiUpdateTimer           = null;
        /// <summary>
        /// Set for the duration of a collector pass so an overlapping call to
        /// CloseTmpOLEDocDocuments returns at once.
        /// </summary>
        protected bool m_oleTmpDocCollectorInProcess                = false;
        /// <summary>
        /// Names of workbooks seen as closable on an earlier collector pass; a name is added the
        /// first time a workbook qualifies, and the workbook is closed the next time it is found
        /// qualifying.
        /// </summary>
        private   List<string> m_oleTmpDocCollectorDocumens = new List<string>();
        
        /// <summary>
        /// Short one-shot timer, created lazily by WorkbookDeactivate, that forces garbage
        /// collection after the deactivate event has returned.
        /// </summary>
        protected System.Windows.Forms.Timer m_closeVBAProjectsTimer = null;
        /// <summary>
        /// Timer whose tick closes all workbooks, and quits a hidden Excel, once no integrated,
        /// unsaved or pending document remains; OnDocumentBeforeClose pauses it while it closes a
        /// workbook itself.
        /// </summary>
        protected System.Windows.Forms.Timer m_documentsAutoCloseTimer;
        
        protected static readonly int OLE_TMPDOC_COLLECTOR_PERIOD = 500;
        protected static readonly int UI_UPDATE_PERIOD            = 200;
        protected static readonly int DOCUMENTS_AUTOCLOSE_PERIOD  = 10000;
        
        /// <summary>
        /// Timer that retries a deferred open on each tick until no NUIDialog-class window exists;
        /// Open starts it only in its version 16 branch.
        /// </summary>
        protected System.Windows.Forms.Timer m_DDEdocumentOpenTimer = null;
        protected static readonly int DDE_OPEN_DELAY_PERIOD         = 200;
        /// <summary>
        /// Path and read-only flag of the document waiting for DocumentDDEOpenTimer_Tick; a new
        /// deferred request overwrites the previous one.
        /// </summary>
        protected string m_DDEdocumentName = "";
        protected bool m_DDEdocumentreadOnly = false;
        /// <summary>
        /// Last IsPossibleToInsertObject result seen by UiUpdateTimer_Tick, so the ribbon is
        /// invalidated only when that result changes.
        /// </summary>
        private bool m_LastPossibleToInsertState = true;
        
        /// <summary>
        /// Window class searched with FindWindowEx; while a top-level window of this class exists,
        /// opens on version 16 are postponed.
        /// </summary>
        protected static readonly string ACTIVATION_WND_CLASSNAME       = "NUIDialog";
        
        /// <summary>
        /// Control IDs looked up with CommandBar.FindControl on the worksheet menu bar.
        /// </summary>
        private static readonly int OPEN_ID       = 23;
        private static readonly int SAVEAS_ID     = 748;
        
        /// <summary>
        /// Static guard set while this class closes workbooks from inside its own close handling,
        /// so the WorkbookBeforeClose events those closes raise return immediately.
        /// </summary>
        private static bool s_handlingBeforeClose = false;

        #region ExtraSaveFormats definition
        /// <summary>
        /// Additional FileFormat codes, cast to int and stored in EXCEL_SAVE_FORMATS alongside the
        /// XlFileFormat values.
        /// </summary>
        private enum ExtraSaveFormats
        {
            xlPDF = 57,
            xlXPS = 58,
            xlODS = 60,
            xlOpenXMLStrictWorkbook = 61,
            xlCSV_UTF8 = 62,
        }
        #endregion

        #region Public methods

        /// <summary>
        /// Sets only the application identifier string held by the base class.
        /// </summary>
        public ExcelEventsProcessor()
        {
            m_applicationID = "PW MS Excel";
        }

        #endregion // Public methods

        #region Protected methods
        
        /// <summary>
        /// Releases any cached button wrapper, then looks up the Open control on the worksheet menu
        /// bar again; the last FindControl argument makes the search include nested controls.
        /// </summary>
        private void InitFileOPenMenuButton()
        {
            using (new ScopesLogger())
            {
                if (null != m_fileOpenMnuBtn)
                    Marshal.ReleaseComObject(m_fileOpenMnuBtn);

                CommandBar cbMenuBar = m_application.CommandBars["Worksheet Menu Bar"];
                if (null == cbMenuBar)
                {
                    ScopesLogger.WriteError("Could not get command bar WorksheetMenuBar");
                    return;
                }
                m_fileOpenMnuBtn = (Microsoft.Office.Core.CommandBarButton)cbMenuBar.FindControl(MsoControlType.msoControlButton, OPEN_ID, Type.Missing, Type.Missing, true);
            }
        }

        #endregion // Protected methods

        #region Overriden properties

        #endregion // Overriden properties

        #region Overriden methods

        #region event handlers

        public override void OnAddInStartupComplete()
        {
            ScopesLogger.WriteTrace("ExcelEventsProcessor.OnAddInStartupComplete");
        }

        /// <summary>
        /// Attaches the Excel and shortcut handlers only when state is true and neither m_DMSOFF
        /// nor m_generalDMSOFF is set; any other combination detaches them, so a call with true
        /// while a DMS-off flag is set acts like a disable.
        /// </summary>
        protected override void EnableEvents(bool state)
        {
            using (new ScopesLogger())
            {
                if (state && !m_DMSOFF && !m_generalDMSOFF)
                {
                    m_application.WorkbookBeforeSave  += m_workbookBeforeSaveEventHandler;
                    m_application.WorkbookBeforeClose += m_workbookBeforeCloseEventHandler;
                    m_application.WindowActivate      += m_windowActivateEventHandler;
                    m_application.WorkbookActivate    += m_workbookActivateEventHandler;

                    m_keyboardHook.OpenShortcutDown += m_openDocumentHandler;
                    m_keyboardHook.SaveShortcutDown += m_saveDocumentHandler;
                    m_keyboardHook.SaveAsShortcutDown += m_saveasDocumentHandler;
                    m_keyboardHook.CloseShortcutDown += m_closeDocumentHandler;
                }
                else
                {
                    // If m_application or m_keyboardHook is null, its first use throws
                    // NullReferenceException, which is ignored; the removals after the failing
                    // line are then skipped.
                    try
                    {
                        m_application.WorkbookBeforeSave -= m_workbookBeforeSaveEventHandler;
                        m_application.WorkbookBeforeClose -= m_workbookBeforeCloseEventHandler;
                        m_application.WindowActivate -= m_windowActivateEventHandler;
                        m_application.WorkbookActivate -= m_workbookActivateEventHandler;

                        m_keyboardHook.OpenShortcutDown -= m_openDocumentHandler;
                        m_keyboardHook.SaveShortcutDown -= m_saveDocumentHandler;
                        m_keyboardHook.SaveAsShortcutDown -= m_saveasDocumentHandler;
                        m_keyboardHook.CloseShortcutDown -= m_closeDocumentHandler;
                    }
                    catch (System.NullReferenceException)
                    {
                    }
                } // if
            } // using
        } // EnableEvents

        /// <summary>
        /// Returns true at the first open workbook whose full name the integrator recognises;
        /// DocumentsAutoCloseTimer_Tick uses this to keep Excel open.
        /// </summary>
        public override bool IsAnyPWDocumentOpened()
        {
            using (new ScopesLogger())
            {
                foreach (Workbook workbook in m_application.Workbooks)
                {
                    if (m_integrator.IsProjectWiseDocument(WorkbookFullName(workbook)))
                        return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Treats a workbook as an Excel helper when it has never been saved (empty path) and its
        /// first window is hidden; a workbook with no windows is not counted as temporary.
        /// </summary>
        private bool IsExcelTemporaryDocument(Workbook document)
        {
            using (new ScopesLogger())
            {
                string path = WorkbookPath(document);
                if (string.IsNullOrEmpty(path) && document.Windows.Count > 0 && !document.Windows[1].Visible)
                    return true;
                return false;
            }
        }

        /// <summary>
        /// Counts the workbooks IsExcelTemporaryDocument does not exclude; the auto-close timer
        /// compares this with OpenedPWTemporaryDocumentsCount.
        /// </summary>
        private int OpenedActualDocumentsCount()
        {
            using (new ScopesLogger())
            {
                int count = 0;
                foreach (Workbook workbook in m_application.Workbooks)
                {
                    if (IsExcelTemporaryDocument(workbook))
                        continue;
                    count++;
                }
                return count;
            }
        }

        /// <summary>
        /// Looks for an unsaved workbook, ignoring helper workbooks and integrator temporary
        /// copies; a workbook whose Saved flag cannot be read counts as unsaved, because
        /// IsWorkbookSaved then returns false.
        /// </summary>
        public bool IsAnyUnsavedDocumentOpened()
        {
            using (new ScopesLogger())
            {
                foreach (Workbook workbook in m_application.Workbooks)
                {
                    if (IsExcelTemporaryDocument(workbook))
                        continue;
                    if (IsTemporaryPwDocumentPath(WorkbookFullName(workbook)))
                        continue;
                    if (!IsWorkbookSaved(workbook))
                        return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Matches either the file name or its immediate folder name against the PWO...tmp pattern,
        /// case-sensitively. For C:\t\PWO1.tmp\Book.xlsx the file name fails but the folder name
        /// PWO1.tmp matches, so the result is true.
        /// </summary>
        private bool IsTemporaryPwDocumentPath(string path)
        {
            using (new ScopesLogger())
            {
                string filename = Path.GetFileName(path);
                string dirname  = Path.GetFileName(Path.GetDirectoryName(path));
                return (filename.StartsWith("PWO") && filename.EndsWith(".tmp")) || (dirname.StartsWith("PWO") && dirname.EndsWith(".tmp"));
            }
        }

        /// <summary>
        /// Counts open workbooks whose path passes IsTemporaryPwDocumentPath, hidden ones included,
        /// unlike OpenedActualDocumentsCount.
        /// </summary>
        public int OpenedPWTemporaryDocumentsCount()
        {
            using (new ScopesLogger())
            {
                int count = 0;
                foreach (Workbook workbook in m_application.Workbooks)
                    if (IsTemporaryPwDocumentPath(WorkbookFullName(workbook)))
                        count++;
                return count;
            }
        }

        /// <summary>
        /// Replaces Excel's Open with the integrator's dialog. In a hidden Excel it returns without
        /// touching cancelDefault, which leaves Excel's own handling in place; otherwise the
        /// document is opened only when the dialog set cancelDefault and returned an id.
        /// </summary>
        public override void OnDocumentOpen(IRibbonControl control, ref bool cancelDefault)
        {
            using (ScopesLogger log = new ScopesLogger())
            {
                if (!m_application.Visible)
                    return;

                string odmaId    = string.Empty;
                bool   bReadOnly = false;

                m_integrator.OpenDocumentDlg(ref odmaId, ref bReadOnly, ref cancelDefault);

                if (cancelDefault && null != odmaId)
                {
                    log.ContextInfo("Document opening: " + odmaId);
                    OpenExcelDocument(odmaId, bReadOnly);
                }
            }
        }

        /// <summary>
        /// Handles WorkbookBeforeClose. In a hidden Excel it closes plain helper workbooks itself.
        /// In a visible Excel it saves and closes other new, visible, code-named workbooks, queues
        /// a close entry for an integrated workbook and removes it from Excel's recent files.
        /// cancelDefault is set false on the visible path, so the close goes ahead.
        /// </summary>
        public void OnDocumentBeforeClose(Workbook document, ref bool cancelDefault)
        {
            using (ScopesLogger log = new ScopesLogger())
            {
                // Nested WorkbookBeforeClose events raised by the closes below return here without
                // any handling.
                if (s_handlingBeforeClose)
                    return;
                
                log.ContextInfo("Document closing: " + WorkbookFullName(document));
                if (!m_application.Visible)
                {
                    // In a hidden Excel, a workbook that is visible, has a code name, is unsaved
                    // or is embedded is left alone: the handler returns and Excel's close
                    // continues unchanged.
                    bool isUnsaved = !IsWorkbookSaved(document);
                    bool hasCodeName = "" != document.CodeName;
                    bool bvisible = document.Windows.Count > 0 && document.Windows[1].Visible;
                    bool bembeded = IsDocumentEmbeded(document);
                    if (bvisible || hasCodeName || isUnsaved || bembeded)
                        return;

                    // The auto-close timer is stopped so its tick cannot fire between these steps,
                    // and s_handlingBeforeClose keeps the nested BeforeClose raised by this Close
                    // call from re-entering.
                    s_handlingBeforeClose = true;
                    m_documentsAutoCloseTimer.Stop();
                    document.Close(false, System.Reflection.Missing.Value, System.Reflection.Missing.Value);
                    m_documentsAutoCloseTimer.Start();
                    s_handlingBeforeClose = false;
                    return;
                }

                cancelDefault = false;

                string fullname = WorkbookFullName(document);

                bool saveChanges = false;

                // The loop does work only when the closing workbook is not integrated; otherwise
                // the first check skips every iteration.
                for (int i = 1; i <= m_application.Workbooks.Count; ++i)
                {
                    if (m_integrator.IsProjectWiseDocument(fullname))
                        continue;
                    // if current is the document being closed => skip it
                    if (document == m_application.Workbooks[i])
                        continue;
                    // Current document is a server location document other than tmp.  Leave alone and this handler will 
                    // execute when user presses close button on that document in taskbar.
                    if ("" != WorkbookPath(m_application.Workbooks[i]))
                        continue;
                    // don't close Excel's temporrary application or a document without a code name
                    if ((m_application.Workbooks[i].Windows.Count > 0 && !m_application.Workbooks[i].Windows[1].Visible)
                            || ("" == m_application.Workbooks[i].CodeName))
                        continue;
                    // Forcing CommandHandling_Enabled true sends any WorkbookBeforeSave raised by
                    // this close down the full path of OnDocumentBeforeSave instead of its early
                    // return for disabled handling; the previous value and the guard are restored
                    // afterwards.
                    saveChanges = true;
                    s_handlingBeforeClose         = true;
                    LocalDialogOnCancel           = true;
                    bool CommandHandling_oldState = CommandHandling_Enabled;
                    CommandHandling_Enabled       = true;
                    CloseWorkbook(m_application.Workbooks[i], saveChanges);
                    CommandHandling_Enabled       = CommandHandling_oldState;
                    s_handlingBeforeClose         = false;
                }

                // An integrated workbook is not reported yet: TimerCallback calls OnDocumentClosed
                // only once the workbook has actually left Workbooks. Its entry is also deleted
                // from Excel's recent-file list, matching full paths case-insensitively and
                // stopping at the first hit.
                if (m_integrator.IsProjectWiseDocument(fullname)) 
                {
                    m_documentsToReportClosed.Add(new FileInformation(fullname, m_application.Caption, false));
                    m_timer.Start();
                    for (int i = 1; i <= m_application.RecentFiles.Count; i++)
                        if (m_application.RecentFiles[i].Path.ToLower() == fullname.ToLower())
                        {
                            m_application.RecentFiles[i].Delete();
                            break;
                        }
                }

                // Leaves LocalDialogOnCancel set for the next OnDocumentBeforeSave, which reads
                // and clears it, and keeps command handling on unless the workbook is embedded.
                LocalDialogOnCancel = true;

                CommandHandling_Enabled = !IsDocumentEmbeded(document);
            }
        }

        /// <summary>
        /// Recognises embedded workbooks by a full name that starts with the literal "Worksheet
        /// in", so the test depends on that exact wording.
        /// </summary>
        private bool IsDocumentEmbeded(Workbook document)
        {
            using (new ScopesLogger())
            {
                return WorkbookFullName(document).StartsWith("Worksheet in");
            }
        }

        public void OnWindowActivate(Workbook document, Microsoft.Office.Interop.Excel.Window window)
        {
            using (new ScopesLogger())
            {
                UpdateRibbonCtls();
            }
        }

        /// <summary>
        /// Lets Excel create the new workbook and only refreshes the ribbon.
        /// </summary>
        public override void OnNewDocument(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                cancelDefault = false;

                UpdateRibbonCtls();
            }
        }

        /// <summary>
        /// Handles WorkbookBeforeSave. Depending on read-only state, CommandHandling_Enabled,
        /// whether Excel is visible and the flags set by OnDocumentSave and OnDocumentClose, it
        /// either lets Excel save and queues a report, or replaces Excel's Save As dialog with the
        /// integrator's dialog and saves the workbook itself through SaveExcelWorkbook. Save and
        /// close notifications to the integrator are deferred through the queues and m_timer.
        /// </summary>
        public void OnDocumentBeforeSave(Workbook document, bool saveAsUI, ref bool cancelDefault)
        {
            using (ScopesLogger log = new ScopesLogger())
            {
                // LocalDialogOnCancel works as a one-shot flag: its value is captured and cleared
                // at once. It later decides whether a null name plus cancel from the dialog is
                // turned into cancelDefault false.
                bool bCancelDefaultInOldStyleIfavailable = LocalDialogOnCancel;
                LocalDialogOnCancel = false;

                string sDocumentFullName = WorkbookFullName(document);
                log.ContextInfo("Document saving: " + sDocumentFullName);

                // A final workbook with no path, or a read-only integrated workbook while command
                // handling is on, skips the early return below and reaches the dialog path with
                // the one-shot flag forced on.
                bool bIsReadOnlyGreenCheckOut = WorkbookIsFinal(document) && string.IsNullOrEmpty(WorkbookPath(document));
                bool bIsReadOnlyPWfile = m_integrator.IsProjectWiseDocument(sDocumentFullName) && WorkbookIsReadOnly(document);
                // set cancelDefault to true is necessary for read-only green-checkout or integrated files 
                // excluding the case when CommandHandling_Enabled in true and call is made due to project closing
                if (bIsReadOnlyGreenCheckOut || (bIsReadOnlyPWfile && CommandHandling_Enabled))
                { 
                    bCancelDefaultInOldStyleIfavailable = true;
                }
                else if (!CommandHandling_Enabled)
                {
                    // With command handling off, Excel saves by itself and cancelDefault stays
                    // untouched; an integrated workbook is queued as a close entry with a true
                    // third argument, except on the reentered Save.
                    if (!m_bReenter && m_integrator.IsProjectWiseDocument(sDocumentFullName))
                    {
                        m_documentsToReportClosed.Add(new FileInformation(sDocumentFullName, m_application.Caption, true));
                        m_timer.Start();
                    }
                    m_bNeedCloseAfterSave = false;
                    return;
                }

                // Runs CommandHandling_SetDefault only for saves that get past the early returns
                // above.
                CommandHandling_SetDefault();

                // We are here only if  
                // 1. Integrated integration option is turned OFF or
                // 2. It's read-write checked out document but CommandHandling_Enabled == true
                if (!m_application.Visible) // this is non-interactive session
                {
                    // A hidden Excel gets no dialog: the flags are reset and Excel's save
                    // continues.
                    m_bNeedCloseAfterSave = false;
                    m_bSaveAsCmd          = true;
                    return;
                }

                // Restores DisplayAlerts from m_bDisplayAlerts before the reentered Save path may
                // turn it off for this save.
                SetDisplayAlerts(m_bDisplayAlerts);
                string oldName = sDocumentFullName;

                // 1. This condition disguishes two possible situations: 
                // * click Save toolbar button;
                // * the document has saved before => Ctrl+S pressed 
                // in both case the document should be saved in its location; the only difference is reenter case
                // 2. this is the situation when current document is a new document 
                // or a document saved in unattached folder

                if (!m_bSaveAsCmd) // this is reenter case
                {
                    // First pass through the reentered Save path. Alerts are switched off, and for
                    // a read-only workbook that is not being saved as part of a close the user
                    // confirms before the dialog; answering No cancels Excel's save and resets the
                    // flags.
                    if (!m_bReenter)
                    {
                        SetDisplayAlerts(false);

                        if (WorkbookIsReadOnly(document) && !m_bSaveAsCmd && !m_bNeedCloseAfterSave)
                        {
                            if (DialogResult.No == MessageBox.Show(
                                    string.Format(m_resManager.GetLocalizedString("Save read-only document"), Path.GetFileName(sDocumentFullName)),
                                    m_resManager.GetLocalizedString("PW MessageBox Title"),
                                    MessageBoxButtons.YesNo,
                                    MessageBoxIcon.Question))
                            {
                                /* user hit No */
                                cancelDefault         = true;
                                m_bSaveAsCmd          = true;
                                m_bNeedCloseAfterSave = false;
                                return;
                            }
                        }
                        m_bReenter = true; // disable showing dlg here second time
                    }
                    // Clearing the reentry state here means the next save event is handled as an
                    // ordinary Save As, unless OnDocumentSave or OnDocumentClose clears
                    // m_bSaveAsCmd again.
                    m_bSaveAsCmd = true;
                }

                // Without Save As UI, Excel saves to the current location itself; only integrated
                // workbooks are queued, so TimerCallback can report the save once Saved turns
                // true.
                if (!saveAsUI) // self saving
                { 
                    cancelDefault = false;
                    if (!m_integrator.IsProjectWiseDocument(sDocumentFullName))
                    {
                        m_bNeedCloseAfterSave = false;
                        return;
                    }

                    m_documentsToReportSaved.Add(sDocumentFullName);
                    m_timer.Start();

                    m_bNeedCloseAfterSave = false;
                    return;
                }

                // Builds parallel extension and display arrays from Excel's Save As filters,
                // skipping the positions in m_lNotSupportedSaveFormatIndex. Each filter keeps only
                // its first extension and loses the asterisk, so a filter "*.a,*.b" described as
                // "Data" yields ".a" and "Data (*.a)".
                List<string> lFilterExtensions = new List<string>(0);
                List<string> lFilterDisplayNames = new List<string>(0);
                int fileFilterCounter = 1;
                foreach (FileDialogFilter filter in m_application.FileDialog[MsoFileDialogType.msoFileDialogSaveAs].Filters)
                {
                    if (!m_lNotSupportedSaveFormatIndex.Contains(fileFilterCounter))
                    {
                        string currentExt = filter.Extensions;
                        int iSeparation = currentExt.IndexOf(',');
                        if (0 < iSeparation)
                            currentExt = currentExt.Substring(0, iSeparation);
                        lFilterExtensions.Add(currentExt.Replace("*", ""));
                        lFilterDisplayNames.Add(filter.Description + " (" + currentExt + ")");
                    }
                    fileFilterCounter++;
                }

                string[] arrSupportedExtensions  = lFilterExtensions.ToArray();
                string[] arrFileSaveFormatFilter = lFilterDisplayNames.ToArray();
                // Preselects the entry matching the workbook's extension, or Excel's default save
                // format for a workbook that has never been saved.
                uint     saveFormatIndex         = FindCurrentSaveFormatIdx(sDocumentFullName, document.Name, arrSupportedExtensions);

                // The integrator's dialog may change the format index, both arrays and the target
                // name, and it sets cancelDefault; the code below treats a null name as no target
                // chosen.
                m_integrator.SaveDocumentAsDlg2(
                    document.Name,
                    ref saveFormatIndex,
                    ref arrSupportedExtensions,
                    ref arrFileSaveFormatFilter,
                    ref sDocumentFullName,
                    out cancelDefault);

                // When the one-shot flag was set, a null name together with cancel becomes
                // cancelDefault false, so Excel's own save goes on instead of being cancelled.
                if (null == sDocumentFullName && bCancelDefaultInOldStyleIfavailable && cancelDefault)
                    cancelDefault = false;

                // With a null name and no cancel, Excel carries on with its own save; if the old
                // file exists on disk, it is queued as a close entry for the integrator.
                if (null == sDocumentFullName)
                {
                    if (cancelDefault)
                    {
                        m_bNeedCloseAfterSave = false;
                        return; 
                    }
                    if (File.Exists(oldName))
                    {
                        m_documentsToReportClosed.Add(
                            new FileInformation(WorkbookFullName(document), m_application.Caption, true));
                        m_timer.Start();
                    }
                    m_bNeedCloseAfterSave = false;
                    return; 
                }

                // An existing target file is deleted first so SaveAs writes a fresh file; if
                // saving then fails, the integrator is told to delete the document at that path.
                if (File.Exists(sDocumentFullName))
                    File.Delete(sDocumentFullName);

                // saveFormatIndex indexes EXCEL_SAVE_FORMATS, so table entry i has to match
                // position i of the extension list given to the dialog.
                if (!SaveExcelWorkbook(document, sDocumentFullName, EXCEL_SAVE_FORMATS[saveFormatIndex]))
                {
                    m_integrator.DeleteDocument(sDocumentFullName);
                    m_bNeedCloseAfterSave = false;
                    return;
                }

                // Add-in, PDF and XPS saves are queued only as close entries for the new path, not
                // as save-as reports.
                if (Convert.ToInt32(XlFileFormat.xlOpenXMLAddIn) == EXCEL_SAVE_FORMATS[saveFormatIndex]
                    || Convert.ToInt32(ExtraSaveFormats.xlPDF) == EXCEL_SAVE_FORMATS[saveFormatIndex]
                    || Convert.ToInt32(ExtraSaveFormats.xlXPS) == EXCEL_SAVE_FORMATS[saveFormatIndex])
                {
                    m_documentsToReportClosed.Add(
                        new FileInformation(sDocumentFullName, m_application.Caption, true));
                    m_timer.Start();
                }
                else
                {
                    // For a workbook that already existed on disk, a close-after-save queues both
                    // the old and new paths as close entries; otherwise a save-as entry keeps the
                    // old path so OnDocumentSavedAs can close the original in the integrator. A
                    // new workbook is queued only when it is being closed.
                    if (File.Exists(oldName)) // not new file
                    {
                        if (m_bNeedCloseAfterSave)
                        {
                            m_documentsToReportClosed.Add(
                                new FileInformation(oldName, m_application.Caption, false));
                            m_documentsToReportClosed.Add(
                                new FileInformation(sDocumentFullName, m_application.Caption, false));
                        }
                        else
                            m_documentsToReportSavedAs.Add(
                                new FileInformation(sDocumentFullName, m_application.Caption, false, oldName));
                        m_timer.Start();
                    }
                    else
                    {
                        if (m_bNeedCloseAfterSave)
                        {
                            m_documentsToReportClosed.Add(
                                new FileInformation(sDocumentFullName, m_application.Caption, false));
                            m_timer.Start();
                        }
                    }
                }

                // Clears the close flag and records the new path in the add-in's recent list,
                // using the workbook's current read-only state.
                m_bNeedCloseAfterSave = false;
                AddDocumentToPWMRU(sDocumentFullName, document.Name, WorkbookIsReadOnly(document));
                UpdateRibbonCtls();
            } // using
        } // OnDocumentBeforeSave

        /// <summary>
        /// Picks the starting index for the Save As dialog. When the full path equals the name
        /// (never saved), it looks for Excel's DefaultSaveFormat in EXCEL_SAVE_FORMATS; otherwise
        /// it returns the position of the file's extension in arrExtensions, compared
        /// case-insensitively. For Book.XLSM with arrExtensions {".xlsx", ".xlsm"} the result is 1;
        /// with no match it returns EXCEL_DEFAULT_FORMAT, 0.
        /// </summary>
        private uint FindCurrentSaveFormatIdx(string sFilePath, string sDocName, string[] arrExtensions)
        {
            using (new ScopesLogger())
            {
                if (sFilePath == sDocName)
                {
                    for (uint i = 0; i < EXCEL_SAVE_FORMATS.Length; i++)
                    {
                        if (EXCEL_SAVE_FORMATS[i] == Convert.ToInt32(m_application.DefaultSaveFormat))
                            return i;
                    }
                }
                else
                {
                    uint i = 0;
                    foreach (string ext in arrExtensions)
                    {
                        if (Path.GetExtension(sFilePath).ToLower() == ext.ToLower())
                            return i;
                        i++;
                    }
                }

                return EXCEL_DEFAULT_FORMAT;
            }
        }
        #endregion

        #region Override IEventsProcessor
        /// <summary>
        /// Starts the handled Save path: alerts are switched on, m_bSaveAsCmd and m_bReenter are
        /// cleared, and ExecuteSaveAs runs Excel's Save As control, whose save event
        /// OnDocumentBeforeSave then treats as the reentered Save case.
        /// </summary>
        public override void OnDocumentSave(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                // We are here only if
                // 1. Integrated integration option is ON
                // 2. CommandHandling_Enabled == false

                SetDisplayAlerts(true);

                m_bSaveAsCmd          = false;
                m_bReenter            = false;
                
                m_bNeedCloseAfterSave = false;
                ExecuteSaveAs();
            }
        }

        /// <summary>
        /// Lets Excel run its own Save As, but turns command handling on and clears m_bReenter so
        /// that OnDocumentBeforeSave shows the integrator's dialog.
        /// </summary>
        public override void OnDocumentSaveAs(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                CommandHandling_Enabled = true; // we need to receive event BEFORE document is saved
                cancelDefault           = false;
                m_bReenter              = false;
            }
        }

        protected override void OnDocumentProperties(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                m_integrator.PropertiesDlg(WorkbookFullName(m_application.ActiveWorkbook), out cancelDefault); // set to default and prevent further handling
            }
        }

        /// <summary>
        /// Called from TimerCallback after a queued save is confirmed; it notifies the integrator,
        /// refreshes the ribbon and then tells each custom processor.
        /// </summary>
        private void OnDocumentSaved(string documentPath)
        {
            using (ScopesLogger log = new ScopesLogger().ParamTrace("documentPath", documentPath))
            {
                m_integrator.SaveDocument(documentPath);
                UpdateRibbonCtls();
                foreach (PWOfficeAddIn.CustomEventsProcessorInt processor in CustomProcessors)
                    processor.OnDocumentSaved();
                log.ContextInfo("Document saved: " + documentPath);
            }
        }

        /// <summary>
        /// Reports the new path, then closes the original in the integrator if it was an integrated
        /// document, so the integrator stops tracking the old copy as open.
        /// </summary>
        private void OnDocumentSavedAs(string documentPath, string origDocumentPath)
        {
            using (ScopesLogger log = new ScopesLogger().ParamTrace("documentPath", documentPath))
            {
                m_integrator.DocumentSavedAs(documentPath);
                if (!string.IsNullOrEmpty(origDocumentPath) && m_integrator.IsProjectWiseDocument(origDocumentPath))
                    m_integrator.CloseDocument(origDocumentPath, (int)CloseFlags.HIDE_FRAME_WINDOW);
                UpdateRibbonCtls();
                foreach (PWOfficeAddIn.CustomEventsProcessorInt processor in CustomProcessors)
                    processor.OnDocumentSavedAs();
                log.ContextInfo("Document saved as: " + documentPath);
            }
        }

        /// <summary>
        /// Runs once TimerCallback finds the workbook gone; it also puts command handling back to
        /// its default.
        /// </summary>
        private void OnDocumentClosed(string documentPath)
        {
            using (ScopesLogger log = new ScopesLogger().ParamTrace("documentPath", documentPath))
            {
                m_integrator.CloseDocument(documentPath, (int)CloseFlags.HIDE_FRAME_WINDOW);
                UpdateRibbonCtls();
                CommandHandling_SetDefault();

                log.ContextInfo("Document closed: " + documentPath);
            }
        }

        /// <summary>
        /// Lets the integrator resolve documentName to a local file, then opens that file in Excel.
        /// A COMException from the integrator ends the call without a message, and an empty path
        /// opens nothing.
        /// </summary>
        public override void Open(string documentName, bool readOnly, bool byDDE = false)
        {
            using (new ScopesLogger().ParamTrace("documentName", documentName))
            {
                string filePath = string.Empty;

                try
                {
                    m_integrator.OpenDocument(documentName, out filePath, ref readOnly);
                }
                catch (COMException e)
                {
                    ScopesLogger.WriteWarnException(e, "ComException on integrator.OpenDocument");
                    return; // no more handling - user cancell opening a file 
                }

                if (null != filePath && 0 != filePath.Length)
                {
                    // In a visible Excel, pumps messages until the Open control is enabled, so the
                    // open does not start while Excel is busy; a hidden Excel skips the wait.
                    while (m_application.Visible && !IsPossibleToOpenFile())
                        System.Windows.Forms.Application.DoEvents();

                    // On version 16, if a NUIDialog window is present the open is handed to
                    // m_DDEdocumentOpenTimer, replacing any earlier pending document.
                    if (m_version.StartsWith("16"))
                    {
                        m_DDEdocumentOpenTimer.Stop();
                        IntPtr hWndMsgBox = FindWindowEx(IntPtr.Zero, IntPtr.Zero, ACTIVATION_WND_CLASSNAME, null);
                        if (IntPtr.Zero != hWndMsgBox)
                        {
                            m_DDEdocumentName = filePath;
                            m_DDEdocumentreadOnly = readOnly;
                            m_DDEdocumentOpenTimer.Start();
                            return;
                        }
                    }
                    // Backstage closing is skipped only for DDE opens on versions other than 16.
                    OpenExcelDocument(filePath, readOnly, (byDDE && !m_version.StartsWith("16")));
                }
            }
        }

        /// <summary>
        /// If the recent-list path is already open (full names compared case-insensitively), that
        /// workbook is activated and moved up in the add-in's list; otherwise the document is
        /// opened by id through Open.
        /// </summary>
        protected override void OpenMRUItem(string odmaId, string filePath, bool readOnly)
        {
            using (ScopesLogger log = new ScopesLogger().ParamTrace("odmaId", odmaId).ParamTrace("filePath", filePath))
            {
                if (null != filePath && 0 != filePath.Length)
                {
                    for (int i = 1; i <= m_application.Workbooks.Count; ++i)
                    {
                        Workbook workbook = m_application.Workbooks[i];
                        string fullname = WorkbookFullName(workbook);
                        if (fullname.ToLower() == filePath.ToLower())
                        {
                            CultureInfo oldCI = Thread.CurrentThread.CurrentCulture;
                            try
                            {
                                Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
                                workbook.Activate();
                            }
                            finally
                            {
                                Thread.CurrentThread.CurrentCulture = oldCI;
                            }
                            
                            AddDocumentToPWMRU(fullname, workbook.Name, WorkbookIsReadOnly(workbook));
                            return;
                        }
                    }
                }

                log.ContextInfo("Document opening: " + odmaId);
                Open(odmaId, readOnly, false);
            } // using
        } // OpenMRUItem

        #endregion

        #region Private methods
        /// <summary>
        /// Opens filePath in Excel and registers it with the integrator. It closes the backstage
        /// view on versions 15 and 16 unless told not to, makes a hidden Excel visible, and opens
        /// under en-US culture. A null result or the expected COM error shows a warning and tells
        /// the integrator to close the document; other COM errors are rethrown.
        /// </summary>
        private void OpenExcelDocument(string filePath, bool readOnly, bool skipBkStageClose = false)
        {
            using (ScopesLogger log = new ScopesLogger().ParamTrace("filePath", filePath))
            {
                object readOnlyObj       = readOnly;
                object missing           = Type.Missing;
                object IgnoreReadOnly    = false;
                
                Workbook workbook = null;
                CultureInfo oldCI = Thread.CurrentThread.CurrentCulture;

                try
                {

                    if (!skipBkStageClose && (m_version.StartsWith("15") || m_version.StartsWith("16")))
                        CloseBackstage();

                    if (!m_application.Visible)
                        m_application.Visible = true;

                    Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US"); // cuiggi gets confused with setting norwegian settings gets into infinite loop

                    // By Excel's Workbooks.Open parameter order, readOnlyObj is ReadOnly and the
                    // thirteenth argument, IgnoreReadOnly (false), fills the AddToMru slot, so
                    // Excel's own recent-file list is not updated; AddDocumentToPWMRU below
                    // records the file instead.
                    workbook = m_application.Workbooks.Open(filePath, missing, readOnlyObj, missing, missing,
                        missing, missing, missing, missing, missing, missing, missing, IgnoreReadOnly, missing, missing);

                    if (null == workbook) // if user attempts to open a new document with the same name
                    {
                        // Searches open workbooks for the same file name, compared
                        // case-insensitively, to choose the more specific message.
                        foreach (Workbook wb in m_application.Workbooks)
                        {
                            string fname = wb.FullName;
                            if (Path.GetFileName(fname).ToLower() == Path.GetFileName(filePath).ToLower())
                            {
                                System.Windows.Forms.MessageBox.Show(
                                    m_resManager.GetLocalizedString("Excel cannot open two workbooks with the same name"),
                                    m_resManager.GetLocalizedString("PW MessageBox Title"),
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Warning);
                                m_integrator.CloseDocument(filePath, (int)CloseFlags.HIDE_FRAME_WINDOW);
                                return;
                            }
                        }

                        System.Windows.Forms.MessageBox.Show(
                            m_resManager.GetLocalizedString("Could not open messagebox text"),
                            m_resManager.GetLocalizedString("PW MessageBox Title"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning);
                        
                        return;
                    }

                    // Activates the opened workbook's first window and makes it visible.
                    workbook.Windows[1].Activate();
                    workbook.Windows[1].Visible = true;
                }
                catch (COMException e)
                {
                    // The culture is put back here before any message box is shown; the finally
                    // block restores it again.
                    Thread.CurrentThread.CurrentCulture = oldCI;
                    if (e.ErrorCode != UNSPECIFIED_ERROR_EXCEL) // means user attempts to open a new copy of already opened file
                        throw e;

                    // A message containing StringErrorTemplate gets the localized text; any other
                    // message is shown as Excel returned it.
                    if (e.Message.Contains(StringErrorTemplate))
                        System.Windows.Forms.MessageBox.Show(
                            m_resManager.GetLocalizedString("Could not open messagebox text"),
                            m_resManager.GetLocalizedString("PW MessageBox Title"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning);
                    else
                        System.Windows.Forms.MessageBox.Show(e.Message, e.Source, MessageBoxButtons.OK, MessageBoxIcon.Warning);

                    m_integrator.CloseDocument(filePath, (int)CloseFlags.HIDE_FRAME_WINDOW);
                    return;
                }
                finally
                {
                    Thread.CurrentThread.CurrentCulture = oldCI;
                }

                String directory = "";
                // Failures in the integrator's DocumentOpened or in feature recording are only
                // logged; the workbook stays open and the remaining steps still run.
                try
                {
                  m_integrator.DocumentOpened(filePath, readOnly, out directory);
                  RecordFeature("open", filePath);
                }
                catch (COMException e)
                {
                    ScopesLogger.WriteWarnException(e, "ComException on integrator.DocumentOpened");
                }

                 log.ContextInfo("Document opened: " + filePath);

                AddDocumentToPWMRU(filePath, workbook.Name, WorkbookIsReadOnly(workbook));
                UpdateRibbonCtls();
                foreach (PWOfficeAddIn.CustomEventsProcessorInt processor in CustomProcessors)
                    processor.OnDocumentOpened();
            }
        }

        #region Workbook wrappers
        /// <summary>
        /// Reads Workbook.Final under en-US culture; as in the wrappers below, the caller's culture
        /// is restored in finally even when the COM call throws, and the exception still
        /// propagates.
        /// </summary>
        private bool WorkbookIsFinal(Workbook workbook)
        {
            using (new ScopesLogger())
            {
                bool final = false;

                CultureInfo oldCI = Thread.CurrentThread.CurrentCulture;
                try
                {
                    Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
                    final = workbook.Final;
                }
                finally
                {
                    Thread.CurrentThread.CurrentCulture = oldCI;
                }
                return final;
            }
        }

        /// <summary>
        /// Reads Workbook.ReadOnly with the same culture switch; its result drives the read-only
        /// prompt, the dialog path and the recent-list flag.
        /// </summary>
        private bool WorkbookIsReadOnly(Workbook workbook)
        {
            using (new ScopesLogger())
            {
                bool isReadOnly = false;
                CultureInfo oldCI = Thread.CurrentThread.CurrentCulture;
                try
                {
                    Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
                    isReadOnly = workbook.ReadOnly;
                }
                finally
                {
                    Thread.CurrentThread.CurrentCulture = oldCI;
                }
                return isReadOnly;
            }
        }

        /// <summary>
        /// Returns Workbook.FullName, which for a never-saved workbook is just its name;
        /// FindCurrentSaveFormatIdx relies on that equality, and the report queues are keyed by
        /// this value.
        /// </summary>
        private string WorkbookFullName(Workbook workbook)
        {
            using (new ScopesLogger())
            {
                string sResult = workbook.Name;

                CultureInfo oldCI = Thread.CurrentThread.CurrentCulture;
                try
                {
                    Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
                    sResult = workbook.FullName;
                }
                finally
                {
                    Thread.CurrentThread.CurrentCulture = oldCI;
                }

                return sResult;
            }
        }

        /// <summary>
        /// Returns Workbook.Path, which is empty for a never-saved workbook; many checks here use
        /// that emptiness to spot new or temporary workbooks.
        /// </summary>
        private string WorkbookPath(Workbook workbook)
        {
            string sResult = "";

            CultureInfo oldCI = Thread.CurrentThread.CurrentCulture;
            try
            {
                Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
                sResult = workbook.Path;

            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = oldCI;
            }

            return sResult;
        }

        /// <summary>
        /// Any exception while reading Saved is swallowed and reported as false, so callers treat a
        /// workbook they cannot read as unsaved.
        /// </summary>
        private bool IsWorkbookSaved(Workbook workbook)
        {
            bool isSaved = false;
            CultureInfo oldCI = Thread.CurrentThread.CurrentCulture;
            try
            {
                Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
                isSaved   = workbook.Saved;
            }
            catch (System.Exception) // if there is no visible parent
            {
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = oldCI;
            }

            return isSaved;
        }

        /// <summary>
        /// Closes with the given save choice; only AccessViolationException is swallowed, and any
        /// other failure reaches the caller.
        /// </summary>
        private void CloseWorkbook(Workbook workbook, bool saveChanges)
        {
            using (new ScopesLogger())
            {
                object SaveChanges = saveChanges;
                object missing = Type.Missing;

                CultureInfo oldCI = Thread.CurrentThread.CurrentCulture;
                try
                {
                    Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
                    workbook.Close(SaveChanges, missing, missing);
                }
                catch (System.AccessViolationException) // if there is no visible parent
                { }
                finally
                {
                    Thread.CurrentThread.CurrentCulture = oldCI;
                }
            }
        }

        /// <summary>
        /// Sets Application.DisplayAlerts under en-US culture; OnDocumentBeforeSave turns alerts
        /// off for the reentered Save path, and OnDocumentSave and OnDocumentClose turn them on
        /// again.
        /// </summary>
        private void SetDisplayAlerts(bool bDisplayAlerts)
        {
            using (new ScopesLogger())
            {
                CultureInfo oldCI = Thread.CurrentThread.CurrentCulture;
                try
                {
                    Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
                    m_application.DisplayAlerts = bDisplayAlerts;
                }
                finally
                {
                    Thread.CurrentThread.CurrentCulture = oldCI;
                }
            } // using
        } // SetDisplayAlerts

        /// <summary>
        /// Saves the workbook to fileName in the given FileFormat with Excel events off, so this
        /// SaveAs does not raise WorkbookBeforeSave back into OnDocumentBeforeSave. It returns
        /// false after showing and logging any exception; in every case EnableEvents is set to true
        /// and the culture restored.
        /// </summary>
        private bool SaveExcelWorkbook(Workbook workbook, string fileName, int saveFormat)
        {
            using (new ScopesLogger().ParamTrace("fileName", fileName))
            {
                bool bResult = true;

                object missing = Type.Missing;
                object fileReservationsObjectOff = false; // to avoid the creation of a lock file

                CultureInfo savedCulture = Thread.CurrentThread.CurrentCulture;
                Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");

                try
                {
                    m_application.EnableEvents = false;

                    // XlSaveAsAccessMode.xlNoChange keeps the workbook's current access mode
                    // across the save.
                    workbook.SaveAs(
                        fileName,
                        saveFormat,
                        missing,
                        missing, // password
                        missing, // write-reservation password
                        missing, // recommended to be readonly
                        XlSaveAsAccessMode.xlNoChange,
                        missing,
                        fileReservationsObjectOff, // no file reservation
                        missing,
                        missing,
                        missing);

                    workbook.Saved = true; // sakes "save changed" propmts

                    // For an integrated document, the integrator is asked to update its server
                    // copy right after the write.
                    if (m_integrator.IsProjectWiseDocument(fileName))
                       m_integrator.UpdateServerCopy(fileName, false);
                }
                catch (Exception ex)
                {
                    bResult = false;
                    System.Windows.Forms.MessageBox.Show(ex.Message, ex.Source, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    ScopesLogger.WriteErrorException(ex, "ExcelEventProcessor.SaveExcelWorkbook, Exception on Workbook.SaveAs");
                }
                finally
                {
                    Thread.CurrentThread.CurrentCulture = savedCulture;
                    m_application.EnableEvents = true;
                }
                return bResult;
            } // using
        }
        #endregion

        #endregion

        #region Overridden Private methods
        /// <summary>
        /// Inserts a document chosen in the integrator's dialog into the active sheet: as a picture
        /// for the InsertPictureFromPW control, and as an embedded OLE object for any other
        /// control. When Excel cannot take commands, a warning is shown instead.
        /// </summary>
        protected override void OnPWInsertDocument(IRibbonControl control, ref bool cancelDefault)
        {
            using (ScopesLogger log = new ScopesLogger())
            {
                if (!IsPossibleToInsertObject())
                {
                    string sDlgTitle = m_resManager.GetLocalizedString(
                        control.Id == "InsertPictureFromPW" ? "Insert Picture dialog title" : "Insert Object dialog title");
                    System.Windows.Forms.MessageBox.Show(
                        m_resManager.GetLocalizedString("Cannot perform the action right now"),
                        sDlgTitle,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning);
                    return;
                }

                _Worksheet worksheet = (_Worksheet)m_application.ActiveSheet;

                string odmaId = "";
                bool bOdmaMode = false;
                string dlgTitle = m_resManager.GetLocalizedString(
                    control.Id == "InsertPictureFromPW" ? "Insert Picture dialog title" : "Insert Object dialog title");

                // ODMA_OPENDLG_NOOPENFROMDISK is passed as the dialog flag; the value returned in
                // odmaId is used below as the file name for AddPicture or AddOLEObject.
                m_integrator.InsertFileDlgEx(
                     ref odmaId,
                     ref bOdmaMode,
                     dlgTitle,
                     ODMA_OPENDLG_NOOPENFROMDISK);

                CultureInfo oldCI   = Thread.CurrentThread.CurrentCulture;
                bool displayAlert = true;
                try
                {
                    Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
                    // Avoiding deadlock in Excel 2013 and above when EnableEvents = true and DisplayAlerts = false :
                    // After executing the AddPicture there is an alert popup message from Excel that 
                    // the clipbord content will be lost.
                    // If DisplayAlerts is false than Excel program enters to a deadlock.
                    if (m_application.Version.StartsWith("15") || m_application.Version.StartsWith("16"))
                    {
                        displayAlert = m_application.DisplayAlerts;
                        m_application.DisplayAlerts = true;
                    }

                    // Inserts only when an id came back and bOdmaMode is true; otherwise nothing
                    // is added, but DisplayAlerts is still restored in finally.
                    if (!(string.IsNullOrEmpty(odmaId) || !bOdmaMode))
                    {
                        log.ContextInfo("Document inserting: " + odmaId);
                        RecordFeature("insert", odmaId);

                        odmaId = odmaId.TrimEnd(new char[] { '\0' }); // Fix issue with
                                                            // integration, when
                                                            // inserting worksheet as OLE-object
                                                            // into Excel or PowerPoint
						switch (control.Id)
						{
							case "InsertPictureFromPW":
							{
								Microsoft.Office.Interop.Excel.Shape shp;
                                // The picture goes at the active cell's top-left corner; if those
                                // values cannot be read, it is placed at 0,0.
                                float top = 0, left = 0;
                                try
                                {
                                    // saving links 
                                    object objTop = m_application.ActiveCell.Top;
                                    object objLeft = m_application.ActiveCell.Left;
                                    top = Convert.ToSingle(objTop);
                                    left = Convert.ToSingle(objLeft);
                                }
                                catch (Exception) { };

                                // The picture is embedded rather than linked and added with width
                                // and height 0; both dimensions are then scaled by 1 relative to
                                // the original size, which gives the image its native size.
                                shp = worksheet.Shapes.AddPicture(odmaId, MsoTriState.msoFalse, MsoTriState.msoTrue,
                                                                  left, top, 0, 0);
                                // resizing picture to its actual sise
                                object relative2OriginalSize = 0; // unscaled factor
                                shp.ScaleHeight(1, MsoTriState.msoTrue, relative2OriginalSize);
                                shp.ScaleWidth(1, MsoTriState.msoTrue, relative2OriginalSize);

                                // Releases the Shape wrapper at once instead of leaving it to
                                // garbage collection.
                                Marshal.ReleaseComObject(shp);
								break;
							}
						    default:
							{
                                object filename      = odmaId;
			                    object link          = false;
			                    object displayAsIcon = false;
			                    object missing       = Type.Missing;

                                // Embeds the file with both link and icon off; its lower-cased
                                // name is remembered so CloseTmpOLEDocDocuments can close a hidden
                                // workbook of that name.
                                worksheet.Shapes.AddOLEObject(missing, filename, link, displayAsIcon, missing, missing, missing, missing, missing, missing, missing);
                                m_insertedDocuments.Add(Path.GetFileName(odmaId).ToLower());
                                break;
							}
						}
                        log.ContextInfo("Document inserted: " + odmaId);
                    }
                } // not empty odmaID is returned                
                finally
                {
                    Thread.CurrentThread.CurrentCulture = oldCI;
                    // Puts back the DisplayAlerts value saved before the insert, only on the
                    // versions where it was changed.
                    if (m_application.Version.StartsWith("15") || m_application.Version.StartsWith("16"))
                    { 
                        m_application.DisplayAlerts = displayAlert;
                    }
                }
            } // using
        } // OnPWInsertDocument


        /// <summary>
        /// Checks if the current document is opened from ProjectWise or is unsaved new document
        /// Then the document can be opened from ProjectWise
        /// </summary>
        /// <returns>true or false</returns>
        public override bool IsProjectWiseDocument()
        {
            using (new ScopesLogger())
            {
                if (null == m_application.ActiveWorkbook)
                    return false;
                return m_integrator.IsProjectWiseDocument(WorkbookFullName(m_application.ActiveWorkbook));
            }
        }

        /// <summary>
        /// Checks if the document is not in "EDITING" mode
        /// </summary>
        /// <returns>true or false</returns>
        protected override bool IsPossibleToInsertObject()
        {
             // no wb opened there is no sens to continue
            if (null == m_application.ActiveWorkbook)
                return false;

            // check out if dialog re-enterance is going to happen
            try
            {
                // A disabled Open control gives false without an exception, so the result follows
                // the control's enabled state.
                if (m_fileOpenMnuBtn.Enabled)
                    return true;
            }
            catch (System.Runtime.InteropServices.COMException ex)
            {
                // For this one COM error code the cached button is looked up again and read once
                // more; any other COM error gives false.
                if (-2146827864 == ex.ErrorCode)
                {
                    InitFileOPenMenuButton();
                    if (m_fileOpenMnuBtn.Enabled)
                        return true;
                }
            }
            return false;
        } // IsPossibleToInsertObject

 		/// <summary>
 		/// Same button test as IsPossibleToInsertObject, without the active-workbook check; Open
 		/// polls it in a message loop before opening.
 		/// </summary>
 		protected override bool IsPossibleToOpenFile()
        {
            using (new ScopesLogger())
            {
                try
                {
                    if (m_fileOpenMnuBtn.Enabled)
                        return true;
                }
                catch (System.Runtime.InteropServices.COMException ex)
                {
                    if (-2146827864 == ex.ErrorCode)
                    {
                        InitFileOPenMenuButton();
                        if (m_fileOpenMnuBtn.Enabled)
                            return true;
                    }
                }
                return false;
            } // using
        } // IsPossibleToOpenFile

        /// <summary>
        /// Invalidating these control IDs makes the ribbon call their callbacks again; the method
        /// returns quietly when no ribbon object is available.
        /// </summary>
        protected override void UpdateRibbonCtls()
        {
            using (new ScopesLogger())
            {
                IRibbonUI ribbonUI = m_parent.GetRibbonUI();
                if (null == ribbonUI)
                    return;

                // Update Ribbon strings
                ribbonUI.InvalidateControl("PWIntegrationSwitch");
                ribbonUI.InvalidateControl("PWDocumentProperties");
                ribbonUI.InvalidateControl("InsertPictureFromPW");
                ribbonUI.InvalidateControl("InsertObjectFromPW");
                ribbonUI.InvalidateControl("PWMRUdynMenu");

                m_parent.UpdateTitleblockRibbon();
                foreach (PWOfficeAddIn.CustomEventsProcessorInt processor in CustomProcessors)
                    processor.InvalidateRibbonCtls();
            }
        }

        /// <summary>
        /// Closes workbook 1 without saving until none remain; each close shifts the collection, so
        /// index 1 is always the next one. The first exception ends the loop silently and leaves
        /// the remaining workbooks open.
        /// </summary>
        private void CloseWorkbooks()
        {
            using (new ScopesLogger())
            {
                CultureInfo oldCI = Thread.CurrentThread.CurrentCulture;
                Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
                try
                {
                    while (0 != m_application.Workbooks.Count)
                    {
                        object index = 1;
                        object missing = Type.Missing;
                        object saveChanges = false;
                        Workbook workbook = m_application.Workbooks.get_Item(index);
                        workbook.Close(saveChanges, missing, missing);
                    }
                }
                catch (System.Exception) 
                { }
                finally
                {
                    Thread.CurrentThread.CurrentCulture = oldCI;
                }
            }
        }
        
        /// <summary>
        /// Marks shutdown so TimerCallback does not restart m_timer, stops the polling timers, then
        /// tries to close all workbooks without saving.
        /// </summary>
        public override void OnBeginShutdown()
        {
            using (new ScopesLogger())
            {
                m_isAppShuttingDown = true;
                m_timer.Stop();
				m_oleTmpDocCollectorTimer.Stop();
				m_uiUpdateTimer.Stop();

                CloseWorkbooks();
            }
        }
       #endregion

       #region Event handlers

        #region Excel event handlers

        private void WorkbookActivate(Workbook Wb)
        {
            using (new ScopesLogger())
            {
                UpdateRibbonCtls();
            }
        }

        /// <summary>
        /// The timer is created once and started on each deactivation; its tick runs after the
        /// event handler has returned.
        /// </summary>
        private void WorkbookDeactivate(Workbook Wb)
        {
            using (new ScopesLogger())
            {
                if (null == m_closeVBAProjectsTimer)
                {
                    m_closeVBAProjectsTimer = new System.Windows.Forms.Timer();
                    m_closeVBAProjectsTimer.Interval  = 10;
                    m_closeVBAProjectsTimer.Tick += new System.EventHandler(CloseVBAProjectsTimer_Tick);
                }
                m_closeVBAProjectsTimer.Start();
            }
        }

        /// <summary>
        /// Stops itself, then runs two collect-and-finalize rounds, so objects that become
        /// unreachable only after their finalizers run, such as COM wrappers, are reclaimed by the
        /// second collection.
        /// </summary>
        private void CloseVBAProjectsTimer_Tick(object sender, System.EventArgs e)
        {
            using (new ScopesLogger())
            {
                m_closeVBAProjectsTimer.Stop();
                GC.Collect();
                GC.WaitForPendingFinalizers();
                GC.Collect();
                GC.WaitForPendingFinalizers();
            }
        }
        #endregion

        #endregion

        #region Overidden Public methods

        /// <summary>
        /// Tears down in order: keyboard hook, deactivate handler and the other event handlers, the
        /// cached button, then a last TimerCallback pass to flush queued reports before m_timer
        /// stops. After the timers are disposed, the add-in's COM objects and the application
        /// reference are released, then base.Release runs and a collection is forced.
        /// </summary>
        public override void Release()
        {
            using (new ScopesLogger())
            { 
                m_keyboardHook.Unhook();
                m_application.WorkbookDeactivate -= m_workbookDeactivateEventHandler;

                EnableEvents(false);

                if (null != m_fileOpenMnuBtn)
                {
                    Marshal.ReleaseComObject(m_fileOpenMnuBtn);
                    m_fileOpenMnuBtn = null;
                }
                // Passing null source and args runs one pass of queue processing synchronously; it
                // may call OnDocumentSaved, OnDocumentSavedAs and OnDocumentClosed.
                TimerCallback(null, null);
                m_timer.Stop();

                if (null != m_oleTmpDocCollectorTimer)
                {
                    m_oleTmpDocCollectorTimer.Dispose();
                    m_oleTmpDocCollectorTimer = null;
                }

                if (null != m_uiUpdateTimer)
                {
                    m_uiUpdateTimer.Dispose();
                    m_uiUpdateTimer = null;
                }
                
                if (m_version.StartsWith("16"))
                {
                    if (null != m_DDEdocumentOpenTimer)
                    {
                        m_DDEdocumentOpenTimer.Stop();
                        m_DDEdocumentOpenTimer.Dispose();
                        m_DDEdocumentOpenTimer = null;
                    }
                }

                if (null != m_application)
                {
                    // The add-in is found by ProgID in Excel's COMAddIns so that its Object, the
                    // COMAddIn and the collection wrapper can each be released.
                    object addinProgId = m_parent.GetAddinProgId();
                    COMAddIns addins = m_application.COMAddIns;
                    COMAddIn addin = addins.Item(ref addinProgId);
                    Marshal.ReleaseComObject(addin.Object);
                    Marshal.ReleaseComObject(addin);
                    Marshal.ReleaseComObject(addins);
                    Marshal.ReleaseComObject(m_application);
                    m_application = null;
                }

                base.Release();  // need to be after DMS object release
                
                GC.Collect();
            } // using
        } // Release

        /// <summary>
        /// Chooses the ribbon XML resource by version: a version starting with 16.0 gets the _16
        /// module, and any other version, a null one included, gets the _15 module.
        /// </summary>
        public override string CustomRibbonUI(string ribbonID)
        {
            using (new ScopesLogger())
            {
                string sUIModuleName = "Microsoft_Excel_Workbook_15";
                if (null != m_version)
                {
                    if (m_version.StartsWith("15.0"))
                        sUIModuleName = "Microsoft_Excel_Workbook_15";
                    else if (m_version.StartsWith("16.0"))
                        sUIModuleName = "Microsoft_Excel_Workbook_16";
                } // if
                return m_resManager.GetParsedString(sUIModuleName);
            } // using
        } // CustomRibbonUI
        
        #region Timer Handler
        
        /// <summary>
        /// Polls Excel to finish the reports queued by the save and close handlers. Saved entries
        /// are reported once their workbook's Saved flag is true; save-as entries also wait until
        /// the workbook is active, its window enabled and the old file free; closed entries are
        /// reported when no workbook has their path. The timer stops when all queues are empty or
        /// Excel is shutting down, and otherwise restarts.
        /// </summary>
        public override void TimerCallback(Object source, System.EventArgs e)
        {
            using (new ScopesLogger())
            {
                bool startTimer = true;
                try
                {
                    // Stopped for the duration of the pass so the next tick cannot overlap it;
                    // finally starts it again unless polling should end.
                    m_timer.Stop();
                    foreach (Workbook workbook in m_application.Workbooks)
                    {
                        string fullName = WorkbookFullName(workbook);
                        int i;
                        // At most one saved entry is reported per workbook per tick; a match whose
                        // workbook is not yet saved stays queued for a later tick.
                        for (i = 0; i < m_documentsToReportSaved.Count; ++i)
                        {
                            string documentPath = m_documentsToReportSaved[i];

                            if (documentPath.ToLower() == WorkbookFullName(workbook).ToLower())
                            {
                                if (IsWorkbookSaved(workbook))
                                {
                                    m_documentsToReportSaved.RemoveAt(i);
                                    OnDocumentSaved(documentPath);
                                    break;
                                }
                            }
                        } // for
                        int j;
                        for (j = 0; j < m_documentsToReportSavedAs.Count; ++j)
                        {
                            string documentPath = m_documentsToReportSavedAs[j].fileName;
                            string oldPath      = m_documentsToReportSavedAs[j].origFileName;

                            if (documentPath.ToLower() == fullName.ToLower())
                            {
                                if (IsWorkbookSaved(workbook) && WorkbookFullName(m_application.ActiveWorkbook) == fullName)
                                {
                                    if (IsWindowEnabled(m_documentsToReportSavedAs[j].hWnd))
                                    {
                                        FileStream fs = null;
                                        try
                                        {
                                            // Opening the old file read-write with FileShare.Read
                                            // fails while the file is still held open elsewhere;
                                            // the entry then waits for the next tick.
                                            fs = File.Open(oldPath, FileMode.Open, FileAccess.ReadWrite, FileShare.Read);
                                        }
                                        catch (IOException) { } // still in use, check again on the next tick
										
                                        if (null != fs)
										{
                                            fs.Close();

                                            m_documentsToReportSavedAs.RemoveAt(j);
                                            OnDocumentSavedAs(documentPath, oldPath);
                                            break;
                                        }
									}
                                }
                            }
                        } // for
                    } // foreach

                    int k;
                    // Walks the closed queue by index so entries can be removed in place; each
                    // removal is followed by --k so the following entry is not skipped.
                    for (k = 0; k < m_documentsToReportClosed.Count; ++k)
                    {
                        FileInformation documentInfo = m_documentsToReportClosed[k];
                        string          documentPath = documentInfo.fileName;
                        bool            bPresence    = false;

                        foreach (Workbook workbook in m_application.Workbooks)
                        {
                            string fullName = WorkbookFullName(workbook);
                            if (documentPath.ToLower() == fullName.ToLower())
                            {
                                bPresence = true;
                                try
                                {
                                    // Only entries for the active workbook are examined further;
                                    // an entry whose workbook is open but not active stays queued
                                    // unchanged.
                                    if (WorkbookFullName(m_application.ActiveWorkbook).ToLower() == fullName.ToLower())
                                    {
                                        // A disabled window, typically one owning a modal dialog,
                                        // marks the entry dialogShown and keeps it; continue moves
                                        // on to the next workbook, skipping the break below.
                                        if (!IsWindowEnabled(documentInfo.hWnd))
                                        {
                                            documentInfo.dialogShown = true;
                                            m_documentsToReportClosed[k] = documentInfo;
                                            continue;
                                        }
                                        else if (documentInfo.savingToFS)
                                        {
                                            if (!documentInfo.dialogShown)
                                            {
                                                continue;
                                            }

                                            m_documentsToReportClosed[k] = new FileInformation(documentPath, documentInfo.hWnd);
                                            break;
                                        }
                                        else
                                        {
                                            // A workbook still open after a normal close attempt
                                            // is dropped from the queue, unless its save is still
                                            // pending in the saved queue.
                                            if (m_documentsToReportSaved.Contains(documentPath))
                                            {
                                                continue;
                                            }
                                            m_documentsToReportClosed.RemoveAt(k);
                                            --k;
                                            break;
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    // Any exception while checking drops the entry without
                                    // reporting a close.
                                    m_documentsToReportClosed.RemoveAt(k);
                                    --k;
                                }
                                break;
                            }
                        } // foreach
                        // No open workbook has this path, so the close has happened and is
                        // reported.
                        if (!bPresence)
                        {
                            m_documentsToReportClosed.RemoveAt(k);
                            --k;
                            OnDocumentClosed(documentPath);
                        }
                    }

                    // The ribbon is refreshed once when polling stops, so it picks up the final
                    // integration state.
                    if (m_isAppShuttingDown ||
                        (m_documentsToReportClosed.Count == 0 && m_documentsToReportSaved.Count == 0 && 0 == m_documentsToReportSavedAs.Count))
                    {
                        startTimer = false;
                        UpdateRibbonCtls(); // update Integrator Sqitch state
                    }
                }
                catch (Exception) {}  // have to expect such situation when user keep file dialog opened
                finally
                {
                    if (startTimer && !m_isAppShuttingDown)
                        m_timer.Start();
                }
            } // using
        } // TimerCallback

        /// <summary>
        /// Closes hidden workbooks left behind by embedded objects in two steps: a qualifying
        /// workbook's name is recorded on one pass, and the workbook is closed without saving on a
        /// later pass that finds it again. Workbooks that are visible, have a code name, are
        /// unsaved or have a path are skipped unless their name is in m_insertedDocuments. It
        /// returns at once while already running, when there are no workbooks, or while Excel is
        /// not Ready.
        /// </summary>
        protected void CloseTmpOLEDocDocuments()
        {
            if (m_oleTmpDocCollectorInProcess) return;

            if (( null == m_application) || (null == m_application.Workbooks) || (0 == m_application.Workbooks.Count)) return;
            
	        if (m_application.Ready == false) return;

            m_oleTmpDocCollectorInProcess = true;
            // Counts down from the last workbook so closing index i does not shift the indices
            // still to be visited.
            int i               = m_application.Workbooks.Count;
            for (; i > 0; i--)
            {
                try
                {
                    string name       = m_application.Workbooks[i].Name.ToLower();
                    string path       = WorkbookPath(m_application.Workbooks[i]);
                    bool   isSaved    = ("" != path);
                    bool   isUnsaved  = !IsWorkbookSaved(m_application.Workbooks[i]);
                    bool   hasCodeName= ("" != m_application.Workbooks[i].CodeName);
                    bool   bvisible   = (m_application.Workbooks[i].Windows.Count > 0 && m_application.Workbooks[i].Windows[1].Visible);
                    if (!m_insertedDocuments.Contains(name))
                    {
                        // don't close Excel's temporrary application or a document with Visual Basic code
                        if ((bvisible) || hasCodeName || isUnsaved || isSaved)
                        {
                            continue;
                        }
                    }
                    if (m_oleTmpDocCollectorDocumens.Contains(name))
                    {
                        CloseWorkbook(m_application.Workbooks[i], false);
                        m_oleTmpDocCollectorDocumens.Remove(name);
                        if (m_insertedDocuments.Contains(name))
                            m_insertedDocuments.Remove(name);
                    }
                    else
                    {
                        m_oleTmpDocCollectorDocumens.Add(name);
                    }
                }
                catch (COMException ex) // attempt to close while collector timer is still running 
                {
                    // These COM error codes are ignored and the loop moves on to the next
                    // workbook; any other code stops the collector timer, clears the guard and
                    // rethrows.
                    if (-2147352565 != ex.ErrorCode && -2147319784 != ex.ErrorCode && -2146777998 != ex.ErrorCode && -2146788248 != ex.ErrorCode)  // delayed action of ole doc collector timer and user atttempt to close application
                    {/* happend when attempts to close app or integrator and opend document sim */ 
                        m_oleTmpDocCollectorTimer.Stop();
                        m_oleTmpDocCollectorInProcess = false;
                        throw ex;
                    }
                }
            }
            m_oleTmpDocCollectorInProcess = false;
        } // CloseTmpOLEDocDocuments

        public void OLETmpDocCollectorTimerCallback(Object source, System.EventArgs e)
        {
            // Skips the whole pass while the backstage view is shown.
            if (IsBackstageShown)
                return;
            CloseTmpOLEDocDocuments();
        } // OLETmpDocCollectorTimerCallback

        
        #endregion
        
        #endregion

        #region Private methods
        /// <summary>
        /// Polls IsPossibleToInsertObject and invalidates the ribbon only when the result flips, so
        /// the insert controls follow Excel's state; a full garbage collection runs on every tick
        /// regardless.
        /// </summary>
        private void UiUpdateTimer_Tick(object sender, System.EventArgs e)
        {
                 bool bIsPossibleToInsertState = IsPossibleToInsertObject();
                 if (bIsPossibleToInsertState != m_LastPossibleToInsertState) 
                 {
                     ScopesLogger.WriteTrace("ExcelEventsProcessor.UiUpdateTimer_Tick : PossibleToInsertState is changed");
                     UpdateRibbonCtls();
                     m_LastPossibleToInsertState = bIsPossibleToInsertState;
                 }
            GC.Collect();
        } // UiUpdateTimer_Tick
        
        /// <summary>
        /// One-shot check: the timer stops first and is restarted only while Excel still holds
        /// unsaved or non-temporary workbooks. An open integrated workbook or any pending queue
        /// entry ends the check without a restart. Otherwise all workbooks are closed and a hidden
        /// Excel quits.
        /// </summary>
        private void DocumentsAutoCloseTimer_Tick(object sender, System.EventArgs e)
        {
            using (new ScopesLogger())
            {
                m_documentsAutoCloseTimer.Stop();

                if (null == m_application)
                    return;

                if (IsAnyPWDocumentOpened())
                    return;

                if (m_documentsToReportClosed.Count !=0 || m_documentsToReportSaved.Count != 0 || m_documentsToReportSavedAs.Count != 0 || 0 != m_oleTmpDocCollectorDocumens.Count)
                    return;

                // Example: three workbooks that are not hidden helpers, two of them in PWO...tmp
                // locations, give 3 > 2, so the timer is restarted instead of closing anything.
                if (IsAnyUnsavedDocumentOpened() || (OpenedActualDocumentsCount() > OpenedPWTemporaryDocumentsCount()))
                {
                    m_documentsAutoCloseTimer.Start();
                    return;
                }

                CloseWorkbooks();
                if (!m_application.Visible)
                    m_application.Quit();
            }
        }

        /// <summary>
        /// Calls the base version lookup under en-US culture and then restores the previous
        /// culture.
        /// </summary>
        protected override string GetMajorVersion(Object officeApplication)
        {
            using (new ScopesLogger())
            {
                CultureInfo oldCI = Thread.CurrentThread.CurrentCulture;
                Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
                string sResult = base.GetMajorVersion(officeApplication);
                Thread.CurrentThread.CurrentCulture = oldCI;
                return sResult;
            }
        }

        /// <summary>
        /// Turns command handling on, executes the menu-bar control with SAVEAS_ID so Excel's Save
        /// As runs through the handled save path, then closes the backstage view.
        /// </summary>
        public override void ExecuteSaveAs()
        {
            using (new ScopesLogger())
            {
                CommandHandling_Enabled = true; // we need to receive event BEFORE document is saved

                CommandBar cmdBar       = m_application.CommandBars["Worksheet Menu Bar"];
                CommandBarButton cmdBtn = (CommandBarButton)cmdBar.FindControl(MsoControlType.msoControlButton,
                    SAVEAS_ID, Type.Missing, Type.Missing, true);
                cmdBtn.Execute();
				CloseBackstage();
            }
        }

        /// <summary>
        /// True when the active workbook has never been saved or is read-only, that is, when a
        /// plain Save has to become Save As.
        /// </summary>
        public override bool UseIntegratedSaveAsInsteadSave
        {
            get
            {
                // if document doesn't saved so far or is read-only file
                if (string.IsNullOrEmpty(WorkbookPath(m_application.ActiveWorkbook)) ||
                    WorkbookIsReadOnly(m_application.ActiveWorkbook))
                    return true;
                else
                    return false;
            }
        }

        /// <summary>
        /// Prepares a close. For an unsaved workbook that has no path or is read-only, the flags
        /// send a save raised during the close down the reentered Save path and have close entries
        /// queued; otherwise the close-after-save flag is cleared. Excel's close itself is not
        /// cancelled here.
        /// </summary>
        public override void OnDocumentClose(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            { 
                cancelDefault = false;
                
                SetDisplayAlerts(true);
                
                if ((string.IsNullOrEmpty(WorkbookPath(m_application.ActiveWorkbook)) ||
                     WorkbookIsReadOnly(m_application.ActiveWorkbook)) &&
                     !IsWorkbookSaved(m_application.ActiveWorkbook))
                {
                    m_bSaveAsCmd = false; // treat this as Save As command
                    m_bReenter = false;
                    m_bNeedCloseAfterSave = true;
                }
                else 
                    m_bNeedCloseAfterSave = false;
            }
        }
        
        /// <summary>
        /// Polls again on each tick while a NUIDialog window exists, then opens the remembered
        /// document with backstage closing enabled.
        /// </summary>
        private void DocumentDDEOpenTimer_Tick(object sender, System.EventArgs e)
        {
            using (new ScopesLogger())
            {
                m_DDEdocumentOpenTimer.Stop();
                IntPtr hWndMsgBox = FindWindowEx(IntPtr.Zero, IntPtr.Zero, ACTIVATION_WND_CLASSNAME, null);
                if (IntPtr.Zero == hWndMsgBox)
                    OpenExcelDocument(m_DDEdocumentName, m_DDEdocumentreadOnly);
                else
                    m_DDEdocumentOpenTimer.Start();
            }
        }

        /// <summary>
        /// Returns the worksheet menu bar, or null when Excel or its command bars are not
        /// available.
        /// </summary>
        public Microsoft.Office.Core.CommandBar GetAppCommandBar()
        {
            using (new ScopesLogger())
            {
                if (null != m_application)
                {
                    if (null != m_application.CommandBars)
                        return m_application.CommandBars["Worksheet Menu Bar"];
                }
                return null;
            } // using
        } // GetAppCommandBar
        
        #endregion // Private methods

        #endregion // Overriden methods
    } // class
} // PWOfficeAddInImpl
