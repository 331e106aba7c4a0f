// Stand-in for WPF's PresentationFramework (added for 123 SharePointPlugin's tests): System.Windows.Window, the type
// of the owner window that the host hands to IPluginCA.getFolderData.
namespace System.Windows
{
    public class Window
    {
    }
}
