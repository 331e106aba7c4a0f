/*
 * Intercepts Revit ribbon, quick access toolbar and application menu commands by making this
 * object the CommandHandler of every item whose id is found in CommandsRegistry. Execute then runs
 * the registered CommandBase or forwards the call to a RibbonGenericHandler. SetHook walks the
 * existing UI once and subscribes to the tab and panel collections, so tabs and panels added later
 * are hooked by onRibbonChanged and onRibbonTabChanged. MenuShow hooks the recent-document items
 * each time the application menu opens. RevitPlugin.Instance.CommandInProgress is the shared
 * state: it is set while a command runs, and then CanExecute returns false and the application
 * menu is closed as soon as it opens.
 */
using DocumentStorage;
using System;
using System.Collections.Specialized;
using UIFramework;
using Autodesk.Windows;
using System.Windows.Input;

namespace PWRevitIntegr
{
    /// <summary>
    /// Hooks the Revit ribbon, quick access toolbar and application menu commands.
    /// Commands registered in the CommandsRegistry are executed by the plugin,
    /// all others are passed to the original Revit handler.
    /// </summary>
    public class RevitRibbonHookHandler : ICommand
    {
        #region Data Members

        ///<summary>
        ///The handler to initial the loading menu
        ///</summary>
        EventHandler<EventArgs> m_pMenuShowHandler = null;

        ///<summary>
        ///The handler to deal with the reload ribbon event
        ///</summary>
        NotifyCollectionChangedEventHandler m_pRibbonChangedHandler = null;

        ///<summary>
        ///The handler to deal with the reload ribbon tab event
        ///</summary>
        NotifyCollectionChangedEventHandler m_pRibbonTabChangedHandler = null;

        /// <summary>
        /// Revit's default handler, created once in the constructor; every call this class does not
        /// run itself (CanExecute, unregistered ids, integration disabled) is forwarded to it.
        /// </summary>
        private RibbonGenericHandler m_oOldHandler;

        #endregion

        #region Constractor

        /// <summary>
        ///The constructor
        /// </summary>
        public RevitRibbonHookHandler()
        {
            m_oOldHandler = new RibbonGenericHandler();

            // Kept in fields so DetachHandler can remove the same Opening delegate that SetHook
            // added, and so every collection subscription shares one delegate per event.
            m_pMenuShowHandler = new EventHandler<EventArgs>(MenuShow);
            m_pRibbonChangedHandler = new NotifyCollectionChangedEventHandler(onRibbonChanged);
            m_pRibbonTabChangedHandler = new NotifyCollectionChangedEventHandler(onRibbonTabChanged);
        }
        #endregion

        #region ICommand Members

        /// <summary>
        /// experiment result showed this method will be triggered
        /// in following cases:
        /// 1. Revit launched
        /// 2. press on revit External Tools tab
        /// 3. when reload ribbons
        /// </summary>
        /// <param name="parameter">this parameter contains the command</param>
        /// <returns>false while a plugin command is in progress, otherwise the result of the original handler</returns>
        public bool CanExecute(Object parameter)
        {
            // While a plugin command or a recent-file open is running, every item hooked to this
            // handler reports itself disabled, so no second command can start through them.
            if (RevitPlugin.Instance.CommandInProgress)
                return false;

            return m_oOldHandler.CanExecute(parameter);
        }

