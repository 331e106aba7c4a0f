/*
 * Code-behind for a modal dialog that shows link sets in a grid so the user can pick a version for
 * each, together with the LinkSetVm row model. Selecting grid rows copies the selection into
 * ManageLinksVm and asks its reset and switch commands to recheck whether they can run. Changing a
 * row's version also refreshes those two commands.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using PwdiProject;
using PwdiProjectPresentation.ProjectPresentation;
using System.Windows.Interop;
using System.Windows.Input;

namespace PwdiProjectPresentation.Links
{
  /// <summary>
  /// Interaction logic for ManageLinks.xaml
  /// </summary>
  public partial class ManageLinks
  {
    private DataGridColumnResizer _ColumnResizer;
    public ManageLinks()
    {
      // WindowInteropHelper.Owner takes a native handle, so the dialog is tied to the main window
      // by handle rather than through the WPF Owner property.
      WindowInteropHelper wih = new WindowInteropHelper(this);
      wih.Owner = ProjectBrowserViewModel.MainWindow;
      InitializeComponent();
      Loaded += (sender, e) =>
      {
        this.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
      };
      SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
    }

    /// <summary>
    /// Created on first use because grid exists only after InitializeComponent; every layout update
    /// then resizes two columns through it.
    /// </summary>
    private DataGridColumnResizer ColumnResizer
    {
      get
      {
        if (_ColumnResizer == null)
        {
          _ColumnResizer = new DataGridColumnResizer(grid);
        }
        return _ColumnResizer;
      }
    }

    private void LayoutUpdate(object sender, EventArgs e)
    {
      ColumnResizer.TwoColumnResize();
    }

    private void ComboBox_Loaded(object sender, RoutedEventArgs e)
    {
      ComboBox comboBox = sender as ComboBox;
      comboBox.IsDropDownOpen = true;
    }

    private void Ok_Click(object sender, RoutedEventArgs e)
    {
      // Only OK sets DialogResult to true, so ShowDialog returns false after Cancel.
      DialogResult = true;
      Close();
    }

    private void Cancel_Click(object sender, RoutedEventArgs e)
    {
      Close();
    }

    public ManageLinksVm ManageLinksVm { get { return DataContext as ManageLinksVm; } set { DataContext = value; } }

    private void grid_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      ManageLinksVm.SelectedLinkVersions = grid.SelectedItems.Cast<LinkSetVm>().ToList();
      ManageLinksVm.ResetChangesCmd.RaiseCanExecuteChanged();
      ManageLinksVm.SwitchToActiveCmd.RaiseCanExecuteChanged();
    }
  }

  public class LinkSetVm : PropertyObservable
  {
    private PwdiProject.ProjectItem _selectedVersion;

    public ManageLinksVm ManageLinksVm { get; set; }
    public string Name { get; set; }
    public ProjectItem Head { get; set; }
    public ProjectItem InitiallySelectedVersion { get; set; }
    public List<ProjectItem> AllVersions { get; set; }

    public ProjectItem SelectedVersion {
      get { return _selectedVersion; }
      set
      {
        if (_selectedVersion == value) return;
        _selectedVersion = value; 
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedVersion));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsVersionChanged));
        ManageLinksVm?.ResetChangesCmd.RaiseCanExecuteChanged();
        ManageLinksVm?.SwitchToActiveCmd.RaiseCanExecuteChanged();
      }
    }

    /// <summary>
    /// Compares the current and first-selected versions with ==; a change from null to an item
    /// counts as changed.
    /// </summary>
    public bool IsVersionChanged { get { return !(SelectedVersion == InitiallySelectedVersion); } }
  }
}
