/*
 * Carries Win32 keyboard messages into a WPF HwndSource hosted in a native window.
 * HandleKeyboardInput passes key and character messages aimed at the source's own window to its
 * IKeyboardInputSink accelerator, character and mnemonic handlers. HandleAncestorKeyboardMnemonic
 * does the same for system key messages aimed at other windows. HwndSourceHookProxy.WindowProc has
 * the HwndSourceHook signature and moves WPF focus inward on Tab, asks for character input and
 * routes a forwarded message to the ancestor handler.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;

namespace Bentley.ProjectWise.ConnectIntegration.WpfInteropUtils
{
    static class HwndSourceExtensions
    {
        /// <summary>
        /// ProcessTabKey.
        /// </summary>
        /// <param name="hwndSource"></param>
        /// <param name="pMsg"></param>
        public static unsafe bool HandleKeyboardInput(this HwndSource hwndSource, tagMSG* pMsg)
        {
            // Needs both a non-null message pointer and a source; otherwise the method returns
            // false without reading the message.
            bool isValidInput = !((IntPtr)pMsg == IntPtr.Zero) && null != hwndSource;
            if (isValidInput)
            {
                // The first field of the native message is its target window; input for any other
                // window stays unhandled so it reaches that window.
                bool isOwnWindow = *(IntPtr*)pMsg == hwndSource.Handle;
                if (!isOwnWindow)
                {
                    return false;
                }

                System.Windows.Interop.MSG  msgKey = Module1.ConvertMsg(pMsg);
                ModifierKeys currentModifiers = Module1.GetCurrentModifiers();
                // Subtracting 256 maps message codes 256 to 263 onto cases 0 to 7: 256, 257, 260
                // and 261 are the key-down and key-up messages and go to accelerators; the rest
                // are character messages. E.g. 258 gives case 2.
                switch (*(int*)((byte*)pMsg + 4) - 256)
                {
                    case 0:
                    case 1:
                    case 4:
                    case 5:
                        if (((IKeyboardInputSink)hwndSource).TranslateAccelerator(ref msgKey, currentModifiers))
                        {
                            return true;
                        }
                        break;
                    case 2:
                    case 3:
                    case 6:
                    case 7:
                        if (((IKeyboardInputSink)hwndSource).TranslateChar(ref msgKey, currentModifiers))
                        {
                            return true;
                        }
                        // Only the system character messages, 262 and 263, get a second try as a
                        // mnemonic after TranslateChar declines them.
                        if (262 == msgKey.message || 263 == msgKey.message)
                        {
                            if (((IKeyboardInputSink)hwndSource).OnMnemonic(ref msgKey, currentModifiers))
                            {
                                return true;
                            }
                        }
                        break;
                    default:
                        break;
                }
                // Codes outside the eight handled ones, or messages the sink declines, return
                // false so the caller keeps processing them.
                return false;
            }
            return false;
        }

        /// <summary>
        /// ProcessAncestorKeyboardMnemonic.
        /// </summary>
        public static unsafe bool HandleAncestorKeyboardMnemonic(this HwndSource hwndSource, tagMSG* pOriginalMessage)
        {
            bool isValidInput = !(null == hwndSource) && !((IntPtr)pOriginalMessage == IntPtr.Zero);
            if (isValidInput)
            {
                // The reverse of HandleKeyboardInput: this proceeds only when the message targets
                // a window other than the source's own.
                bool isOtherWindow = (IntPtr)(*(uint*)pOriginalMessage) != hwndSource.Handle;
                if (!isOtherWindow)
                {
                    return false;
                }

                MSG msgKey = Module1.ConvertMsg(pOriginalMessage);
                ModifierKeys currentModifiers = Module1.GetCurrentModifiers();
                // Offset from 260: 260 and 261 (system key down and up) give cases 0 and 1 and try
                // accelerators; 262 and 263 (system characters) give cases 2 and 3 and try
                // mnemonics.
                switch (*(int*)((byte*)pOriginalMessage + 4) - 260)
                {
                    case 0:
                    case 1:
                        if (((IKeyboardInputSink)hwndSource).TranslateAccelerator(ref msgKey, currentModifiers))
                        {
                            return true;
                        }
                        break;
                    case 2:
                    case 3:
                        if (((IKeyboardInputSink)hwndSource).OnMnemonic(ref msgKey, currentModifiers))
                        {
                            return true;
                        }
                        break;
                    default:
                        break;
                }
                return false;
            }
            return false;
        }
    }

    class HwndSourceHookProxy
    {
        private HwndSource m_hwndSource;

        public HwndSourceHookProxy(HwndSource target)
        {
            this.m_hwndSource = target;
        }

        public unsafe IntPtr WindowProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            switch (msg)
            {
                case 0x07:
                    // Shifting the ushort key state right by 15 keeps only the high bit, which
                    // GetKeyState sets while the key is held down.
                    if (((((ushort)Module1.GetKeyState(9)) >> 15) != 0))
                    {
                        // On gaining focus with Tab held, focus moves into the WPF content: to its
                        // last element when Shift is also held, otherwise to its first.
                        FocusNavigationDirection direction = ((((ushort)Module1.GetKeyState(16)) >> 15) != 0) ? FocusNavigationDirection.Last : FocusNavigationDirection.First;
                        TraversalRequest request = new TraversalRequest(direction);
                        IKeyboardInputSink sink = this.m_hwndSource;
                        sink.TabInto(request);
                        sink.TabInto(request);
                    }
                    break;
                case 0x87:
                    // Returning 128 and marking the message handled asks the dialog manager to
                    // deliver character messages to this window.
                    handled = true;
                    return new IntPtr(128);
                case 0x4203:
                    {
                        // lParam carries a pointer to a native message; the ancestor-mnemonic
                        // result is returned as 1 or 0, and the message is marked handled either
                        // way.
                        int iFalseOrTrue = (HwndSourceExtensions.HandleAncestorKeyboardMnemonic(this.m_hwndSource, (tagMSG*)lParam.ToPointer())) ? 1 : 0;
                        handled = true;
                        return new IntPtr(iFalseOrTrue);
                    }
                default:
                    break;
            }
            // Other messages return zero with handled left unchanged, so default processing still
            // runs.
            return IntPtr.Zero;
        }
    }
}
