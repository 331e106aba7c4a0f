/*
 * Builds the main window from its XAML and then sets a new
 * ApplicationMainWindowDialogContentViewModel as its data context for the window's bindings.
 */
using Bentley.CONNECT.Analytics.UploadServiceConfig.View.Controls;
using Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig
{
  using System.Windows;
  using System.Windows.Controls;

  /// <summary>
  /// Interaction logic for MainWindow.xaml
  /// </summary>
  public partial class MainWindow : Window
  {
    public MainWindow()
    {
      InitializeComponent();

        // Assigned after InitializeComponent, so the XAML bindings resolve against this view
        // model.
        DataContext = new ApplicationMainWindowDialogContentViewModel();
    }
  }
}
