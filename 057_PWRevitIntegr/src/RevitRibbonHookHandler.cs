/*
 * Redirects Revit ribbon, quick access toolbar and application menu commands to this plugin when
 * their ids are known to CommandsRegistry. SetHook walks the current UI tree and sets
 * CommandHandler to this object on matching items. It also subscribes to menu-opening and
 * collection-change events, so recent documents, tabs and panels that appear later are hooked too.
 * Execute runs the registered CommandBase with RevitPlugin.Instance.CommandInProgress raised, or
 * forwards the call to the RibbonGenericHandler stored in m_oOldHandler. CanExecute refuses while
 * a command runs, while open/close events are suppressed, or while the Revit window is locked.
 * DetachHandler undoes only the menu-opening subscription.
 */
using System;
using System.Windows.Input;
using UIFramework;
using Autodesk.Windows;
using System.Collections.Specialized;

namespace PWRevitIntegr
{
    /// <summary>
    /// The ribbon calls CanExecute and Execute with the clicked item as the parameter, as the cast
    /// in Execute expects.
    /// </summary>
    public class RevitRibbonHookHandler : ICommand
    {
        private EventHandler<EventArgs> m_pMenuShowHandler; // handler subscribed to autoCAD R&M bar opening event.
        private NotifyCollectionChangedEventHandler m_pRibbonChangedHandler;    // called when collection changed
        private NotifyCollectionChangedEventHandler m_pRibbonTabChangedHandler; // called when collection changed
        /// <summary>
        /// This is a fresh RibbonGenericHandler built in the constructor, not the handler each item
        /// had before hooking. Every fallback, whether for unknown ids or with integration
        /// disabled, goes through it.
        /// </summary>
        private RibbonGenericHandler m_oOldHandler; // previous ribbon handler is stored here

        /// <summary>
        /// The three delegates are created once and stored, so the same delegate objects are
        /// attached at every subscription and can be removed again, as DetachHandler does for the
        /// menu handler.
        /// </summary>
        public RevitRibbonHookHandler()
        {
            m_oOldHandler = new RibbonGenericHandler();
            m_pMenuShowHandler = new EventHandler<EventArgs>(MenuShow);
            m_pRibbonChangedHandler = new NotifyCollectionChangedEventHandler(onRibbonChanged);
            m_pRibbonTabChangedHandler = new NotifyCollectionChangedEventHandler(onRibbonTabChanged);
        }

        #region ICommand Members

        /// <summary>
        /// The two cheap flag checks run first. GetRevitWndHandler is called next, before
        /// IsRevitWndLocked is read, and its return value is discarded.
        /// </summary>
        public unsafe bool CanExecute(object parameter)
        {
            if (RevitPlugin.Instance.CommandInProgress ||
                RevitPlugin.Instance.DoNotPerformOpenCloseEvents)
                return false;

            RevitPlugin.Instance.GetRevitWndHandler();
            if (RevitGlobals.IsRevitWndLocked)
                return false;

            // When nothing here blocks the command, its availability is whatever the generic
            // handler reports.
            return m_oOldHandler.CanExecute(parameter);
        }

