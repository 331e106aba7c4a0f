/*
 * Installs CommandOverload wrappers on ribbon, quick access toolbar and application menu items
 * whose ids have a registered CommandHandler. SetHook walks the existing UI once and subscribes to
 * tab and panel collection changes, so items added later are hooked too. Recent-document entries
 * are hooked each time the application menu opens. Handlers must be added with AddHandler before
 * their items are hooked, because HookItem skips ids without a handler. ExecuteCommand later runs
 * the original command behind a hook, without the handler.
 */
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using Autodesk.Windows;

namespace ProjectPlugin.Utils
{
    internal partial class CommandsHook : System.IDisposable
    {
        /// <summary>
        /// Maps command ids to handlers and is filled only by AddHandler.
        /// </summary>
        private readonly Dictionary<string, CommandHandler> _commandHandlers = new Dictionary<string, CommandHandler>();
        /// <summary>
        /// One wrapper per id, shared by every item hooked under that id.
        /// </summary>
        private Dictionary<string, CommandOverload> _commandOverloads = new Dictionary<string, CommandOverload>();
        /// <summary>
        /// Keeps the first item hooked for each id.
        /// </summary>
        private readonly Dictionary<string, RibbonCommandItem> _ribbonItems = new Dictionary<string, RibbonCommandItem>();

        /// <summary>
        /// Dictionary.Add throws on a duplicate id, so each id can have only one handler.
        /// </summary>
        public void AddHandler(string id, CommandHandler h)
        {
            _commandHandlers.Add(id, h);
        }

        /// <summary>
        /// Returns null for an empty or unregistered id.
        /// </summary>
        public CommandHandler GetHandler(string id)
        {
            var handler = (CommandHandler)null;
            if (!string.IsNullOrEmpty(id))
            {
                _commandHandlers.TryGetValue(id, out handler);
            }
            return handler;
        }

        private bool _set;
        /// <summary>
        /// The default ribbon handler that CommandOverload.CanExecute falls back to when a wrapper
        /// has neither an answer nor a wrapped command.
        /// </summary>
        internal static UIFramework.RibbonGenericHandler OldHandler;

        public void SetHook()
        {
            // Runs at most once per instance; later calls return immediately.
            if (_set) { return; }
            OldHandler = new UIFramework.RibbonGenericHandler();
            _set = true;
            ComponentManager.ApplicationMenu.Opening += ApplicationMenu_Opening;
            // Toolbar commands are hooked under the command id stored in their tag rather than
            // their own Id.
            var standardCommands = ComponentManager.QuickAccessToolBar.StandardCommands.Where(cmd => cmd.Tag is UIFramework.ControlHelperExtension);
            foreach (var item in standardCommands)
            {
                var controlHelperExtension = item.Tag as UIFramework.ControlHelperExtension;
                if (controlHelperExtension != null)
                {
                    HookItem((RibbonCommandItem)item, controlHelperExtension.CommandId);
                }
            }
            var items = UIFramework.RevitApplicationMenu.AppMenuContent.Items;
            for (int index = 0; index < items.Count; index++)
            {
                if (items[index] is ApplicationMenuItem)
                {
                    var item = (ApplicationMenuItem)items[index];
                    // Only the top-level entries at positions 0, 1 and 7 are hooked themselves;
                    // the leaves under every entry are processed.
                    if (index == 0 || index == 1 || index == 7)
                        HookItem(item);
                    ProcessMenuItem(item);
                }
            }
            // Covers both the permanent tabs and the contextual tab sets, and subscribes each
            // collection to later additions.
            ProcessRibbonTabs(UIFramework.RevitRibbonControl.RibbonControl.Tabs);
            ProcessRibbonTabs(UIFramework.ContextualTabs.TabSets);

            // The options button is hooked on its own because it is not among the menu items.
            var optButton = ComponentManager.ApplicationMenu.OptionsButton;
            if (optButton != null)
                HookItem(optButton);
        }



        /// <summary>
        /// Hooks recent-document entries each time the menu opens, under the command id in their
        /// tag.
        /// </summary>
        private void ApplicationMenu_Opening(object sender, System.EventArgs e)
        {
            var controled = ComponentManager.ApplicationMenu.MenuContent.RecentDocuments.Where(i => i.Tag is UIFramework.ControlHelperExtension);
            foreach (var item in controled)
            {
                var controlHelperExtension = item.Tag as UIFramework.ControlHelperExtension;
                if (controlHelperExtension != null)
                {
                    HookItem((RibbonCommandItem)item, controlHelperExtension.CommandId);
                }
            }
        }