        /// <summary>
        /// Execute the command by id
        /// </summary>
        /// <param name="parameter">The parameter corresponds to ribbon item(menu or button), which we are going to execute</param>
        public void Execute(Object parameter)
        {
            // With integration off, every call is forwarded unchanged, including ids that are in
            // CommandsRegistry.
            if( !DocumentStorage.DocStorage.Instance.IntegrationEnabled)
            {
                m_oOldHandler.Execute(parameter);
                return;
            }            

            // The parameter must be a RibbonCommandItem, or this cast throws InvalidCastException;
            // its Id is used for the first registry lookup and for the recent-file prefix check
            // below.
            string sId = ((RibbonItem)(RibbonCommandItem)parameter).Id;

            if (CommandsRegistry.HasCommand(sId))
            {
                CommandBase execCmd = CommandsRegistry.GetCommand(sId);
                DocumentStorage.Logger.WriteTrace("CMD STARTED: " + execCmd.GetType().Name);
                // The flag is cleared in finally, so an exception from the command still
                // re-enables the hooked items; the exception then propagates and the CMD ENDED
                // trace is not written.
                RevitPlugin.Instance.CommandInProgress = true;
                try { execCmd.Execute(); }
                finally { RevitPlugin.Instance.CommandInProgress = false; }
                DocumentStorage.Logger.WriteTrace("CMD ENDED: " + execCmd.GetType().Name);   
                return;
            }


            // Second lookup, used when the item's own Id is not registered: an item of exactly
            // type RibbonButton (subclasses fail this GetType test) whose Tag is a
            // ControlHelperExtension is matched by the CommandId stored in that Tag. This is the
            // same key SetHook uses for quick access toolbar items.
            if (parameter.GetType() == typeof(RibbonButton))
            {
                RibbonButton but = (RibbonButton)parameter;
                if (but.Tag != null && but.Tag.GetType() == typeof(ControlHelperExtension))
                {
                    ControlHelperExtension helper = (ControlHelperExtension)but.Tag;

                    if (CommandsRegistry.HasCommand(helper.CommandId))
                    {
                        CommandBase execCmd = CommandsRegistry.GetCommand(helper.CommandId);
                        DocumentStorage.Logger.WriteTrace("CMD STARTED: " + execCmd.GetType().Name);
                        RevitPlugin.Instance.CommandInProgress = true;
                        try { execCmd.Execute(); }
                        finally { RevitPlugin.Instance.CommandInProgress = false; }
                        DocumentStorage.Logger.WriteTrace("CMD ENDED: " + execCmd.GetType().Name);   
                        // Only this Tag-matched path calls RevitUI.ValidateRibbonState after the
                        // command has finished.
                        RevitUI.ValidateRibbonState();
                        return;
                    }
                }
            }
            else if (sId.StartsWith("ID_FILE_MRU", StringComparison.OrdinalIgnoreCase))
            {
                // Recent-document items hooked by MenuShow reach this point; the prefix test
                // ignores case. This branch is taken only when the parameter is not exactly a
                // RibbonButton. Revit still opens the file itself, but both flags are set around
                // the call, so other code can tell that the open came from the recent list and
                // CanExecute blocks other hooked items meanwhile.
                RevitPlugin.Instance.CommandInProgress = true;
                RevitPlugin.Instance.OpenFromDiskOrRecentListStarted = true;
                m_oOldHandler.Execute(parameter);
                RevitPlugin.Instance.OpenFromDiskOrRecentListStarted = false;
                RevitPlugin.Instance.CommandInProgress = false;
                return;
            }

            // Any remaining case, such as a RibbonButton whose Tag carries no registered
            // CommandId, is handled by Revit's default handler.
            m_oOldHandler.Execute(parameter);
        }

        /// <summary>
        /// Required by ICommand; nothing in this class raises it.
        /// </summary>
        public event EventHandler CanExecuteChanged;

        #endregion