        // Revit executes the command
        public void Execute(object parameter)
        {
            // With integration disabled, every click is forwarded unchanged, even for ids that
            // CommandsRegistry knows.
            if (false == DS.DocStorage.Instance.IntegrationEnabled)
            {
                m_oOldHandler.Execute(parameter);
            }
            else
            {
                // The parameter must be a RibbonCommandItem. Any other type throws
                // InvalidCastException, and null makes reading Id throw NullReferenceException.
                RibbonItem rbItem = (RibbonCommandItem)parameter;
                string sCommandId = rbItem.Id;

                // we know this command
                if (CommandsRegistry.HasCommand(sCommandId))
                {
                    CommandBase cCommand = CommandsRegistry.GetCommand(sCommandId);
                    DS.Logger.WriteTrace("CMD STARTED: " + cCommand.GetType().Name);
                    // While the flag is true, CanExecute returns false and MenuShow closes the
                    // application menu, so no second command can start. The finally block clears
                    // the flag even if the command throws. In that case the exception propagates
                    // and "CMD ENDED" is not logged.
                    RevitPlugin.Instance.CommandInProgress = true;
                    try
                    {
                        cCommand.Execute();
                    }
                    finally
                    {
                        RevitPlugin.Instance.CommandInProgress = false;
                    }
                    DS.Logger.WriteTrace("CMD ENDED: " + cCommand.GetType().Name);
                }
                else
                {
                    // This is the fallback for an exact RibbonButton whose own Id is not
                    // registered but whose Tag is a ControlHelperExtension carrying a registered
                    // CommandId.
                    if (parameter.GetType() == typeof(RibbonButton))
                    {
                        RibbonButton oButton = (RibbonButton)parameter;
                        if (null != oButton.Tag)
                        {
                            if (typeof(ControlHelperExtension) == oButton.Tag.GetType())
                            {
                                ControlHelperExtension chltpr = (ControlHelperExtension)oButton.Tag;

                                if (CommandsRegistry.HasCommand(chltpr.CommandId))
                                {
                                    CommandBase cBase = CommandsRegistry.GetCommand(chltpr.CommandId);
                                    DS.Logger.WriteTrace("CMD STARTED: " + cBase.GetType().Name);
                                    RevitPlugin.Instance.CommandInProgress = true;
                                    try
                                    {
                                        cBase.Execute();
                                    }
                                    finally
                                    {
                                        RevitPlugin.Instance.CommandInProgress = false;
                                    }
                                    DS.Logger.WriteTrace("CMD ENDED: " + cBase.GetType().Name);

                                    // Only this tag-based path refreshes the ribbon state
                                    // afterwards. The direct-id path above does not call it.
                                    RevitUI.ValidateRibbonState();
                                    // Returning here keeps the click from also reaching the
                                    // generic handler below.
                                    return;
                                }
                            }
                        }
                    }
                    // handle Recent Docs. This is some kind of workaround, because
                    // AutoCAD sets a custom handler for these items. 
                    if (parameter.GetType() != typeof(RibbonButton) &&
                        sCommandId.StartsWith("ID_FILE_MRU", StringComparison.OrdinalIgnoreCase))
                    {
                        RevitPlugin.Instance.CommandInProgress = true;
                        RevitPlugin.Instance.OpenFromDiskOrRecentListStarted = true;
                        try
                        {
                            m_oOldHandler.Execute(parameter);
                        }
                        finally
                        {
                            RevitPlugin.Instance.OpenFromDiskOrRecentListStarted = false;
                            RevitPlugin.Instance.CommandInProgress = false;
                        }
                    }
                    else
                        m_oOldHandler.Execute(parameter);
                }
            }
        }

        public event EventHandler CanExecuteChanged;

        #endregion

        #region Methods

        /// <summary>
        /// Hooks the UI in this order: the menu-opening event, the quick access toolbar, the
        /// application menu, the ribbon tabs, the contextual tab sets and the options button.
        /// Calling it more than once adds the same handlers to each event again, so each later
        /// change would be processed once per call.
        /// </summary>
        public void SetHook()
        {
            ComponentManager.ApplicationMenu.Opening += m_pMenuShowHandler;

            // Quick access items are matched by their tag's CommandId, not their own Id. Items
            // without a ControlHelperExtension tag are skipped.
            foreach (RibbonItem rb in ComponentManager.QuickAccessToolBar.StandardCommands)
            {
                if (null == rb.Tag)
                    continue;

                if (rb.Tag.GetType() != typeof(ControlHelperExtension))
                    continue;

                if (CommandsRegistry.HasCommand(((ControlHelperExtension)rb.Tag).CommandId))
                {
                    ((RibbonCommandItem)rb).CommandHandler = this;
                }
            }

            RibbonItemCollection pRIC = RevitApplicationMenu.AppMenuContent.Items;
            
            for (int I = 0; I < pRIC.Count; ++I)
            {
                if (typeof(ApplicationMenuItem) == pRIC[I].GetType())
                {
                    ApplicationMenuItem pAMI = (ApplicationMenuItem)pRIC[I];
                    
                    // Items at positions 0, 1 and 7 get this handler whether or not their id is
                    // registered. The choice depends only on position, so a different menu order
                    // would hook different entries. Execute forwards unknown ids, so these items
                    // still reach the generic handler.
                    switch (I)
                    {
                        case 0:
                        case 1:
                        case 7:
                            {
                                ((RibbonCommandItem)pAMI).CommandHandler = this;
                            }
                            break;
                    }
                    // Every application menu item is also searched recursively for registered leaf
                    // ids, including the three positions hooked just above.
                    ProcessMenuItem(pAMI);
                }
            }

            RibbonTabCollection Tabs = RevitRibbonControl.RibbonControl.Tabs;
            ProcessRibbonTabs(Tabs);

            ContextualTabs ctxTabst = new ContextualTabs();
            // Contextual tab sets are handled the same way as the main tabs and receive the same
            // collection-change subscription.
            ProcessRibbonTabs(ContextualTabs.TabSets);
            
            // The options button is hooked without a registry check whenever it exists. A null
            // button is skipped.
            RibbonCommandItem pRCI =  ComponentManager.ApplicationMenu.OptionsButton;
            if (null != pRCI)
            {
                pRCI.CommandHandler = this;
            }
        }

