/*
 * Word's processor stores its handlers and the Ctrl+O shortcut in Initialize. It reports DMS saves
 * to the integrator later, through a timer, rather than inside Word's events. A plain save of a
 * DMS document is queued with its previous write time. A Save As runs the DMS dialog, saves with
 * SaveAs2 under a reentry flag, and is queued as well. Closing passes each document whose path is
 * not already closing on to ClosePWDocument.
 */
using System;
using System.IO;

namespace PWOfficeAddInImpl
{
    using Microsoft.Office.Interop.Word;

    partial class WordEventsProcessor
    {
        // a Word application only (else EventsProcessorInitializationException, and the next processor is tried)
        protected override void Initialize(object officeApplication, OfficeConnectorBase parent, object addInObject)
        {
            using (new ScopesLogger())
            {
                m_application = officeApplication as Application;
                if (null == m_application)
                    throw new EventsProcessorInitializationException("Could not cast officeApplication to Word.Application");
                base.Initialize(officeApplication, parent, addInObject);

                m_appEvents = m_application;
                m_appDocuments = m_application.Documents;
                m_documentBeforeSaveEventHandler = OnDocumentBeforeSave;
                m_documentBeforeCloseEventHandler = OnDocumentBeforeClose;
                m_windowActivateEventHandler = OnWindowActivate;
                m_quitEventHandler = OnQuit;
                m_keyboardHook = new OfficeKeyboardHook();
                // Only Ctrl+O is wired here; no save, save-as or close shortcut handler is set in
                // this method.
                m_openDocumentHandler = OnOpenShortcut;
                m_projectWiseMRUList = new ProjectWiseMRUList(ProjectWiseMRUList.MRUApplication.Word);
            }
        }

        // Ctrl+O: the DMS open dialog in place of Word's
        private bool OnOpenShortcut()
        {
            using (new ScopesLogger())
            {
                bool cancelDefault = false;
                OnDocumentOpen(null, ref cancelDefault);
                // The hook treats true as handled, so Ctrl+O reaches Word only when OnDocumentOpen
                // left cancelDefault false.
                return cancelDefault;
            }
        }

        // Word saves a DMS document itself: once it is written the timer hands it to the DMS (OnDocumentSaved).
        // Save As of a document goes through the DMS client's dialog while commands are hooked.
        private void OnDocumentBeforeSave(Document document, ref bool saveAsUI, ref bool cancel)
        {
            using (new ScopesLogger())
            {
                // SaveAs2 below raises this event again; the flag makes that nested call return at
                // once.
                if (m_bReenter)
                    return;
                string path = document.FullName;
                if (!saveAsUI)
                {
                    if (m_integrator.IsProjectWiseDocument(path))
                    {
                        // The path is queued with its write time from before the save, or
                        // DateTime.MinValue when no file exists yet, so that write time is on
                        // record when the timer later handles the entry.
                        m_documentsToReportSaved.Add(new FileInformation(path, File.Exists(path) ? File.GetLastWriteTime(path) : DateTime.MinValue));
                        m_timer.Start();
                    }
                    return;
                }
                // With command handling off, Save As goes on to Word's own dialog, since cancel is
                // left unchanged.
                if (!CommandHandling_Enabled)
                    return;

                // Word's own Save As is cancelled before the dialog opens, so if the user backs
                // out, nothing is saved.
                cancel = true;
                string[] extensions = WORD_SAVE_EXTENSIONS;
                // Each extension becomes its own description; for example, ".docx" becomes
                // "*.docx".
                string[] descriptions = Array.ConvertAll(extensions, e => "*" + e);
                uint formatIndex = FindCurrentSaveFormatIdx(path, document.Name, extensions);
                string newPath = path;
                bool cancelled;
                try
                {
                    m_integrator.EnableCurrThreadWindows(false);
                    m_integrator.SaveDocumentAsDlg2(document.Name, ref formatIndex, ref extensions, ref descriptions, ref newPath, out cancelled);
                }
                finally
                {
                    m_integrator.EnableCurrThreadWindows(true);
                }
                if (string.IsNullOrEmpty(newPath))
                    return;

                object fileName = newPath;
                // The chosen index picks the format by position; for example, index 2 matches
                // ".doc" in WORD_SAVE_EXTENSIONS.
                object fileFormat = WORD_SAVE_FORMATS[formatIndex];
                m_bReenter = true;
                try
                {
                    document.SaveAs2(ref fileName, ref fileFormat);
                }
                finally
                {
                    m_bReenter = false;
                }
                // The new path is queued with the window caption and the old path, to be reported
                // by the timer rather than here.
                m_documentsToReportSavedAs.Add(new FileInformation(newPath, document.ActiveWindow.Caption, false, path));
                m_timer.Start();
            }
        }

        // the file extensions of WORD_SAVE_FORMATS, in their order
        private static readonly string[] WORD_SAVE_EXTENSIONS =
            { ".docx", ".docm", ".doc", ".dotx", ".dotm", ".dot", ".pdf", ".xps", ".mht", ".rtf", ".txt", ".xml", ".xml", ".odt" };

        // closing a DMS document: reported to the DMS once Word has let it go (timer)
        private void OnDocumentBeforeClose(Document document, ref bool cancel)
        {
            using (new ScopesLogger())
            {
                // A path already in the closing set is skipped, so a close already under way is
                // not passed on again; cancel is never set, so Word goes on closing.
                if (m_documentsInClosingState.Contains(document.FullName))
                    return;
                ClosePWDocument(document.FullName, document.ActiveWindow.Caption);
            }
        }
    }
}
