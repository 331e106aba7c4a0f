// Stand-in for WPF's PresentationCore (added for the upload service configuration tool's tests, 035/065):
// System.Windows.Visibility, which every wizard page view model of the tool holds, with WPF's values.
namespace System.Windows
{
    public enum Visibility
    {
        Visible = 0,
        Hidden = 1,
        Collapsed = 2
    }
}
