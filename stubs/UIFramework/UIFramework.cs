// Stand-in for the CAD host's internal ribbon glue (UIFramework): the host's ribbon, application menu and contextual
// tabs (AdWindows objects held in memory), the command ids the host attaches to its items, and the generic handler
// that runs a host command by id (queued in CommandHandlerService, run by the host's stand-in).
using System;
using System.Windows.Input;
using Autodesk.Windows;

namespace UIFramework
{
    /// <summary>Tag of a host ribbon item: the host command it runs.</summary>
    public class ControlHelperExtension
    {
        public string CommandId { get; set; }
    }

    /// <summary>The host's own handler of its ribbon items: runs the item's command id.</summary>
    public class RibbonGenericHandler : ICommand
    {
        public event EventHandler CanExecuteChanged { add { } remove { } }
        public bool CanExecute(object parameter) => UIFrameworkServices.CommandHandlerService.canExecute(Id(parameter));
        public void Execute(object parameter) => UIFrameworkServices.CommandHandlerService.invokeCommandHandler(Id(parameter));
        static string Id(object parameter) =>
            parameter is RibbonItem item ? (item.Tag as ControlHelperExtension)?.CommandId ?? item.Id : parameter as string;
    }

    /// <summary>The host's handler of items that add-ins put on its ribbon: runs the item's external command.</summary>
    public class CustomRibbonItemHandler : ICommand
    {
        public event EventHandler CanExecuteChanged { add { } remove { } }
        public bool CanExecute(object parameter) => UIFrameworkServices.ExternalCommandHelper.CanExecute(ControlHelper.GetCommandId(parameter as RibbonItem));
        public void Execute(object parameter) => UIFrameworkServices.ExternalCommandHelper.executeExternalCommand(ControlHelper.GetCommandId(parameter as RibbonItem));
    }

    public static class ControlHelper
    {
        /// <summary>The command an item runs: its tag's command id, else its own id.</summary>
        public static string GetCommandId(RibbonItem item) => item == null ? null : (item.Tag as ControlHelperExtension)?.CommandId ?? item.Id;
    }

    public class RvtRibbonTab : RibbonTab
    {
    }

    public class RvtRibbonPanel : RibbonPanel
    {
    }

    public static class RevitRibbonControl
    {
        public static RibbonControl RibbonControl { get; } = new RibbonControl();
    }

    public class ContextualTabs
    {
        public static RibbonTabCollection TabSets { get; } = new RibbonTabCollection();
    }

    public static class RevitApplicationMenu
    {
        public static ApplicationMenuContent AppMenuContent { get; } = new ApplicationMenuContent();
    }

    public static class MainWindow
    {
        /// <summary>The host's main WPF window; none here.</summary>
        public static System.Windows.Window getMainWnd() => null;
    }
}