        #region public Methods
        /// <summary>
        /// Installs every hook, in this order: the application menu Opening event, quick access
        /// toolbar items, application menu items, ribbon tabs, contextual tab sets and the options
        /// button. Each call subscribes to the events again, so a second call would make every
        /// change handler run twice per change.
        /// </summary>
        public void SetHook()
        {
            //add event to listen to the menu appearance event.
            ComponentManager.ApplicationMenu.Opening += m_pMenuShowHandler;

            //hook events of quick access toolbar commands
            foreach (RibbonItem item in ComponentManager.QuickAccessToolBar.StandardCommands)
            {
                // Toolbar items are matched by the CommandId in their ControlHelperExtension Tag,
                // not by their Id; items without such a Tag keep their handler.
                if (null != item.Tag && item.Tag.GetType() == typeof(ControlHelperExtension))
                {
                    if (CommandsRegistry.HasCommand(((ControlHelperExtension)item.Tag).CommandId))
                        ((RibbonCommandItem)item).CommandHandler = this;
                }
            }



            //modify the application menu content
            //hook the events
            RibbonItemCollection pRIC = RevitApplicationMenu.AppMenuContent.Items;
            for (int idx = 0; idx < pRIC.Count; idx++)
            {
                // Only top-level entries of exactly type ApplicationMenuItem are considered;
                // entries of other types are left untouched.
                if (typeof(ApplicationMenuItem) == pRIC[idx].GetType())
                {
                    ApplicationMenuItem pItem = (ApplicationMenuItem)pRIC[idx];
                    // Top-level entries at positions 0, 1 and 7 get this handler whether or not
                    // their id is registered. Execute forwards unregistered ids to the original
                    // handler, so these entries still behave as before when the plugin has no
                    // matching command.
                    switch (idx)
                    {
                        case (0):
                        case (1):
                        case (7):
                            //for the first three items new, open, save in Revit file menu, 
                            //if we want to hook them, the command id should tie to the right one
                            //if leave the commandid as: ID_ITEM00001, the event will not be raised
                            pItem.CommandHandler = this;
                            break;
                    }
                    // Runs for every ApplicationMenuItem, including positions 0, 1 and 7, so
                    // registered leaf items below them are hooked as well.
                    ProcessMenuItem(pItem);
                }
            }

            //hook the events or ribbon tab and panel
            RibbonTabCollection pRTC = RevitRibbonControl.RibbonControl.Tabs;
            ProcessRibbonTabs(pRTC);

            //hook the events for the context tab sets
            ContextualTabs pCTab = new ContextualTabs();
            // Contextual tab sets are read from the static TabSets collection and are handled like
            // the normal tabs, including the change subscriptions.
            ProcessRibbonTabs(ContextualTabs.TabSets);


            //hook events of options button
            RibbonCommandItem option = ComponentManager.ApplicationMenu.OptionsButton;
            // The options button may be null; when it exists, it is hooked without a registry
            // check, and Execute forwards its id unless that id is registered.
            if (null != option)
                option.CommandHandler = this;
        }

        /// <summary>
        /// Removes only the Opening subscription; CommandHandler assignments and the collection
        /// change subscriptions made by SetHook remain in place.
        /// </summary>
        public void DetachHandler()
        {
            // unhook the ApplicationMenu opening event.
            ComponentManager.ApplicationMenu.Opening -= m_pMenuShowHandler;
        }

        /// <summary>
        /// Iterate the ribbon tabs, hook the commands of the panels they contain
        /// and listen to changes of the tabs and panels
        /// </summary>
        public void     ProcessRibbonTabs(RibbonTabCollection pRTC)
        {
            // For each tab, the existing panels are hooked first, and then the panel collection is
            // watched so that later panels reach onRibbonTabChanged. Unlike onRibbonChanged, this
            // loop does not filter tabs by type.
            for (int idx = 0; idx < pRTC.Count; idx++)
            {
                RibbonPanelCollection pRPC = pRTC[idx].Panels;
                for (int idRP = 0; idRP < pRPC.Count; idRP++)
                {
                    ProcessRibbonPanel(pRPC[idRP]);
                }
                pRPC.CollectionChanged += m_pRibbonTabChangedHandler;
            }

            // Tabs added to this collection later reach onRibbonChanged.
            pRTC.CollectionChanged += m_pRibbonChangedHandler;
        }

        #endregion

        #region private Methods

