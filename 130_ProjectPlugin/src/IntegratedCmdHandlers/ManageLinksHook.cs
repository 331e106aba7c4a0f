/*
 * Recognises Revit's Manage Links dialog by checking for four fixed control ids. Once it matches,
 * it subclasses the dialog. As each tab page is shown or selected, it attaches a
 * ManageLinksTabHook to that page, passing the file extensions that belong to the tab's position.
 * ProcessWindow is the entry point: on a match it calls UnHook on the shared WinHook and attaches
 * to the dialog, and from then on NewWndProc drives the work. _idToTabs keeps the tab hooks so
 * each page is hooked only once, and all of them are detached together when the dialog is
 * destroyed.
 */
using System;
using ProjectWise.Integrations.Common.Utils;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using ProjectPlugin.Utils;
using System.Windows;
using PwdiProject;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Project Browser hook to get messages from the Link manage dialog
    /// </summary>
    public class ManageLinksHook : WndProcHook, ProjectPlugin.Utils.IHook
    {
        #region Data
        protected const int ManageLinksHookHandler_OKBtn = 1;
        protected const int ManageLinksHookHandler_CancelBtn = 2;
        protected const int ManageLinksHookHandler_ApplyBtn = 12321;

        protected const int ManageLinksHookHandler_TabCtrl = 12320;

        /// <summary>
        /// A window counts as the dialog only when every one of these ids resolves to a child
        /// control. For example, a dialog with OK and Cancel but no control 12320 is ignored.
        /// </summary>
        readonly List<int> _probeIds = new List<int>()
        {
            ManageLinksHookHandler_OKBtn,
            ManageLinksHookHandler_CancelBtn,
            ManageLinksHookHandler_ApplyBtn,
            ManageLinksHookHandler_TabCtrl
        };

        /// <summary>
        /// Indexed by tab position, so tab 1 maps to ".ifc.ifcZIP.ifcXML". The tab hook tests an
        /// extension against the whole string with a lowercased substring check, which lets several
        /// extensions share one entry.
        /// </summary>
        readonly List<string> _refExtPerTab = new List<string>()
        {
            ".rvt",
            ".ifc.ifcZIP.ifcXML",
            ".dwg.dxf.dgn.sat.skp.",
            ".dwfx.dwf",
            ".rcp.rcs"
        };

        /// <summary>
        /// Keyed by the lParam stored on each tab item, which AttachManageLinksTab treats as the
        /// window handle of that tab's page.
        /// </summary>
        readonly Dictionary<IntPtr, ManageLinksTabHook> _idToTabs = new Dictionary<IntPtr, ManageLinksTabHook>();

        IntPtr _hTabCtrl;

        #endregion

        #region Properties
        public WinHooks WinHook { get; set; }
        #endregion

        #region Processing
        /// <summary>
        /// Processes Revit second level modal controls
        /// </summary>
        /// <param name="hwnd">Window handle to process</param>
        public void ProcessWindow(IntPtr hwnd)
        {
            // find out if it's manage links modal window
            if (_probeIds.All(
                itm =>
                IntPtr.Zero != Win32.GetDlgItem(hwnd, itm)))
            {
                // Kept so AttachManageLinksTab can query the tab control for its current
                // selection.
                _hTabCtrl = Win32.GetDlgItem(hwnd, ManageLinksHookHandler_TabCtrl);
                WinHook.UnHook();
                Attach(hwnd);
            }
        }

        #endregion

        #region Overrides

        /// <summary>
        /// New Window procedure for hook
        /// </summary>
        /// <param name="hwnd">Window handle</param>
        /// <param name="msg">Window message</param>
        /// <param name="wParam">wParam window messge parameter</param>
        /// <param name="lParam">lParam window messge parameter</param>
        /// <returns></returns>
        public override IntPtr NewWndProc(IntPtr hwnd, uint msg, IntPtr wParam, IntPtr lParam)
        {
            switch (msg)
            {
                // Covers the page shown when the dialog first appears; later tab switches arrive
                // as WM_NOTIFY.
                case (uint)Win32.WM_SHOWWINDOW:
                    {
                        AttachManageLinksTab();
                    }
                    break;

                case (uint)Win32.WM_DESTROY:
                    {
                        foreach (ManageLinksTabHook hook in _idToTabs.Values)
                            hook.Detach();
                    }
                    break;

                case (uint)Win32.WM_NOTIFY:
                    {
                        // For WM_NOTIFY the low word of wParam is the sending control's id, so
                        // only notifications from the tab control trigger a re-check.
                        int code = wParam.ToInt32() & 0xffff;
                        if (ManageLinksHookHandler_TabCtrl == code)
                        {
                            AttachManageLinksTab();
                        }
                    }
                    break;
            }

            // Every message, including the three handled above, still goes to the base procedure
            // so the dialog keeps its own behaviour.
            return base.NewWndProc(hwnd, msg, wParam, lParam);
        }

        private void AttachManageLinksTab()
        {
            IntPtr curIdNative = Win32.SendMessage(_hTabCtrl, Win32.TCM_GETCURSEL, IntPtr.Zero, IntPtr.Zero);
            Win32.TCITEM itemData = new Win32.TCITEM { mask = (uint)Win32.TCIF.PARAM };
            IntPtr paramId = IntPtr.Zero;

            // Asks only for the item's lParam; a failed query or a zero lParam leaves nothing to
            // hook.
            if (Win32.SendMessage(_hTabCtrl, Win32.TCM_GETITEMW, curIdNative, ref itemData) != IntPtr.Zero)
                paramId = itemData.lParam;

            if (paramId == IntPtr.Zero)
                return;

            // A page that is already hooked is skipped, so repeated show or selection messages
            // don't stack hooks.
            if (_idToTabs.ContainsKey(paramId))
                return;

            curIdNative = Win32.SendMessage(_hTabCtrl, Win32.TCM_GETCURSEL, IntPtr.Zero, IntPtr.Zero);

            int curId = curIdNative.ToInt32();

            // Tabs beyond the five known entries get no hook.
            if (curId >= _refExtPerTab.Count)
                return;

            string curRefExt = _refExtPerTab[curIdNative.ToInt32()];

            ManageLinksTabHook tabHook = new ManageLinksTabHook(curRefExt);
            tabHook.Attach(paramId);
            _idToTabs.Add(paramId, tabHook);
        }

        #endregion
    }
}
