using Autodesk.AutoCAD.Ribbon;
using Autodesk.Windows;
using System;
using System.Windows;

namespace ODMAManagedArx
{
    /// <summary>
    /// OnOffButton ICommand module
    /// </summary>
    internal class DmsOnOffCommandHandler : System.Windows.Input.ICommand
    {
        RibbonCommandButton m_OnOffbutton;
        internal RibbonTab m_projectWiseTab;
        IDmsOnOffProvider m_DmsOnOffprovider;
        static EventHandler s_dmsStateChangedHandler;
        internal static DmsOnOffCommandHandler Instance;

        public DmsOnOffCommandHandler(IDmsOnOffProvider DmsOnOffprovider, RibbonCommandButton OnOffbutton, RibbonTab projectWiseTab)
        {
            if(Instance != null)
            {
                Instance.m_DmsOnOffprovider.DmsStateChanged -= s_dmsStateChangedHandler;
                Instance.m_DmsOnOffprovider = null;
            }
            //set the on off button to be handled internally
            m_OnOffbutton = OnOffbutton;
            UpdateButtonImage();
            m_projectWiseTab = projectWiseTab;
            m_DmsOnOffprovider = DmsOnOffprovider;
            s_dmsStateChangedHandler = new EventHandler(DmsOnOffprovider_DmsStateChanged);
            //register to provider to handle when the state is changed
            m_DmsOnOffprovider.DmsStateChanged += s_dmsStateChangedHandler;
            Instance = this;
            if (CanExecuteChanged != null)
            {
                CanExecuteChanged(this, null);
            }
        }

        internal static void UpdateButtonImage()
        {
            if (Instance == null || Instance.m_OnOffbutton == null) return;
            Instance.m_OnOffbutton.Image = PWRibbon.ImageSourceFromBitmap(Resources.dmsoff_small);
            Instance.m_OnOffbutton.LargeImage = PWRibbon.ImageSourceFromBitmap(Resources.dmsoff);
        }
        
        private void DmsOnOffprovider_DmsStateChanged(object sender, EventArgs e)
        {
            //just raise canexecute changed event as the button state needs to be handled for ALL checkboxes (Enable/Disable all)
            if (this.CanExecuteChanged != null)
            {
                this.CanExecuteChanged(sender, e); 
            }

            SyncButtonState();
        }

        public bool CanExecute(object parameter)
        {
            //if no DmsOnOffprovider assigned enable the button by default 
            if (m_DmsOnOffprovider == null) return true;
            return m_DmsOnOffprovider.CanChangeState;
        }

        string AdjustButtonText(string sBtnText)
        {
            string sAdjBtnText = sBtnText;

            // Note: This is a workaround for some Odd Ribbon/AutoCad behavior with some locales.( Image,Text) doesn't have any effect.
            // Length of DmsOnOff button in the ribbon is determined by the string either ENABLE/DISABLE INTEGRATION
            // which sometimes does not cause the ribbon panel to resize appropriately when texts are changed.
            // to workaround the issue, calculate the length of integration (list of localized values), pad the text back and font to this.

            int iLenLocalizedIntegration = (LocalizedStrings.Integration).Length + 2;

            //Pad spaces before and after the buttontext if less than length of integration,the text should wrap around the image
            if (sBtnText.Length < iLenLocalizedIntegration)
            {
                //left justify
                sAdjBtnText = sAdjBtnText.PadLeft((sBtnText.Length + ((iLenLocalizedIntegration - sBtnText.Length) / 2)));

                //right justify
                sAdjBtnText = sAdjBtnText.PadRight(iLenLocalizedIntegration);
            }

            return sAdjBtnText;
        }


