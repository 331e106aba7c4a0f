/*
 * Connects Word's application events and ribbon commands to an integrator object (m_integrator),
 * so that documents opened, saved, saved-as, closed and inserted in Word are reported to it. Save,
 * save-as and close reports wait as FileInformation entries in three lists; ClosePWDocument queues
 * close reports. TimerCallback later polls the open documents, window states and file locks, and
 * calls OnDocumentSaved, OnDocumentSavedAs or OnDocumentClosed once an operation has finished. It
 * restarts the timer while entries remain. A hidden blank placeholder document is tracked by name
 * in m_placeholderName. Release detaches events, drains the queues once and frees the COM
 * references in a fixed order.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace PWOfficeAddInImpl
{
    using Microsoft.Office.Core;
    using Microsoft.Office.Interop.Word;

    partial class WordEventsProcessor : EventsProcessor
    {
        /// <summary>
        /// Save-format codes, index-aligned with WORD_SAVE_FORMAT_STRINGS. Both tables have 14
        /// entries, so position i here and position i there describe the same format.
        /// </summary>
        private static readonly int[] WORD_SAVE_FORMATS =
        {
            Convert.ToInt32(WdSaveFormat.wdFormatXMLDocument),
            Convert.ToInt32(WdSaveFormat.wdFormatXMLDocumentMacroEnabled),
            Convert.ToInt32(WdSaveFormat.wdFormatDocument),
            Convert.ToInt32(WdSaveFormat.wdFormatXMLTemplate),
            Convert.ToInt32(WdSaveFormat.wdFormatXMLTemplateMacroEnabled),
            Convert.ToInt32(WdSaveFormat.wdFormatTemplate),
            Convert.ToInt32(WdSaveFormat.wdFormatPDF),
            Convert.ToInt32(WdSaveFormat.wdFormatXPS),
            Convert.ToInt32(WdSaveFormat.wdFormatWebArchive),
            Convert.ToInt32(WdSaveFormat.wdFormatRTF),
            Convert.ToInt32(WdSaveFormat.wdFormatText),
            Convert.ToInt32(WdSaveFormat.wdFormatFlatXML),
            Convert.ToInt32(WdSaveFormat.wdFormatXML),
            Convert.ToInt32(ExtraSaveFormats.wdODT)
        };

        /// <summary>
        /// Extra save-format codes. They are put through Convert.ToInt32 next to the interop
        /// WdSaveFormat values. Only the 2013 tables include wdStrictOpenXMLDocument.
        /// </summary>
        enum ExtraSaveFormats
        {
            wdODT = 23,
            wdStrictOpenXMLDocument = 24
        };

        /// <summary>
        /// Variant of WORD_SAVE_FORMATS with one more entry. It is index-aligned with
        /// WORD_SAVE_FORMAT_STRINGS2013, and both have 15 entries, with the strict entry inserted
        /// before ODT.
        /// </summary>
        private static readonly int[] WORD_SAVE_FORMATS2013 =
        {
            Convert.ToInt32(WdSaveFormat.wdFormatXMLDocument),
            Convert.ToInt32(WdSaveFormat.wdFormatXMLDocumentMacroEnabled),
            Convert.ToInt32(WdSaveFormat.wdFormatDocument),
            Convert.ToInt32(WdSaveFormat.wdFormatXMLTemplate),
            Convert.ToInt32(WdSaveFormat.wdFormatXMLTemplateMacroEnabled),
            Convert.ToInt32(WdSaveFormat.wdFormatTemplate),
            Convert.ToInt32(WdSaveFormat.wdFormatPDF),
            Convert.ToInt32(WdSaveFormat.wdFormatXPS),
            Convert.ToInt32(WdSaveFormat.wdFormatWebArchive),
            Convert.ToInt32(WdSaveFormat.wdFormatRTF),
            Convert.ToInt32(WdSaveFormat.wdFormatText),
            Convert.ToInt32(WdSaveFormat.wdFormatFlatXML),
            Convert.ToInt32(WdSaveFormat.wdFormatXML),
            Convert.ToInt32(ExtraSaveFormats.wdStrictOpenXMLDocument),
            Convert.ToInt32(ExtraSaveFormats.wdODT)
        };

        /// <summary>
        /// Names compared with Application.DefaultSaveFormat in FindCurrentSaveFormatIdx. The
        /// position of the match is the returned index; for example, "Rtf" sits at index 9.
        /// </summary>
        private static readonly string[] WORD_SAVE_FORMAT_STRINGS =
        {
            "",
            "MacroEnabledDocument",
            "Doc",
            "Template",
            "MacroEnabledTemplate",
            "Dot",
            "",
            "",
            "WebArchive",
            "Rtf",
            "Text",
            "FlatXML",
            "XML",
            "ODT"
        };

        /// <summary>
        /// Table chosen by FindCurrentSaveFormatIdx when the Word version starts with "15.0" or
        /// "16.0". It matches the older table up to index 12, then has "DocxStrict" at 13 and "ODT"
        /// at 14.
        /// </summary>
        private static readonly string[] WORD_SAVE_FORMAT_STRINGS2013 =
        {
            "",
            "MacroEnabledDocument",
            "Doc",
            "Template",
            "MacroEnabledTemplate",
            "Dot",
            "",
            "",
            "WebArchive",
            "Rtf",
            "Text",
            "FlatXML",
            "XML",
            "DocxStrict",
            "ODT"
        };

		/// <summary>
		/// Indices 10 and 11 line up with the "Text" and "FlatXML" entries in both format string
		/// tables.
		/// </summary>
		private static readonly List<int> m_lNotSupportedSaveFormatIndex = new List<int>(new int[] {10, 11});

        /// <summary>
        /// Index returned by FindCurrentSaveFormatIdx when neither the default-format lookup nor
        /// the extension lookup finds a match.
        /// </summary>
        private static readonly uint WORD_DEFAULT_FORMAT = 0;

        /// <summary>
        /// Interval in milliseconds; 10000 ms is ten seconds.
        /// </summary>
        protected static readonly int DOCUMENTS_AUTOCLOSE_PERIOD = 10000; // milliseconds
        /// <summary>
        /// Control ID passed to CommandBar.FindControl in ExecuteSaveAs to locate the Save As
        /// button on the "Menu Bar" command bar.
        /// </summary>
        private static readonly int SAVEAS_ID = 748;

		/// <summary>
		/// Word application COM object. Release frees it and sets it to null, and
		/// DocumentsAutoCloseTimer_Tick checks for that null before doing anything.
		/// </summary>
		private Application m_application = null;
        /// <summary>
        /// Event source that EnableEvents subscribes to. Release sets it to null after detaching,
        /// so a later detach hits the NullReferenceException catch.
        /// </summary>
        private ApplicationEvents4_Event m_appEvents = null;
        private Documents m_appDocuments = null;
        /// <summary>
        /// Files waiting for a save report. TimerCallback reports an entry once Word marks the
        /// document saved and the file's write time passes the recorded one.
        /// </summary>
        private List<FileInformation> m_documentsToReportSaved = new List<FileInformation>();
        /// <summary>
        /// Files waiting for a save-as report, each with its original path and a window handle.
        /// TimerCallback reports one once the window is enabled again and the original file can be
        /// opened.
        /// </summary>
        private List<FileInformation> m_documentsToReportSavedAs = new List<FileInformation>();
        /// <summary>
        /// Files waiting for a close report. TimerCallback walks this list from the end, and
        /// OnDocumentClosed closes the placeholder only when the list is empty.
        /// </summary>
        private List<FileInformation> m_documentsToReportClosed = new List<FileInformation>();
        /// <summary>
        /// Lower-cased paths of files inserted as OLE objects. On each tick, TimerCallback closes,
        /// without saving, at most one open Word document whose full name matches one of these
        /// paths.
        /// </summary>
        private List<string> m_insertedDocuments = new List<string>();
        /// <summary>
        /// Timer handled by DocumentsAutoCloseTimer_Tick. Release stops it, disposes it and clears
        /// it if it exists.
        /// </summary>
        private Timer m_documentsAutoCloseTimer = null;

        /// <summary>
        /// Handler delegates are kept in fields so that EnableEvents can attach and later detach
        /// the same instances.
        /// </summary>
        private ApplicationEvents4_DocumentBeforeSaveEventHandler m_documentBeforeSaveEventHandler = null;
        private ApplicationEvents4_DocumentBeforeCloseEventHandler m_documentBeforeCloseEventHandler = null;
        private ApplicationEvents4_WindowActivateEventHandler m_windowActivateEventHandler = null;
        private ApplicationEvents4_QuitEventHandler m_quitEventHandler = null;

        private OfficeKeyboardHook.OfficeShortcutEventHandler m_openDocumentHandler = null;
        private OfficeKeyboardHook m_keyboardHook = null;

		/// <summary>
		/// Holds a path only while OnDocumentClosed is inside the integrator's CloseDocument call;
		/// the finally block removes it even when that call throws.
		/// </summary>
		private List<string> m_documentsInClosingState = new List<string>();
		/// <summary>
		/// Full name of the hidden placeholder document. The empty string means that no placeholder
		/// is tracked.
		/// </summary>
		private string m_placeholderName = "";
        /// <summary>
        /// OnDocumentSave clears this and the next two flags before it routes Save through
        /// ExecuteSaveAs. OnDocumentSaveAs clears only m_bReenter.
        /// </summary>
        private bool m_bSaveAsCmd = true;
        private bool m_bReenter = false;
        private bool m_bNeedCloseAfterSave = false;

		/// <summary>
		/// Sets the identifier that the base EventsProcessor keeps in m_applicationID.
		/// </summary>
		public WordEventsProcessor()
        {
            m_applicationID = "PW MS Word";
        }

        public override void OnAddInStartupComplete()
        {
            using (ScopesLogger scopesLogger = new ScopesLogger())
            {
				EnableEvents(true);
            }
        }

        /// <summary>
        /// Attaches the four Word application handlers and the keyboard-hook open shortcut only
        /// when state is true and neither DMS-off flag is set. In every other case it tries to
        /// detach the same five handlers.
        /// </summary>
        protected override void EnableEvents(bool state)
        {
            using (ScopesLogger scopesLogger = new ScopesLogger())
            {
			    if (state && (!m_DMSOFF && !m_generalDMSOFF))
			    {
				    m_appEvents.DocumentBeforeSave += m_documentBeforeSaveEventHandler;
				    m_appEvents.DocumentBeforeClose += m_documentBeforeCloseEventHandler;
				    m_appEvents.WindowActivate += m_windowActivateEventHandler;
				    m_appEvents.Quit += m_quitEventHandler;

				    m_keyboardHook.OpenShortcutDown += m_openDocumentHandler;
			    }
			    else
			    {
                    try
                    {
				        m_appEvents.DocumentBeforeSave -= m_documentBeforeSaveEventHandler;
				        m_appEvents.DocumentBeforeClose -= m_documentBeforeCloseEventHandler;
				        m_appEvents.WindowActivate -= m_windowActivateEventHandler;
				        m_appEvents.Quit -= m_quitEventHandler;

				        m_keyboardHook.OpenShortcutDown -= m_openDocumentHandler;
                    }
                    catch (NullReferenceException)
                    {    // handles the problem when m_appEvents is null (Release has been already called).
                    }
			    }
            }
		}

        /// <summary>
        /// Returns true at the first open document whose full name the integrator recognizes.
        /// Returns false when no document matches or none is open.
        /// </summary>
        public override bool IsAnyPWDocumentOpened()
        {
            using (ScopesLogger scopesLogger = new ScopesLogger())
            {
			    foreach (Document doc in m_application.Documents)
    			    if (m_integrator.IsProjectWiseDocument(doc.FullName))
					    return true;

			    return false;
            }
		}

		/// <summary>
		/// Closes the placeholder while Word is still running, then sets m_isAppShuttingDown.
		/// TimerCallback checks that flag and stops rescheduling itself.
		/// </summary>
		public override void OnBeginShutdown()
        {
            using (ScopesLogger scopesLogger = new ScopesLogger())
            {
                ClosePWPlaceholderDoc();
			    m_isAppShuttingDown = true;
			    m_timer.Stop();
            }
		}

        /// <summary>
        /// The teardown order matters. The keyboard hook and events go first, so no new reports are
        /// queued. Pending reports are then drained once, and timers and COM references are
        /// released after that. The application reference is released last, because the add-in
        /// lookup still needs it.
        /// </summary>
        public override void Release()
        {
            using (ScopesLogger scopesLogger = new ScopesLogger())
            {
			    m_keyboardHook.Unhook();

			    EnableEvents(false);

                // With m_appEvents null, any later EnableEvents(false) ends in its
                // NullReferenceException catch and does nothing.
                m_appEvents = null;

                // Runs the drain only when any report queue is non-empty. It polls
                // BackgroundSavingStatus at most 200 times with 50 ms sleeps. DoEvents keeps
                // messages flowing between the polls.
                if (m_documentsToReportClosed.Count != 0 || m_documentsToReportSaved.Count != 0 || m_documentsToReportSavedAs.Count!=0)
			    {
				    int Safety = 200;							// possible hang security...  If we're waiting 10 seconds for a save, things are wrong...
				    while(m_application.BackgroundSavingStatus > 0)	//ODMA Save is happening while this thread is synchronously waiting... it's a deadlock.
				    {
					    System.Windows.Forms.Application.DoEvents();
					    System.Threading.Thread.Sleep(50);

					    if (0==(Safety-=1))
						    break;
				    }

				    // A single direct pass. Entries whose conditions are still unmet stay in their
				    // lists. The timer is stopped next because TimerCallback's finally block may
				    // have restarted it.
				    TimerCallback(null, null);	//does the required cleanup after documents are reported
				    m_timer.Stop();
			    }

			    if (null != m_documentsAutoCloseTimer)
			    {
				    m_documentsAutoCloseTimer.Stop();
				    m_documentsAutoCloseTimer.Dispose();
				    m_documentsAutoCloseTimer = null;
			    }

			    Marshal.ReleaseComObject(m_appDocuments);

			    if (null != m_application)
			    {
				    // Looks up this add-in in Word's COMAddIns by the parent's ProgId, and
				    // releases its Object, the add-in and the collection before the application
				    // itself.
				    object addinProgId = m_parent.GetAddinProgId(); //This name should equal the Connect::m_strAddInInitProgId string value
				    COMAddIns addIns = m_application.COMAddIns;
				    COMAddIn addin = addIns.Item(ref addinProgId);

				    Marshal.ReleaseComObject(addin.Object);
				    Marshal.ReleaseComObject(addin);
				    Marshal.ReleaseComObject(addIns);

				    Marshal.ReleaseComObject(m_application);
				    m_application = null;
			    }

                base.Release();

                GC.Collect();	// Force a GC collection...
            }
        }

        /// <summary>
        /// Shows the integrator's open dialog while this thread's windows are disabled. The finally
        /// block re-enables them even if the dialog throws. When the dialog sets cancelDefault and
        /// returns a path, the file is opened through OpenWordDocument instead of Word's own
        /// command.
        /// </summary>
        public override void OnDocumentOpen(Microsoft.Office.Core.IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                string filePath = null;
                bool readOnly = false;
                try
                {
                    m_integrator.EnableCurrThreadWindows(false);
                    m_integrator.OpenDocumentDlg(ref filePath, ref readOnly, ref cancelDefault);
                }
                finally
                {
                    m_integrator.EnableCurrThreadWindows(true);
                }

                if (cancelDefault && filePath != null)
			    {
                    using (ScopesLogger scopesLogger = new ScopesLogger())
                    {
                        scopesLogger.ContextInfo("Document opening: " + filePath);
					    OpenWordDocument(filePath, readOnly);
                    }
			    }
            }
		}

        /// <summary>
        /// Opens the integrator's properties dialog for the active document's full name. The dialog
        /// decides cancelDefault, and the thread's windows are disabled only while it is shown.
        /// </summary>
        protected override void OnDocumentProperties(Microsoft.Office.Core.IRibbonControl control, ref bool cancelDefault)
        {
            using (ScopesLogger scopesLogger = new ScopesLogger())
            {
                string fileName = this.m_application.ActiveDocument.FullName;

                try
                {
                    m_integrator.EnableCurrThreadWindows(false);
                    m_integrator.PropertiesDlg(fileName, out cancelDefault);
                }
                finally
                {
                    m_integrator.EnableCurrThreadWindows(true);
                }
            }
        }

        /// <summary>
        /// Treats a document as embedded when its full name begins with the literal prefix
        /// "Document in".
        /// </summary>
        private bool IsDocumentEmbeded(Document document)
        {
            using (new ScopesLogger())
            {
                return document.FullName.StartsWith("Document in");
            }
        }

        /// <summary>
        /// Hides the window of the placeholder document whenever it gets activated; the name
        /// comparison ignores case. Every activation refreshes the ribbon controls.
        /// </summary>
        public void OnWindowActivate(Document document, Window window)
        {
            using (new ScopesLogger())
            {
                if (m_placeholderName != "")
                    if (m_placeholderName.ToLower() == document.FullName.ToLower())
                        window.Visible = false;

                UpdateRibbonCtls();
            }
        }

        public void OnQuit()
        {
            using (new ScopesLogger())
            {

            }
        }

        /// <summary>
        /// Final step of a queued save report, reached from TimerCallback after the entry is
        /// removed. It tells the integrator, refreshes the ribbon and notifies each custom
        /// processor.
        /// </summary>
        private void OnDocumentSaved(string documentPath)
        {
            using (ScopesLogger scopesLogger = new ScopesLogger().ParamTrace("documentPath", documentPath))
            {
			    m_integrator.SaveDocument(documentPath);
			    UpdateRibbonCtls();
                foreach (PWOfficeAddIn.CustomEventsProcessorInt processor in CustomProcessors)
                    processor.OnDocumentSaved();
                scopesLogger.ContextInfo("Document saved: " + documentPath);
            }
        }

        /// <summary>
        /// Final step of a queued save-as report. The integrator learns the new path first. If the
        /// original path belongs to the integrator, that document is then closed in the integrator,
        /// so only the new copy stays tracked.
        /// </summary>
        private void OnDocumentSavedAs(string documentPath, string origDocumentPath)
        {
            using (ScopesLogger scopesLogger = new ScopesLogger().ParamTrace("documentPath", documentPath))
            {
			    m_integrator.DocumentSavedAs(documentPath);

			    if (!string.IsNullOrEmpty(origDocumentPath))
				    if (m_integrator.IsProjectWiseDocument(origDocumentPath))
                        m_integrator.CloseDocument(origDocumentPath, (int)CloseFlags.NONE);

			    UpdateRibbonCtls();
                foreach (PWOfficeAddIn.CustomEventsProcessorInt processor in CustomProcessors)
                    processor.OnDocumentSavedAs();
                scopesLogger.ContextInfo("Document saved as: " + documentPath);
            }
        }

        /// <summary>
        /// Final step of a queued close report. TimerCallback removes the entry before calling
        /// here, so the Count check below sees only the other pending closes.
        /// </summary>
        private void OnDocumentClosed(string documentPath)
        {
            using (ScopesLogger scopesLogger = new ScopesLogger().ParamTrace("documentPath", documentPath))
            {
                m_documentsInClosingState.Add(documentPath);
                try
                {
                    m_integrator.CloseDocument(documentPath, (int)CloseFlags.NONE);
                }
                finally
                {
                    m_documentsInClosingState.Remove(documentPath);
                }

                // The placeholder is closed only after the last pending close report has been
                // handled.
                if (m_documentsToReportClosed.Count == 0)
                    ClosePWPlaceholderDoc();

                UpdateRibbonCtls();
                CommandHandling_SetDefault();
                scopesLogger.ContextInfo("Document closed: " + documentPath);
            }
        }

        /// <summary>
        /// Returns an index for the Save As format list. When sFilePath equals sDocName, the
        /// document has no saved path yet. The index then comes from matching DefaultSaveFormat in
        /// the version's string table; for example, version "16.0.x" with default "Rtf" gives 9.
        /// Otherwise the file's extension is compared, ignoring case, with arrExtensions in order;
        /// for example, "a.DOCX" against ".docx" at position 0 gives 0. Path.GetExtension keeps the
        /// dot, so entries must include it. With no match the result is WORD_DEFAULT_FORMAT.
        /// </summary>
        private uint FindCurrentSaveFormatIdx(string sFilePath, string sDocName, string[] arrExtensions)
        {
            using (new ScopesLogger())
            {
                uint index;
                if (sFilePath == sDocName) // open Save As dialog for new doc
                {
                    // get the index of doc default format from the save format strings
                    string[] wordFormatString = m_application.Version.StartsWith("15.0") || m_application.Version.StartsWith("16.0") ? WORD_SAVE_FORMAT_STRINGS2013 : WORD_SAVE_FORMAT_STRINGS;
                    for (index = 0; index < wordFormatString.Length; index++)
                        if (wordFormatString[(int)index] == m_application.DefaultSaveFormat)
                            return index;
                }
                else
                {
                    index = 0;
                    foreach (string strExtension in arrExtensions)
                    {
                        if (Path.GetExtension(sFilePath).ToLower() == strExtension.ToLower())
                            return index;

                        ++index;
                    }
                }

                return WORD_DEFAULT_FORMAT;
            }
	    }

        /// <summary>
        /// Save from the ribbon is routed through the Save As command path: the three state flags
        /// are reset and ExecuteSaveAs runs. cancelDefault is left as the caller passed it.
        /// </summary>
        public override void OnDocumentSave(Microsoft.Office.Core.IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                m_bNeedCloseAfterSave = false;
                m_bSaveAsCmd = false;
                m_bReenter = false;
                ExecuteSaveAs();
            }
        }

        /// <summary>
        /// Lets Word's built-in Save As command proceed, clearing only the re-entry flag.
        /// </summary>
        public override void OnDocumentSaveAs(Microsoft.Office.Core.IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                cancelDefault = false;
                m_bReenter = false;
            }
        }

        /// <summary>
        /// The integrator resolves documentName to a local file path and may change readOnly. A
        /// COMException is logged and ends the call. A null or empty path means there is nothing to
        /// open in Word.
        /// </summary>
        public override void Open(string documentName, bool readOnly, bool byDDE = false)
        {
            using (ScopesLogger scopesLogger = new ScopesLogger().ParamTrace("documentName", documentName))
            {
			    string filePath;
			    try
			    {
				    m_integrator.OpenDocument(documentName, out filePath, ref readOnly);
			    }
			    catch (System.Runtime.InteropServices.COMException e)
			    {
                    ScopesLogger.WriteWarnException(e, "WordEventsProcessor.Open, ComException on integrator.OpenDocument");
                    return;
                }
                if (filePath != null && filePath.Length != 0)
				    OpenWordDocument(filePath, readOnly);
            }
        }

        /// <summary>
        /// Returns early if a tracked placeholder is still among the open documents; this
        /// comparison is case-sensitive. Otherwise it adds a blank non-template document and
        /// records its full name. If Add fails, the warning is logged and the previous name stays.
        /// </summary>
        private void AddPWPlaceholderDoc()
        {
            using (new ScopesLogger())
            {
                if (m_placeholderName != "")
                    foreach (Document document in m_application.Documents)
					{
						if (m_placeholderName == document.FullName)
							return;
					}

                object NoTemplate = Type.Missing;
                object NewTemplate = false;

                try
                {
                    Document document = m_application.Documents.Add(ref NoTemplate, ref NoTemplate, ref NoTemplate, ref NewTemplate);
                    m_placeholderName = document.FullName;
                }
                catch (Exception e)
                {
                    ScopesLogger.WriteWarnException(e, "WordEventsProcessor.AddPWPlaceholderDoc, Exception on application.Documents.Add");
                }
            }
        }

        /// <summary>
        /// Closes the tracked placeholder without saving, but only while its active window is
        /// hidden. A placeholder the user has made visible is left open and keeps its name. Word
        /// quits when no documents remain and the application is not visible. The method returns
        /// after the first hidden match, whether or not the close succeeded.
        /// </summary>
        private void ClosePWPlaceholderDoc()
        {
            using (new ScopesLogger())
            {
                if (m_placeholderName == "")
                    return;

                foreach (Document document in m_application.Documents)
                    if (m_placeholderName.ToLower() == document.FullName.ToLower())
				    {
					    if (false == document.ActiveWindow.Visible)
					    {
                            try
                            {
                                object doNotSaveChanges = false;
                                object missing = Type.Missing;
                                document.Close(ref doNotSaveChanges, ref missing, ref missing);
                                m_placeholderName = "";
                                if (m_application.Documents.Count == 0 && !m_application.Visible)
                                    m_application.Quit(ref missing, ref missing, ref missing);
                            }
                            catch (Exception e)
                            {
                                ScopesLogger.WriteWarnException(e, "WordEventsProcessor.ClosePWPlaceholderDoc, Exception on document.Close");
                            }
						    return;
					    }
				    }
            }
        }

        /// <summary>
        /// Reads the custom property "_MarkAsFinal" and returns true only when it is present and
        /// its value is true. Any exception from the lookup or the bool cast is logged and yields
        /// false.
        /// </summary>
        private static bool IsDocumentFinal(_Document document)
        {
            using (new ScopesLogger())
            {
                try
                {
                    object marker = "_MarkAsFinal";
                    Microsoft.Office.Core.DocumentProperty isFinald = document.CustomDocumentProperties[marker];

                    if (isFinald != null)
                    {
                        bool isFinal = (bool)isFinald.Value;
                        if (isFinal)
                            return true;
                    }
                }
                catch (Exception e)
                {
                    ScopesLogger.WriteWarnException(e, "WordEventsProcessor.IsDocumentFinal, Exception on document.CustomDocumentProperties");
                    return false;
                }
                return false;
            }
        }

        /// <summary>
        /// Opens the file in Word, then reports it to the integrator, the MRU list, the ribbon and
        /// the custom processors. DisplayAlerts is forced to wdAlertsAll during the open and
        /// restored in the finally block on every exit path, including the rethrow. Word is made
        /// visible before the open.
        /// </summary>
        private void OpenWordDocument(string filePath, bool readOnly)
        {
            using (ScopesLogger scopesLogger = new ScopesLogger().ParamTrace("filePath", filePath))
            {
                object oFileName = filePath;
                object oReadOnly = readOnly;
                object missing = Type.Missing;
                object oFalse = false;
                _Document document = null;
                WdAlertLevel oldAlertsFlag = m_application.DisplayAlerts;

                if (false == m_application.Visible)
				    m_application.Visible = true;

                bool isFinal;
                try
                {
                    m_application.DisplayAlerts = WdAlertLevel.wdAlertsAll;
                    // Arguments in order: file name, ConfirmConversions left missing, the caller's
                    // read-only choice, and AddToRecentFiles false. All remaining optional
                    // parameters are Type.Missing.
                    document = m_application.Documents.Open(ref oFileName, ref missing, ref oReadOnly, ref oFalse, ref missing,
																ref missing, ref missing, ref missing, ref missing, ref missing,
																ref missing, ref missing, ref missing, ref missing, ref missing, ref missing);

                    isFinal = IsDocumentFinal(document);
                    // Warns only when the caller asked for a writable copy but Word opened it
                    // read-only. The document must also be final or read-only recommended, and
                    // saved as a binary document or template.
                    if (readOnly == false && document.ReadOnly)
                        if (isFinal || document.ReadOnlyRecommended == true)
                            if (document.SaveFormat == (int)Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatDocument ||
								document.SaveFormat == (int)Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatTemplate)
                            {
                                MessageBox.Show(m_resManager.GetLocalizedString("Open ReadOnlyRecommended Message"),
                                                m_resManager.GetLocalizedString("PW MessageBox Title"),
                                                MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            }
                }
                catch (System.Runtime.InteropServices.COMException e)
                {
                    // Special case for this error code when no document is open at all. The file
                    // is handed to the shell to open with its associated program, and the
                    // integrator is not told to close it.
                    if (-2146823683 == e.ErrorCode && 0 == m_appDocuments.Count)
                    {
                        ScopesLogger.WriteWarnException(e, "WordEventsProcessor.OpenWordDocument, ErrorCode(-2146823683) on application.Documents.Open");

                        //open the word editor
                        Process wordEditorPrs = new Process();
                        wordEditorPrs.StartInfo.FileName = filePath;
                        wordEditorPrs.StartInfo.UseShellExecute = true;
                        wordEditorPrs.Start();

                        if (document != null)
                            Marshal.ReleaseComObject(document);
                        return;
                    }
                    // Any error code other than the three known ones is logged and rethrown to the
                    // caller.
                    if (UNSPECIFIED_ERROR_WORD != e.ErrorCode && WRONG_PASSW_ERROR_WORD != e.ErrorCode && CANCEL_PASSW_ERROR_WORD != e.ErrorCode)
                    {
					    ScopesLogger.WriteWarnException(e, "WordEventsProcessor.OpenWordDocument, rethrown exception on application.Documents.Open");
					    throw;
                    }

				    // A cancelled password prompt shows a localized message. A wrong password
				    // shows nothing extra, and any other known code shows the exception's own
				    // text. In all three cases the integrator is then told to close the file.
				    if (CANCEL_PASSW_ERROR_WORD == e.ErrorCode)
				    {
					    MessageBox.Show(m_resManager.GetLocalizedString("Could not open messagebox text"),
						            m_resManager.GetLocalizedString("PW MessageBox Title"),
						            MessageBoxButtons.OK, MessageBoxIcon.Warning);
				    }
				    else if (WRONG_PASSW_ERROR_WORD != e.ErrorCode)
					    MessageBox.Show(e.Message, e.Source, MessageBoxButtons.OK, MessageBoxIcon.Warning);

                    ScopesLogger.WriteWarnException(e, "WordEventsProcessor.OpenWordDocument, ComException on application.Documents.Open");
                    m_integrator.CloseDocument(filePath, (int)CloseFlags.NONE);

                    // document is non-null only if Open returned before a later call in the try
                    // block failed.
                    if (document != null)
                        Marshal.ReleaseComObject(document);
                    return;
                }
                catch (Exception e)
                {
                    ScopesLogger.WriteWarnException(e, "WordEventsProcessor.OpenWordDocument, Exception on application.Documents.Open");
                    MessageBox.Show(e.Message, e.Source, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
			    finally
			    {
				    m_application.DisplayAlerts = oldAlertsFlag;
			    }

                string fileNameForDSPLog;
                try
                {
                    // A COMException from DocumentOpened is only logged. The MRU update, ribbon
                    // refresh and processor notifications still run.
                    m_integrator.DocumentOpened(filePath, readOnly, out fileNameForDSPLog);
                    RecordFeature("open", filePath);
                }
			    catch (System.Runtime.InteropServices.COMException e)
			    {
                    ScopesLogger.WriteWarnException(e, "WordEventsProcessor.OpenWordDocument, ComException on integrator.DocumentOpened");
                }

                scopesLogger.ContextInfo("Document opened: " + filePath);

			    // add the document into the PW MRU list
			    AddDocumentToPWMRU(filePath, document.Name, document.ReadOnly);

			    UpdateRibbonCtls();
                foreach (PWOfficeAddIn.CustomEventsProcessorInt processor in CustomProcessors)
                    processor.OnDocumentOpened();

                // Drops this method's COM reference; the document stays open in Word.
                Marshal.ReleaseComObject(document);
            }
        }

        /// <summary>
        /// The insertion point is the selection range captured before the dialog runs. The control
        /// ID picks the dialog caption and the insertion kind. Insertion happens only when the
        /// dialog returns a non-empty file name and sets isInsertDocument.
        /// </summary>
        protected override void OnPWInsertDocument(Microsoft.Office.Core.IRibbonControl control, ref bool cancelDefault)
        {
            using (ScopesLogger scopesLogger = new ScopesLogger())
            {
                object range = m_application.Selection.Range;

                string fileName = "";
                bool isInsertDocument = false;

                string insertDlgCaption = m_resManager.GetLocalizedString(control.Id == "InsertPictureFromPW" 
                                                                          ? "Insert Picture dialog title"
                                                                          : "Insert Object dialog title");
                try
                {
                    m_integrator.EnableCurrThreadWindows(false);
                    m_integrator.InsertFileDlgEx(ref fileName, ref isInsertDocument, insertDlgCaption, ODMA_OPENDLG_NOOPENFROMDISK);
                }
                catch (Exception e)
                {
                    ScopesLogger.WriteErrorException(e, "WordEventsProcessor.OnPWInsertDocument, Exception on integrator.InsertFileDlgEx");
                    MessageBox.Show(m_resManager.GetLocalizedString("Insert operation failed"), insertDlgCaption,
                                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                    m_integrator.EnableCurrThreadWindows(true);
                }
                finally
                {
                    m_integrator.EnableCurrThreadWindows(true);
                }

                if (!string.IsNullOrEmpty(fileName) && isInsertDocument)
                {
                    scopesLogger.ContextInfo("Document inserting: " + fileName);

                    RecordFeature("insert", fileName);

                    object oFileName = fileName;
                    object oLinked = true;
                    object oFalse = false;
                    // By position, AddPicture gets LinkToFile false and SaveWithDocument true, so
                    // the picture is embedded. AddOLEObject gets LinkToFile false and
                    // DisplayAsIcon from oTrue, which holds false.
                    object oTrue = false;
                    object oMissing = System.Reflection.Missing.Value;

                    try
                    {
                        switch (control.Id)
                        {
                            case "InsertPictureFromPW":
                                m_application.ActiveDocument.InlineShapes.AddPicture(fileName, ref oFalse, ref oLinked, ref range);
                                break;
                            default:
                                m_application.ActiveDocument.InlineShapes.AddOLEObject(
                                    ref oMissing, ref oFileName, ref oFalse, ref oTrue, ref oMissing, ref oMissing, ref oMissing, ref range);
                                // Inserting an OLE object from a file can leave that file open in
                                // a Word window. Recording the lower-cased path lets TimerCallback
                                // close such a window on a later tick.
                                m_insertedDocuments.Add(fileName.ToLower());
                                break;
                        }
                        scopesLogger.ContextInfo("Document inserted: " + fileName);
                    }
                    catch (Exception e)
                    {
                        ScopesLogger.WriteErrorException(e, "WordEventsProcessor.OnPWInsertDocument, Exception on AddOLEObject");
                        MessageBox.Show(m_resManager.GetLocalizedString("Insert operation failed"), insertDlgCaption,
                                        MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
            }
		}

        /// <summary>
        /// When the only open document is the placeholder, this returns false, so the placeholder
        /// never counts as an integrated document. Otherwise it returns false with no active
        /// document, and asks the integrator about the active document's path in the remaining
        /// case.
        /// </summary>
        public override bool IsProjectWiseDocument()
        {
            using (new ScopesLogger())
            {
			    if (m_appDocuments.Count == 1 && m_placeholderName != "")
				    foreach (Document doc in m_application.Documents)
					    if (doc.FullName.ToLower() == m_placeholderName.ToLower())
                            return false;

			    if (0 == m_appDocuments.Count || null == m_application.ActiveDocument)
				    return false;

                return m_integrator.IsProjectWiseDocument(m_application.ActiveDocument.FullName);
            }
        }

		/// <summary>
		/// Insertion is allowed only when at least one document is open and one is active.
		/// </summary>
		protected override bool IsPossibleToInsertObject()
		{
            using (new ScopesLogger())
            {
			    if (0 == m_appDocuments.Count || null == m_application.ActiveDocument)
				    return false;

			    return true;
            }
		}

		/// <summary>
		/// Invalidating these four control IDs makes the ribbon call their callbacks again. When no
		/// ribbon is available, the title-block update and the custom processors are skipped as
		/// well.
		/// </summary>
		protected override void UpdateRibbonCtls()
		{
            using (new ScopesLogger())
            {
                IRibbonUI ribbon = m_parent.GetRibbonUI();
                if (null == ribbon)
                    return;

                ribbon.InvalidateControl("PWIntegrationSwitch");
                ribbon.InvalidateControl("PWDocumentProperties");
                ribbon.InvalidateControl("InsertPictureFromPW");
                ribbon.InvalidateControl("InsertObjectFromPW");

                m_parent.UpdateTitleblockRibbon();
                foreach (PWOfficeAddIn.CustomEventsProcessorInt processor in CustomProcessors)
                    processor.InvalidateRibbonCtls();
            }
		}

		/// <summary>
		/// ribbonID is not consulted; only the Word version selects the resource. "15.0…" gives
		/// Microsoft_Word_Document_15, "16.0…" gives Microsoft_Word_Document_16, and any other
		/// version gives the _14 name.
		/// </summary>
		public override string CustomRibbonUI(string ribbonID)
		{
            using (new ScopesLogger())
            {
                string xmlName = "Microsoft_Word_Document_14";
                if (m_application.Version.StartsWith("15.0"))
                    xmlName = "Microsoft_Word_Document_15";
                else
                if (m_application.Version.StartsWith("16.0"))
                    xmlName = "Microsoft_Word_Document_16";

			    return m_resManager.GetParsedString(xmlName);
            }
		}

        /// <summary>
        /// Runs all report queues once. It stops the timer on entry so a tick cannot overlap the
        /// work. The finally block restarts it unless Word is shutting down or all three queues are
        /// empty. Any exception is swallowed, so the timer keeps running and the work is retried.
        /// </summary>
        public override void TimerCallback(object source, EventArgs e)
        {
            using (new ScopesLogger())
            {
			    bool timerNeedsUpdate = true;

                try
                {
				    m_timer.Stop();

				    string windowFilepath = "";
				    // Reset all insched docs
				    Document docToClose = null;
				    // Closes at most one inserted-file document per tick, without saving. The path
				    // leaves m_insertedDocuments only if Close succeeded; a failed close is
				    // retried on the next tick.
				    foreach (Document doc in m_application.Documents)
				    {
					    string docName = doc.FullName.ToLower();
					    if (m_insertedDocuments.Contains(docName))
					    {
						    docToClose = doc;
						    windowFilepath = docName;
						    break;
					    }
				    }
				    if (null != docToClose)
				    {
					    try
					    {
						    object adoNotSaveChanges = false;
						    object amissing = System.Reflection.Missing.Value;
						    object amissing2 = System.Reflection.Missing.Value;
						    docToClose.Close(ref adoNotSaveChanges, ref amissing, ref amissing2);
						    m_insertedDocuments.Remove(windowFilepath);
					    }
					    catch{}
				    }

				    foreach (Document document in m_application.Documents)
				    {
					    // MicroStation 2004 Save Sync. Send document save notification when file is
					    // saved to disk.
					    for (int i = 0; i < m_documentsToReportSaved.Count; i++)
					    {
						    string fileName = m_documentsToReportSaved[i].fileName;
						    if (fileName.ToLower() == document.FullName.ToLower())
						    {
							    FileInfo fInfo = new FileInfo(fileName);
							    // Reports the save only when Word's Saved flag is set and the
							    // file's write time is later than the one recorded when the entry
							    // was queued. An entry whose file write has not landed yet stays
							    // queued. The break limits this to one report per document per
							    // tick.
							    if (document.Saved == true && fInfo.LastWriteTime > m_documentsToReportSaved[i].LastWriteTime)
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
						    if (fileName.ToLower() == document.FullName.ToLower())
						    {
                            	// A save-as entry is checked only when its document is the active
                            	// one and Word marks it saved.
                            	if (document.Saved == true && m_application.ActiveDocument.FullName == document.FullName)
                            	{
                                	if (EventsProcessor.IsWindowEnabled(m_documentsToReportSavedAs[i].hWnd)) // wait while the Save As window is closed
                                	{
                                    	// The original counts as released when there is no
                                    	// original path, or when opening it read-write fails with
                                    	// anything other than an IOException. An IOException keeps
                                    	// the entry waiting for the next tick. A successful open
                                    	// proves the original is free; the stream is closed
                                    	// straight away.
                                    	bool origReleased = string.IsNullOrEmpty(origFileName);
                                    	FileStream fStream = null;
                                    	if (!origReleased)
                                    	{
                                        	try
                                        	{
                                            	fStream = File.Open(
                                                            	origFileName,
                                                            	FileMode.Open,
                                                            	FileAccess.ReadWrite,
                                                            	FileShare.Read);
                                        	}
                                        	catch (IOException) { }
                                        	catch (Exception) { origReleased = true; }
                                    	}

                                    	if (fStream != null || origReleased)
                                    	{
                                        	if (fStream != null)
                                            	fStream.Close();
                                        	m_documentsToReportSavedAs.RemoveAt(i);
                                        	OnDocumentSavedAs(fileName, origFileName);
                                        	break;
                                    	}
                                	}
                            	}
						    }
                        }
                    }

				    for (int i = m_documentsToReportClosed.Count - 1; i >= 0; --i) // from the last: a report removes its entry
				    {
					    string fileName = m_documentsToReportClosed[i].fileName;

					    bool docIsStillOpen = false;
                        foreach (Document document in m_application.Documents)
					    {
						    if (fileName.ToLower() == document.FullName.ToLower())
						    {
							    docIsStillOpen = true;

							    try
							    {
								    if (m_application.ActiveDocument.FullName.ToLower() == document.FullName.ToLower())
								    {
									    // While the document is still open, the entry is judged
									    // only when that document is active and its recorded
									    // window is enabled again.
									    if (EventsProcessor.IsWindowEnabled(m_documentsToReportClosed[i].hWnd)) // wait until the current window is closed
									    {
										    // When savingToFS is set, the entry is replaced by one
										    // built from just the name and window handle and stays
										    // queued. It is judged again on a later tick.
										    if (m_documentsToReportClosed[i].savingToFS == true)
										    {
											    m_documentsToReportClosed[i] = new FileInformation(fileName, m_documentsToReportClosed[i].hWnd);
											    break;
										    }

										    bool stillSaving = false;
                                            foreach (FileInformation file in m_documentsToReportSaved)
                                                if (file.fileName == fileName)
												{
													stillSaving = true;
													break;
												}
                                            // While a save report for the same name is still
                                            // pending, this continue moves to the next open
                                            // document and leaves the close entry queued.
                                            if (stillSaving == true)
                                            {
                                                continue;
                                            }

										    // The document is still open and nothing is pending,
										    // so the entry is dropped without a close report.
										    m_documentsToReportClosed.RemoveAt(i);
									    }
								    }
							    }
							    catch (Exception ex)
							    {	// this exception occurs when close doc click "no" on a save prompt when the doc is new and Word randomly reorder
								    // the currently opened doc, because the algorithm rely on 'if a doc is newly opened it will be the active doc'.
								    // the result is the method won't findout if the doc has been closed so if x is clicked it won't open Save As window
								    // as the doc just closed is not the active doc. To fix, remove this closed doc from the queue so Save As window
								    // will be opened properly the next time the doc is closed and 'no' is clicked.

								    System.Diagnostics.Debug.WriteLine("@@@ DBG close doc violation. Exception: " + ex.Message);

								    m_documentsToReportClosed.RemoveAt(i);
								    break;
							    }

							    break;
						    }
					    }

					    // The document is no longer open in Word. If the file exists, an exclusive
					    // open tests whether it is still locked. An IOException keeps the entry
					    // for the next tick. Any other exception, a successful open, or a missing
					    // file leads to the close report.
					    if (!docIsStillOpen)
					    {
						    FileInfo fInfo = new FileInfo(fileName);
						    if (fInfo.Exists)	// fix for the doc may be deleted from file system.
						    {
							    try
							    {
								    FileStream fStream = fInfo.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None);
								    fStream.Close();
							    }
							    catch (IOException) { continue; }
							    catch (Exception ex)
							    {
								    System.Diagnostics.Debug.WriteLine(ex.Message);
								    m_documentsToReportClosed.RemoveAt(i);
								    OnDocumentClosed(fileName);
								    continue;
							    }
						    }

						    m_documentsToReportClosed.RemoveAt(i);
						    OnDocumentClosed(fileName);
					    }
				    }

				    // Rescheduling stops once all queues are empty or shutdown has begun; the
				    // return still passes through the finally block.
				    if (m_isAppShuttingDown ||
                        ( 0 == m_documentsToReportClosed.Count && 0 == m_documentsToReportSaved.Count && 0 == m_documentsToReportSavedAs.Count ))
				    {
					    timerNeedsUpdate = false;
					    return;
				    }
                }
                catch(Exception)
                {
                }
                finally
                {
                    if (timerNeedsUpdate)
                        m_timer.Start();
                }
            }
        }

				/// <summary>
				/// Queues a close report only for paths the integrator manages. It makes sure the
				/// placeholder document exists first, then starts the timer so TimerCallback picks
				/// up the entry.
				/// </summary>
				private void ClosePWDocument(string filepath, string windowtitle)
				{
            using (new ScopesLogger().ParamTrace("filepath", filepath))
            {
								if (m_integrator.IsProjectWiseDocument(filepath))
								{
											AddPWPlaceholderDoc();

											m_documentsToReportClosed.Add(new FileInformation(filepath, windowtitle, false));
											m_timer.Start();
								}
            }
				}

        /// <summary>
        /// Sets CommandHandling_Enabled and finds the Save As button by SAVEAS_ID on the "Menu Bar"
        /// command bar, searching nested controls because the last argument is true. It runs the
        /// button, then closes the backstage view.
        /// </summary>
        public override void ExecuteSaveAs()
        {
            using (new ScopesLogger())
            {
                CommandHandling_Enabled = true;
                CommandBar pMenuCmmdBar = m_application.CommandBars["Menu Bar"];
                CommandBarButton pSaveAs = (CommandBarButton)pMenuCmmdBar.FindControl(
                    MsoControlType.msoControlButton, SAVEAS_ID, System.Reflection.Missing.Value, System.Reflection.Missing.Value, true);
                pSaveAs.Execute();
                CloseBackstage();
            }
        }

        /// <summary>
        /// True when the active document has no saved folder (Path is empty) or is read-only; in
        /// either case Save is handled as Save As.
        /// </summary>
        public override bool UseIntegratedSaveAsInsteadSave
        {
            get
            {
                if (string.IsNullOrEmpty(m_application.ActiveDocument.Path) || m_application.ActiveDocument.ReadOnly)
                    return true;
                else
                    return false;
            }
        }

        /// <summary>
        /// For a read-only document it sends the Alt, F, A, Alt key sequence. Otherwise it lets
        /// Word's default command run. The result is true in both cases.
        /// </summary>
        public override bool ShowBackstageSaveAs(ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
            if (m_application.ActiveDocument.ReadOnly)
            {
                SendKeys.SendWait("%");
                SendKeys.SendWait("F");
                SendKeys.SendWait("A");
                SendKeys.SendWait("%");
            }
            else
                cancelDefault = false;

            return true;
            }
        }

        /// <summary>
        /// For versions starting with "16", it sends Escape to Word's main window, bringing that
        /// window forward first if another window has the focus. If Word already has the focus, it
        /// sends two Alt and Escape pairs instead. A zero main window handle means nothing is sent.
        /// Other versions get a single Escape.
        /// </summary>
        public override void CloseBackstage()
        {
            using (new ScopesLogger())
            {
            if (m_application.Version.StartsWith("16"))
            {
                var foregroundWindow = EventsProcessor.GetForegroundWindow();
                var currentWindow = Process.GetCurrentProcess().MainWindowHandle;

                if (IntPtr.Zero != currentWindow)
                {
			        if (foregroundWindow != currentWindow)
			        {
                        EventsProcessor.SetForegroundWindow(currentWindow);
                        SendKeys.Send("{ESC}");
                    }
                    else
                    {
                        SendKeys.SendWait("%");
                        SendKeys.Send("{ESC}");
                        SendKeys.SendWait("%");
                        SendKeys.Send("{ESC}");
                    }
                }
            }
            else
                SendKeys.Send("{ESC}");

            // SendKeys.Send only queues the keystrokes; DoEvents pumps messages so they are
            // handled before this method returns.
            System.Windows.Forms.Application.DoEvents();
            }
        }

        /// <summary>
        /// Returns null when the application or its command bars are unavailable.
        /// </summary>
        public CommandBar GetAppCommandBar()
        {
            if (null != m_application && null != m_application.CommandBars)
                return m_application.CommandBars["Menu Bar"];

            return null;
        }

		/// <summary>
		/// The timer stops itself first, so each start gives a single check. Word quits only when
		/// it is hidden, no integrated document is open, all report queues are empty and no
		/// document of any kind remains.
		/// </summary>
		private void DocumentsAutoCloseTimer_Tick(object sender, System.EventArgs e)
		{
			using (new ScopesLogger())
			{
				m_documentsAutoCloseTimer.Stop();

				if (null == m_application) //can happen, when add-in is being unloaded for example
					return;

				if (m_application.Visible) //do not close Word app if it has to be visible 
					return;

				if (IsAnyPWDocumentOpened()) //do not close Word app if at least one integrated document is opened 
					return;

				if (m_documentsToReportClosed.Count != 0 || m_documentsToReportSaved.Count != 0 || 0 != m_documentsToReportSavedAs.Count)
					return;

				if (m_application.Documents.Count > 0)//can happen if user checks in all documents in one document...
					return;                  

				m_application.Quit();
			}
		}
    }
}