        private void OnRibbonChanged(object pRibbonTabCollecton, NotifyCollectionChangedEventArgs pArgs)
        {
            if (pArgs.Action == NotifyCollectionChangedAction.Add)
            {
                var list = (RibbonTabCollection)pRibbonTabCollecton;
                // Processes every tab from the first inserted index to the end of the collection.
                for (var i = pArgs.NewStartingIndex; i < list.Count; i++)
                {
                    if (list[i] is UIFramework.RvtRibbonTab || list[i] != null)
                        ProcessRibbonTab(list[i]);
                }
            }
        }

        private void OnRibbonTabChanged(object pRibbonPanelCollecton, NotifyCollectionChangedEventArgs pArgs)
        {
            if (pArgs.Action == NotifyCollectionChangedAction.Add)
            {
                var list = (RibbonPanelCollection)pRibbonPanelCollecton;
                for (var i = pArgs.NewStartingIndex; i < list.Count; i++)
                {
                    if (list[i] != null || list[i] is UIFramework.RvtRibbonPanel)
                        ProcessRibbonPanel(list[i]);
                }
            }
        }

        /// <summary>
        /// Removes only the menu-opening subscription.
        /// </summary>
        private void DetachHandler()
        {
            ComponentManager.ApplicationMenu.Opening -= ApplicationMenu_Opening;
        }

        /// <summary>
        /// Recurses into submenu items and hooks only the leaves.
        /// </summary>
        private void ProcessMenuItem(ApplicationMenuItem oInputItem)
        {
            if (oInputItem.Items.Count > 0)
            {
                foreach (var child in oInputItem.Items.OfType<ApplicationMenuItem>())
                {
                    ProcessMenuItem(child);
                }
            }
            else
            {
                HookItem(oInputItem);
            }
        }

        private void ProcessSplitButtonItems(RibbonSplitButton oRsb)
        {
            try
            {
                if (oRsb != null)
                {
                    HookItem(oRsb);
                }
            }
            catch { }

            foreach (var rcb in oRsb.Items.OfType<RibbonButton>())
            {
                HookItem(rcb);
            }
        }

        private void ProcessListButtonItems(RibbonListButton oRLB)
        {
            try
            {
                if (oRLB != null)
                {
                    HookItem(oRLB);
                }
            }
            catch { }

            foreach (var rtb in oRLB.Items.OfType<RibbonToggleButton>())
            {
                HookItem(rtb);
            }
        }

        /// <summary>
        /// Existing tabs are processed before the subscription that catches new ones.
        /// </summary>
        private void ProcessRibbonTabs(RibbonTabCollection oRtc)
        {
            foreach (var mytab in oRtc)
            {
                ProcessRibbonTab(mytab);
            }
            oRtc.CollectionChanged += OnRibbonChanged; // New Tabs
        }

        private void ProcessRibbonTab(RibbonTab oRt)
        {
            foreach (var rtab in oRt.Panels)
            {
                ProcessRibbonPanel(rtab);
            }
            // Each processed tab is also watched for panels added later.
            oRt.Panels.CollectionChanged += OnRibbonTabChanged; //New Panels for the tab
        }

        /// <summary>
        /// Uses the given id when it is not empty, otherwise the item's own Id. Hooking several
        /// items under one id reuses the first wrapper, whose wrapped command is the first item's
        /// original command.
        /// </summary>
        private void HookItem(RibbonCommandItem itm, string id = "")
        {
            var itemId = string.IsNullOrEmpty(id) ? itm.Id : id;
            if (string.IsNullOrEmpty(itemId)) { return; }
            CommandHandler handler;
            _commandHandlers.TryGetValue(itemId, out handler);
            if (handler == null) { return; }
            CommandOverload overload;
            if (!_commandOverloads.TryGetValue(itemId, out overload))
            {
                overload = new CommandOverload(itemId, itm.CommandHandler, handler);
                _commandOverloads.Add(itemId, overload);
                _ribbonItems.Add(itemId, itm);
            }
            // The item is reassigned even when the wrapper already existed, so a new item instance
            // with a known id gets the same wrapper.
            itm.CommandHandler = overload;
        }

        /// <summary>
        /// Runs the original command without the handler, and returns false for an unknown id or
        /// when the command refuses to run.
        /// </summary>
        public bool ExecuteCommand(string id, object parameter)
        {
            CommandOverload overload;
            var found = _commandOverloads.TryGetValue(id, out overload);
            return found && overload.ExecuteOriginal(parameter);
        }

        /// <summary>
        /// Returns null for an empty or unknown id.
        /// </summary>
        public RibbonCommandItem GetCommendRibonItem(string id)
        {
            var value = (RibbonCommandItem)null;
            if (!string.IsNullOrEmpty(id))
            {
                _ribbonItems.TryGetValue(id, out value);
            }
            return value;
        }

        /// <summary>
        /// Disposes every registered handler after dropping the wrapper map.
        /// </summary>
        public void Dispose()
        {
            DetachHandler();
            _commandOverloads = null;
            foreach (var handler in _commandHandlers.Values)
            {
                handler.Dispose();
            }
        }
    }
}
