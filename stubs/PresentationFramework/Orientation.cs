// Stand-in for WPF's PresentationFramework (added for the CAD plug-in's DMS ribbon, 111): the orientation of the
// ribbon buttons.
namespace System.Windows.Controls
{
    public enum Orientation
    {
        Horizontal = 0,
        Vertical = 1
    }
}