        /// <summary>
        /// Iterator the item, if the child is still a item, we go 
        /// deeper until there is only standard items, then hook the 
        /// handler to the standard item
        /// </summary>
        /// <param name="oItem">The item, usually ApplicationMenuItem</param>
        private  void    ProcessMenuItem(ApplicationMenuItem oItem)
        {
            // Only leaves are hooked: an entry with children is never hooked itself, and the walk
            // goes down through every child of exactly type ApplicationMenuItem. For example, a
            // submenu holding two leaf entries recurses twice, and each leaf is hooked only if its
            // Id is registered.
            if (oItem.Items.Count > 0)
            {
                for (int i = 0; i < oItem.Items.Count; i++)
                {
                    if (typeof(ApplicationMenuItem) == oItem.Items[i].GetType())
                    {
                        ApplicationMenuItem item = (ApplicationMenuItem)oItem.Items[i];
                        ProcessMenuItem(item);
                    }
                }
            }
            else
            {
                if( CommandsRegistry.HasCommand(oItem.Id)) //we don't want to intercept Revit's own Commands
                    oItem.CommandHandler = this;
            }
        }

        /// <summary>
        /// Runs on every opening of the application menu. During a command the menu is closed at
        /// once and nothing is hooked.
        /// </summary>
        private  void    MenuShow(object sender, EventArgs e)
        {
            if ( RevitPlugin.Instance.CommandInProgress )
            {
                Autodesk.Windows.ComponentManager.ApplicationMenu.IsOpen = false;
                return;
            }

            // Recent-document items are matched by the CommandId in their Tag, using the same
            // case-insensitive ID_FILE_MRU prefix that Execute tests against the item Id.
            RibbonItemCollection pRIC = ComponentManager.ApplicationMenu.MenuContent.RecentDocuments;
            foreach (RibbonItem item in pRIC)
            {
                if (null != item.Tag && item.Tag.GetType() == typeof(ControlHelperExtension))
                {
                    if (((ControlHelperExtension)item.Tag).CommandId.StartsWith("ID_FILE_MRU", StringComparison.OrdinalIgnoreCase))
                        ((RibbonCommandItem)item).CommandHandler = this;
                }
            }
        }

        /// <summary>
        /// Intercept events of the RibbonSplitButton items
        /// </summary>
        /// <param name="oRSB">the RibbonSplitButton</param>
        private  void    ProcessSplitButtonItems(RibbonSplitButton oRSB)
        {
            // The split button itself is hooked only if its own Id is registered. Any exception
            // here is swallowed, so its child buttons below are still processed.
            try
            {
                RibbonCommandItem things = (RibbonCommandItem)oRSB;
                ProcessRibbonItem(oRSB);
            }
            catch (Exception)
            { }
            for (int idx = 0; idx < oRSB.Items.Count; idx++)
            {
                // Only children of exactly type RibbonButton are checked, by their Id; children of
                // any other type keep their handler.
                if (((object)(oRSB.Items[idx])).GetType() == typeof(RibbonButton))
                {
                    RibbonButton pRB = (RibbonButton)oRSB.Items[idx];
                    if (CommandsRegistry.HasCommand(pRB.Id))
                        pRB.CommandHandler = this;
                }
            }
        }

        /// <summary>
        /// Intercept the evnets of RibbonItem
        /// </summary>
        private  void    ProcessRibbonItem(RibbonCommandItem oInputItem)
        {
            
            // Items with an unregistered Id keep their existing handler, so Revit's own commands
            // are not intercepted.
            if (CommandsRegistry.HasCommand(oInputItem.Id))
                oInputItem.CommandHandler = this;
        }

        /// <summary>
        /// Intercept the evnets of RibbonListButton
        /// </summary>
        private  void    ProcessListButtonItems(RibbonListButton oRLB)
        {
            // Same pattern as ProcessSplitButtonItems: the list button itself is hooked first, and
            // any failure is ignored so that its children are still visited.
            try
            {
                RibbonCommandItem things = (RibbonCommandItem)oRLB;
                ProcessRibbonItem(oRLB);
            }
            catch (Exception)
            { }
            for (int idx = 0; idx < oRLB.Items.Count; idx++)
            {
                // Only RibbonToggleButton children are hooked, and only when their Id is
                // registered.
                if (typeof(RibbonToggleButton) == oRLB.Items[idx].GetType())
                {
                    RibbonToggleButton pRB = (RibbonToggleButton)oRLB.Items[idx];
                    if (CommandsRegistry.HasCommand(pRB.Id))
                        pRB.CommandHandler = this;
                }
           }
        }

