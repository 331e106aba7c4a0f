/*
 * Entry point the host uses to place the project association control into a WPF ContentControl.
 * Run sets the thread's culture and UI culture, creates a ControlUiRouter over the caller's
 * IAssociationChoice and shows the control. Dispose releases the router.
 */
using System;
using System.Globalization;
using System.Windows.Controls;
using System.Windows.Threading;

using ConnectProjectsIntegration.Ui.ProjectChooser;

namespace ConnectProjectsIntegration.Ui.WizardProjectAssociationControl
{
	public class WpfUi : IDisposable
	{
        private ControlUiRouter m_uiRouter;

        public WpfUi()
        { }

        public static WpfUi Run(IntPtr ownerWindowHandle, ContentControl rootControl, System.Globalization.CultureInfo cultureInfo, int gprProductId, bool projectAssociationLicensed, IAssociationChoice associationChoice)
        {
            // Culture is set on the calling thread before any view is created.
            System.Threading.Thread.CurrentThread.CurrentCulture = cultureInfo;
            System.Threading.Thread.CurrentThread.CurrentUICulture = cultureInfo;

            WpfUi instance = new WpfUi();
            instance.m_uiRouter = new ControlUiRouter(ownerWindowHandle, rootControl, gprProductId, projectAssociationLicensed, associationChoice);
            instance.m_uiRouter.ShowInitialView();
            return instance;
        }

		#region IDisposable Members

        public void Dispose()
		{
            m_uiRouter.Dispose();
		}
		#endregion
	}
}
