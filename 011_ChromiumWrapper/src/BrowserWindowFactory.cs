using System;
using System.Windows.Interop;

namespace ChromiumWrapper
    {
    /// <summary>
    /// This class is the "Wrapper"/entry point for creating a WPF window
    /// </summary>
    public static class BrowserWindowFactory
        {
        /// <summary>
        /// Static Method for creating an instance of the MainWindow.
        /// This opens up a modal window.
        /// </summary>
        /// <param name="hWnd">Caller window to be set as Owner.</param>
        /// <param name="windowTitle">Window Title for styling</param>
        /// <param name="datasourceName">Datasource Name</param>
        /// <param name="objectId">Object ID</param>
        /// <param name="isDocument">Is Document or Folder</param>
        /// <param name="objectName">Object Name</param>
        /// <param name="projectId">Project ID</param>
        /// <param name="workAreaId">Workarea ID</param>
        public static void CreateBrowserWindow ( IntPtr hWnd, String windowTitle, String datasourceName, Guid objectId, bool isDocument, string objectName, Guid? projectId, Guid? workAreaId )
            {
            var browserWindow = new MainWindow ( datasourceName, objectId, isDocument, objectName, projectId, workAreaId );
            browserWindow.Title = windowTitle;
            var helper = new WindowInteropHelper ( browserWindow );
            helper.Owner = hWnd;
            browserWindow.ShowDialog ();
            }
        }
    }
