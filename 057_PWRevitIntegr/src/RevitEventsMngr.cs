/*
 * Attaches the plugin's handlers to Revit application, document, file, view and UI events and
 * detaches them again. AddEventHandlers creates each delegate, stores it in a field and subscribes
 * it; RemoveEventHandlers unsubscribes those same stored instances, so the two calls must be
 * paired. UI-level events (closing, dialog boxes, views, idling) come from GetEventsInfoEx,
 * database-level ones from GetEventsInfo. The idling delegate is created but not attached here;
 * IdlingDelegate hands it out, and RevitIdlingHandler detaches it after running once. Disposing
 * performs no cleanup, so detaching must go through RemoveEventHandlers.
 */
using Autodesk.Revit;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using PwdiProject.PWRevitDocStorage2018;
using DS;

namespace PWRevitIntegr
{
    public partial class RevitEventsMngr : System.IDisposable
    {
        /// <summary>
        /// Each delegate is kept in a field because removal with -= needs the same instance that
        /// was added; a newly created delegate would not match in RemoveEventHandlers.
        /// </summary>
        System.EventHandler<Autodesk.Revit.UI.Events.ApplicationClosingEventArgs> m_pApplicationClosingDelegate;
        System.EventHandler<Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs> m_pDialogBoxShowingDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.DocumentClosedEventArgs> m_pDocumentClosedDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.DocumentClosingEventArgs> m_pDocumentClosingDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.DocumentCreatedEventArgs> m_pDocumentCreatedDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.DocumentCreatingEventArgs> m_pDocumentCreatingDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.DocumentOpenedEventArgs> m_pDocumentOpenedDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.DocumentOpeningEventArgs> m_pDocumentOpeningDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.DocumentPrintedEventArgs> m_pDocumentPrintedDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.DocumentPrintingEventArgs> m_pDocumentPrintingDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.DocumentSavedEventArgs> m_pDocumentSavedDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.DocumentSavingEventArgs> m_pDocumentSavingDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.DocumentSavedAsEventArgs> m_pDocumentSavedAsDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.DocumentSavingAsEventArgs> m_pDocumentSavingAsDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.DocumentSynchronizedWithCentralEventArgs> m_pDocumentSynchronizedWithCentralDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.DocumentSynchronizingWithCentralEventArgs> m_pDocumentSynchronizingWithCentralDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.FileExportedEventArgs> m_pFileExportedDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.FileExportingEventArgs> m_pFileExportingDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.FileImportedEventArgs> m_pFileImportedDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.FileImportingEventArgs> m_pFileImportingDelegate;
        /// <summary>
        /// Never assigned a handler here; AddEventHandlers sets it to null, which
        /// RemoveEventHandlers checks before removing.
        /// </summary>
        System.EventHandler<Autodesk.Revit.UI.Events.ViewActivatedEventArgs> m_pViewActivatedDelegate;
        System.EventHandler<Autodesk.Revit.UI.Events.ViewActivatingEventArgs> m_pViewActivatingDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.ViewPrintedEventArgs> m_pViewPrintedDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.ViewPrintingEventArgs> m_pViewPrintingDelegate;
        /// <summary>
        /// Created in AddEventHandlers but not subscribed there; exposed through IdlingDelegate so
        /// the same instance can be added to Idling and later removed by RevitIdlingHandler.
        /// </summary>
        System.EventHandler<Autodesk.Revit.UI.Events.IdlingEventArgs> m_pRevitIdlingDelegate;
        System.EventHandler<Autodesk.Revit.DB.Events.ApplicationInitializedEventArgs> m_pApplicationInitializedDelegate;

        /// <summary>
        /// Always returns 0. For the two listed dialog codes it sets IsCommandFailed to true; any
        /// other code leaves that flag unchanged, and the method never resets it to false.
        /// </summary>
        private int ProcessAnyErrorMessages(string sDlgCode)
        {
            if ("TaskDialog_Worksets_Errors" == sDlgCode || "TaskDialog_Cannot_Find_Central_Model" == sDlgCode)
                RevitPlugin.Instance.IsCommandFailed = true;

            return 0;
        }

        /// <summary>
        /// Runs as a one-shot job: while no document is recorded in DocumentWhereReferenceChanged2
        /// it does nothing and stays attached, so it is checked again on every idle call.
        /// </summary>
        private void RevitIdlingHandler(object sender, Autodesk.Revit.UI.Events.IdlingEventArgs e)
        {
            if (null != RevitPlugin.Instance.DocumentWhereReferenceChanged2)
            {
                // Detaches first so that the prompt and dialog below cannot start a second run on
                // a later idle call.
                RevitPlugin.Instance.GetEventsInfoEx().Idling -= m_pRevitIdlingDelegate;
                // Asks the recorded document to reload its references with false passed to
                // AskReloadReferences, then shows the changed references it returns.
                RevitPlugin.Instance.ShowChangedReferences(RevitPlugin.Instance.DocumentWhereReferenceChanged2.AskReloadReferences(false));
                // Cleared after the dialog so any later run finds nothing to process.
                RevitPlugin.Instance.DocumentWhereReferenceChanged2 = null;
            }
        }