        /// <summary>
        /// this is the handler used to react the event while the ribbon item is, which 
        /// means the new ribbon panel is created in the runtime.
        /// we need to hook the new panel's commands
        /// </summary>
        private  void    onRibbonChanged(object pRibbonTabCollecton, NotifyCollectionChangedEventArgs pArgs)
        {
            // Only additions are handled; removals, moves, replacements and resets are ignored.
            // The loop runs from the first inserted index to the end of the collection, so tabs
            // after the inserted ones are processed again. For example, inserting one tab at index
            // 3 into ten tabs processes indices 3 to 10.
            if (NotifyCollectionChangedAction.Add == pArgs.Action)
            {
                RibbonTabCollection pRTC = (RibbonTabCollection)pRibbonTabCollecton;
                for (int idx = pArgs.NewStartingIndex; idx < pRTC.Count; idx++)
                {
                    // Only tabs of exactly type RvtRibbonTab or RibbonTab are hooked; tabs of any
                    // other type are skipped.
                    if (typeof(RvtRibbonTab) == pRTC[idx].GetType() ||
                        typeof(RibbonTab) == pRTC[idx].GetType())
                    {
                        RibbonPanelCollection pRPC = pRTC[idx].Panels;
                        for (int idRP = 0; idRP < pRPC.Count; idRP++)
                        {
                            ProcessRibbonPanel(pRPC[idRP]);
                        }
                        // The new tab's panel collection is watched, so panels added to it later
                        // reach onRibbonTabChanged.
                        pRPC.CollectionChanged += m_pRibbonTabChangedHandler;
                    }
                }
            }
        }

