/*
 * Drives a ribbon toggle button that switches document-management integration on and off through
 * an IDmsOnOffProvider, and keeps the rest of the tab in step with it. The constructor records the
 * newest handler in the static Instance, first unhooking the previous instance from its provider's
 * event, so only the latest handler reacts to state changes. A provider state change, or a call to
 * RaiseCanExecuteChanged, raises CanExecuteChanged and then SyncButtonState. SyncButtonState
 * rewrites the button text and tooltip and enables or disables the tab's panels and matching Quick
 * Access Toolbar buttons. Execute only flips the provider's DmsEnabled flag.
 */
using System;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.Ribbon;
using Autodesk.Windows;
using Res = ODMAManagedArx.Properties.Resources;

namespace ODMAManagedArx 
{
    internal class DmsOnOffCommandHandler : System.Windows.Input.ICommand
    {
        private RibbonCommandButton m_OnOffbutton = null;
        internal RibbonTab m_projectWiseTab;
        private IDmsOnOffProvider m_DmsOnOffprovider = null;

        /// <summary>
        /// Kept static so the next constructor can remove this exact delegate from the old
        /// provider's event.
        /// </summary>
        private static EventHandler s_dmsStateChangedHandler = null;
        internal static DmsOnOffCommandHandler Instance = null;

        public DmsOnOffCommandHandler(IDmsOnOffProvider DmsOnOffprovider, RibbonCommandButton OnOffbutton, RibbonTab projectWiseTab)
        {
            if (Instance != null)
            {
                Instance.m_DmsOnOffprovider.DmsStateChanged -= s_dmsStateChangedHandler;
                Instance.m_DmsOnOffprovider = null;
            }

            m_OnOffbutton = OnOffbutton;
            UpdateButtonImage();
            m_projectWiseTab = projectWiseTab;
            m_DmsOnOffprovider = DmsOnOffprovider;

            s_dmsStateChangedHandler = new EventHandler(DmsOnOffprovider_DmsStateChanged);
            m_DmsOnOffprovider.DmsStateChanged += s_dmsStateChangedHandler;

            Instance = this;
        }

        /// <summary>
        /// Static, so it can be called without a handler reference; it always applies the "off"
        /// bitmaps to both image sizes of the current instance's button, and does nothing before
        /// any instance exists.
        /// </summary>
        internal static void UpdateButtonImage()
        {
            if (Instance != null && Instance.m_OnOffbutton != null)
            {
                // workaround for the defaullt image reset
                Instance.m_OnOffbutton.Image = PWRibbon.ImageSourceFromBitmap(Res.dmsoff_small);
                Instance.m_OnOffbutton.LargeImage = PWRibbon.ImageSourceFromBitmap(Res.dmsoff);
            }
        }

        /// <summary>
        /// Listeners are notified first, then the button and panels are brought in line with the
        /// new state.
        /// </summary>
        private void DmsOnOffprovider_DmsStateChanged(object sender, EventArgs e)
        {
            if (CanExecuteChanged != null)
                CanExecuteChanged(sender, e);

            SyncButtonState();
        }

        public bool CanExecute(object parameter)
        {
            // With no provider, the command is always executable.
            return ((m_DmsOnOffprovider == null) || m_DmsOnOffprovider.CanChangeState);
        }

        /// <summary>
        /// Centres the text in a width of the Integration resource length plus two, using spaces;
        /// text that is already that long or longer comes back unchanged. Example: with width 13
        /// and a 6-character text, PadLeft(6 + 7 / 2 = 9) adds 3 spaces and PadRight(13) adds 4, so
        /// the odd extra space goes on the right.
        /// </summary>
        private string AdjustButtonText(string sBtnText)
        {
            string strFormatted = sBtnText;
            int iExpectedLen = Res.Integration.Length + 2;
            if (sBtnText.Length < iExpectedLen)
            {
                strFormatted = strFormatted.PadLeft(sBtnText.Length + (iExpectedLen - sBtnText.Length) / 2);
                strFormatted = strFormatted.PadRight(iExpectedLen);
            }
            return strFormatted;
        }

