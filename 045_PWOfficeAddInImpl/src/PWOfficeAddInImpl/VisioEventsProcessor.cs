/*
 * Connects a running Visio application to the document services behind m_integrator, replacing
 * open, save, Save As, properties and insert commands with integrated dialogs and reporting
 * document state changes back to them. Visio events and keyboard shortcuts, attached by
 * EnableEvents, send saves and closes into OnDocumentBeforeSave and OnDocumentBeforeClose, which
 * mostly queue FileInformation entries instead of reporting at once. TimerCallback then polls on
 * each tick until Visio has finished writing or closing a file, and only then calls
 * OnDocumentSaved, OnDocumentSavedAs or OnDocumentClosed. The flags m_bSaveAsCmd, m_bReenter,
 * CommandHandling_Enabled and LocalDialogOnCancel carry state from a command to the save events it
 * causes, so the order in which they are set matters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Office.Core;
using Visio = Microsoft.Office.Interop.Visio;
using System.Runtime.InteropServices;
using System.IO;
using System.Windows.Forms;


namespace PWOfficeAddInImpl
{
    partial class VisioEventsProcessor : EventsProcessor
    {
        #region Fields

        /// <summary>
        /// Labels offered in the integrated Save As dialog when m_application.Version starts with
        /// neither "15.0" nor "16.0". OnDocumentBeforeSave takes each extension from the text in
        /// parentheses, so every entry needs one "(*.ext)" group. This array runs parallel to
        /// SAVE_FORMAT_TYPES: both hold 19 entries, and an index must mean the same format in each.
        /// </summary>
        private static readonly string[] SAVE_FORMAT_STRINGS =
        {
            "Drawing (*.vsd)",
            "Web Drawing (*.vdw)",
            "Stencil (*.vss)",
            "Template (*.vst)",
            "XML Drawing (*.vdx)",
            "XML Stencil (*.vsx)",
            "XML Template (*.vtx)",
            "Scalable Vector Graphics (*.svg)",
            "Scalable Vector Graphics - Compressed (*.svgz)",
            "AutoCAD Drawing (*.dwg)",
            "AutoCAD Interchange (*.dxf)",
            "Compressed Enhanced Metafile (*.emz)",
            "Enhanced Metafile (*.emf)",
            "Graphics Interchange Format (*.gif)",
            "JPEG File Interchange Format (*.jpg)",
            "Portable Network Graphics (*.png)",
            "Tag Image File Format (*.tif)",
            "Windows Bitmap (*.bmp)",
            "Windows Metafile (*.wmf)"
        };

        /// <summary>
        /// Says for each format index whether OnDocumentBeforeSave calls document.SaveAs (Save) or
        /// exports a page (Export). Entries 0 to 6 are Save and 7 to 18 are Export, so a new format
        /// must go into both arrays at the same position.
        /// </summary>
        private static readonly FormatType[] SAVE_FORMAT_TYPES =
        {
            FormatType.Save, //Drawing (*.vsd)
            FormatType.Save,	//Web Drawing (*.vdw)
            FormatType.Save,	//Stencil (*.vss)
            FormatType.Save,	//Template (*.vst)
            FormatType.Save,	//XML Drawing (*.vdx)
            FormatType.Save,	//XML Stencil (*.vsx)
            FormatType.Save,	//XML Template (*.vtx)
            FormatType.Export,	//Scalable Vector Graphics (*.svg)
            FormatType.Export,	//Scalable Vector Graphics - Compressed (*.svgz)
            FormatType.Export,	//AutoCAD Drawing (*.dwg)
            FormatType.Export,	//AutoCAD Interchange (*.dxf)
            FormatType.Export,	//Compressed Enhanced Metafile (*.emz)
            FormatType.Export,	//Enhanced Metafile (*.emf)
            FormatType.Export,	//Graphics Interchange Format (*.gif)
            FormatType.Export,	//JPEG File Interchange Format (*.jpg)
            FormatType.Export,	//Portable Network Graphics (*.png)
            FormatType.Export,	//Tag Image File Format (*.tif)
            FormatType.Export,	//Windows Bitmap (*.bmp)
            FormatType.Export	//Windows Metafile (*.wmf)
        };

        /// <summary>
        /// Dialog labels used when m_application.Version starts with "15.0" or "16.0". There are 23
        /// entries, parallel to SAVE_FORMAT_TYPES_2013; index 0, ".vsdx", is the choice
        /// FindCurrentSaveFormatIdx falls back to for untitled documents and unknown extensions.
        /// </summary>
        private static readonly string[] SAVE_FORMAT_STRINGS_2013 =
        {
            "Visio Drawing (*.vsdx)",
            "Visio Stencil (*.vssx)",
            "Visio Template (*.vstx)",
            "Visio Macro-Enabled Drawing (*.vsdm)",
            "Visio Macro-Enabled Stencil (*.vssm)",
            "Visio Macro-Enabled Template (*.vstm)",
            "Visio 2003-2010 Drawing (*.vsd)",
            "Visio 2010 Web Drawing (*.vdw)",
            "Visio 2003-2010 Stencil (*.vss)",
            "Visio 2003-2010 Template (*.vst)",
            "Scalable Vector Graphics (*.svg)",
            "Scalable Vector Graphics - Compressed (*.svgz)",
            "AutoCAD Drawing (*.dwg)",
            "AutoCAD Interchange (*.dxf)",
            "Compressed Enhanced Metafile (*.emz)",
            "Enhanced Metafile (*.emf)",
            "Graphics Interchange Format (*.gif)",
            "JPEG File Interchange Format (*.jpg)",
            "Portable Network Graphics (*.png)",
            "Tag Image File Format (*.tif)",
            "Windows Bitmap (*.bmp)",
            "Windows Bitmap (*.dib)",
            "Windows Metafile (*.wmf)"
        };

        /// <summary>
        /// Save or Export for each index of SAVE_FORMAT_STRINGS_2013: entries 0 to 9 are saved with
        /// document.SaveAs, and entries 10 to 22 are exported from a page.
        /// </summary>
        private static readonly FormatType[] SAVE_FORMAT_TYPES_2013 =
        {
            FormatType.Save,	//Visio Drawing (*.vsdx)
            FormatType.Save,	//Visio Stencil (*.vssx)
            FormatType.Save,	//Visio Template (*.vstx)
            FormatType.Save,	//Visio Macro-Enabled Drawing (*.vsdm)
            FormatType.Save,	//Visio Macro-Enabled Stencil (*.vssm)
            FormatType.Save,	//Visio Macro-Enabled Template (*.vstm)
            FormatType.Save,	//Visio 2003-2010 Drawing (*.vsd)
            FormatType.Save,	//Visio 2010 Web Drawing (*.vdw)
            FormatType.Save,	//Visio 2003-2010 Stencil (*.vss)
            FormatType.Save,	//Visio 2003-2010 Template (*.vst)
            FormatType.Export,	//Scalable Vector Graphics (*.svg)
            FormatType.Export,	//Scalable Vector Graphics - Compressed (*.svgz)
            FormatType.Export,	//AutoCAD Drawing (*.dwg)
            FormatType.Export,	//AutoCAD Interchange (*.dxf)
            FormatType.Export,	//Compressed Enhanced Metafile (*.emz)
            FormatType.Export,	//Enhanced Metafile (*.emf)
            FormatType.Export,	//Graphics Interchange Format (*.gif)
            FormatType.Export,	//JPEG File Interchange Format (*.jpg)
            FormatType.Export,	//Portable Network Graphics (*.png)
            FormatType.Export,	//Tag Image File Format (*.tif)
            FormatType.Export,	//Windows Bitmap (*.bmp)
            FormatType.Export,	//Windows Bitmap (*.dib)
            FormatType.Export	//Windows Metafile (*.wmf)
        };

        /// <summary>
        /// Save is the default value 0; OnDocumentBeforeSave only tests for Export, so any other
        /// value is treated as a Save.
        /// </summary>
        private enum FormatType { Save = 0, Export };

        /// <summary>
        /// Control ID that ExecuteSaveAs looks up on the "Menu Bar" command bar and executes.
        /// </summary>
        static readonly int SAVEAS_ID = 748;

        /// <summary>
        /// Read by nearly every member. Release releases this COM reference and sets it to null, so
        /// Release calls EnableEvents(false) first, while the reference can still be used.
        /// </summary>
        Visio.Application m_application = null;
        /// <summary>
        /// Raises OpenShortcutDown, SaveShortcutDown and SaveAsShortcutDown. EnableEvents attaches
        /// and detaches the three handler fields below, and Release unhooks it before detaching
        /// them.
        /// </summary>
        OfficeKeyboardHook m_keyboardHook = null;

        // remember event handler functions and register/unregister these functions when add-in enabled/disabled
        OfficeKeyboardHook.OfficeShortcutEventHandler m_openDocumentHandler = null;	//	Ctrl+O - open a document 
        OfficeKeyboardHook.OfficeShortcutEventHandler m_saveDocumentHandler = null;	//	Ctrl+S - save a document
        OfficeKeyboardHook.OfficeShortcutEventHandler m_saveAsDocumentHandler = null;	//	F12    - Save As dialog

        // documents to report closed
        List<FileInformation> m_documentsToReportSaved = new List<FileInformation>();
        /// <summary>
        /// Holds entries added after an integrated Save As has written a new file. TimerCallback
        /// reports each one through OnDocumentSavedAs once the document is saved and active, its
        /// window is enabled, and the original file can be opened for writing.
        /// </summary>
        List<FileInformation> m_documentsToReportSavedAs = new List<FileInformation>();
        /// <summary>
        /// Holds entries for closes, and for saves that must finish before their state is checked.
        /// TimerCallback scans this list from the end because it removes entries while it goes.
        /// </summary>
        List<FileInformation> m_documentsToReportClosed = new List<FileInformation>();
        /// <summary>
        /// Lowercased paths recorded by OnPWInsertDocument for non-picture inserts. TimerCallback
        /// closes at most one open Visio document with such a name per tick and then drops that
        /// path.
        /// </summary>
        List<string> m_insertedDocuments = new List<string>();

        // handlers specific to Visio
        Visio.EApplication_BeforeDocumentSaveEventHandler m_documentBeforeSaveEventHandler = null;
        Visio.EApplication_BeforeDocumentCloseEventHandler m_documentBeforeCloseEventHandler = null;
        Visio.EApplication_WindowActivatedEventHandler m_windowActivateEventHandler = null;
        Visio.EApplication_BeforeDocumentSaveAsEventHandler m_documentBeforeSaveAsEventHandler = null;
        /// <summary>
        /// True means the next BeforeDocumentSave belongs to an integrated Save As and shows the
        /// dialog. False means a plain save, which only queues a saved-check. The flag starts true,
        /// and OnDocumentBeforeSave sets it back to true when the user declines to save a read-only
        /// document.
        /// </summary>
        bool m_bSaveAsCmd = true;
        /// <summary>
        /// Set through the out parameter of the integrated Save As dialog in OnDocumentBeforeSave.
        /// OnDocumentSaveAs copies it to its caller's cancelDefault.
        /// </summary>
        bool m_cancelDefault = false;

        /// <summary>
        /// True only while TimerCallback is running; OnBeginShutdown waits on it.
        /// </summary>
        bool m_bInTimerCallback = false;
        /// <summary>
        /// Set once the read-only prompt of a plain save has been passed, so later
        /// BeforeDocumentSave events of the same command skip both the prompt and the report for
        /// saves no command started. OnDocumentSave and OnDocumentSaveAs clear it.
        /// </summary>
        bool m_bReenter = false;
        #endregion

        #region Constructors
        public VisioEventsProcessor()
        {
            using (new ScopesLogger())
            {
                // Sets the inherited application identifier for this Visio processor.
                m_applicationID = "PW MS Visio";
            }
        }

        #endregion

        #region Utility functions

        /// <summary>
        /// Attaches the stored handler delegates when state is true and neither m_DMSOFF nor
        /// m_generalDMSOFF is set; every other call detaches them. Keeping the delegate instances
        /// in fields lets -= remove exactly the delegates that += added. Each += adds one more
        /// subscription, so enable calls must alternate with disable calls or the handlers run more
        /// than once.
        /// </summary>
        protected override void EnableEvents(bool state)
        {
            using (new ScopesLogger())
            {
                if (state && !m_DMSOFF && !m_generalDMSOFF)
                {
                    // registered event functions
                    m_application.BeforeDocumentSave += m_documentBeforeSaveEventHandler;
                    m_application.BeforeDocumentClose += m_documentBeforeCloseEventHandler;
                    m_application.WindowActivated += m_windowActivateEventHandler;
                    m_application.BeforeDocumentSaveAs += m_documentBeforeSaveAsEventHandler;


                    m_keyboardHook.OpenShortcutDown += m_openDocumentHandler; // Ctrl + O
                    m_keyboardHook.SaveShortcutDown += m_saveDocumentHandler; // Ctrl + S
                    m_keyboardHook.SaveAsShortcutDown += m_saveAsDocumentHandler; // F12
                }
                else
                {
                    // A NullReferenceException from any removal skips the removals after it and is
                    // ignored.
                    try
                    {
                        m_application.BeforeDocumentSave -= m_documentBeforeSaveEventHandler;
                        m_application.BeforeDocumentClose -= m_documentBeforeCloseEventHandler;
                        m_application.WindowActivated -= m_windowActivateEventHandler;
                        m_application.BeforeDocumentSaveAs -= m_documentBeforeSaveAsEventHandler;

                        m_keyboardHook.OpenShortcutDown -= m_openDocumentHandler; // Ctrl + O
                        m_keyboardHook.SaveShortcutDown -= m_saveDocumentHandler; // Ctrl + S
                        m_keyboardHook.SaveAsShortcutDown -= m_saveAsDocumentHandler; // F12

                    }
                    catch (NullReferenceException) { }// Not all events are registered this may cause an exception
                }
            }
        }

        /// <summary>
        /// Returns true at the first open document whose FullName m_integrator recognises. It
        /// returns false when no document matches or no document is open.
        /// </summary>
        public override bool IsAnyPWDocumentOpened()
        {
            using (new ScopesLogger())
            {
                foreach (Visio.Document doc in m_application.Documents)
                {
                    if (m_integrator.IsProjectWiseDocument(doc.FullName))
                        return true;
                }
                return false;
            }
        }

        public override void OnBeginShutdown()
        {
            using (new ScopesLogger())
            {
                // stop timer
                m_isAppShuttingDown = true;
                // Stopping the timer prevents new ticks, and m_isAppShuttingDown makes a
                // TimerCallback already running stop rescheduling itself.
                m_timer.Stop();

                // wait for timer shut down
                int countPollingAttepmts = 1000;
                // Waits for up to 1000 rounds of 10 ms, about ten seconds, while the timer is
                // enabled or a callback is in progress. DoEvents pumps pending window messages
                // between the sleeps so this thread keeps responding. After the last round,
                // shutdown goes on regardless.
                while ((m_timer.Enabled || m_bInTimerCallback) && 0 < countPollingAttepmts)
                {
                    System.Threading.Thread.Sleep(10);
                    countPollingAttepmts--;
                    System.Windows.Forms.Application.DoEvents();
                }
            }
        }
        public override void Release()
        {
            using (new ScopesLogger())
            {
                m_keyboardHook.Unhook();
            
                // Events are detached while m_application is still set, because EnableEvents
                // dereferences it.
                EnableEvents(false);

                if (null != m_application)
                {
                    // Finds this add-in's entry in Visio's COMAddIns by its prog ID. It then
                    // releases the runtime callable wrappers for the entry's Object, the entry and
                    // the collection, and finally for the application itself.
                    object addinProgId = m_parent.GetAddinProgId();
                    COMAddIns addIns = (COMAddIns)m_application.COMAddIns;
                    COMAddIn addin = addIns.Item(ref addinProgId);
                    Marshal.ReleaseComObject(addin.Object);
                    Marshal.ReleaseComObject(addin);
                    Marshal.ReleaseComObject(addIns);

                    Marshal.ReleaseComObject(m_application);
                    m_application = null;
                }

                // The base cleanup runs only after this class has dropped its COM references; the
                // collection that follows lets any remaining wrappers be finalized.
                base.Release();

                // fixed #50001
                GC.Collect();
            }
        }

        #endregion

        #region Event Handlers
        /// <summary>
        /// The integrated open dialog fills in the chosen path and the read-only choice, and sets
        /// cancelDefault.
        /// </summary>
        public override void OnDocumentOpen(IRibbonControl control, ref bool cancelDefault)
        {
            using (ScopesLogger traceLogger = new ScopesLogger())
            {
                string selectedPath = "";
                bool readOnly = false;
                m_integrator.OpenDocumentDlg(ref selectedPath, ref readOnly, ref cancelDefault);

                // Only a true cancelDefault together with a non-empty path means the integrated
                // dialog took over; in that case Visio's own open is suppressed and the drawing is
                // opened here. Otherwise Visio is left to carry on.
                if (!cancelDefault || (null == selectedPath) || ("" == selectedPath))
                    return;

                traceLogger.ContextInfo("Document opening: " + selectedPath);

                this.OpenVisioDrawing(selectedPath, readOnly);
            }
        }

        // Explicit command issued
        public override void OnDocumentSave(Microsoft.Office.Core.IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                // ExecuteSaveAs sets m_bSaveAsCmd to true again and turns on
                // CommandHandling_Enabled before it runs Visio's Save As control. Clearing
                // m_bReenter gives this command a fresh reentry state.
                m_bSaveAsCmd = false;
                m_bReenter = false;

                ExecuteSaveAs();
            }
        }
        // Explicit command issued - our command only
        public override void OnDocumentSaveAs(Microsoft.Office.Core.IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                // Calls the save handler directly with the active document in Save As mode, so the
                // integrated dialog appears without Visio's own command. The handler's
                // m_cancelDefault is then passed back, letting the caller suppress or allow
                // Visio's Save As.
                m_bReenter = false;
                m_bSaveAsCmd = true;
                OnDocumentBeforeSave(m_application.ActiveDocument);
                cancelDefault = m_cancelDefault;
             }

        }
        /// <summary>
        /// Shows the integrated properties dialog for the active document's full path; that dialog
        /// sets cancelDefault.
        /// </summary>
        protected override void OnDocumentProperties(Microsoft.Office.Core.IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                string fullName = m_application.ActiveDocument.FullName;
                m_integrator.PropertiesDlg(fullName, out cancelDefault);
            }
        }
        /// <summary>
        /// Handles Visio's BeforeDocumentClose event.
        /// </summary>
        public void OnDocumentBeforeClose(Visio.Document document)
        {
            using (ScopesLogger traceLogger = new ScopesLogger())
            {
                traceLogger.ContextInfo("Document closing: " + document.FullName);

                // Documents that AddDocumentToPWMRU does not accept (it returns false) are not
                // tracked. For tracked documents the path is queued, and TimerCallback reports the
                // close only once Visio no longer lists the document and its file can be opened
                // exclusively.
                if (!AddDocumentToPWMRU(document.FullName, document.Name,
                    -1 == document.ReadOnly)) // Open or open as copy or open as read-only
                    return;

                m_documentsToReportClosed.Add(new FileInformation(document.FullName, m_application.Window.Caption, false));
                m_timer.Start();

                // LocalDialogOnCancel makes the next OnDocumentBeforeSave, such as a save raised
                // by this close, treat an empty dialog result as handled instead of cancelled.
                // CommandHandling_Enabled sends that save through the command-handling branch.
                LocalDialogOnCancel = true;
                CommandHandling_Enabled = true;
            }
        }
        /// <summary>
        /// Refreshes the ribbon on each window switch, so its controls match the document that is
        /// now active.
        /// </summary>
        public void OnWindowActivate(Visio.Window window)
        {
            using (new ScopesLogger())
            {
                UpdateRibbonCtls();
            }
        }
        /// <summary>
        /// Returns false only when the active document is read-only (ReadOnly is -1, the COM true
        /// value) and the user answers No; in every other case it returns true. The localized text
        /// is a format string that receives the file name.
        /// </summary>
        public bool ConfirmReadOnlyDocumentSave()
        {
            using (new ScopesLogger())
            {
                if (-1 == m_application.ActiveDocument.ReadOnly)
                {
                    if (DialogResult.No ==
                        MessageBox.Show(
                            String.Format(m_resManager.GetLocalizedString("Save read-only document"),
                                        Path.GetFileName(m_application.ActiveDocument.FullName)),
                            m_resManager.GetLocalizedString("PW MessageBox Title"),
                            MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        return false;
                }
                return true;
            }
        }
        /// <summary>
        /// Handles Visio's BeforeDocumentSave event and is also called directly by
        /// OnDocumentSaveAs. It takes one of three paths: a save that no handled command started, a
        /// plain save that only queues a check, or an integrated Save As that shows the dialog and
        /// then saves or exports to the chosen path.
        /// </summary>
        public void OnDocumentBeforeSave(Visio.Document document)
        {
            using (ScopesLogger traceLogger = new ScopesLogger())
            {
                bool bDisableDialogCancel = LocalDialogOnCancel; // to resolve the problem with 'file in use' in case user selected 'Retry'
                // The value is consumed once: clearing it here means only the first save after
                // OnDocumentBeforeClose sees it.
                LocalDialogOnCancel = false;

                string fullName = document.FullName;
                traceLogger.ContextInfo("Document saving: " + fullName);

                // A save that no handled command started is only recorded. For a recognised
                // document outside a reentered command, an entry with the saving flag and the
                // current name as the original is queued, so TimerCallback waits for Visio to
                // finish writing. AlertResponse 0 lets Visio show its alerts as usual.
                if (CommandHandling_Enabled == false)
                {
                    if (false == m_bReenter)
					{
						if (m_integrator.IsProjectWiseDocument(fullName))
						{
							m_documentsToReportClosed.Add(new FileInformation(fullName, m_application.Window.Caption, true, fullName));
							m_timer.Start();
								
							m_application.AlertResponse = 0;
					}
					}
                    return;
                }
                // set default AlertResponse
                CommandHandling_SetDefault();

                // First event of a plain save: a read-only document (-1) prompts the user.
                // Answering No sets m_cancelDefault and returns the processor to Save As mode
                // without saving.
                if (false == m_bSaveAsCmd) // explicit save command
                {
                    if (false == m_bReenter)
                    {
                        if (-1 == document.ReadOnly)
                            if (DialogResult.No ==
                                MessageBox.Show(
                                    String.Format(m_resManager.GetLocalizedString("Save read-only document"),
                                                Path.GetFileName(fullName)),
                                    m_resManager.GetLocalizedString("PW MessageBox Title"),
                                    MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                            {
                                m_cancelDefault = true;
                                m_bSaveAsCmd = true;
                                return; // No save for read-only
                            }

                        // Marks the prompt as done, so repeated events from the same command skip
                        // it.
                        m_bReenter = true;
                    }
                }    

                // A plain save queues the path with the file's current LastWriteTime.
                // TimerCallback reports it only after doc.Saved is set and the file on disk has
                // become newer.
                if (false == m_bSaveAsCmd) // just Ctrl + S again
                {
                    //  ALWAYS save - ignore the document saved state
                    if (m_integrator.IsProjectWiseDocument(fullName))
                    {
                        m_documentsToReportSaved.Add(new FileInformation(fullName, new FileInfo(fullName).LastWriteTime));
                        m_timer.Start();
                    }
                    return;
                }
               
                // prepare save formats
                List<string> extsList   = new List<string>(0);
                List<string> formatList = new List<string>(0);
                int posIdx = 0;
                // This local variable hides the static field of the same name, which is why both
                // tables are named through the class. A Version starting with "15.0" or "16.0"
                // selects the 2013 table.
                string[] SAVE_FORMAT_STRINGS     = m_application.Version.StartsWith("15.0") || m_application.Version.StartsWith("16.0") ? VisioEventsProcessor.SAVE_FORMAT_STRINGS_2013 : VisioEventsProcessor.SAVE_FORMAT_STRINGS;
                foreach (string format in SAVE_FORMAT_STRINGS)
                {
                    // Worked example for "Drawing (*.vsd)": "(" is at index 8, Substring(9) gives
                    // "*.vsd)", and removing ")" then "*" leaves ".vsd". A list such as
                    // "(*.a;*.b)" would keep only the first extension.
                    int startIndex = format.IndexOf("(");
                    string extension = format.Substring(startIndex + 1);
                    extension = extension.Replace(")","");
                    int endIdx = extension.IndexOf(';');
                    if (0 < endIdx)
                        extension = extension.Substring(0, endIdx);
                    extsList.Add(extension.Replace("*", ""));
                    formatList.Add(format);
                    posIdx++;
                }
                string[] extensions = extsList.ToArray();
                string[] frmtString = formatList.ToArray();
                // define current save format, according to the document name and source location
                string origPathName = fullName;
                // Example: "C:\a\plan.vsd" with the 2013 table gives index 6. An untitled
                // document, or an extension not in the table, gives 0.
                uint currentSaveFormat = FindCurrentSaveFormatIdx(fullName, document.Name, extensions);
                // ------->  display integrated Save As dlg
                m_integrator.SaveDocumentAsDlg2(document.Name, ref currentSaveFormat, ref extensions, ref frmtString, ref fullName, out m_cancelDefault);
                // The dialog may change the format index, both arrays and fullName; a null
                // fullName means no new target path was chosen. After a close
                // (bDisableDialogCancel), the cancel is turned off so the close is still reported
                // below.
                if (null == fullName && bDisableDialogCancel && m_cancelDefault)
                    m_cancelDefault = false;
                // When fullName is null and the result is not a cancel, nothing is saved here. The
                // original name is queued for TimerCallback instead, and Visio's alerts are
                // restored.
                if (null == fullName)  
                {
                    if (m_cancelDefault)
                        return; // to leave *alone* normal Saveas command

                    // We don't want any processing for do nothing for Save operation:
                    // in this case we should return here

                    // otherwise wait for Visio saving is completed - AFTER that OnDocumentClosed()
                    m_documentsToReportClosed.Add(new FileInformation(document.FullName, m_application.Window.Caption, true, origPathName));
                    m_timer.Start();
                    
                    m_application.AlertResponse = 0;

                    return;
                }

                // remove possible doc with (zero size ?) at the checkin place
                if (File.Exists(fullName))
                    File.Delete(fullName);

                // The currentSaveFormat returned by the dialog indexes this table. An index past
                // its 19 or 23 entries throws IndexOutOfRangeException, which the catch below
                // reports like a failed save.
                FormatType[] SAVE_FORMAT_TYPES   = m_application.Version.StartsWith("15.0") || m_application.Version.StartsWith("16.0") ? VisioEventsProcessor.SAVE_FORMAT_TYPES_2013 : VisioEventsProcessor.SAVE_FORMAT_TYPES;


                // in case of Exporting - use relevant Visio command on the active page
                try
                {
                    // Example: index 18 in the 2013 table is ".png", which is Export. Visio's
                    // Pages collection starts at 1, so Pages[1] is the first page. A document
                    // without pages returns early and skips the ribbon refresh.
                    if (FormatType.Export == SAVE_FORMAT_TYPES[currentSaveFormat])
                    {
                        if (null != m_application.ActivePage)
                            m_application.ActivePage.Export(fullName);
                        else if (null != m_application.ActiveDocument && 
                            0 < m_application.ActiveDocument.Pages.Count)
                            m_application.ActiveDocument.Pages[1].Export(fullName);
                        else
                            return;

                        // An exported file is uploaded when the integrator recognises it. It is
                        // then queued with the original path so TimerCallback can report it after
                        // Visio releases it.
                        if (m_integrator.IsProjectWiseDocument(fullName))
                            m_integrator.UpdateServerCopy(fullName, false);
                        // wait for Visio processed export command - AFTER that OnDocumentClosed()
                        m_documentsToReportClosed.Add(new FileInformation(fullName, m_application.Window.Caption, true, origPathName));
                        m_timer.Start();
                    }
                    else // standard Save As
                    {
                        // Visio does all work for close & re-open saved-as document even in case VSTA is active
                        document.SaveAs(fullName);
                        // Marking the document saved after SaveAs is what the doc.Saved checks in
                        // TimerCallback wait for.
                        document.Saved = true;
                        if (m_integrator.IsProjectWiseDocument(fullName))
                            m_integrator.UpdateServerCopy(fullName, false);
                        // BUT Test File Existance - because VISIO could fail for external reasons
                        if (File.Exists(origPathName))
                        {
                            // Queued only while the original file still exists. TimerCallback then
                            // waits until that original can be opened for writing before
                            // OnDocumentSavedAs closes it in the integrator.
                            m_documentsToReportSavedAs.Add(new FileInformation(fullName, m_application.Window.Caption, false, origPathName));
                            m_timer.Start();
                        }
                        AddDocumentToPWMRU(fullName, document.Name,
                            -1 == document.ReadOnly); // file name & Open or open as copy or open as read-only
                    }
                }
                catch (Exception ex)
                {
                    // Any failure in the format lookup, export, save or upload is logged and shown
                    // to the user. The integrator is then asked to delete the target path, and the
                    // method returns without refreshing the ribbon.
                    ScopesLogger.WriteWarnException(ex, "VisioEventsProcessor.OnDocumentBeforeSave, Exception on document.SaveAs");
                    MessageBox.Show(ex.Message,ex.Source,MessageBoxButtons.OK,MessageBoxIcon.Error);
                    m_integrator.DeleteDocument(fullName);
                    return;
                }

                UpdateRibbonCtls();
            }
        }

        //The BeforeDocumentSaveAs event occurs when you call the SaveAs method on a document, 
        //but before Visio displays the Save As dialog box.
        public void OnDocumentBeforeSaveAs(Visio.Document document)
        {
            using (new ScopesLogger())
            {
            }
        }
        /// <summary>
        /// Called by TimerCallback once a plain save has actually reached the disk.
        /// </summary>
        private void OnDocumentSaved(string documentPath)
        {
            using (ScopesLogger traceLogger = new ScopesLogger().ParamTrace("documentPath", documentPath))
            {
                m_integrator.SaveDocument(documentPath);
                UpdateRibbonCtls();
                traceLogger.ContextInfo("Document saved: " + documentPath);
            }
        }
 
        /// <summary>
        /// Called by TimerCallback after a Save As. It registers the new path, then closes the
        /// original path in the integrator when that path is non-empty and recognised, since the
        /// open document now lives at the new path.
        /// </summary>
        private void OnDocumentSavedAs(string documentPath, string origDocumentPath)
        {
            using (ScopesLogger traceLogger = new ScopesLogger().ParamTrace("documentPath", documentPath))
            {
                m_integrator.DocumentSavedAs(documentPath);
                if (!string.IsNullOrEmpty(origDocumentPath) && m_integrator.IsProjectWiseDocument(origDocumentPath))
                    m_integrator.CloseDocument(origDocumentPath, 1);
                UpdateRibbonCtls();
                traceLogger.ContextInfo("Document saved as: " + documentPath);
                // Restores Visio's alerts (AlertResponse 0) after Save As processing.
                m_application.AlertResponse = 0;
            }
        }

        /// <summary>
        /// Called by TimerCallback once the document is neither open in Visio nor locked on disk,
        /// or once an exclusive open failed with an error that is not an IOException.
        /// CommandHandling_SetDefault then resets command handling for the next command.
        /// </summary>
        private void OnDocumentClosed(string documentPath)
        {
            using (ScopesLogger traceLogger = new ScopesLogger().ParamTrace("documentPath", documentPath))
            {
                m_integrator.CloseDocument(documentPath, 1);
                UpdateRibbonCtls();
                CommandHandling_SetDefault();
                traceLogger.ContextInfo("Document closed: " + documentPath);
            }
        }

        public void OpenVisioDrawing(string filePath, bool readOnly)
        {
            using (ScopesLogger traceLogger = new ScopesLogger().ParamTrace("filePath", filePath))
            {
                Visio.Document document = null;

                // Makes the application visible before opening, so the drawing appears.
                m_application.Visible = true;
                try
                {
                    // visOpenRO opens the file read-only; 0 requests a normal open.
                    document = m_application.Documents.OpenEx(filePath, readOnly ? (short)Microsoft.Office.Interop.Visio.VisOpenSaveArgs.visOpenRO : (short)0);
                }
                catch (System.Runtime.InteropServices.COMException e)
                {
                    ScopesLogger.WriteErrorException(e, "VisioEventsProcessor.OpenVisioDrawing, ComException on application.Documents.OpenEx");
                    // Error messages that contain StringErrorTemplateHR get a localized text; all
                    // other errors show Visio's own message.
                    if (e.Message.Contains(VisioEventsProcessor.StringErrorTemplateHR))
                        MessageBox.Show(m_resManager.GetLocalizedString("Could not open messagebox text"), m_resManager.GetLocalizedString("PW MessageBox Title"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    else
                        MessageBox.Show(e.Message.Trim(), "Microsoft Visio", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    // On failure the integrator is told the document is closed, so it is not left
                    // recorded as open.
                    m_integrator.CloseDocument(filePath, 1);
                    return;
                }


                string realPath = "";
                try
                {
                    // A failure in DocumentOpened is only logged; the drawing stays open in Visio
                    // and the MRU and ribbon are still updated.
                    m_integrator.DocumentOpened(filePath, readOnly, out realPath);
                    RecordFeature("open", filePath);
                }
                catch (COMException e)
                {
                    ScopesLogger.WriteWarnException(e, "VisioEventsProcessor.OpenVisioDrawing, ComException on integrator.DocumentOpened");
                }
                traceLogger.ContextInfo("Document opened: " + filePath);

                // Refresh MRU
                AddDocumentToPWMRU(filePath, document.Name,
                    -1 == document.ReadOnly); // file name & Open or open as copy or open as read-only

                UpdateRibbonCtls();
            }
        }
        /// <summary>
        /// InvalidateControl makes Office query the callbacks of these four controls again. When no
        /// ribbon is available, nothing is refreshed.
        /// </summary>
        protected override void UpdateRibbonCtls()
        {
            using (new ScopesLogger())
            {
                IRibbonUI ribbonUI = m_parent.GetRibbonUI();
                if (null == ribbonUI)
                    return;

                // refresh ribbon controls: if we are running in slave mode or not
                ribbonUI.InvalidateControl("PWIntegrationSwitch");
                ribbonUI.InvalidateControl("PWDocumentProperties");
                ribbonUI.InvalidateControl("InsertPictureFromPW");
                ribbonUI.InvalidateControl("InsertObjectFromPW");

                m_parent.UpdateTitleblockRibbon();
            }
        }

        /// <summary>
        /// Example: Version "16.0" gives "Microsoft_Visio_Drawing_16" and "15.0" gives the _15
        /// resource. Every other version, including ones above 16, falls back to
        /// "Microsoft_Visio_Drawing_14".
        /// </summary>
        public override string CustomRibbonUI(String ribbonID)
        {
            using (new ScopesLogger())
            {
                String idResource = "Microsoft_Visio_Drawing_14";
                if (m_application.Version.StartsWith("15"))
                    idResource = "Microsoft_Visio_Drawing_15";
                else if (m_application.Version.StartsWith("16"))
                    idResource = "Microsoft_Visio_Drawing_16";
                return m_resManager.GetParsedString(idResource);
            }
        }

        /// <summary>
        /// Dispatch entry for the timer, invoked by the external timer
        /// </summary>
        public override void TimerCallback(object source, EventArgs e)
        {
            // Each tick closes at most one inserted document, reports confirmed saves and Save As
            // operations, and settles the close queue. It then restarts the timer only while work
            // remains.
            using (new ScopesLogger())
            {
                m_bInTimerCallback = true;
                bool bContinue = true;
                try
                {
                    // Stopping the timer at the start keeps a new tick from starting while this
                    // pass runs; the finally block restarts it when needed.
                    m_timer.Stop();


                    // Remove 0 sized doc from Insertance but only one copy by one 
                    string odmaInsertedDocName = "";
                    Visio.Document odmaInsertedDoc = null;
                    foreach (Visio.Document doc in m_application.Documents)
                    {
                        string fileName = doc.FullName.ToLower();
                        if (m_insertedDocuments.Contains(fileName))
                        {
                            odmaInsertedDoc = doc;
                            odmaInsertedDocName = fileName;
                            break;
                        }
                    }

                    if (null != odmaInsertedDoc)
                    {
                        try
                        {
                            // ATTENTION: The Close() call will crash sometimes!
                            odmaInsertedDoc.Close();
                            // The path is removed only after Close succeeds, so a failed Close is
                            // tried again on a later tick. These paths alone do not keep the timer
                            // running.
                            m_insertedDocuments.Remove(odmaInsertedDocName);
                        }
                        catch { }
                    }

                    // handle all changes of document name or status here
                    foreach (Visio.Document doc in m_application.Documents)
                    {
                        // Function to check whether a document was really saved    
                        for (int index = 0; index < m_documentsToReportSaved.Count; index++)
                        {
                            // Names are compared in lowercase, so "C:\A.VSD" matches "c:\a.vsd".
                            string fileName = m_documentsToReportSaved[index].fileName;
                            if (fileName.ToLower() == doc.FullName.ToLower())
                            {
                                FileInfo info = new FileInfo(fileName);
                                // Example: an entry recorded at 10:00:00 is reported once Visio
                                // marks the document saved and the file shows 10:00:05. With an
                                // unchanged time the entry waits for a later tick.
                                if (doc.Saved && info.LastWriteTime > m_documentsToReportSaved[index].LastWriteTime)
                                {
                                    // The inner loop stops right after the removal, so no index is
                                    // skipped because of the shift.
                                    m_documentsToReportSaved.RemoveAt(index);
                                    this.OnDocumentSaved(fileName); // call again save document ONLY if document really saved
                                    break;
                                }
                            }
                        }
                        for (int index = 0; index < m_documentsToReportSavedAs.Count; index++)
                        {
                            string fileName = m_documentsToReportSavedAs[index].fileName;
                            string origName = m_documentsToReportSavedAs[index].origFileName;
                            if (fileName.ToLower() == doc.FullName.ToLower())
                            {
                                // A Save As is confirmed only for the active document in saved
                                // state, and only while IsWindowEnabled reports its stored window
                                // handle as enabled.
                                if (doc.Saved && m_application.ActiveDocument.FullName == doc.FullName)
                                {
                                    if (IsWindowEnabled(m_documentsToReportSavedAs[index].hWnd)) // all windows except active one are disabled --> Save As completed
                                    {
                                        // check if explorer has made a copy of file X to save-in directory:
                                        // explorer opens source file X, writes to it, closes it, and opens again
                                        // and this is done only once, at the beginning.

                                        // better solution for attribute confliction is implementing IPersistFile 
                                        // interface (10.58)
                                        System.IO.FileStream stream;
                                        stream = null;
                                        try
                                        {
                                            // Opening the original with read-write access while
                                            // letting others only read shows whether another
                                            // process is still writing it. An IOException leaves
                                            // the entry for the next tick.
                                            stream = System.IO.File.Open(origName, FileMode.Open, FileAccess.ReadWrite, FileShare.Read); //attribute coonfliction here
                                        }
                                        catch (System.IO.IOException) { } // still in use, check again on the next tick
                                        if (null != stream) // it is possible to write to the file
                                        {
                                            stream.Close();

                                            // The stream has been closed before the report, so
                                            // OnDocumentSavedAs receives a file that nothing here
                                            // holds open.
                                            m_documentsToReportSavedAs.RemoveAt(index);
                                            this.OnDocumentSavedAs(fileName, origName); // call again Saved As document ONLY if document really saved
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // handle all document in closing
                    for (int index = m_documentsToReportClosed.Count - 1; index >= 0; index--) // from the last: a report removes its entry
                    {
                        // try and determine if the document is still opened/being saved.
                        string fileName = m_documentsToReportClosed[index].fileName;

                        // This flag decides below whether the entry is resolved as a close; a
                        // document still listed by Visio is never reported as closed on this tick.
                        bool docIsOpen = false;
                        foreach (Visio.Document doc in m_application.Documents)
                        {
                            if (fileName.ToLower() == doc.FullName.ToLower())
                            {
                                docIsOpen = true;
                                try
                                {
                                    if (m_application.ActiveDocument.FullName.ToLower() == doc.FullName.ToLower())
                                    {
                                        // The entry is settled only when its document is active
                                        // and IsWindowEnabled reports the stored handle as
                                        // enabled; otherwise it stays queued.
                                        if (IsWindowEnabled(m_documentsToReportClosed[index].hWnd)) // all windows except modal dialogs are disabled
                                        {
                                            // Handle the scenario where the document is in the 
                                            // process of being saved to the filesystem
                                            if (m_documentsToReportClosed[index].savingToFS)
                                            {
                                                // An entry still flagged as saving is replaced by
                                                // one built from only the name and handle, and is
                                                // checked again on a later tick.
                                                m_documentsToReportClosed[index] = new FileInformation(fileName, m_documentsToReportClosed[index].hWnd);
                                                break;
                                            }

                                            // A pending saved-check with exactly the same name
                                            // string keeps this entry queued.
                                            bool bDefer = false;
                                            foreach (FileInformation savedFile in m_documentsToReportSaved)
                                                if (savedFile.fileName == fileName) { bDefer = true; break; }

                                            // The continue moves on to the next open document
                                            // rather than the next entry. docIsOpen is already
                                            // true, so the entry stays queued.
                                            if (bDefer)
                                                continue; // document saved status is not detected yet - wait while status is changed

                                            // The document is still open once its save has
                                            // finished, so the entry is dropped without a close
                                            // report.
                                            m_documentsToReportClosed.RemoveAt(index);
                                            break;
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    // When the active document cannot be read, the entry is
                                    // dropped without a report.
                                    m_documentsToReportClosed.RemoveAt(index);
                                }
                                break;
                            }
                        }

                        // For a document Visio no longer lists, a missing file counts as closed,
                        // and so does an existing file that opens with no sharing.
                        if (!docIsOpen)
                        {
                            // try to open the document file with exclusive mode, if we still can't
                            // it's still opened by the operating system...
                            FileInfo info = new FileInfo(fileName);
                            if (info.Exists)
                            {
                                FileStream stream = null;
                                try
                                {
                                    stream = info.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None);
                                    if (null != stream)
                                    {
                                        stream.Close();
                                    }
                                }
                                catch (System.IO.IOException)
                                {
                                    // An IOException means another process still holds the file,
                                    // so the close waits for a later tick.
                                    docIsOpen = true;
                                }
                                catch (Exception)
                                {
                                    // Other errors, such as denied access, report the close at
                                    // once; docIsOpen is set so the check below does not remove
                                    // the entry a second time.
                                    m_documentsToReportClosed.RemoveAt(index);
                                    this.OnDocumentClosed(fileName);
                                    docIsOpen = true;
                                }
                            }

                        }
                        if (!docIsOpen)
                        {
                            m_documentsToReportClosed.RemoveAt(index);
                            this.OnDocumentClosed(fileName);
                        }
                    }

                    //set the timer for rescheduling until no more documents to watch
                    if (m_isAppShuttingDown ||
                        (0 == m_documentsToReportClosed.Count && 0 == m_documentsToReportSaved.Count && 0 == m_documentsToReportSavedAs.Count)) // Save As
                    {
                        // Rescheduling stops during shutdown, or when the saved, Save As and close
                        // queues are all empty.
                        bContinue = false;
                    }
                }
                catch (Exception ex)
                {
                    ScopesLogger.WriteWarnException(ex, "VisioEventsProcessor.TimerCallback, Exception during document status processing");
                }
                finally
                {
                    // Runs after any error as well, so a failed pass still reschedules and always
                    // clears m_bInTimerCallback.
                    if (bContinue) m_timer.Start();
                    m_bInTimerCallback = false;
                }
            }
        }
        #endregion
       
        #region IPWAddin Members

        /// <summary>
        /// The integrator resolves the document name into a local path and may change readOnly. A
        /// COMException, which a cancelled selection also raises, ends the call without opening
        /// anything.
        /// </summary>
        public override void Open(string documentName, bool readOnly, bool byDDE = false)
        {
            using (new ScopesLogger().ParamTrace("documentName", documentName))
            {
                string realPath = "";
                try
                {
                    m_integrator.OpenDocument(documentName, out realPath, ref readOnly);
                }
                catch (System.Runtime.InteropServices.COMException e)
                {
                    // if user press cancel the file will can not be found, 
                    // an exception will be fired, keep catch here
                    ScopesLogger.WriteWarnException(e, "VisioEventsProcessor.Open, ComException on integrator.OpenDocument");
                    return;
                }

                // Only a non-null, non-empty path is opened in Visio.
                if (null != realPath && 0 != realPath.Length)
                    this.OpenVisioDrawing(realPath, readOnly);
            }
        }
        /// <summary>
        /// A file path that is already open is not opened a second time; the windows showing it are
        /// activated and the MRU is refreshed. Otherwise the item is opened through Open using its
        /// odmaId.
        /// </summary>
        protected override void OpenMRUItem(string odmaId, string filePath, bool readOnly)
        {
            using (ScopesLogger traceLogger = new ScopesLogger().ParamTrace("odmaId", odmaId).ParamTrace("filePath", filePath))
            {
                // try to find the document in the open documents.
                if (null != filePath && 0 != filePath.Length)
                {
                    // Visio's Documents and Windows collections start at 1, hence the loops from 1
                    // to Count. The Windows index is a short because that indexer takes one.
                    for (int i = 1; i <= m_application.Documents.Count; i++)
                    {
                        Visio.Document doc = m_application.Documents[i];
                        if (doc.FullName.ToLower() == filePath.ToLower())
                        {
                            for (short j = 1; j <= m_application.Windows.Count; j++)
                                if (m_application.Windows[j].Document.FullName.ToLower() == filePath.ToLower())
                                    m_application.Windows[j].Activate();

                            AddDocumentToPWMRU(doc.FullName, doc.Name,
                            -1 == doc.ReadOnly);
                            return;
                        }
                    }
                }

                traceLogger.ContextInfo("Document opening: " + odmaId);
                this.Open(odmaId, readOnly, false);
            }
        }
        /// <summary>
        /// Returns the position of the file's extension in arrExtensions, comparing without case.
        /// It returns 0 for an untitled document, whose FullName equals its Name, and for an
        /// extension not in the list; for example, ".xyz" gives 0.
        /// </summary>
        private uint FindCurrentSaveFormatIdx(string sFilePath, string sDocName, string[] arrExtensions)
        {
            using (new ScopesLogger())
            {
                if (sFilePath == sDocName)
                    return 0; // select default 1st item, if document is 'untitled'

                uint uiRetVal = 0;
                foreach (string sExtension in arrExtensions)
                {
                    if (Path.GetExtension(sFilePath).ToLower() == sExtension.ToLower())
                        return uiRetVal;
                    ++uiRetVal;
                }
                return 0;
            }
        }
        /// <summary>
        /// False when no document is open or none is active; otherwise the integrator decides from
        /// the active document's full path.
        /// </summary>
        public override bool IsProjectWiseDocument()
        {
            using (new ScopesLogger())
            {
                if (0 == m_application.Documents.Count || null == m_application.ActiveDocument)
                    return false;
                return m_integrator.IsProjectWiseDocument(m_application.ActiveDocument.FullName);
            }
        }
        /// <summary>
        /// Inserting needs an open, active document, because OnPWInsertDocument inserts into its
        /// active page.
        /// </summary>
        protected override bool IsPossibleToInsertObject()
        {
            using (new ScopesLogger())
            {
                if (0 == m_application.Documents.Count || null == m_application.ActiveDocument)
                    return false;
                return true;
            }
        }
        #endregion
        /// <summary>
        /// Shows the integrated insert dialog, then imports a picture or inserts an object file
        /// into the active page.
        /// </summary>
        protected override void OnPWInsertDocument(IRibbonControl control, ref bool cancelDefault)
        {
            using (ScopesLogger traceLogger = new ScopesLogger())
            {
                string selectPath = "";
                bool readOnly = false;
                // The control ID chooses the dialog title and, below, how the file is inserted.
                string title = m_resManager.GetLocalizedString(control.Id == "InsertPictureFromPW" ?
                    "Insert Picture dialog title" : "Insert Object dialog title");
                try
                {
                    // The thread's windows are disabled while the dialog is open. The finally
                    // block enables them again even when the dialog throws.
                    m_integrator.EnableCurrThreadWindows(false);
                    m_integrator.InsertFileDlgEx(ref selectPath, ref readOnly, title, ODMA_OPENDLG_NOOPENFROMDISK);
                }
                catch (Exception ex)
                {
                    ScopesLogger.WriteErrorException(ex, "Could not get document for insertion");
                    MessageBox.Show(m_resManager.GetLocalizedString("Insert operation failed"), title, MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }
                finally
                {
                    m_integrator.EnableCurrThreadWindows(true);
                }
                // Insertion happens only when a path came back and the dialog returned readOnly as
                // true.
                if (!String.IsNullOrEmpty(selectPath) && readOnly)
                {
                    traceLogger.ContextInfo("Document inserting: " + selectPath);
                    RecordFeature("insert", selectPath);
                    try
                    {
                        switch (control.Id)
                        {
                            case "InsertPictureFromPW":
                                // Insert Picture: use Visio docs only
                                m_application.ActivePage.Import(selectPath);
                                break;
                            default:
                                // ATTENTION: Always use InsertFrom File with flag = 0, otherwise it will cause dangerous dead lock
                                m_application.ActivePage.InsertFromFile(selectPath, 0);
                                // The path is recorded in lowercase so TimerCallback can match it
                                // against lowercased FullName values and close the document.
                                m_insertedDocuments.Add(selectPath.ToLower());
                                break;
                        }
                        traceLogger.ContextInfo("Document inserted: " + selectPath);
                    }
                    catch (Exception ex)
                    {
                        ScopesLogger.WriteErrorException(ex, "Could not insert document");
                        MessageBox.Show(m_resManager.GetLocalizedString("Insert operation failed"), title, MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    }
                }
            }
        }

        /// <summary>
        /// Queues every recognised open document with its current write time. TimerCallback reports
        /// a save only for those that Visio then marks saved and whose file becomes newer.
        /// </summary>
        protected override void WindowsMessageFilterProcessing()
        {
            using (new ScopesLogger())
            {
                foreach (Visio.Document doc in m_application.Documents)
                {
                    if (m_integrator.IsProjectWiseDocument(doc.FullName))
                    {
                        m_documentsToReportSaved.Add(new FileInformation(doc.FullName, File.GetLastWriteTime(doc.FullName)));
                        m_timer.Start();
                    }
                }
            }
        }


        #region VS Extensibility
        //NOTE: currently all Visio commands are handled by Visio itself
        #endregion
 
        #region Save As Support

        //Ctrl-S
        public override void ExecuteSaveAs()
        {
            using (new ScopesLogger())
            {
                // The existing comment's reason aside, enabling command handling and setting Save
                // As mode here makes OnDocumentBeforeSave show the integrated dialog for the save
                // that follows.
                CommandHandling_Enabled = true; // because of locked M$ CMD
                m_bSaveAsCmd = true;

                // execute hidden menu Visio - 'Save as'
                CommandBar commandMenu = m_application.CommandBars["Menu Bar"];
                // The search is recursive, so the Save As control is found even inside submenus of
                // the menu bar.
                CommandBarButton button = (CommandBarButton)commandMenu.FindControl(MsoControlType.msoControlButton, SAVEAS_ID, Type.Missing, Type.Missing, true);
                button.Execute();
            }
        }

        //Typically only used for "untitled documents"
        public override bool UseIntegratedSaveAsInsteadSave
        {
            // True when the active document has never been saved (empty Path) or is read-only
            // (-1). In those cases a save has to go through the integrated Save As.
            get //hides VIsio's "SaveAs"
            {
                if (String.IsNullOrEmpty(m_application.ActiveDocument.Path) || -1 == m_application.ActiveDocument.ReadOnly)
                    return true;
                else
                    return false;
            }
        }

        //Clears internal flag that we are handling Save As.  This occurs when the user cancels 
        // the integrated Save As dialog and hits the regular Visio Save As.  
        public void ResetSaveAsMode()
        {
            using (new ScopesLogger())
            {
                m_bSaveAsCmd = false;
            }
        }

        /// <summary>
        /// Used to determine if the backstage Save As should be shown, which is the case for an untitled document.
        /// </summary>
        /// <param name="cancelDefault"></param>
        /// <returns>Is Backstage displayed</returns>
        public override bool ShowBackstageSaveAs(ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                // Only an untitled document (empty Path) shows the backstage Save As;
                // cancelDefault is then set to false so Office proceeds.
                if (String.IsNullOrEmpty(m_application.ActiveDocument.Path))
                {
                    cancelDefault = false;
                    return true;
                }
                return false;
            }
        }

        //Determines if the Saved [disk] button should be enabled.
        public bool IsSavePossible
        {
            get
            {
                // Applies only when Ctrl is the sole modifier held down. A read-only or untitled
                // active document then disables saving; every other case returns true.
                if (Control.ModifierKeys == Keys.Control)
                {
                    // If control key is down, then we have done a save
                    if (-1 == m_application.ActiveDocument.ReadOnly || String.IsNullOrEmpty(m_application.ActiveDocument.Path))
                        return false;
                }
                return true;
            }
        }
        #endregion

        #region Helpers
        /// <summary>
        /// Returns the "Menu Bar" command bar, or null when there is no application or it has no
        /// command bars.
        /// </summary>
        public CommandBar GetAppCommandBar()
        {
            if (null != m_application)
            {
                if (null != m_application.CommandBars)
                    return m_application.CommandBars["Menu Bar"];
            }
            return null;
        }

        #endregion
    }
}
