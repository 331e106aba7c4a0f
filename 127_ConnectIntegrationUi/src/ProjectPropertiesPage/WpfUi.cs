namespace ConnectIntegration.Ui.ProjectPropertiesPage
{
  using System;
  using System.Globalization;
  using System.Threading;
  using System.Windows;
  using System.Windows.Controls;
  using Bentley.Recommendation.API.V1;
  using ConnectIntegration.Ui.Utils;

  /// <summary>
  /// WpfUi class.
  /// </summary>
  public class WpfUi : IDisposable
  {
    private PageUiRouter m_uiRouter;

    private WpfUi()
    {
    }

    /// <summary>
    /// Run WPF UI by displaying the XAML UI.
    /// </summary>
    /// <param name="ownerWindowHandle">Handle of the parental window hosting the UI content.</param>
    /// <param name="rootControl">The content's root iunterface element.</param>
    /// <param name="connectAssociateModel">Model of the data.</param>
    /// <param name="cultureInfo">The culture info.</param>
    /// <param name="gprProductId">The GPR product id.</param>
    /// <param name="allowModification">Flag to indicate if the page allows association modifications</param>
    /// <returns>The WpfUi instance.</returns>
    public static WpfUi Run(IntPtr ownerWindowHandle, ContentControl rootControl, 
      IBentleyConnectAssociate connectAssociateModel, CultureInfo cultureInfo, int gprProductId, bool allowModification)
    {
      if (cultureInfo == null)
      {
        Logging.LogError(Logging.GetMyNameSpace("ConnectIntegration.Ui.ProjectPropertiesPage.WpfUi", "Run"), "Invalid parameter 'cultureInfo' passed to function.");
        throw new System.ArgumentNullException("cultureInfo");
      }

      System.Threading.Thread.CurrentThread.CurrentCulture = cultureInfo;
      System.Threading.Thread.CurrentThread.CurrentUICulture = cultureInfo;

      WpfUi ret = new WpfUi();
      ret.m_uiRouter = new PageUiRouter(ownerWindowHandle, rootControl, connectAssociateModel, gprProductId, allowModification);
      ret.m_uiRouter.Run();

      return ret;
    }

    /// <summary>
    /// Dispose the page UI.
    /// </summary>
    public void Dispose()
    {
      m_uiRouter.Dispose();
    }
  }
}
