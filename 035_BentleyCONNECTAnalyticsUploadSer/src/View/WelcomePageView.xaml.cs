using System.Windows.Controls;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.View
{
  /// <summary>
  /// Interaction logic for WelcomePageView.xaml
  /// </summary>
  public partial class WelcomePageView : UserControl
  {
    public WelcomePageView()
    {
      InitializeComponent();
    }
  }
}
