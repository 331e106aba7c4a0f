using System.Windows;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig
{
  /// <summary>
  /// Interaction logic for App.xaml
  /// </summary>
  public partial class App : Application
  {
  }
}
