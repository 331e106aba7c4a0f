/*
 * Redirects Revit ribbon, menu and toolbar commands to handlers registered by id. AddHandler fills
 * the id-to-handler map. SetHook then walks the quick access toolbar, the application menu, the
 * ribbon and contextual tabs and the options button; for each item whose id has a handler, it
 * swaps the item's CommandHandler for a CommandOverload that also keeps the original. Tabs and
 * panels added later are caught through collection-change events, and recent documents are hooked
 * each time the application menu opens. Dispose unsubscribes the menu event and disposes every
 * registered handler.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using Autodesk.Windows;
using UIFramework;

namespace ProjectPlugin.Utils
{
  public partial class CommandsHook : IDisposable
  {
    /// <summary>
    /// Handlers must be added before SetHook runs; any item seen without a handler is left
    /// untouched. Adding a duplicate id throws.
    /// </summary>
    private readonly Dictionary<string, CommandHandler>
      _commandHandlers = new Dictionary<string, CommandHandler>();

    /// <summary>
    /// One overload per command id, shared by every item that has that id.
    /// </summary>
    private Dictionary<string, CommandOverload> _commandOverloads =
      new Dictionary<string, CommandOverload>();

    private readonly Dictionary<string, RibbonCommandItem>
      _ribbonItems = new Dictionary<string, RibbonCommandItem>();

    /// <summary>
    /// Set by the first SetHook call so that a second call does nothing.
    /// </summary>
    private bool _set;

    internal static RibbonGenericHandler OldHandler;

    public void AddHandler(string id, CommandHandler h)
    {
      _commandHandlers.Add(id, h);
    }

    public CommandHandler GetHandler(string id)
    {
      CommandHandler h = null;
      if (!string.IsNullOrEmpty(id)) _commandHandlers.TryGetValue(id, out h);

      return h;
    }

    public void SetHook()
    {
      if (_set) return;
      OldHandler = new RibbonGenericHandler();
      _set = true;

      ComponentManager.ApplicationMenu.Opening += ApplicationMenu_Opening;
      // Toolbar items carry their command id in a ControlHelperExtension tag, so that id is passed
      // instead of the item's own Id.
      foreach (var cmd in
        ComponentManager.QuickAccessToolBar.StandardCommands.Where(cmd =>
          cmd.Tag is ControlHelperExtension))
      {
        var h = cmd.Tag as ControlHelperExtension;
        if (null != h) HookItem((RibbonCommandItem)cmd, h.CommandId);
      }


      var c = RevitApplicationMenu.AppMenuContent.Items;
      for (var i = 0; i < c.Count; i++)
        if (c[i] is ApplicationMenuItem)
        {
          // Items at positions 0, 1 and 7 are hooked themselves, and every menu item then has its
          // leaf descendants hooked through ProcessMenuItem.
          var itm = (ApplicationMenuItem)c[i];
          //https://forums.autodesk.com/t5/revit-api-forum/application-menu-custom-commands-don-t-work/m-p/6347641
          if ((
              i == 0 ||
              i == 1 ||
              i == 7))
            HookItem(itm);

          ProcessMenuItem(itm);
        }

      ProcessRibbonTabs(RevitRibbonControl.RibbonControl.Tabs);
      ProcessRibbonTabs(ContextualTabs.TabSets);

      var optButton = ComponentManager.ApplicationMenu.OptionsButton;
      if (null != optButton) HookItem(optButton);
    }

    private void ApplicationMenu_Opening(object sender, EventArgs e)
    {
      foreach (var cmd in
        ComponentManager.ApplicationMenu.MenuContent.RecentDocuments.Where(i =>
          i.Tag is ControlHelperExtension))
      {
        var h = cmd.Tag as ControlHelperExtension;
        if (null != h) HookItem((RibbonCommandItem)cmd, h.CommandId);
      }
    }

    private void OnRibbonChanged(object pRibbonTabCollecton,
      NotifyCollectionChangedEventArgs pArgs)
    {
      if (NotifyCollectionChangedAction.Add == pArgs.Action)
      {
        var oRibbonTabCol = (RibbonTabCollection)pRibbonTabCollecton;
        // Processes from the insertion index to the end of the collection, so tabs after the new
        // ones are processed again; HookItem reuses the existing overloads for those.
        for (var i = pArgs.NewStartingIndex; i < oRibbonTabCol.Count; i++)
          if (oRibbonTabCol[i] is RvtRibbonTab || null != oRibbonTabCol[i]) ProcessRibbonTab(oRibbonTabCol[i]);
      }
    }

    private void OnRibbonTabChanged(object pRibbonPanelCollecton,
      NotifyCollectionChangedEventArgs pArgs)
    {
      if (NotifyCollectionChangedAction.Add == pArgs.Action)
      {
        var oRibbonPanelCol = (RibbonPanelCollection)pRibbonPanelCollecton;
        for (var i = pArgs.NewStartingIndex; i < oRibbonPanelCol.Count; i++)
          if (null != oRibbonPanelCol[i] || oRibbonPanelCol[i] is RvtRibbonPanel) ProcessRibbonPanel(oRibbonPanelCol[i]);
      }
    }

    private void DetachHandler()
    {
      ComponentManager.ApplicationMenu.Opening -= ApplicationMenu_Opening;
    }

    /// <summary>
    /// Recurses down to the leaves, so only menu items without children are hooked here.
    /// </summary>
    private void ProcessMenuItem(ApplicationMenuItem oInputItem)
    {
      if (oInputItem.Items.Count > 0)
      {
        foreach (var itm in oInputItem.Items.OfType<ApplicationMenuItem>()) ProcessMenuItem(itm);
      }
      else
      {
        HookItem(oInputItem);
      }
    }

    /// <summary>
    /// Hooks the split button itself, ignoring any exception, then hooks each RibbonButton child.
    /// </summary>
    private void ProcessSplitButtonItems(RibbonSplitButton oRsb)
    {
      try
      {
        if (null != oRsb) HookItem(oRsb);
      }
      catch
      {
        // ignored
      }

      foreach (var oRb in oRsb.Items.OfType<RibbonButton>())
        HookItem(oRb);
    }

    private void ProcessListButtonItems(RibbonListButton oRLB)
    {
      try
      {
        if (null != oRLB) HookItem(oRLB);
      }
      catch
      {
        // ignored
      }

      foreach (var oRb in oRLB.Items.OfType<RibbonToggleButton>())
        HookItem(oRb);
    }

    /// <summary>
    /// Hooks the current tabs, then subscribes so that tabs added later go through OnRibbonChanged.
    /// </summary>
    private void ProcessRibbonTabs(RibbonTabCollection oRtc)
    {
      foreach (var t in oRtc) ProcessRibbonTab(t);
      oRtc.CollectionChanged += OnRibbonChanged;
    }

    private void ProcessRibbonTab(RibbonTab oRt)
    {
      foreach (var t in oRt.Panels) ProcessRibbonPanel(t);
      oRt.Panels.CollectionChanged += OnRibbonTabChanged;
    }

    /// <summary>
    /// An explicit id overrides itm.Id. The first item seen for an id fixes the overload and its
    /// original handler, and it is the item GetCommendRibonItem returns. Later items with that id,
    /// or the same item hooked again, get the existing overload, so an overload never wraps another
    /// overload.
    /// </summary>
    private void HookItem(RibbonCommandItem itm, string id = "")
    {
      var s = string.IsNullOrEmpty(id) ? itm.Id : id;
      if (string.IsNullOrEmpty(s)) return;
      CommandHandler h = null;
      _commandHandlers.TryGetValue(s, out h);
      if (null == h) return;
      CommandOverload o;
      if (!_commandOverloads.TryGetValue(s, out o))
      {
        o = new CommandOverload(s, itm.CommandHandler, h);
        _commandOverloads.Add(s, o);
        _ribbonItems.Add(s, itm);
      }

      itm.CommandHandler = o;
    }

    /// <summary>
    /// Runs the original handler captured for the id; returns false when the id was never hooked.
    /// </summary>
    public bool ExecuteCommand(string id, object parameter)
    {
      if (_commandOverloads.TryGetValue(id, out var o)) return o.ExecuteOriginal(parameter);
      return false;
    }

    public RibbonCommandItem GetCommendRibonItem(string id)
    {
      RibbonCommandItem res = null;
      if (!string.IsNullOrEmpty(id)) _ribbonItems.TryGetValue(id, out res);
      return res;
    }

    /// <summary>
    /// Only the application-menu Opening event is unsubscribed here; the overload map is dropped
    /// and each registered handler is disposed.
    /// </summary>
    public void Dispose()
    {
      DetachHandler();
      _commandOverloads = null;
      foreach (var h in _commandHandlers.Values) h.Dispose();
    }
  }
}
