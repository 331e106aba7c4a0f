/*
 * PowerPoint's processor attaches only the application's PresentationSave and PresentationClose
 * events, and does so in OnAddInStartupComplete rather than in Initialize. Release detaches them
 * before dropping the application. Opening goes through the integrator's dialog or an ODMA id and
 * ends in OpenPresentation, which tells the integrator, records the feature and adds an MRU entry.
 * PowerPoint performs the save itself, and its save event hands DMS documents to the integrator.
 * The ribbon controls are invalidated after each of these steps.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace PWOfficeAddInImpl
{
    /// <summary>
    /// PowerPoint's events processor: presentations opened from and saved to the DMS through the integrator, as the
    /// other processors do for their applications.
    /// </summary>
    class PowerPointEventsProcessor : EventsProcessor
    {
        /// <summary>
        /// Set by Initialize only when the cast succeeds; EnableEvents does nothing while it is
        /// null.
        /// </summary>
        private PowerPoint.Application m_application = null;
        /// <summary>
        /// Created once in Initialize, so EnableEvents removes exactly the delegate instances it
        /// added.
        /// </summary>
        private PowerPoint.EApplication_PresentationSaveEventHandler m_presentationSaveEventHandler = null;
        private PowerPoint.EApplication_PresentationCloseEventHandler m_presentationCloseEventHandler = null;

        public PowerPointEventsProcessor()
        {
            m_applicationID = "PW MS PowerPoint";
        }

        protected override void Initialize(object officeApplication, OfficeConnectorBase parent, object addInObject)
        {
            using (new ScopesLogger())
            {
                m_application = officeApplication as PowerPoint.Application;
                if (null == m_application)
                    throw new EventsProcessorInitializationException("Could not cast officeApplication to PowerPoint.Application");
                // No event is attached here; the handlers wait for OnAddInStartupComplete.
                base.Initialize(officeApplication, parent, addInObject);
                m_presentationSaveEventHandler = OnPresentationSave;
                m_presentationCloseEventHandler = OnPresentationClose;
                m_projectWiseMRUList = new ProjectWiseMRUList(ProjectWiseMRUList.MRUApplication.PowerPoint);
            }
        }

        public override void OnAddInStartupComplete()
        {
            using (new ScopesLogger())
            {
                EnableEvents(true);
            }
        }

        protected override void EnableEvents(bool state)
        {
            using (new ScopesLogger())
            {
                if (null == m_application)
                    return;
                // Removing the handlers first means repeated EnableEvents(true) calls never attach
                // a handler twice, and EnableEvents(false) leaves none attached.
                m_application.PresentationSave -= m_presentationSaveEventHandler;
                m_application.PresentationClose -= m_presentationCloseEventHandler;
                // The handlers go back on only when asked and when neither this processor's
                // DMS-off flag nor the general one is set; with either flag set, the call acts as
                // a disable.
                if (state && !m_DMSOFF && !m_generalDMSOFF)
                {
                    m_application.PresentationSave += m_presentationSaveEventHandler;
                    m_application.PresentationClose += m_presentationCloseEventHandler;
                }
            }
        }

        public override void Release()
        {
            using (new ScopesLogger())
            {
                // This has to run before m_application is cleared. EnableEvents returns early on a
                // null application, so the handlers would stay attached.
                EnableEvents(false);
                m_application = null;
                base.Release();
            }
        }

        // PowerPoint has saved the presentation: a DMS document goes back to the DMS
        private void OnPresentationSave(PowerPoint.Presentation presentation)
        {
            using (new ScopesLogger())
            {
                // Non-DMS presentations are left alone, but the ribbon is refreshed after every
                // save.
                if (m_integrator.IsProjectWiseDocument(presentation.FullName))
                    m_integrator.SaveDocument(presentation.FullName);
                UpdateRibbonCtls();
            }
        }

        private void OnPresentationClose(PowerPoint.Presentation presentation)
        {
            using (new ScopesLogger())
            {
                // Only DMS presentations are reported closed, with no close flags; the ribbon is
                // refreshed either way.
                if (m_integrator.IsProjectWiseDocument(presentation.FullName))
                    m_integrator.CloseDocument(presentation.FullName, (int)CloseFlags.NONE);
                UpdateRibbonCtls();
            }
        }

        public override void OnDocumentOpen(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                string filePath = null;
                bool readOnly = false;
                try
                {
                    // The add-in's windows on this thread are disabled while the DMS dialog is up;
                    // the finally block turns them back on even if the dialog throws.
                    m_integrator.EnableCurrThreadWindows(false);
                    m_integrator.OpenDocumentDlg(ref filePath, ref readOnly, ref cancelDefault);
                }
                finally
                {
                    m_integrator.EnableCurrThreadWindows(true);
                }

                // The presentation is opened only when the dialog took over the command and
                // returned a path; with cancelDefault false, the ribbon's default open is not
                // cancelled.
                if (cancelDefault && filePath != null)
                    OpenPresentation(filePath, readOnly);
            }
        }

        // PowerPoint saves; its PresentationSave event hands the file on to the DMS
        public override void OnDocumentSave(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                cancelDefault = false;
            }
        }

        protected override void OnDocumentProperties(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                try
                {
                    m_integrator.EnableCurrThreadWindows(false);
                    m_integrator.PropertiesDlg(m_application.ActivePresentation.FullName, out cancelDefault);
                }
                finally
                {
                    m_integrator.EnableCurrThreadWindows(true);
                }
            }
        }

        public override void Open(string odmaId, bool readOnly, bool byDDE = false)
        {
            using (new ScopesLogger().ParamTrace("odmaId", odmaId))
            {
                string filePath;
                try
                {
                    // A COMException from the integrator is logged and the open is dropped; a null
                    // or empty path also opens nothing.
                    m_integrator.OpenDocument(odmaId, out filePath, ref readOnly);
                }
                catch (COMException e)
                {
                    ScopesLogger.WriteWarnException(e, "PowerPointEventsProcessor.Open, ComException on integrator.OpenDocument");
                    return;
                }
                if (!string.IsNullOrEmpty(filePath))
                    OpenPresentation(filePath, readOnly);
            }
        }

        private void OpenPresentation(string filePath, bool readOnly)
        {
            using (new ScopesLogger().ParamTrace("filePath", filePath))
            {
                // The arguments after the path are ReadOnly, Untitled (false) and WithWindow
                // (true), so the presentation opens in a window under its own name.
                PowerPoint.Presentation presentation = m_application.Presentations.Open(filePath,
                    readOnly ? MsoTriState.msoTrue : MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue);
                string odmaId;
                // The integrator is told only after PowerPoint has opened the file; the odma id it
                // hands back is not used here.
                m_integrator.DocumentOpened(filePath, readOnly, out odmaId);
                RecordFeature("open", filePath);
                // The MRU entry records the read-only state PowerPoint reports for the open
                // presentation, not the one that was requested.
                AddDocumentToPWMRU(filePath, presentation.Name, presentation.ReadOnly == MsoTriState.msoTrue);
                UpdateRibbonCtls();
            }
        }

        public override bool IsAnyPWDocumentOpened()
        {
            using (new ScopesLogger())
            {
                // The loop stops at the first presentation the integrator knows as a DMS document;
                // with no presentations open, the result is false.
                foreach (PowerPoint.Presentation presentation in m_application.Presentations)
                    if (m_integrator.IsProjectWiseDocument(presentation.FullName))
                        return true;
                return false;
            }
        }

        public override bool IsProjectWiseDocument()
        {
            using (new ScopesLogger())
            {
                // The count is checked first so ActivePresentation is not read when nothing is
                // open.
                if (0 == m_application.Presentations.Count || null == m_application.ActivePresentation)
                    return false;
                return m_integrator.IsProjectWiseDocument(m_application.ActivePresentation.FullName);
            }
        }

        protected override void UpdateRibbonCtls()
        {
            using (new ScopesLogger())
            {
                IRibbonUI ribbon = m_parent.GetRibbonUI();
                if (null == ribbon)
                    return;
                // Invalidating these two control ids makes the ribbon query their state again;
                // when there is no ribbon yet, there is nothing to refresh.
                ribbon.InvalidateControl("PWIntegrationSwitch");
                ribbon.InvalidateControl("PWDocumentProperties");
                m_parent.UpdateTitleblockRibbon();
            }
        }

        public override string CustomRibbonUI(string ribbonID)
        {
            using (new ScopesLogger())
            {
                // ribbonID is not used; the markup resource is chosen by appending the
                // application's Version to a fixed prefix.
                return m_resManager.GetParsedString("Microsoft_PowerPoint_Presentation_" + Version);
            }
        }
    }
}
