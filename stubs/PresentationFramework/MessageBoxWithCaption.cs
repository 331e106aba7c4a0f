// Stand-in for WPF's PresentationFramework (added for the upload service configuration tool's tests, 035):
// MessageBox.Show with caption, buttons and image, which the tool's wizard pages call to report an error. Like the
// shorter form, it writes the caption and the message to standard error and answers OK.
namespace System.Windows
{
    public static partial class MessageBox
    {
        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon)
        {
            Console.Error.WriteLine(caption + ": " + messageBoxText);
            return MessageBoxResult.OK;
        }
    }
}