        /// <summary>
        /// Only the menu-opening subscription is removed. The tab and panel collection
        /// subscriptions and every CommandHandler that was assigned stay in place.
        /// </summary>
        public void DetachHandler()
        {
            ComponentManager.ApplicationMenu.Opening -= m_pMenuShowHandler;
        }

        #region Ribbon Tab Processing

        /// <summary>
        /// The tabs present now are processed first. The subscription then lets onRibbonChanged
        /// handle tabs added later.
        /// </summary>
        public void ProcessRibbonTabs(RibbonTabCollection pRTC)
        {
            for (int I = 0; I < pRTC.Count; ++I)
            {
                ProcessRibbonTab(pRTC[I]);
            }
            pRTC.CollectionChanged += m_pRibbonChangedHandler;
        }

        #region ProcessMenuItem

        /// <summary>
        /// Only leaf items, those with no children, are matched by their own Id. Parents are never
        /// hooked themselves. Only children whose exact type is ApplicationMenuItem are descended
        /// into. For example, a submenu with two leaf entries leaves the submenu untouched and
        /// checks both entries.
        /// </summary>
        private void ProcessMenuItem(ApplicationMenuItem oItem)
        {
            if (oItem.Items.Count > 0)
            {
                for (int I = 0; I < oItem.Items.Count; ++I)
                {
                    if (typeof(ApplicationMenuItem) == oItem.Items[I].GetType())
                    {
                        ApplicationMenuItem pAMI = (ApplicationMenuItem)oItem.Items[I];
                        ProcessMenuItem(pAMI);
                    }
                }
            }
            else
            {
                if (CommandsRegistry.HasCommand(oItem.Id))
                {
                    ((RibbonCommandItem)oItem).CommandHandler = this;
                }
            }
        }

        #endregion // ProcessMenuItem

        #region MenuShow

        /// <summary>
        /// If a command is running, the menu is closed at once and nothing else happens. Otherwise,
        /// on each opening, the recent-document entries present at that moment whose tag CommandId
        /// starts with "ID_FILE_MRU" get this handler. Execute then reaches them through its
        /// recent-list branch.
        /// </summary>
        private void MenuShow(object sender, EventArgs e)
        {
            if (RevitPlugin.Instance.CommandInProgress)
            {
                ComponentManager.ApplicationMenu.IsOpen = false;
                return;
            }
            foreach (RibbonItem oItem in ComponentManager.ApplicationMenu.MenuContent.RecentDocuments)
            {
                if (null == oItem.Tag)
                    continue;

                if (oItem.Tag.GetType() != typeof(ControlHelperExtension))
                    continue;

                if (((ControlHelperExtension)oItem.Tag).CommandId.StartsWith ("ID_FILE_MRU", StringComparison.OrdinalIgnoreCase))
                {
                    ((RibbonCommandItem)oItem).CommandHandler = this;
                }
            }
        }
        #endregion // MenuShow

