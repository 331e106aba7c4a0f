/*
 * Dialog that resolves several data shortcuts at once. The VM setter binds the DsResolveVm and
 * fills the grid with its rows. OK validates each row aloud, stopping at the first failure, and
 * asks for confirmation when any row is unresolved. Cancel closes with IsCancelImport set, and
 * Create All calls SetCreateAll.
 */
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using CivilDataShortcut.Presentation;
using ProjectWise.Integrations.Common.Utils;

namespace CivilDataShortcut.Presentation.DsResolve
{
  /// <summary>
  /// This is manual resolution interface
  /// </summary>
  public partial class DsResolve : Window
  {
    public DsResolve()
    {
      InitializeComponent();
      SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
    }

    public DsResolveVm VM
    {
      get { return this.DataContext as DsResolveVm; }
      set
      {
        this.DataContext = value;
        value.Wnd = this;
        dGrid.ItemsSource = value.Items;
      }
    }

    private void OK_Click(object sender, RoutedEventArgs e)
    {
      // ganerall errors check
      foreach (var i in VM.Items)
      {
        // ValidateAll(false) shows the failing row's message and keeps the dialog open.
        if (!i.ValidateAll(false)) return;
      }
      // warning?
      if (VM.Items.Any(i => string.IsNullOrEmpty(i.ResolvedPath)))
      {
        // The default button is No, so pressing Enter returns to editing.
        if (MessageBoxResult.No == MessageBox.Show(
          LocalizedStrings.DsResolve_UnresolvedDataShortcutsLeft_ContinueImport,
          LocalizedStrings.DsResolve_ResolveDataShortcuts,
          MessageBoxButton.YesNo,
          MessageBoxImage.Exclamation,
          MessageBoxResult.No))
          return;
      }
      DialogResult = true;
      Close();
    }

    private void Cancel_Click(object sender, RoutedEventArgs e)
    {
      VM.IsCancelImport = true;
      Close();
    }

    private void CreateAll_Click(object sender, RoutedEventArgs e)
    {
      VM.SetCreateAll();
    }
  }
}
