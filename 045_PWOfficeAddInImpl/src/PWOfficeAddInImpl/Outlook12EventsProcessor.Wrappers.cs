/*
 * Outlook integration follows windows. Initialize subscribes to the inspector and explorer
 * collections and wraps each explorer already open, and Release detaches those two subscriptions.
 * Each wrapper removes its own handlers when its window closes. Outlook 12 wrappers add buttons to
 * the explorer's Standard command bar and announce their closing through an event. Outlook 14
 * explorer wrappers track selection changes and stay in a static list until their explorer closes.
 */
using System.Collections.Generic;
using System.Reflection;
using Microsoft.Office.Core;
using Outlook = Microsoft.Office.Interop.Outlook;

namespace PWOfficeAddInImpl
{
    internal partial class Outlook12EventsProcessor
    {
        // an Outlook of the processor's versions only (else EventsProcessorInitializationException); follows its
        // inspector and explorer windows, the ones already open too
        protected override void Initialize(object officeApplication, OfficeConnectorBase parent, object addInObject)
        {
            using (new ScopesLogger())
            {
                InitializeApplication(officeApplication);
                base.Initialize(officeApplication, parent, addInObject);
                // The collections are kept in fields so Release can detach from the same objects
                // it subscribed to.
                m_inspectors = m_application.Inspectors;
                m_inspectors.NewInspector += OnNewInspector;
                m_explorers = m_application.Explorers;
                m_explorers.NewExplorer += OnNewExplorer;
                // NewExplorer fires only for explorers opened later, so the ones already open are
                // passed through the same handler by hand.
                foreach (Outlook.Explorer explorer in m_explorers)
                    OnNewExplorer(explorer);
            }
        }

        public override void Release()
        {
            using (new ScopesLogger())
            {
                // The null checks cover a Release that follows an Initialize which threw before
                // the collections were stored. Handlers are removed before the fields are cleared,
                // and base.Release runs last.
                if (null != m_inspectors)
                    m_inspectors.NewInspector -= OnNewInspector;
                if (null != m_explorers)
                    m_explorers.NewExplorer -= OnNewExplorer;
                m_inspectors = null;
                m_explorers = null;
                base.Release();
            }
        }

        public partial class OutlookInspectorWrapper
        {
            // follows the inspector until it closes
            public OutlookInspectorWrapper(Outlook.InspectorClass inspector)
            {
                using (new ScopesLogger())
                {
                    m_inspector = inspector;
                    m_inspector.InspectorEvents_10_Event_Activate += OnActivateInspector;
                    m_inspector.InspectorEvents_10_Event_Close += OnCloseInspector;
                }
            }

            private void OnCloseInspector()
            {
                using (new ScopesLogger())
                {
                    // Both handlers are removed before eventCloseInspector is raised, so the
                    // wrapper gets no further events. It passes itself so the listener knows which
                    // wrapper closed.
                    m_inspector.InspectorEvents_10_Event_Activate -= OnActivateInspector;
                    m_inspector.InspectorEvents_10_Event_Close -= OnCloseInspector;
                    if (null != eventCloseInspector)
                        eventCloseInspector(this);
                }
            }
        }

        private partial class OutlookExplorerWrapper
        {
            // puts the "save attachments" and "save as" buttons on the explorer's standard toolbar and follows the
            // explorer until it closes
            public OutlookExplorerWrapper(Outlook.ExplorerClass explorer, ResourceManager resManager)
            {
                using (new ScopesLogger())
                {
                    m_explorer = explorer;
                    vtMissing = Missing.Value;
                    m_explorer.ExplorerEvents_10_Event_Close += OnCloseExplorer;

                    // Close is hooked before the toolbar lookup. An explorer with no CommandBars
                    // or no Standard bar still gets OnCloseExplorer, which is why that method
                    // checks each button for null.
                    CommandBar toolbar = null == m_explorer.CommandBars ? null : m_explorer.CommandBars["Standard"];
                    if (null == toolbar)
                        return;
                    // The last argument of Controls.Add makes the button temporary, so Office does
                    // not keep it on the toolbar after the session.
                    m_saveAttachmentsButton = (CommandBarButton)toolbar.Controls.Add(MsoControlType.msoControlButton, vtMissing, vtMissing, vtMissing, true);
                    m_saveAttachmentsButton.Caption = resManager.GetLocalizedString("Save Message Attachment dialog title");
                    m_saveAttachmentsButton.Click += OnSaveAttachmentsClick;
                    // The save-as button is created only while m_saveAsButton is null; its Click
                    // handler is attached whether the button was just created or already there.
                    if (null == m_saveAsButton)
                    {
                        m_saveAsButton = (CommandBarButton)toolbar.Controls.Add(MsoControlType.msoControlButton, vtMissing, vtMissing, vtMissing, true);
                        m_saveAsButton.Caption = resManager.GetLocalizedString("Save Message Text dialog title");
                    }
                    m_saveAsButton.Click += OnSaveAsClick;
                }
            }

            private void OnCloseExplorer()
            {
                using (new ScopesLogger())
                {
                    m_explorer.ExplorerEvents_10_Event_Close -= OnCloseExplorer;
                    if (null != m_saveAttachmentsButton)
                        m_saveAttachmentsButton.Click -= OnSaveAttachmentsClick;
                    if (null != m_saveAsButton)
                        m_saveAsButton.Click -= OnSaveAsClick;
                    if (null != eventCloseExplorer)
                        eventCloseExplorer(this);
                }
            }
        }
    }

    internal partial class Outlook14EventsProcessor
    {
        private partial class OutlookExplorerWrapper
        {
            // the ribbon's buttons follow the explorer's selection; the wrapper lives until its explorer closes
            public OutlookExplorerWrapper(Outlook.ExplorerClass explorer, OfficeConnectorBase connector)
            {
                using (new ScopesLogger())
                {
                    m_explorer = explorer;
                    m_connector = connector;
                    m_explorer.SelectionChange += OnSelectionChange;
                    m_explorer.ExplorerEvents_10_Event_Close += OnCloseExplorer;
                    // The static list keeps the wrapper reachable while its explorer is open;
                    // OnCloseExplorer removes it after detaching both handlers.
                    s_explorerWrappers.Add(this);
                }
            }

            private void OnCloseExplorer()
            {
                using (new ScopesLogger())
                {
                    m_explorer.SelectionChange -= OnSelectionChange;
                    m_explorer.ExplorerEvents_10_Event_Close -= OnCloseExplorer;
                    s_explorerWrappers.Remove(this);
                }
            }
        }
    }
}