        #region ProcessSplitButtonItems

        /// <summary>
        /// Any exception from hooking the split button itself is swallowed, so its child items are
        /// still processed. Only children whose exact type is RibbonButton are checked, by their
        /// own Id.
        /// </summary>
        private void ProcessSplitButtonItems(RibbonSplitButton oRSB)
        {
            try
            {
                ProcessRibbonItem(oRSB);
            }
            catch (Exception) { }// may be in this context.

            for (int I = 0; I < oRSB.Items.Count; ++I)
            {
                if (oRSB.Items[I].GetType() == typeof(RibbonButton))
                {
                    RibbonCommandItem floatingItem = (RibbonCommandItem)oRSB.Items[I];
                    if (CommandsRegistry.HasCommand(floatingItem.Id))
                    {
                        floatingItem.CommandHandler = this;
                    }
                }
            }
        }
        #endregion // ProcessSplitButtonItems

        #region ProcessRibbonItem

        /// <summary>
        /// Items whose Id is not registered keep whatever handler they already had.
        /// </summary>
        private void ProcessRibbonItem(RibbonCommandItem oInputItem)
        {
            if (CommandsRegistry.HasCommand(oInputItem.Id))
            {
                oInputItem.CommandHandler = this;
            }
        }
        #endregion // ProcessRibbonItem

        #region ProcessListButtonItems

        /// <summary>
        /// This mirrors ProcessSplitButtonItems, except that the children checked are exact
        /// RibbonToggleButtons.
        /// </summary>
        private void ProcessListButtonItems(RibbonListButton oRLB)
        {
            try
            {
                ProcessRibbonItem(oRLB);
            }
            catch (Exception) { }// may be in this context.

            for (int I = 0; I < oRLB.Items.Count; ++I)
            {
                if (typeof(RibbonToggleButton) == oRLB.Items[I].GetType())
                {
                    RibbonCommandItem floatingItem = (RibbonCommandItem)oRLB.Items[I];
                    if (CommandsRegistry.HasCommand(floatingItem.Id))
                    {
                        floatingItem.CommandHandler = this;
                    }
                }
            }
        }
        #endregion // ProcessListButtonItems

        #region onRibbonChanged

        /// <summary>
        /// Only Add actions are handled, and removals or resets are ignored. The loop runs from
        /// NewStartingIndex to the end of the collection, not just over the new items. For example,
        /// with five tabs and one added at index 3, the tabs at indices 3 and 4 are processed. Only
        /// items whose exact type is RvtRibbonTab or RibbonTab are taken.
        /// </summary>
        private void onRibbonChanged(object pRibbonTabCollecton, NotifyCollectionChangedEventArgs pArgs)
        {
            if (NotifyCollectionChangedAction.Add == pArgs.Action)
            {
                RibbonTabCollection pRibTC = (RibbonTabCollection)pRibbonTabCollecton;
                for (int I = pArgs.NewStartingIndex; I < pRibTC.Count; ++I)
                {
                    if ((typeof(RvtRibbonTab) == pRibTC[I].GetType()) || (typeof(RibbonTab) == pRibTC[I].GetType()))
                    {
                        ProcessRibbonTab(pRibTC[I]);
                    }
                }
            }
        }
        #endregion // onRibbonChanged

        #region onRibbonTabChanged
        /// <summary>
        /// This is the panel-level counterpart of onRibbonChanged. It uses the same Add-only rule
        /// and the same loop from NewStartingIndex to the end, and it takes exact RvtRibbonPanel or
        /// RibbonPanel types.
        /// </summary>
        private void onRibbonTabChanged(object pRibbonPanelCollecton, NotifyCollectionChangedEventArgs pArgs)
        {
            if (NotifyCollectionChangedAction.Add == pArgs.Action)
            {
                RibbonPanelCollection pRibPC = (RibbonPanelCollection)pRibbonPanelCollecton;
                for (int I = pArgs.NewStartingIndex; I < pRibPC.Count; ++I)
                {
                    if ((typeof(RvtRibbonPanel) == pRibPC[I].GetType()) || (typeof(RibbonPanel) == pRibPC[I].GetType()))
                    {
                        ProcessRibbonPanel(pRibPC[I]);
                    }
                }
            }
        }
        #endregion // onRibbonTabChanged



