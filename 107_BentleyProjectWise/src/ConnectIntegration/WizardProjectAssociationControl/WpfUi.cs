using System;
using System.Windows.Controls;
using System.Windows.Interop;

using Bentley.ProjectWise.ConnectIntegration.CommonControls;
using Bentley.ProjectWise.ConnectIntegration.Properties;
using Bentley.ProjectWise.Logging.Managed;

namespace Bentley.ProjectWise.ConnectIntegration.WizardProjectAssociationControl
{
    /*---------------------------------------------------------------------------------**//**
    
    * @bsimethod
    +---------------+---------------+---------------+---------------+---------------+------*/
    public class WpfUi : IDisposable
    {
        #region public Methods -------------------------------------------------------------

        /*=====================================================================================**//**
        * Create and run the UI which consists of a main window and underlying view controls
        * and returns a root visual containing one of the view controls. Please note that
        * this function can be called by both the WPF and the legacy Drawing UI
        * 
        * @param pwProperties
        * @param associationChoice
        * @bsimethod
        +===============+===============+===============+===============+===============+======*/
        public static WpfUi Run(IntPtr ownerWindowHandle, 
            ContentControl rootControl, 
            IPwProperties pwProperties, 
            IAssociationChoice associationChoice)
        {
            if (null == pwProperties)
            {
                Log.Error(SourceConfig.LoggingCategory, typeof(WpfUi), "Invalid parameter 'pwProperties' passed to function.");
                throw new ArgumentNullException("pwProperties");
            }
            
            // Pass on the culture in which the ProjectWise client (or estation) is running to the 
            // UI, since this may differ from the user locale (this is typically the case for ES).
            System.Threading.Thread.CurrentThread.CurrentCulture = pwProperties.CultureInfo;
            System.Threading.Thread.CurrentThread.CurrentUICulture = pwProperties.CultureInfo;

            var ui = new WpfUi();

            ui.m_uiRouter = new ControlUiRouter(ownerWindowHandle, rootControl, pwProperties, associationChoice);
            ui.m_uiRouter.ShowInitialView();

            return ui;
        }

        /*=====================================================================================**//**
        * @bsimethod
        +===============+===============+===============+===============+===============+======*/
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /*=====================================================================================**//**
        * @bsimethod
        +===============+===============+===============+===============+===============+======*/
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Get rid of managed resources
                m_uiRouter.Dispose();
            }
        }
        #endregion

        #region private Properties ----------------------------------------------------------

        private ControlUiRouter m_uiRouter = null;
        #endregion
    }
}
