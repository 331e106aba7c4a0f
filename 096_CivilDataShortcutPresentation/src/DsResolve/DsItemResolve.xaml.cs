using System.Windows;

namespace CivilDataShortcut.Presentation.DsResolve
{
  /// <summary>
  /// Resolution of one data shortcut: a new copy of its source, or an existing file
  /// </summary>
  public partial class DsItemResolve : Window
  {
    public DsItemResolve()
    {
      InitializeComponent();
    }

    public DsResolveItemVm VM
    {
      get { return DataContext as DsResolveItemVm; }
      set { DataContext = value; }
    }

    private void OK_Click(object sender, RoutedEventArgs e)
    {
      if (!VM.ValidateAll(false)) return;
      DialogResult = true;
      Close();
    }
  }
}
