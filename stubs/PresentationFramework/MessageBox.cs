// Stand-in for WPF's PresentationFramework (System.Windows.MessageBox), which Mono lacks: lets the tests run, under
// Mono, utilities of WPF programs that report through MessageBox.Show. It writes the message to standard error.
using System.Reflection;

[assembly: AssemblyVersion("4.0.0.0")]

namespace System.Windows
{
    public enum MessageBoxResult
    {
        None = 0,
        OK = 1
    }

    public static partial class MessageBox
    {
        public static MessageBoxResult Show(string messageBoxText)
        {
            Console.Error.WriteLine(messageBoxText);
            return MessageBoxResult.OK;
        }
    }
}
