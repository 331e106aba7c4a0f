// Stand-in for WPF's Windows Forms interop (WindowsFormsIntegration), which Mono lacks: ElementHost as a plain Windows
// Forms control that holds its WPF child (stubs/PresentationCore) and draws nothing, so that a form holding one loads.
namespace System.Windows.Forms.Integration
{
    public class ElementHost : Control
    {
        public UIElement Child { get; set; }
    }
}
