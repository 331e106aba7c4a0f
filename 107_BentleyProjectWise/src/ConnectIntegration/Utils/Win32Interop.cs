using System;
using System.Windows;
using System.Windows.Interop;

namespace Bentley.ProjectWise.ConnectIntegration.Utils
{

    /*=====================================================================================**//**
    * This class provides integration with the Win32 API.
    +===============+===============+===============+===============+===============+======*/
    internal static class Win32Interop
    {
        /*---------------------------------------------------------------------------------**//**
        * This method allows to assign the owner window to a window shown as DialogResult, which
        * in turn makes sure that the parent window is disabled and that the Escape key closes
        * the child window without sending cancel messages to the parent.
        * 
        * @param ownerWindowHandle
        * @bsimethod
        +---------------+---------------+---------------+---------------+---------------+------*/
        public static bool? ShowDialog(this Window window, IntPtr ownerWindowHandle)
        {
            var windowInteropHelper = new WindowInteropHelper(window);
            windowInteropHelper.Owner = ownerWindowHandle;

            return window.ShowDialog();
        }
    }
}
