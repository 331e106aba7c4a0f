/*
 * Entry point the host calls to place the project properties page into a WPF ContentControl. Run
 * sets the calling thread's culture and UI culture, builds a PageUiRouter over the given model and
 * shows the first view. Dispose releases the router.
 */
using System.Globalization;
using System.Windows.Controls;

namespace ConnectProjectsIntegration.Ui.ProjectPropertiesPage
{
	public class WpfUi : System.IDisposable
	{
		#region Attributes

        private PageUiRouter m_uiRouter;
		
		#endregion

		#region Single Association scenario methods

		#region Initialization
		/// <summary>
		/// Private, so instances come only from Run, which sets the router before returning.
		/// </summary>
		private WpfUi()
		{
		}

        public static WpfUi Run(System.IntPtr ownerWindowHandle, ContentControl rootControl, CultureInfo cultureInfo, int gprProductId, bool projectAssociationLicensed, IBentleyConnectAssociate connectAssociateModel, bool allowModification)
        { 
            System.Threading.Thread.CurrentThread.CurrentCulture = cultureInfo;
            System.Threading.Thread.CurrentThread.CurrentUICulture = cultureInfo;

            WpfUi instance = new WpfUi();
            instance.m_uiRouter = new PageUiRouter(ownerWindowHandle, rootControl, gprProductId, projectAssociationLicensed, connectAssociateModel, allowModification);
            instance.m_uiRouter.ShowInitialView();
            return instance;
        }
		#endregion // Initialization

		#endregion // Single Association scenario methods

		#region IDisposable Members
		
		public void Dispose()
		{
            m_uiRouter.Dispose();
		}
		#endregion IDisposable Members
	}
}
