/*
 * Decides whether each button on the plugin's ribbon panel is enabled, and runs the command when a
 * button is pressed. RevitUI.InitializeItems attaches one instance of this handler to the panel's
 * buttons. CanExecute first rejects every button while the plugin is busy, blocked, or refused by
 * Revit's command helper. It then decides by the button's caption, the integration switches in
 * DocStorage and the active document's remote, read-only and type flags. Execute passes the press
 * to an inner ribbon handler and keeps its own buttons disabled while that call runs.
 */
using System;
using System.Windows.Input;
using RevitPlugin = PWRevitIntegr.RevitPlugin; // PWRevitIntegr.RevitPlugin
using Autodesk.Windows; //Autodesk.Windows.RibbonItem
using UIFramework; //UIFramework.ControlHelper
using UIFrameworkServices; //UIFrameworkServices.ExternalCommandHelper
using DS; 

namespace PWRevitIntegr
{
    public class RevitCustomCMDHandler : ICommand 
    {
        

        /// <summary>
        /// Inner handler that performs the command; Execute only wraps it.
        /// </summary>
        private UIFramework.CustomRibbonItemHandler m_Handler = null;
        /// <summary>
        /// Set to false only for the duration of Execute, so a CanExecute query during a running
        /// command disables the button.
        /// </summary>
        private bool m_bCanExecute;

        public RevitCustomCMDHandler()
        {
            m_bCanExecute = true;
            m_Handler = new UIFramework.CustomRibbonItemHandler();
        }

        /// <summary>
        /// Declared for ICommand; this class never raises it. Buttons are re-queried through
        /// RevitUI.ValidateRibbonState instead.
        /// </summary>
        public virtual event EventHandler CanExecuteChanged;

        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        public virtual bool CanExecute(object parameter)
        {
            // Busy plugin states disable every button, including Options and Help, before any
            // caption-specific rule is checked.
            if (m_bCanExecute != true ||
                true == RevitPlugin.Instance.CommandInProgress ||
                true == RevitPlugin.Instance.DoNotPerformOpenCloseEvents)
            {
                return false;
            }


            RevitPlugin.Instance.GetRevitWndHandler();

            if (true == Module1.bsh)
            {
                return false;
            }

            // The parameter is the ribbon item this handler was attached to by
            // RevitUI.InitializeItems.
            RibbonItem rbItem = (RibbonItem)parameter;
            if (null == rbItem)
            {
                return false;
            }

            // Revit's own availability answer for the item's command id; a false here overrides
            // every caption rule below.
            bool bRes = UIFrameworkServices.ExternalCommandHelper.CanExecute(UIFramework.ControlHelper.GetCommandId(rbItem));
            if (false == bRes)
            {
                return false;
            }

            Autodesk.Windows.RibbonCommandItem rbCItem = (Autodesk.Windows.RibbonCommandItem)parameter;
            if (null == rbCItem)
            {
                return false;
            }

            // Open Local Project needs only integration to be on, not an active document, so it is
            // decided before the document lookup.
            if (true == (rbCItem.Text == DS.LocalizedStrings.RibbonBtnOpenLocalProject &&
                         DS.DocStorage.Instance.IntegrationEnabled))
            {
                return true;
            }

            // Options and Help skip both nested blocks and reach the final return true.
            if (rbCItem.Text != DS.LocalizedStrings.RibbonBtnOpt)
            {
                if (rbCItem.Text != DS.LocalizedStrings.RibbonBtnHelp)
                {
                    // Matches both captions because the toggle button's text alternates between
                    // the Enable and Disable strings.
                    if (rbCItem.Text != DS.LocalizedStrings.RibbonBtnEnableIntegration &&
                        rbCItem.Text != DS.LocalizedStrings.RibbonBtnDisableIntegration)
                    {
                        // All remaining captions depend on the active document and on integration
                        // being enabled.
                        DsDocument doc = Utils.GetActiveDsDocument();
                        if (null == doc)
                            return false;

                        if (false == DocStorage.Instance.IntegrationEnabled)
                        {
                            return false;
                        }

                        if (rbCItem.Text == DS.LocalizedStrings.RibbonBtnReloadXref)
                        {
                            return true == RevitUI.IsReloadLinksEnabled(doc);
                        }

                        // Update Server Copy requires a remote, writable, non-transient document;
                        // otherwise it falls through to return false.
                        if (rbCItem.Text == DS.LocalizedStrings.RibbonBtnUpdateServerCopy)
                        {
                            if (doc.IsRemote == true &&
                                doc.IsReadOnly == false &&
                                doc.DocType != DS.DocType.dsdtTransient)
                            {
                                return true;
                            }
                        }

                        // Document Properties is enabled for remote documents and for the
                        // local-for-properties type, the same rule ValidateItems applies.
                        if (rbCItem.Text == DS.LocalizedStrings.RibbonBtnDocProp)
                        {
                            if (true == doc.IsRemote)
                            {
                                return true;
                            }
                            else if (doc.DocType == DS.DocType.dsdtLocalForProps)
                            {
                                return true;
                            }
                        }

                        if (rbCItem.Text == DS.LocalizedStrings.RibbonBtnOpenLocalProject)
                        {
                            return true;
                        }

                        // Any caption not matched above stays disabled.
                        return false;
                    }
                    // Refreshes the toggle button's caption, tooltip and enabled flag; it always
                    // returns true, so the toggle's enabled state comes from
                    // UpdateIntegrationState itself.
                    return RevitUI.UpdateIntegrationState();
                }
            }

            return true;
        }

        public virtual void Execute(object parameter)
        {
            // Clearing the flag first makes CanExecute return false for re-entrant queries while
            // the inner handler runs.
            m_bCanExecute = false;
            m_Handler.Execute(parameter);
            m_bCanExecute = true;
        }
    }
}