        public RevitEventsMngr()
        {
        }

        /// <summary>
        /// The body is empty, so Dispose detaches no handlers and frees nothing;
        /// RemoveEventHandlers has to be called separately before the object is dropped.
        /// </summary>
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
        {
        }

        /// <summary>
        /// Subscribes every handler stored in the fields, except ViewActivated and Idling. Calling
        /// it a second time without RemoveEventHandlers replaces the stored delegates, and the
        /// earlier ones could then no longer be removed through this class.
        /// </summary>
        public void AddEventHandlers()
        {
            // ApplicationClosing and DialogBoxShowing are UI events, so they come from
            // GetEventsInfoEx rather than GetEventsInfo.
            m_pApplicationClosingDelegate = new System.EventHandler<Autodesk.Revit.UI.Events.ApplicationClosingEventArgs>(ApplicationClosingHandler);
            RevitPlugin.Instance.GetEventsInfoEx().ApplicationClosing += m_pApplicationClosingDelegate;
            m_pDialogBoxShowingDelegate = new System.EventHandler<Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs>(DialogBoxShowingHandler);
            RevitPlugin.Instance.GetEventsInfoEx().DialogBoxShowing += m_pDialogBoxShowingDelegate;
            m_pDocumentClosedDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.DocumentClosedEventArgs>(DocumentClosedHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentClosed += m_pDocumentClosedDelegate;
            m_pDocumentClosingDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.DocumentClosingEventArgs>(DocumentClosingHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentClosing += m_pDocumentClosingDelegate;
            m_pDocumentCreatedDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.DocumentCreatedEventArgs>(DocumentCreatedHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentCreated += m_pDocumentCreatedDelegate;
            m_pDocumentCreatingDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.DocumentCreatingEventArgs>(DocumentCreatingHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentCreating += m_pDocumentCreatingDelegate;
            m_pDocumentOpeningDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.DocumentOpeningEventArgs>(DocumentOpeningHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentOpening += m_pDocumentOpeningDelegate;
            m_pDocumentPrintedDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.DocumentPrintedEventArgs>(DocumentPrintedHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentPrinted += m_pDocumentPrintedDelegate;
            m_pDocumentPrintingDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.DocumentPrintingEventArgs>(DocumentPrintingHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentPrinting += m_pDocumentPrintingDelegate;
            m_pDocumentSavingDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.DocumentSavingEventArgs>(DocumentSavingHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentSaving += m_pDocumentSavingDelegate;
            m_pDocumentSavedAsDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.DocumentSavedAsEventArgs>(DocumentSavedAsHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentSavedAs += m_pDocumentSavedAsDelegate;
            m_pDocumentSavingAsDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.DocumentSavingAsEventArgs>(DocumentSavingAsHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentSavingAs += m_pDocumentSavingAsDelegate;
            m_pDocumentSynchronizedWithCentralDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.DocumentSynchronizedWithCentralEventArgs>(DocumentSynchronizedWithCentralHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentSynchronizedWithCentral += m_pDocumentSynchronizedWithCentralDelegate;
            m_pDocumentSynchronizingWithCentralDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.DocumentSynchronizingWithCentralEventArgs>(DocumentSynchronizingWithCentralHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentSynchronizingWithCentral += m_pDocumentSynchronizingWithCentralDelegate;
            m_pFileExportedDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.FileExportedEventArgs>(FileExportedHandler);
            RevitPlugin.Instance.GetEventsInfo().FileExported += m_pFileExportedDelegate;
            m_pFileExportingDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.FileExportingEventArgs>(FileExportingHandler);
            RevitPlugin.Instance.GetEventsInfo().FileExporting += m_pFileExportingDelegate;
            m_pFileImportedDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.FileImportedEventArgs>(FileImportedHandler);
            RevitPlugin.Instance.GetEventsInfo().FileImported += m_pFileImportedDelegate;
            m_pFileImportingDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.FileImportingEventArgs>(FileImportingHandler);
            RevitPlugin.Instance.GetEventsInfo().FileImporting += m_pFileImportingDelegate;
            // ViewActivated is deliberately left unsubscribed; only ViewActivating is attached.
            m_pViewActivatedDelegate = null;
            m_pViewActivatingDelegate = new System.EventHandler<Autodesk.Revit.UI.Events.ViewActivatingEventArgs>(ViewActivatingHandler);
            RevitPlugin.Instance.GetEventsInfoEx().ViewActivating += m_pViewActivatingDelegate;
            m_pViewPrintedDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.ViewPrintedEventArgs>(ViewPrintedHandler);
            RevitPlugin.Instance.GetEventsInfo().ViewPrinted += m_pViewPrintedDelegate;
            m_pViewPrintingDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.ViewPrintingEventArgs>(ViewPrintingHandler);
            RevitPlugin.Instance.GetEventsInfo().ViewPrinting += m_pViewPrintingDelegate;
            m_pDocumentOpenedDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.DocumentOpenedEventArgs>(DocumentOpenedHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentOpened += m_pDocumentOpenedDelegate;
            m_pDocumentSavedDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.DocumentSavedEventArgs>(DocumentSavedHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentSaved += m_pDocumentSavedDelegate;
            // Only created here: the delegate is not added to Idling, so RevitIdlingHandler runs
            // only once some caller attaches the instance returned by IdlingDelegate.
            m_pRevitIdlingDelegate = new System.EventHandler<Autodesk.Revit.UI.Events.IdlingEventArgs>(RevitIdlingHandler);
            m_pApplicationInitializedDelegate = new System.EventHandler<Autodesk.Revit.DB.Events.ApplicationInitializedEventArgs>(ApplicationInitializedHandler);
            RevitPlugin.Instance.GetEventsInfo().ApplicationInitialized += m_pApplicationInitializedDelegate;
        }

        /// <summary>
        /// Unsubscribes each stored delegate from the same event source it was added to, so the Ex
        /// and non-Ex calls here must mirror AddEventHandlers.
        /// </summary>
        public void RemoveEventHandlers()
        {
            RevitPlugin.Instance.GetEventsInfoEx().ApplicationClosing -= m_pApplicationClosingDelegate;
            RevitPlugin.Instance.GetEventsInfoEx().DialogBoxShowing -= m_pDialogBoxShowingDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentClosed -= m_pDocumentClosedDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentClosing -= m_pDocumentClosingDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentCreated -= m_pDocumentCreatedDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentCreating -= m_pDocumentCreatingDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentOpening -= m_pDocumentOpeningDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentPrinted -= m_pDocumentPrintedDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentPrinting -= m_pDocumentPrintingDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentSaving -= m_pDocumentSavingDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentSavedAs -= m_pDocumentSavedAsDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentSavingAs -= m_pDocumentSavingAsDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentSynchronizedWithCentral -= m_pDocumentSynchronizedWithCentralDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentSynchronizingWithCentral -= m_pDocumentSynchronizingWithCentralDelegate;
            RevitPlugin.Instance.GetEventsInfo().FileExported -= m_pFileExportedDelegate;
            RevitPlugin.Instance.GetEventsInfo().FileExporting -= m_pFileExportingDelegate;
            RevitPlugin.Instance.GetEventsInfo().FileImported -= m_pFileImportedDelegate;
            RevitPlugin.Instance.GetEventsInfo().FileImporting -= m_pFileImportingDelegate;
            
            // Guarded because m_pViewActivatedDelegate stays null after AddEventHandlers.
            if (null != m_pViewActivatedDelegate)
                RevitPlugin.Instance.GetEventsInfoEx().ViewActivated -= m_pViewActivatedDelegate;

            RevitPlugin.Instance.GetEventsInfoEx().ViewActivating -= m_pViewActivatingDelegate;
            RevitPlugin.Instance.GetEventsInfo().ViewPrinted -= m_pViewPrintedDelegate;
            RevitPlugin.Instance.GetEventsInfo().ViewPrinting -= m_pViewPrintingDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentOpened -= m_pDocumentOpenedDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentSaved -= m_pDocumentSavedDelegate;
            // The idling delegate is not removed here; RevitIdlingHandler removes it from Idling
            // when it runs.
            RevitPlugin.Instance.GetEventsInfo().ApplicationInitialized -= m_pApplicationInitializedDelegate;
        }


        /// <summary>
        /// Returns the single stored idling delegate, so adding and removing it use the same
        /// instance; null until AddEventHandlers has run.
        /// </summary>
        public System.EventHandler<Autodesk.Revit.UI.Events.IdlingEventArgs> IdlingDelegate
        {
            get
            {
                return m_pRevitIdlingDelegate;
            }
        }

        /// <summary>
        /// Calls the disposing overload with true and tells the garbage collector not to run a
        /// finalizer for this object.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            System.GC.SuppressFinalize(this);
        }


    }

}