        /// <summary>
        /// The panels present now are processed, then the panel collection is subscribed so
        /// onRibbonTabChanged handles panels added later.
        /// </summary>
        private void ProcessRibbonTab(RibbonTab pRT)
        {
            RibbonPanelCollection PanelCol = pRT.Panels;
            for (int I = 0; I < PanelCol.Count; ++I)
            {
                ProcessRibbonPanel(PanelCol[I]);
            }
            PanelCol.CollectionChanged += m_pRibbonTabChangedHandler;
        }

        #region ProcessRibbonPanel
        /// <summary>
        /// Walks the panel's Source.Items one level deep. Row panels and fold panels have their
        /// buttons and split buttons checked. Top-level split buttons, buttons and checklist
        /// buttons are handled directly. Items nested deeper inside row or fold panels are not
        /// visited. Every check compares exact types, so derived types are skipped.
        /// </summary>
        private void ProcessRibbonPanel(RibbonPanel oRP)
        {
            for (int I = 0; I < oRP.Source.Items.Count; ++I)
            {
                if (oRP.Source.Items[I].GetType() == typeof(RibbonRowPanel))
                {
                    RibbonRowPanel oRowPanel = (RibbonRowPanel)oRP.Source.Items[I];
                    for (int J = 0 ; J < oRowPanel.Items.Count ; J++)
                    {
                        if (oRowPanel.Items[J].GetType() == typeof(RibbonButton))
                        {
                            RibbonCommandItem oButtonItem = (RibbonCommandItem)oRowPanel.Items[J];
                            
                            if (CommandsRegistry.HasCommand(oButtonItem.Id))
                            {
                                oButtonItem.CommandHandler = this;
                            }
                        }
                        if (oRowPanel.Items[J].GetType() == typeof(RibbonSplitButton))
                        {
                            ProcessSplitButtonItems((RibbonSplitButton)oRowPanel.Items[J]);
                        }
                    }
                }
                if (oRP.Source.Items[I].GetType() == typeof(RibbonFoldPanel))
                {
                    RibbonFoldPanel oRFP = (RibbonFoldPanel)oRP.Source.Items[I];
                    for (int J = 0; J < oRFP.Items.Count; J++)
                    {
                        if (oRFP.Items[J].GetType() == typeof(RibbonButton))
                        {
                            RibbonCommandItem oButtonItem = (RibbonCommandItem)oRFP.Items[J];

                            if (CommandsRegistry.HasCommand(oButtonItem.Id))
                            {
                                oButtonItem.CommandHandler = this;
                            }
                        }
                        if (oRFP.Items[J].GetType() == typeof(RibbonSplitButton))
                        {
                            ProcessSplitButtonItems((RibbonSplitButton)oRFP.Items[J]);
                        }
                    }
                }
                if (oRP.Source.Items[I].GetType() == typeof(RibbonSplitButton))
                {
                    ProcessSplitButtonItems((RibbonSplitButton)oRP.Source.Items[I]);
                }

                if (oRP.Source.Items[I].GetType() == typeof(RibbonButton))
                {
                    RibbonCommandItem oButtonItem = (RibbonCommandItem)oRP.Source.Items[I];
                    
                    if (CommandsRegistry.HasCommand(oButtonItem.Id))
                    {
                        oButtonItem.CommandHandler = this;
                    }
                }
                // The exact RibbonChecklistButton type is tested, but the item is cast to
                // RibbonListButton. ProcessListButtonItems then hooks the checklist button itself
                // and its toggle-button children.
                if (oRP.Source.Items[I].GetType() == typeof(RibbonChecklistButton))
                {
                    ProcessListButtonItems((RibbonListButton)oRP.Source.Items[I]);
                }
            }
        }
        #endregion // ProcessRibbonPanel
        #endregion // Ribbon Tab Processing

        #endregion // Methods

    }
}