        private void ChangeButtonState(RibbonItem oRI, RibbonPanel oRP, bool bEnablePanels)
        {
            //First look in the RibbonItem itself
            if (oRI.GetType() == typeof(RibbonCommandButton))
            {
                RibbonCommandButton oRCB = (RibbonCommandButton)oRI;

                foreach (RibbonItem oQRI in Autodesk.Windows.ComponentManager.QuickAccessToolBar.Items)
                {
                    if (oQRI.GetType() == typeof(RibbonCommandButton))
                    {
                        RibbonCommandButton oQRCB = (RibbonCommandButton)oQRI;

                        if (oQRCB.MenuMacroId != null)
                        {
                            
                            if (oRCB.Id == oQRCB.MenuMacroId || oRCB.MenuMacroId == oQRCB.MenuMacroId)
                            {
                                if (oRP.Source.UID != "DMS_INTEGRATION") oQRCB.IsEnabled = bEnablePanels; 
                                else
                                {
                                    oQRCB.ToolTip = m_OnOffbutton.ToolTip; 
                                    oQRCB.IsEnabled = m_OnOffbutton.IsEnabled;
                                }
                                return;
                            }
                        }
                    }
                }
            }
            //Then look in RibbonRowPanel
            else if (oRI.GetType() == typeof(RibbonRowPanel))
            {
                RibbonRowPanel oCU = (RibbonRowPanel)oRI;

                foreach (RibbonItem oRI1 in oCU.Items)
                {
                    ChangeButtonState(oRI1, oRP, bEnablePanels);                    
                }
            }
        }

        private void SyncButtonState()
        {
            bool bEnablePanels = true;
            bool bEnableMacroBtns = false;

            if (m_DmsOnOffprovider.CanChangeState)
            {
                if (m_DmsOnOffprovider.GlobalDmsEnabled)
                {
                    bEnableMacroBtns = true;
                }
            }

            if (m_DmsOnOffprovider.GlobalDmsEnabled && m_DmsOnOffprovider.DmsEnabled)
            {
                m_OnOffbutton.Text = AdjustButtonText(LocalizedStrings.DisableIntegration);
                m_OnOffbutton.ToolTip = LocalizedStrings.DisableIntegrationToolTip;
                if (m_DmsOnOffprovider.CanChangeState == false)
                {
                    m_OnOffbutton.ToolTip += "\n" + LocalizedStrings.DisableIntegrationTemporaryProhibitedToolTip;
                }
            }
            else
            {                
                m_OnOffbutton.Text = AdjustButtonText(LocalizedStrings.EnableIntegration);
                m_OnOffbutton.ToolTip = LocalizedStrings.EnableIntegrationToolTip;
                if (m_DmsOnOffprovider.GlobalDmsEnabled == false)
                {
                    m_OnOffbutton.ToolTip += "\n" + LocalizedStrings.EnableIntegrationProhibitedToolTip;
                }
                bEnablePanels = false;
            }

            m_OnOffbutton.IsEnabled = bEnableMacroBtns;
            
            foreach (RibbonPanel oRP in m_projectWiseTab.Panels)
            {
                if (oRP.Source != null && oRP.Source.UID != "DMS_INTEGRATION") oRP.IsEnabled = bEnablePanels;

                if (oRP.Source == null) continue;
                foreach (RibbonItem oRI in oRP.Source.Items)
                {
                    ChangeButtonState(oRI, oRP, bEnablePanels);                     
                }
            }
            System.Windows.Input.CommandManager.InvalidateRequerySuggested();
        }

        public event EventHandler CanExecuteChanged;

        public void Execute(object parameter)
        {
            RibbonCommandButton oButton = parameter as RibbonCommandButton;
            if (oButton != null)
            {
                oButton.IsCheckable = false;
                oButton.IsChecked = false;
            }
            //set dms state to toggle base on current state, interaction is notified through DmsStateChanged events
            m_DmsOnOffprovider.DmsEnabled = !m_DmsOnOffprovider.DmsEnabled;
        }

        public static void RaiseCanExecuteChanged()
        {
            if(Instance != null)
            {
                if (Instance.CanExecuteChanged != null)
                    Instance.CanExecuteChanged(Instance, new System.EventArgs());

                Instance.SyncButtonState();
            }
        }

        internal bool DmsEnabled
        {
            get
            {
                if (m_DmsOnOffprovider.GlobalDmsEnabled && m_DmsOnOffprovider.DmsEnabled && (m_DmsOnOffprovider.TemporaryDisabled == false))
                    return true;

                return false;
            }
        }
    }
}
