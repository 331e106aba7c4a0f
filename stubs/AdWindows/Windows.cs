// Stand-in for the CAD host's ribbon framework (Autodesk.Windows): ribbon objects held in memory, no drawing.
// Images and orientations are kept as plain objects, so that the stand-in also loads where no WPF runs (Mono).
using System;
using System.Collections.ObjectModel;
using System.Windows.Input;

namespace Autodesk.Windows
{
    public partial class RibbonItem
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Text { get; set; }
        public object Tag { get; set; }
        public object ToolTip { get; set; }
        public ICommand CommandHandler { get; set; }
        public string UID { get; set; }
        public bool IsEnabled { get; set; } = true;
        public bool IsVisible { get; set; } = true;
        public string GroupName { get; set; }
        public bool IsCheckable { get; set; }
        public bool IsChecked { get; set; }
        public object Image { get; set; }
        public object LargeImage { get; set; }
        public RibbonItemSize Size { get; set; }
        public bool ShowText { get; set; }
        public bool ShowImage { get; set; }
    }

    public class RibbonRowBreak : RibbonItem
    {
    }

    public class RibbonPanelBreak : RibbonItem
    {
    }

    public partial class QuickAccessToolBarSource
    {
        public QuickAccessToolBarSource() { Items = new RibbonItemCollection(); }
        public RibbonItemCollection Items { get; private set; }
    }

    public partial class ApplicationMenu
    {
        public event EventHandler<EventArgs> Opening;
        public ICommand CommandHandler { get; set; }
        public void RaiseOpening() { if (Opening != null) Opening(this, EventArgs.Empty); }
    }

    public class DocumentItem
    {
        public string FullName { get; set; }
    }

    public class HideableDialogSettings
    {
        public string Id { get; set; }
        public string Title { get; set; }
        public int Result { get; set; }
    }

    public class HideableDialogSettingsDictionary : System.Collections.Generic.Dictionary<string, HideableDialogSettings>
    {
        public void Add(HideableDialogSettings settings) { this[settings.Id] = settings; }
    }

    public class TaskDialog
    {
        static readonly HideableDialogSettingsDictionary s_settings = new HideableDialogSettingsDictionary();
        public static HideableDialogSettingsDictionary HideableDialogSettingsDictionary { get { return s_settings; } }
    }

    public static class ComponentManager
    {
        static readonly ApplicationMenu s_applicationMenu = new ApplicationMenu();
        static readonly QuickAccessToolBarSource s_qat = new QuickAccessToolBarSource();
        public static ApplicationMenu ApplicationMenu { get { return s_applicationMenu; } }
        public static QuickAccessToolBarSource QuickAccessToolBar { get { return s_qat; } }
        public static event EventHandler PreviewExecute;
        public static event EventHandler<Autodesk.Internal.Windows.RibbonItemExecutedEventArgs> ItemExecuted;
        public static void Execute(RibbonItem item)
        {
            if (PreviewExecute != null) PreviewExecute(item, EventArgs.Empty);
            if (item.CommandHandler != null) item.CommandHandler.Execute(item);
            if (ItemExecuted != null) ItemExecuted(null, new Autodesk.Internal.Windows.RibbonItemExecutedEventArgs(item));
        }
    }
}

namespace Autodesk.Internal.Windows
{
    public class RibbonItemExecutedEventArgs : EventArgs
    {
        public RibbonItemExecutedEventArgs(Autodesk.Windows.RibbonItem item) { Item = item; }
        public Autodesk.Windows.RibbonItem Item { get; private set; }
    }
}

namespace Autodesk.Windows
{
    public enum RibbonItemSize { Standard = 0, Large = 1 }

    public class RibbonItemCollection : System.Collections.ObjectModel.Collection<RibbonItem>
    {
    }

    public class RibbonButton : RibbonCommandItem
    {
        public object Orientation { get; set; }
        public object CommandParameter { get; set; }
    }

    public class RibbonRowPanel : RibbonItem
    {
        public RibbonRowPanel() { Items = new RibbonItemCollection(); }
        public bool IsTopJustified { get; set; }
        public RibbonItemCollection Items { get; private set; }
    }

    public class RibbonPanelSource
    {
        public RibbonPanelSource() { Items = new RibbonItemCollection(); }
        public string Id { get; set; }
        public string Name { get; set; }
        public string Title { get; set; }
        public string UID { get; set; }
        public RibbonItemCollection Items { get; private set; }
    }

    public class RibbonPanel
    {
        public string Id { get; set; }
        public string UID { get; set; }
        public RibbonPanelSource Source { get; set; }
        public string SourceId { get; set; }
        public bool IsVisible { get; set; } = true;
        public bool IsEnabled { get; set; } = true;
        public object CollapsedPanelImage { get; set; }

        /// <summary>
        /// searchInSubItems is ignored in this stub: the items of row panels are always searched,
        /// one level deep, and no other container is looked into, unlike the library, which
        /// searches sub-items only when searchInSubItems is true.
        /// </summary>
        public RibbonItem FindItem(string id, bool searchInSubItems = false)
        {
            if (Source == null) return null;
            foreach (RibbonItem item in Source.Items)
            {
                if (item.Id == id) return item;
                var row = item as RibbonRowPanel;
                if (row != null)
                    foreach (RibbonItem sub in row.Items)
                        if (sub.Id == id) return sub;
            }
            return null;
        }
    }

    public partial class RibbonTab
    {
        public RibbonTab() { Panels = new RibbonPanelCollection(); IsVisible = true; }
        public string Id { get; set; }
        public string Name { get; set; }
        public string Title { get; set; }
        public bool IsVisible { get; set; }
        public bool IsActive { get; set; }
        public object Tag { get; set; }
        public event EventHandler Activated;
        public RibbonPanelCollection Panels { get; private set; }
        public void Activate() { IsActive = true; if (Activated != null) Activated(this, EventArgs.Empty); }
    }

    public class RibbonControl
    {
        public RibbonControl() { Tabs = new RibbonTabCollection(); }
        public RibbonTabCollection Tabs { get; private set; }
    }
}
