/*
 * Initialize for the Excel, Visio and Project processors follows one order. It casts the
 * application first, then runs the base initialization, then stores each event and shortcut
 * handler in a field, and calls EnableEvents(true) last, once every handler exists. Excel alone
 * also builds its timers and attaches WorkbookDeactivate directly on the application here.
 */
using Excel = Microsoft.Office.Interop.Excel;
using Visio = Microsoft.Office.Interop.Visio;
using MSProject = Microsoft.Office.Interop.MSProject;

namespace PWOfficeAddInImpl
{
    // The processors' start: each takes its own application only (else EventsProcessorInitializationException, and
    // CreateEventsProcessor tries the next one), then hooks the application's events and the keyboard shortcuts.

    partial class ExcelEventsProcessor
    {
        protected override void Initialize(object officeApplication, OfficeConnectorBase parent, object addInObject)
        {
            using (new ScopesLogger())
            {
                // The cast comes before base.Initialize, so none of the shared base state is set
                // up for an application this processor rejects.
                m_application = officeApplication as Excel.Application;
                if (null == m_application)
                    throw new EventsProcessorInitializationException("Could not cast officeApplication to Excel.Application");
                base.Initialize(officeApplication, parent, addInObject);
                m_version = m_application.Version;
                InitFileOPenMenuButton();

                // Each handler is created once and kept in a field, so one delegate instance is
                // available both to subscribe and, later, to unsubscribe.
                m_workbookBeforeSaveEventHandler = OnDocumentBeforeSave;
                m_workbookBeforeCloseEventHandler = OnDocumentBeforeClose;
                m_windowActivateEventHandler = OnWindowActivate;
                // Activating a workbook only refreshes the ribbon; the workbook argument is
                // ignored.
                m_workbookActivateEventHandler = workbook => UpdateRibbonCtls();
                m_workbookDeactivateEventHandler = WorkbookDeactivate;
                m_keyboardHook = new OfficeKeyboardHook();
                m_openDocumentHandler = () => Shortcut(OnDocumentOpen);
                m_saveDocumentHandler = () => Shortcut(OnDocumentSave);
                // Save As always reports the shortcut as handled, so the hook never lets F12 reach
                // Excel; open, save and close pass their result through Shortcut instead.
                m_saveasDocumentHandler = () => { ExecuteSaveAs(); return true; };
                m_closeDocumentHandler = () => Shortcut(OnDocumentClose);
                m_projectWiseMRUList = new ProjectWiseMRUList(ProjectWiseMRUList.MRUApplication.Excel);

                // Only the UI update timer and the OLE temporary-document collector start here;
                // the auto-close and DDE-open timers get their Tick handlers but stay stopped.
                m_uiUpdateTimer = new System.Windows.Forms.Timer { Interval = UI_UPDATE_PERIOD };
                m_uiUpdateTimer.Tick += UiUpdateTimer_Tick;
                m_uiUpdateTimer.Start();
                m_documentsAutoCloseTimer = new System.Windows.Forms.Timer { Interval = DOCUMENTS_AUTOCLOSE_PERIOD };
                m_documentsAutoCloseTimer.Tick += DocumentsAutoCloseTimer_Tick;
                m_DDEdocumentOpenTimer = new System.Windows.Forms.Timer { Interval = DDE_OPEN_DELAY_PERIOD };
                m_DDEdocumentOpenTimer.Tick += DocumentDDEOpenTimer_Tick;
                m_oleTmpDocCollectorTimer = new System.Windows.Forms.Timer { Interval = OLE_TMPDOC_COLLECTOR_PERIOD };
                m_oleTmpDocCollectorTimer.Tick += OLETmpDocCollectorTimerCallback;
                m_oleTmpDocCollectorTimer.Start();
                m_application.WorkbookDeactivate += m_workbookDeactivateEventHandler;
                EnableEvents(true);
            }
        }
    }

    partial class VisioEventsProcessor
    {
        protected override void Initialize(object officeApplication, OfficeConnectorBase parent, object addInObject)
        {
            using (new ScopesLogger())
            {
                // Same cast-first order as Excel; Visio reads no version and sets no close
                // shortcut here, but adds a before-save-as handler.
                m_application = officeApplication as Visio.Application;
                if (null == m_application)
                    throw new EventsProcessorInitializationException("Could not cast officeApplication to Visio.Application");
                base.Initialize(officeApplication, parent, addInObject);

                m_documentBeforeSaveEventHandler = OnDocumentBeforeSave;
                m_documentBeforeCloseEventHandler = OnDocumentBeforeClose;
                m_windowActivateEventHandler = OnWindowActivate;
                m_documentBeforeSaveAsEventHandler = OnDocumentBeforeSaveAs;
                m_keyboardHook = new OfficeKeyboardHook();
                m_openDocumentHandler = () => Shortcut(OnDocumentOpen);
                m_saveDocumentHandler = () => Shortcut(OnDocumentSave);
                m_saveAsDocumentHandler = () => { ExecuteSaveAs(); return true; };
                m_projectWiseMRUList = new ProjectWiseMRUList(ProjectWiseMRUList.MRUApplication.Visio);
                EnableEvents(true);
            }
        }
    }

    partial class MSProjectEventsProcessor
    {
        protected override void Initialize(object officeApplication, OfficeConnectorBase parent, object addInObject)
        {
            using (new ScopesLogger())
            {
                // Project, like Excel, records its version, and it also stores a handler for the
                // application's before-close event before EnableEvents(true) runs.
                m_application = officeApplication as MSProject.Application;
                if (null == m_application)
                    throw new EventsProcessorInitializationException("Could not cast officeApplication to MSProject.Application");
                base.Initialize(officeApplication, parent, addInObject);
                m_version = m_application.Version;

                m_documentBeforeSaveEventHandler = OnDocumentBeforeSave;
                m_documentBeforeCloseEventHandler = OnDocumentBeforeClose;
                m_windowActivateEventHandler = OnWindowActivate;
                m_applicationBeforeCloseEventHandler = OnApplicationBeforeClose;
                m_keyboardHook = new OfficeKeyboardHook();
                m_openDocumentHandler = () => Shortcut(OnDocumentOpen);
                m_saveDocumentHandler = () => Shortcut(OnDocumentSave);
                m_saveAsDocumentHandler = () => { ExecuteSaveAs(); return true; };
                m_projectWiseMRUList = new ProjectWiseMRUList(ProjectWiseMRUList.MRUApplication.MSProject);
                EnableEvents(true);
            }
        }
    }
}
