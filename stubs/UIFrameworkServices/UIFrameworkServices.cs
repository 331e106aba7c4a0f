// Stand-in for the CAD host's internal UI services (UIFrameworkServices): running host and external commands by
// id. Invoked ids are kept in Invoked for the host's stand-in to run; a command can run unless the host disabled it.
using System.Collections.Generic;

namespace UIFrameworkServices
{
    public static class CommandHandlerService
    {
        public static readonly List<string> Invoked = new List<string>();
        public static readonly HashSet<string> Disabled = new HashSet<string>();
        public static bool canExecute(string commandId) => !string.IsNullOrEmpty(commandId) && !Disabled.Contains(commandId);
        public static void invokeCommandHandler(string commandId) { if (canExecute(commandId)) Invoked.Add(commandId); }
    }

    public static class ExternalCommandHelper
    {
        /// <summary>The host's part: runs an external command's id (set by the host's stand-in).</summary>
        public static System.Action<string> Run;
        public static bool CanExecute(string commandId) => CommandHandlerService.canExecute(commandId);
        public static void executeExternalCommand(string commandId)
        {
            if (Run != null) Run(commandId);
            else CommandHandlerService.invokeCommandHandler(commandId);
        }
    }

    public static class TaskDialogService
    {
        /// <summary>The host's standard dialog: answered by the host's stand-in (default: Yes = 6).</summary>
        public static System.Func<string, object, int> Answer;
        public static int showStdTaskDialog(string dialogId, object properties, bool modeless) => Answer?.Invoke(dialogId, properties) ?? 6;
    }
}

namespace UIFrameworkServices
{
    /// <summary>A keyboard shortcut entry of a host command.</summary>
    public class ShortcutItem
    {
        public string CommandId { get; set; }
        public string CommandName { get; set; }
        public string Shortcuts { get; set; }
    }

    public static class ShortcutsHelper
    {
        /// <summary>The host's commands with their shortcuts, by command id (filled by the host's stand-in).</summary>
        public static System.Collections.Generic.Dictionary<string, ShortcutItem> Commands { get; } = new System.Collections.Generic.Dictionary<string, ShortcutItem>();
    }
}
