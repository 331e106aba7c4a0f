using System.Windows;

namespace CivilDataShortcut.Presentation.DsResolve
{
  /// <summary>
  /// Asks to which other data shortcuts of the same source a changed path applies
  /// </summary>
  public partial class DsResolveApplyTo : Window
  {
    public DsResolveApplyTo()
    {
      InitializeComponent();
    }

    public DsResolveApplyToVm VM
    {
      get { return DataContext as DsResolveApplyToVm; }
      set { DataContext = value; }
    }

    private void OK_Click(object sender, RoutedEventArgs e)
    {
      DialogResult = true;
      Close();
    }
  }
}