        /// <summary>
        /// this is the handler used to react the event while the ribbon item is, which 
        /// means the new ribbon panel is created in the runtime.
        /// we need to hook the new panel's commands
        /// </summary>
        private  void    onRibbonTabChanged(object pRibbonPanelCollecton, NotifyCollectionChangedEventArgs pArgs)
        {
            // Handles additions to a single tab's panel collection in the same way: it processes
            // from NewStartingIndex to the end and skips panels that are not exactly
            // RvtRibbonPanel or RibbonPanel. The body repeats the walk done by ProcessRibbonPanel.
            if (NotifyCollectionChangedAction.Add == pArgs.Action)
            {
                RibbonPanelCollection pRPC = (RibbonPanelCollection)pRibbonPanelCollecton;
                for (int idxP = pArgs.NewStartingIndex; idxP < pRPC.Count; idxP++)
                {
                    if (typeof(RvtRibbonPanel) == pRPC[idxP].GetType() ||
                        typeof(RibbonPanel) == pRPC[idxP].GetType())
                    {
                        RibbonPanel pRP = pRPC[idxP];
                        // Source.Items holds the panel's content; row panels and fold panels are
                        // opened one level deep, and split buttons, buttons and checklist buttons
                        // are handled directly.
                        for (int idxR = 0; idxR < pRP.Source.Items.Count; idxR++)
                        {
                            if (((object)(pRP.Source.Items[idxR])).GetType() == typeof(RibbonRowPanel))
                            {
                                RibbonRowPanel pRRP = (RibbonRowPanel)pRP.Source.Items[idxR];
                                for (int idxRow = 0; idxRow < pRRP.Items.Count; idxRow++)
                                {
                                    if (((object)(pRRP.Items[idxRow])).GetType() == typeof(RibbonButton))
                                    {
                                        RibbonButton pRB = (RibbonButton)pRRP.Items[idxRow];
                                        if (CommandsRegistry.HasCommand(pRB.Id))
                                            pRB.CommandHandler = this;
                                    }
                                    if (((object)(pRRP.Items[idxRow])).GetType() == typeof(RibbonSplitButton))
                                        ProcessSplitButtonItems((RibbonSplitButton)pRRP.Items[idxRow]);
                                }
                            }
                            if (((object)(pRP.Source.Items[idxR])).GetType() == typeof(RibbonFoldPanel))
                            {
                                RibbonFoldPanel pRFP = (RibbonFoldPanel)pRP.Source.Items[idxR];
                                for (int idxRow = 0; idxRow < pRFP.Items.Count; idxRow++)
                                {
                                    if (((object)(pRFP.Items[idxRow])).GetType() == typeof(RibbonButton))
                                    {
                                        RibbonButton pRB = (RibbonButton)pRFP.Items[idxRow];
                                        if (CommandsRegistry.HasCommand(pRB.Id))
                                            pRB.CommandHandler = this;
                                    }
                                    if (((object)(pRFP.Items[idxRow])).GetType() == typeof(RibbonSplitButton))
                                        ProcessSplitButtonItems((RibbonSplitButton)pRFP.Items[idxRow]);
                                }
                            }
                            if (((object)(pRP.Source.Items[idxR])).GetType() == typeof(RibbonSplitButton))
                                ProcessSplitButtonItems((RibbonSplitButton)pRP.Source.Items[idxR]);
                            if (((object)(pRP.Source.Items[idxR])).GetType() == typeof(RibbonButton))
                            {
                                RibbonButton pRB = (RibbonButton)pRP.Source.Items[idxR];
                                if (CommandsRegistry.HasCommand(pRB.Id))
                                    pRB.CommandHandler = this;
                            }
                            // A RibbonChecklistButton is passed on as a RibbonListButton, so only
                            // its RibbonToggleButton children are examined.
                            if (((object)(pRP.Source.Items[idxR])).GetType() == typeof(RibbonChecklistButton))
                                ProcessListButtonItems((RibbonListButton)pRP.Source.Items[idxR]);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Hooks every panel of one tab with the same walk as ProcessRibbonPanel, then watches the
        /// tab's panel collection for later additions.
        /// </summary>
        private  void    ProcessRibbonTab(RibbonTab pRT)
        {
            RibbonPanelCollection pRPC = pRT.Panels;
            for (int idxP = 0; idxP < pRPC.Count; idxP++)
            {
                RibbonPanel pRP = pRPC[idxP];
                for (int idxR = 0; idxR < pRP.Source.Items.Count; idxR++)
                {
                    if (((object)(pRP.Source.Items[idxR])).GetType() == typeof(RibbonRowPanel))
                    {
                        RibbonRowPanel pRRP = (RibbonRowPanel)pRP.Source.Items[idxR];
                        for (int idxRow = 0; idxRow < pRRP.Items.Count; idxRow++)
                        {
                            if (((object)(pRRP.Items[idxRow])).GetType() == typeof(RibbonButton))
                            {
                                RibbonButton pRB = (RibbonButton)pRRP.Items[idxRow];
                                if (CommandsRegistry.HasCommand(pRB.Id))
                                    pRB.CommandHandler = this;
                            }
                            if (((object)(pRRP.Items[idxRow])).GetType() == typeof(RibbonSplitButton))
                                ProcessSplitButtonItems((RibbonSplitButton)pRRP.Items[idxRow]);
                        }
                    }
                    if (((object)(pRP.Source.Items[idxR])).GetType() == typeof(RibbonFoldPanel))
                    {
                        RibbonFoldPanel pRFP = (RibbonFoldPanel)pRP.Source.Items[idxR];
                        for (int idxRow = 0; idxRow < pRFP.Items.Count; idxRow++)
                        {
                            if (((object)(pRFP.Items[idxRow])).GetType() == typeof(RibbonButton))
                            {
                                RibbonButton pRB = (RibbonButton)pRFP.Items[idxRow];
                                if (CommandsRegistry.HasCommand(pRB.Id))
                                    pRB.CommandHandler = this;
                            }
                            if (((object)(pRFP.Items[idxRow])).GetType() == typeof(RibbonSplitButton))
                                ProcessSplitButtonItems((RibbonSplitButton)pRFP.Items[idxRow]);
                        }
                    }
                    if (((object)(pRP.Source.Items[idxR])).GetType() == typeof(RibbonSplitButton))
                        ProcessSplitButtonItems((RibbonSplitButton)pRP.Source.Items[idxR]);
                    if (((object)(pRP.Source.Items[idxR])).GetType() == typeof(RibbonButton))
                    {
                        RibbonButton pRB = (RibbonButton)pRP.Source.Items[idxR];
                        if (CommandsRegistry.HasCommand(pRB.Id))
                            pRB.CommandHandler = this;
                    }
                    if (((object)(pRP.Source.Items[idxR])).GetType() == typeof(RibbonChecklistButton))
                        ProcessListButtonItems((RibbonListButton)pRP.Source.Items[idxR]);
                }
            }
            pRPC.CollectionChanged += m_pRibbonTabChangedHandler;
        }

        /// <summary>
        /// Each top-level entry of the panel is matched against exact types, so at most one branch
        /// applies to it. Row panels and fold panels are opened only one level deep, and inside
        /// them only plain buttons and split buttons are handled. Anything nested further, such as
        /// a checklist button inside a row panel, is not visited.
        /// </summary>
        private  void    ProcessRibbonPanel(RibbonPanel oRP)
        {
            for (int idxR = 0; idxR < oRP.Source.Items.Count; idxR++)
            {
                if (((object)(oRP.Source.Items[idxR])).GetType() == typeof(RibbonRowPanel))
                {
                    RibbonRowPanel pRRP = (RibbonRowPanel)oRP.Source.Items[idxR];
                    for (int idxRow = 0; idxRow < pRRP.Items.Count; idxRow++)
                    {
                        if (((object)(pRRP.Items[idxRow])).GetType() == typeof(RibbonButton))
                        {
                            RibbonButton pRB = (RibbonButton)pRRP.Items[idxRow];
                            if (CommandsRegistry.HasCommand(pRB.Id))
                                pRB.CommandHandler = this;
                        }
                        if (((object)(pRRP.Items[idxRow])).GetType() == typeof(RibbonSplitButton))
                            ProcessSplitButtonItems((RibbonSplitButton)pRRP.Items[idxRow]);
                    }
                }
                // Fold panels are treated like row panels: their plain buttons are hooked by Id,
                // and their split buttons are expanded.
                if (((object)(oRP.Source.Items[idxR])).GetType() == typeof(RibbonFoldPanel))
                {
                    RibbonFoldPanel pRFP = (RibbonFoldPanel)oRP.Source.Items[idxR];
                    for (int idxRow = 0; idxRow < pRFP.Items.Count; idxRow++)
                    {
                        if (((object)(pRFP.Items[idxRow])).GetType() == typeof(RibbonButton))
                        {
                            RibbonButton pRB = (RibbonButton)pRFP.Items[idxRow];
                            if (CommandsRegistry.HasCommand(pRB.Id))
                                pRB.CommandHandler = this;
                        }
                        if (((object)(pRFP.Items[idxRow])).GetType() == typeof(RibbonSplitButton))
                            ProcessSplitButtonItems((RibbonSplitButton)pRFP.Items[idxRow]);
                    }
                }
                if (((object)(oRP.Source.Items[idxR])).GetType() == typeof(RibbonSplitButton))
                    ProcessSplitButtonItems((RibbonSplitButton)oRP.Source.Items[idxR]);
                // A plain button placed directly on the panel is hooked by its Id, like the
                // buttons inside rows.
                if (((object)(oRP.Source.Items[idxR])).GetType() == typeof(RibbonButton))
                {
                    RibbonButton pRB = (RibbonButton)oRP.Source.Items[idxR];
                    if (CommandsRegistry.HasCommand(pRB.Id))
                        pRB.CommandHandler = this;
                }
                // Checklist buttons placed directly on the panel hand their toggle children to
                // ProcessListButtonItems.
                if (((object)(oRP.Source.Items[idxR])).GetType() == typeof(RibbonChecklistButton))
                    ProcessListButtonItems((RibbonListButton)oRP.Source.Items[idxR]);
            }
        }

        #endregion
    }
}
