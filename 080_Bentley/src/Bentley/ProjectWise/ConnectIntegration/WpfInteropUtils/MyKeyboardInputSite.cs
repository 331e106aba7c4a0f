/*
 * Keyboard input site for WPF content inside a native parent window: when WPF runs out of tab
 * stops, focus goes back to the parent's controls through a message posted to the parent.
 */
using System.Windows.Input;
using System.Windows.Interop;

namespace Bentley.ProjectWise.ConnectIntegration.WpfInteropUtils
{
    class MyKeyboardInputSite : System.Windows.Interop.IKeyboardInputSite
    {
        private System.Windows.Interop.IKeyboardInputSink m_KeyboardInputSink;

        private unsafe HWND__* m_parentHwnd;

        public unsafe MyKeyboardInputSite(HWND__* parentHwnd)
        {
            this.m_parentHwnd = parentHwnd;
        }

        public virtual System.Windows.Interop.IKeyboardInputSink Sink
        {
            get { return this.m_KeyboardInputSink; }
            set { this.m_KeyboardInputSink = value; }
        }

        public virtual unsafe bool OnNoMoreTabStops(TraversalRequest request)
        {
            // Only Next and Down count as forward; any other direction, such as Previous, Up,
            // First or Last, gives previous = 1, so the parent moves back.
            int forward = 
            (
                (request.FocusNavigationDirection == FocusNavigationDirection.Next)
                ||
                (request.FocusNavigationDirection == FocusNavigationDirection.Down)
            ) ? 1 : 0;

            int previous = (forward != 0) ? 0 : 1;

            // WM_NEXTDLGCTL moves keyboard focus to the next or previous control of the parent.
            Module1.PostMessageW(m_parentHwnd, 0x28, (uint)previous, 0);

            // Returning true tells WPF the request was taken; PostMessageW only queues the
            // message, so focus moves after this returns.
            return true;
        }


        public virtual void Unregister()
        {
            Sink = null;
        }
    }
}
