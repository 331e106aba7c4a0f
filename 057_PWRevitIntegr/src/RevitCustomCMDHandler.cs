/*
 * Decides whether each plugin ribbon button is enabled and runs its click. CanExecute combines the
 * plugin's global state, the integration switch, the active document and the button's caption;
 * Execute passes the click to one CustomRibbonItemHandler that is created with the command and
 * reused for every click.
 */
using System;
using UIFramework;
using System.Windows.Input;
using Autodesk.Windows;
using Autodesk.Revit;
using DS;
using Autodesk.Revit.DB;
using UIFrameworkServices;

namespace PWRevitIntegr
{
    public class RevitCustomCMDHandler : ICommand
    {
        private CustomRibbonItemHandler m_Handler;
        private bool m_bCanExecute = true;

        public RevitCustomCMDHandler()
        {
            m_Handler = new CustomRibbonItemHandler();
        }

        public virtual bool CanExecute(object parameter)
        {
            // Any of these gates failing, or Module1.cay being set, falls through to the final
            // false, so every button is disabled.
            if (m_bCanExecute && !RevitPlugin.Instance.CommandInProgress && !RevitPlugin.Instance.DoNotPerformOpenCloseEvents)
            {
                // Called only for its effect; the returned value is not used.
                RevitPlugin.Instance.GetRevitWndHandler();
                if (!Module1.cay)
                {
                    Autodesk.Windows.RibbonItem ribbonItem = (Autodesk.Windows.RibbonItem)parameter;
                    // A null parameter disables the button.
                    if (null == ribbonItem)
                        return false;

                    if (!ExternalCommandHelper.CanExecute(ControlHelper.GetCommandId(ribbonItem)))
                        return false;

                    Autodesk.Windows.RibbonCommandItem commandItem = (Autodesk.Windows.RibbonCommandItem)parameter;
                    if (null == commandItem)
                        return false;

                    string sText = commandItem.Text;

                    // Opening a local project needs only integration enabled, not an active
                    // document.
                    if (sText == LocalizedStrings.RibbonBtnOpenLocalProject && DocStorage.Instance.IntegrationEnabled)
                        return true;

                    // Options and Help stay enabled whenever the gates above pass.
                    if (sText == LocalizedStrings.RibbonBtnOpt || sText == LocalizedStrings.RibbonBtnHelp)
                        return true;

                    if (sText == LocalizedStrings.RibbonBtnEnableIntegration || sText == LocalizedStrings.RibbonBtnDisableIntegration)
                        return RevitUI.UpdateIntegrationState();

                    // Every caption below needs an active document and enabled integration.
                    DsDocument activeDoc = Utils.GetActiveDsDocument();
                    if (null == activeDoc)
                        return false;

                    if (!DocStorage.Instance.IntegrationEnabled)
                        return false;

                    if (sText == LocalizedStrings.RibbonBtnReloadXref)
                        return RevitUI.IsReloadLinksEnabled(activeDoc);

                    // Example: a remote document opened read-only gives false, as does a remote
                    // Exported one.
                    if (sText == LocalizedStrings.RibbonBtnUpdateServerCopy)
                        return activeDoc.IsRemote && !activeDoc.IsReadOnly && activeDoc.DocType != DS.DocType.Exported;

                    if (sText == LocalizedStrings.RibbonBtnDocProp)
                        return activeDoc.IsRemote || activeDoc.DocType == DS.DocType.LocalCopy;

                    if (sText == LocalizedStrings.RibbonBtnOpenLocalProject)
                        return true;

                    // A caption matching none of the above disables the button.
                    return false;
                }
            }
            return false;
        }

        public virtual void Execute(object parameter)
        {
            // While the handler runs, CanExecute on this instance returns false, so its button
            // cannot be re-entered.
            m_bCanExecute = false;
            m_Handler.Execute(parameter);
            m_bCanExecute = true;
        }

        public virtual event System.EventHandler CanExecuteChanged;
    }
}
