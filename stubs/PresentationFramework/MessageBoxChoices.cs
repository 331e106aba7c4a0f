// Stand-in for WPF's PresentationFramework (added for 114 IssuesProvider's tests): the message box choices that the
// issue service client's host interface (IMessageProvider.MsgBox) names, with WPF's values.
namespace System.Windows
{
    public enum MessageBoxButton
    {
        OK = 0,
        OKCancel = 1,
        YesNoCancel = 3,
        YesNo = 4
    }

    public enum MessageBoxImage
    {
        None = 0,
        Error = 16,
        Question = 32,
        Warning = 48,
        Information = 64
    }
}
