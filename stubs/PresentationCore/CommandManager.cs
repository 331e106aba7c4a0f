// Stand-in for WPF's PresentationCore (added for the upload service configuration tool's tests, 035):
// System.Windows.Input.CommandManager, which the tool's commands (RelayCommand.CanExecuteChanged) listen to and its
// schema verification page asks to re-query. InvalidateRequerySuggested tells every listener at once.
namespace System.Windows.Input
{
    public static class CommandManager
    {
        public static event EventHandler RequerySuggested;

        public static void InvalidateRequerySuggested()
        {
            var handler = RequerySuggested;
            if (handler != null)
            {
                handler(null, EventArgs.Empty);
            }
        }
    }
}
