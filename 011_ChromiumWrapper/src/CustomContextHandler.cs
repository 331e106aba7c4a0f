/*
 * Suppresses the browser's right-click menu: the menu's items are removed before it would be
 * shown, and the remaining callbacks return false so CefSharp keeps its default handling, which
 * then has no items to show.
 */
using CefSharp;


namespace ChromiumWrapper
    {
    /// <summary>
    /// Handler to override right-click context menu
    /// </summary>
    public class CustomContextHandler : IContextMenuHandler
        {
        
        /// <summary>
        /// Clearing the model here is the only step that hides the menu.
        /// </summary>
        public void OnBeforeContextMenu ( IWebBrowser browserControl, IBrowser browser, IFrame frame, IContextMenuParams parameters, IMenuModel model )
            {
            // Remove all context menu items
            model.Clear ();
            }

        /// <summary>
        /// With no items shown, no command should reach this method.
        /// </summary>
        public bool OnContextMenuCommand ( IWebBrowser browserControl, IBrowser browser, IFrame frame, IContextMenuParams parameters, CefMenuCommand commandId, CefEventFlags eventFlags )
            {
            return false;
            }

        public void OnContextMenuDismissed ( IWebBrowser browserControl, IBrowser browser, IFrame frame )
            {
            
            }

        public bool RunContextMenu ( IWebBrowser browserControl, IBrowser browser, IFrame frame, IContextMenuParams parameters, IMenuModel model, IRunContextMenuCallback callback )
            {
          
            return false;
            }
        }
    }
