using System;
using System.Windows;
using System.Windows.Interop;
using Screen = System.Windows.Forms.Screen;

namespace Bentley.Deliverables.WebUI.Dialogs
{
    /// <summary>Determines where to place and/or how to resize the PWDM embedded dialog.</summary>
    internal static class WindowLocationDeterminer
    {
        private static void ClampWindowCoordinatesToScreen(EmbeddedBrowserWindow window, Screen targetScreen)
        {
            if (window.Height > targetScreen.WorkingArea.Height)
            {
                window.Height = targetScreen.WorkingArea.Height;
            }
            if (window.Top < targetScreen.WorkingArea.Top)
            {
                window.Top = targetScreen.WorkingArea.Top;
            }
            if (window.Top + window.Height > targetScreen.WorkingArea.Top + targetScreen.WorkingArea.Height)
            {
                window.Top = (targetScreen.WorkingArea.Top + targetScreen.WorkingArea.Height) - window.Height;
            }

            if (window.Width > targetScreen.WorkingArea.Width)
            {
                window.Width = targetScreen.WorkingArea.Width;
            }
            if (window.Left < targetScreen.WorkingArea.Left)
            {
                window.Left = targetScreen.WorkingArea.Left;
            }
            if (window.Left + window.Width > targetScreen.WorkingArea.Left + targetScreen.WorkingArea.Width)
            {
                window.Left = (targetScreen.WorkingArea.Left + targetScreen.WorkingArea.Width) - window.Width;
            }
        }

        /// <summary>Determines where to place and/or how to resize the PWDM embedded dialog.</summary>
        /// <param name="window">The embedded PWDM applet window.</param>
        /// <param name="targetScreen">The screen to calculate for.</param>
        /// <param name="center">Set to <c>true</c> to center the window within its working area on the specified <paramref name="targetScreen"/>.</param>
        public static void DetermineLocation(EmbeddedBrowserWindow window, Screen targetScreen, bool center)
        {
            // Determine the scale factor between the Screen the window is on and
            // our target screen.
            Screen activeScreen = Screen.FromHandle(new WindowInteropHelper(window).Handle);
            double widthScale = Convert.ToDouble(activeScreen.WorkingArea.Width) / Convert.ToDouble(targetScreen.WorkingArea.Width);
            double heightScale = Convert.ToDouble(activeScreen.WorkingArea.Height) / Convert.ToDouble(targetScreen.WorkingArea.Height);

            // Determine where we should place the window, translating to coordinates on the new
            // screen.
            window.Left = ((window.Left - activeScreen.WorkingArea.X) / widthScale) + targetScreen.WorkingArea.X;
            window.Top = ((window.Top - activeScreen.WorkingArea.Y) / heightScale) + targetScreen.WorkingArea.Y;

            ClampWindowCoordinatesToScreen(window, targetScreen);

            if (center)
            {
                window.Left = Math.Max(0, (targetScreen.WorkingArea.Width - window.Width) / 2.0) + targetScreen.WorkingArea.X;
                window.Top = Math.Max(0, (targetScreen.WorkingArea.Height - window.Height) / 2.0) + targetScreen.WorkingArea.Y;
            }
        }

        /// <summary>Makes the window not take up the whole screen.</summary>
        /// <param name="window">The embedded PWDM applet window.</param>
        public static void RestoreSize(EmbeddedBrowserWindow window)
        {
            Rect currentBounds = window.RestoreBounds;

            window.Width = currentBounds.Width;
            window.Height = currentBounds.Height;
        }
    }
}
