// Stand-in for the CAD host's ribbon framework (Autodesk.Windows), the items the Revit add-ins hook (H18's file):
// command items, split and list buttons, the application menu's items and the typed tab/panel collections.
using System;
using System.Collections.ObjectModel;

namespace Autodesk.Windows
{
    public class RibbonCommandItem : RibbonItem
    {
    }

    public class RibbonToggleButton : RibbonButton
    {
    }

    public class RibbonListButton : RibbonButton
    {
        public RibbonItemCollection Items { get; } = new RibbonItemCollection();
    }

    public class RibbonSplitButton : RibbonListButton
    {
    }

    public class RibbonChecklistButton : RibbonListButton
    {
    }

    public class RibbonFoldPanel : RibbonItem
    {
        public RibbonItemCollection Items { get; } = new RibbonItemCollection();
    }

    public class RibbonTabCollection : ObservableCollection<RibbonTab>
    {
    }

    public class RibbonPanelCollection : ObservableCollection<RibbonPanel>
    {
        public static implicit operator ReadOnlyObservableCollection<RibbonPanel>(RibbonPanelCollection panels) => new ReadOnlyObservableCollection<RibbonPanel>(panels);
    }

    public class ApplicationMenuItem : RibbonButton
    {
        public RibbonItemCollection Items { get; } = new RibbonItemCollection();
    }

    public class ApplicationMenuContent
    {
        public ObservableCollection<RibbonItem> RecentDocuments { get; } = new ObservableCollection<RibbonItem>();
        public RibbonItemCollection Items { get; } = new RibbonItemCollection();
    }

    public partial class ApplicationMenu
    {
        public RibbonButton OptionsButton { get; set; }
        public bool IsOpen { get; set; }
        public ApplicationMenuContent MenuContent { get; } = new ApplicationMenuContent();
    }

    public partial class QuickAccessToolBarSource
    {
        public RibbonItemCollection StandardCommands => Items;
    }
}

namespace Autodesk.Windows
{
    public partial class RibbonItem
    {
        public string KeyTip { get; set; }
    }

    public partial class RibbonTab : System.ComponentModel.INotifyPropertyChanged
    {
        public string KeyTip { get; set; }
        /// <summary>
        /// Setting IsVisible or any other property of this stub's tab raises no PropertyChanged,
        /// unlike the library's RibbonTab, which reports its own property changes; handlers run
        /// only when RaisePropertyChanged is called.
        /// </summary>
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        /// <summary>The host's part: a property of the tab changed (e.g. IsVisible).</summary>
        public void RaisePropertyChanged(string name) => PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(name));
    }
}
