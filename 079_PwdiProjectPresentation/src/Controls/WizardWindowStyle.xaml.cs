/*
 * Code-behind for a resource dictionary that gives windows a custom chrome. Handlers on template
 * parts close, minimize, maximize, drag and resize the templated Window, and converters show or
 * hide buttons and choose edge cursors from its ResizeMode. Every handler reaches its Window
 * through the sender's TemplatedParent via WindowExts and does nothing when that parent is not a
 * Window. Edge resizing and the system menu use Win32 WM_SYSCOMMAND messages sent to the window
 * handle instead of WPF APIs.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Runtime.InteropServices;
using System.Windows.Input;
using System.Windows.Interop;
using System.Reflection;
using System.Windows.Media;
using System.Windows.Controls;
using ProjectWise.Integrations.Common.Utils;

namespace PwdiProjectPresentation.Controls
{
    public partial class WizardWindowStyle : ResourceDictionary
    {
        /// <summary>
        /// DragSize adds each value to SC_SIZE to form the system command that selects the edge or
        /// corner Windows sizes. The numbers must therefore keep these exact values, not follow
        /// declaration order.
        /// </summary>
        public enum ResizeAction
        {
            Left        = 1,
            Right       = 2,
            Top         = 3,
            Bottom      = 6,
            TopLeft     = 4,
            TopRight    = 5,
            BottomLeft  = 7,
            BottomRight = 8
        }

        internal static class NativeMethods
        {
            /// <summary>
            /// Synchronous user32 SendMessage, which returns only after the target window has
            /// handled the message.
            /// </summary>
            [DllImport("user32.dll", EntryPoint = "SendMessage", CharSet = CharSet.Auto)]
            public static extern IntPtr SendMessage(IntPtr hWnd, uint Msg, IntPtr wParam, IntPtr lParam);
        }

        #region Window buttons
        private void btnClose_Click(Object sender, RoutedEventArgs e)
        {
            sender.ProcWindowFromTemplate((Window wnd) => { wnd.Close();});
        }

        private void btnMin_Click(Object sender, RoutedEventArgs e)
        {
            sender.ProcWindowFromTemplate((Window wnd) => { wnd.WindowState = System.Windows.WindowState.Minimized;});
        }

        private void btnMax_Click(Object sender, RoutedEventArgs e)
        {
            // Toggles between maximized and normal; a minimized window becomes maximized.
            sender.ProcWindowFromTemplate((Window wnd) => { wnd.WindowState = (wnd.WindowState == System.Windows.WindowState.Maximized)
                                                                                ? System.Windows.WindowState.Normal
                                                                                : System.Windows.WindowState.Maximized; 
                                                          });
        }
        #endregion

        #region Window resizing
        private const int WM_SYSCOMMAND = 0x0112;
        private const int SC_SIZE = 0xF000;
        private const int SC_KEYMENU = 0xF100;

        private void OnResizeT(object sender, MouseButtonEventArgs e)
        {
            OnResize(sender, ResizeAction.Top);
        }

        private void OnResizeB(object sender, MouseButtonEventArgs e)
        {
            OnResize(sender, ResizeAction.Bottom);
        }

        private void OnResizeL(object sender, MouseButtonEventArgs e)
        {
            OnResize(sender, ResizeAction.Left);
        }

        private void OnResizeR(object sender, MouseButtonEventArgs e)
        {
            OnResize(sender, ResizeAction.Right);
        }

        private void OnResizeTL(object sender, MouseButtonEventArgs e)
        {
            OnResize(sender, ResizeAction.TopLeft);
        }

        private void OnResizeTR(object sender, MouseButtonEventArgs e)
        {
            OnResize(sender, ResizeAction.TopRight);
        }

        private void OnResizeBL(object sender, MouseButtonEventArgs e)
        {
            OnResize(sender, ResizeAction.BottomLeft);
        }

        private void OnResizeBR(object sender, MouseButtonEventArgs e)
        {
            OnResize(sender, ResizeAction.BottomRight);
        }

        /// <summary>
        /// Acts only while the left button is down and the window is in normal state with
        /// ResizeMode CanResizeWithGrip. A maximized window, or any other resize mode, ignores the
        /// edge press.
        /// </summary>
        private void OnResize(object sender, ResizeAction action)
        {
            if (Mouse.LeftButton == MouseButtonState.Pressed)
            {
                sender.ProcWindowFromTemplate((Window wnd) =>
                    {
                        if (wnd.WindowState == System.Windows.WindowState.Normal && 
                            wnd.ResizeMode  == ResizeMode.CanResizeWithGrip)
                        {
                            DragSize(wnd.GetWindowHandle(), action);
                        }
                    });
            }
        }
        #endregion

        #region Dragging the window
        /// <summary>
        /// A double click on the window icon closes the window, a single click opens the system menu.
        /// </summary>
        private void wndIcon_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ClickCount > 1)
            {
                sender.ProcWindowFromTemplate((Window wnd) =>
                    {
                        wnd.Close();
                    });
            }
            else
            {
                sender.ProcWindowFromTemplate((Window wnd) =>
                    {
                        NativeMethods.SendMessage(wnd.GetWindowHandle(), WM_SYSCOMMAND, (IntPtr)SC_KEYMENU, (IntPtr)' ');
                    });
            }
        }

        private void wndHeader_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ClickCount > 1)
            {
                // A double-click toggles maximize only where the maximize button would show
                // (CanResize or CanResizeWithGrip). If the sender has no templated Window, the
                // default false skips it.
                if (sender.FuncWindowFromTemplate((Window wnd) => { return MaxBtnShowConverter.NeedToShow(wnd.ResizeMode); }, false))
                {
                    btnMax_Click(sender, e);
                }
            }
            else
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                // The LeftButton check matters because DragMove throws when the left button is not
                // pressed.
                sender.ProcWindowFromTemplate((Window wnd) => { wnd.DragMove(); });
            }
        }

        private void wndHeader_MouseMove(object sender, MouseEventArgs e)
        {
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                sender.ProcWindowFromTemplate((Window wnd) => 
                { 
                    if (wnd.WindowState == System.Windows.WindowState.Maximized)
                    {
                        // Restore the maximized window while dragging its header and place it so that the
                        // cursor stays at a proportional location within the title bar.
                        wnd.BeginInit();    // Prevent the window from being first seen (and thus animated) at the maximized location.
                        // When the bar length is computed, 40 units at each end of the header are
                        // excluded, and Math.Max keeps that length at no less than 40.
                        const double ExtraClickAreaForRestore = 40;
                        var clickLocation = e.MouseDevice.GetPosition(wnd);
                        // Calculate the title bar's size with the (maximized) window's current size.
                        var actualTitleBarSize = Math.Max(wnd.ActualWidth - 2 * ExtraClickAreaForRestore, ExtraClickAreaForRestore);
                        // Example: a click at X = 1000 in a maximized window 1920 wide gives a bar
                        // of 1840. If the restored width is 600, the bar is 520, so Left = 960 ×
                        // (1 − 520/1840) ≈ 689 and the cursor lands at the same 52% of the
                        // restored bar.
                        wnd.WindowState = System.Windows.WindowState.Normal;
                        // Calculate the title bar's size with the restored window width.
                        var restoredTitleBarSize = Math.Max(wnd.ActualWidth - 2 * ExtraClickAreaForRestore, ExtraClickAreaForRestore);
                        // Interpolate the title bar click location proportionally between maximized and restored sizes.
                        wnd.Left = (clickLocation.X - ExtraClickAreaForRestore) * (1 - restoredTitleBarSize / actualTitleBarSize);
                        wnd.Top = -7;
                        // EndInit follows the position change so the window first appears at its
                        // restored spot. DragMove then continues the drag while the button is
                        // still held.
                        wnd.EndInit();
                        wnd.DragMove(); 
                    }
                });
            }
        }
        #endregion

        /// <summary>
        /// The first SendMessage runs the Windows sizing loop for the chosen edge and returns when
        /// that loop ends. The second then delivers a left-button release to the same window.
        /// </summary>
        private void DragSize(IntPtr handle, ResizeAction resizeAct)
        {
            NativeMethods.SendMessage(handle, WM_SYSCOMMAND, (IntPtr)(SC_SIZE + (int)resizeAct), (IntPtr)0);
            NativeMethods.SendMessage(handle, Win32.WM_LBUTTONUP, IntPtr.Zero, IntPtr.Zero);
        }
    }

    /// <summary>
    /// Find the Window that owns a control, either by walking visual parents or through a
    /// template's TemplatedParent, and run a callback on it.
    /// </summary>
    internal static class WindowExts
    {
        /// <summary>
        /// Begins at the parent of the given object, so the object itself is never tested. A
        /// non-DependencyObject, or a tree with no Window, runs nothing.
        /// </summary>
        public static void ProcWindowFromChild(this object childDependencyObject, Action<Window> proc)
        {   
            DependencyObject prnt = childDependencyObject as DependencyObject;
            while (prnt != null)
            {
                prnt = VisualTreeHelper.GetParent(prnt);
                if (prnt is Window)
                {
                    proc((prnt as Window));
                    return;
                }
            }
        }

        public static T FuncWindowFromChild<T>(this object childDependencyObject, Func<Window, T> func, T defaultValue)
        {   
            DependencyObject prnt = childDependencyObject as DependencyObject;
            while (prnt != null)
            {
                prnt = VisualTreeHelper.GetParent(prnt);
                if(prnt is Window)
                {
                    return (func((prnt as Window)));
                }
            }

            return defaultValue;
        }

        /// <summary>
        /// The argument must be a FrameworkElement, since the cast throws otherwise. The action
        /// runs only when its TemplatedParent is a Window, that is, when the element is part of
        /// that window's template.
        /// </summary>
        public static void ProcWindowFromTemplate(this object templateFrameworkElement, Action<Window> proc)
        {
            Window wnd = ((FrameworkElement)templateFrameworkElement).TemplatedParent as Window;
            if (wnd != null)
            {
                proc(wnd);
            }
        }

        public static T FuncWindowFromTemplate<T>(this object templateFrameworkElement, Func<Window, T> func, T defaultValue)
        {
            Window wnd = ((FrameworkElement)templateFrameworkElement).TemplatedParent as Window;
            if (wnd != null)
            {
                return func(wnd);
            }

            return defaultValue;
        }

        /// <summary>
        /// Returns IntPtr.Zero until the window's Win32 handle has been created, for example before
        /// the window is shown.
        /// </summary>
        public static IntPtr GetWindowHandle(this Window window)
        {
            WindowInteropHelper helper = new WindowInteropHelper(window); 
            return helper.Handle;
        }
    }

    public class MaxBtnShowConverter : System.Windows.Data.IValueConverter
    {
        internal static bool NeedToShow(ResizeMode resMode)
        {
            // Relies on the ResizeMode order NoResize < CanMinimize < CanResize <
            // CanResizeWithGrip, so maximize shows for the last two.
            return (resMode >= ResizeMode.CanResize);
        }

        public object Convert(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return NeedToShow((ResizeMode)value) ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// These converters are one-way; ConvertBack returns null.
        /// </summary>
        public object ConvertBack(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }

    public class MinBtnShowConverter : System.Windows.Data.IValueConverter
    {
        internal static bool NeedToShow(ResizeMode resMode)
        {
            // Minimize shows for every mode except NoResize.
            return (resMode >= ResizeMode.CanMinimize);
        }

        public object Convert(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return NeedToShow((ResizeMode)value) ? Visibility.Visible : Visibility.Collapsed;
        }

        public object ConvertBack(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }

    /// <summary>
    /// Turns a cursor name given as ConverterParameter into the matching static Cursors property,
    /// for example "SizeNWSE" yields Cursors.SizeNWSE, but only for CanResizeWithGrip windows. Any
    /// other mode, a missing parameter or an unknown name gives Arrow.
    /// </summary>
    public class ResizeCursorConverter : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (parameter == null)
            {
                return Cursors.Arrow;
            }

            if (!(parameter is Cursor) && ((ResizeMode)value) == ResizeMode.CanResizeWithGrip)
            {
                System.Type typCursors = typeof(Cursors);
                PropertyInfo prpCur    = typCursors.GetProperty(parameter.ToString());
                if (null != prpCur)
                {
                    return prpCur.GetValue(null);
                }
            }

            return Cursors.Arrow;
        }

        public object ConvertBack(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