        /// <summary>
        /// Matches on exact runtime types, so subclasses of the button or row panel types are
        /// ignored; row panels recurse into their children.
        /// </summary>
        private void ChangeButtonState(RibbonItem oRI, RibbonPanel oRP, bool bEnablePanels)
        {
            if (typeof(RibbonCommandButton) == oRI.GetType())
            {
                RibbonCommandButton btn = (RibbonCommandButton)oRI;
                foreach (RibbonItem item in ComponentManager.QuickAccessToolBar.Items)
                {
                    if (typeof(RibbonCommandButton) == item.GetType())
                    {
                        RibbonCommandButton qaBtn = (RibbonCommandButton)item;
                        // Quick Access buttons without a MenuMacroId are skipped, and the loop
                        // stops at the first match. On ordinary panels the button follows the
                        // panels' enabled state. On the DMS_INTEGRATION panel it copies the
                        // toggle's tooltip and enabled state.
                        if (qaBtn.MenuMacroId != null)
                            if ((btn.Id == qaBtn.MenuMacroId) || (btn.MenuMacroId == qaBtn.MenuMacroId))
                                if (oRP.Source.UID != "DMS_INTEGRATION")
                                {
                                    qaBtn.IsEnabled = bEnablePanels;
                                    break;
                                }
                                else
                                {
                                    qaBtn.ToolTip = m_OnOffbutton.ToolTip;
                                    qaBtn.IsEnabled = m_OnOffbutton.IsEnabled;
                                    break;
                                }
                    }
                }
            }
            else if (typeof(RibbonRowPanel) == oRI.GetType())
            {
                RibbonRowPanel rrp = (RibbonRowPanel)oRI;
                foreach (RibbonItem item in rrp.Items)
                    ChangeButtonState(item, oRP, bEnablePanels);
            }
        }

        private void SyncButtonState()
        {
            bool bEnablePanels = true;
            // The toggle is clickable only while integration is globally allowed and the provider
            // currently permits a change.
            bool bEnableCtrl = m_DmsOnOffprovider.CanChangeState && m_DmsOnOffprovider.GlobalDmsEnabled;

            // Only when integration is both globally allowed and locally on does the button offer
            // "disable"; every other combination offers "enable" and turns the panels off.
            if ((m_DmsOnOffprovider.GlobalDmsEnabled) && (m_DmsOnOffprovider.DmsEnabled))
            {
                m_OnOffbutton.Text = AdjustButtonText(Res.DisableIntegration);
                m_OnOffbutton.ToolTip = Res.DisableIntegrationToolTip;

                if (!m_DmsOnOffprovider.CanChangeState)
                    m_OnOffbutton.ToolTip += ("\n" + Res.DisableIntegrationTemporaryProhibitedToolTip);
            }
            else
            {
                m_OnOffbutton.Text = AdjustButtonText(Res.EnableIntegration);
                m_OnOffbutton.ToolTip = Res.EnableIntegrationToolTip;

                if (!m_DmsOnOffprovider.GlobalDmsEnabled)
                    m_OnOffbutton.ToolTip += ("\n" + Res.EnableIntegrationProhibitedToolTip);

                bEnablePanels = false;
            }
            m_OnOffbutton.IsEnabled = bEnableCtrl;

            foreach (RibbonPanel oRP in m_projectWiseTab.Panels)
            {
                // Panels that contain an item with ID_SFM are left entirely untouched.
                if (oRP.FindItem("ID_SFM") == null)
                {
                    // The DMS_INTEGRATION panel keeps its own enabled state, and panels without a
                    // Source are skipped in both steps.
                    if ((oRP.Source != null) && (oRP.Source.UID != "DMS_INTEGRATION"))
                        oRP.IsEnabled = bEnablePanels;
                    if (oRP.Source != null)
                        foreach (RibbonItem oBut in oRP.Source.Items)
                            ChangeButtonState(oBut, oRP, bEnablePanels);
                }
            }

            // Asks WPF to re-query CanExecute on all commands so bound controls refresh.
            System.Windows.Input.CommandManager.InvalidateRequerySuggested();
        }

        public event EventHandler CanExecuteChanged;
        /// <summary>
        /// Clears the check state so the button does not stay shown as pressed, then inverts the
        /// provider's DmsEnabled.
        /// </summary>
        public void Execute(object parameter)
        {
            //This function is run when the command is executed (when the button is clicked, etc.)
            RibbonCommandButton btn = parameter as RibbonCommandButton;

            if (btn != null)
            {
                btn.IsCheckable = false;
                btn.IsChecked = false;
            }

            m_DmsOnOffprovider.DmsEnabled = !m_DmsOnOffprovider.DmsEnabled;
        }

        /// <summary>
        /// Forces the same refresh a provider event would cause on the current instance, with the
        /// instance as sender.
        /// </summary>
        public static void RaiseCanExecuteChanged()
        {
            if (Instance != null)
            {
                if (Instance.CanExecuteChanged != null)
                    Instance.CanExecuteChanged(Instance, new EventArgs());
                Instance.SyncButtonState();
            }
        }
    }
}
