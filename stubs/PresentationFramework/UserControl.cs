// Stand-in for WPF's PresentationFramework (added for the upload service configuration tool's tests, 035/065/094):
// System.Windows.Controls.UserControl, the type of the pages that a configuration plug-in hands to the wizard.
namespace System.Windows.Controls
{
    public class UserControl
    {
    }
}
