/*
 * Modal dialog listing FamilyItem rows grouped by category, with a header checkbox that selects or
 * clears every row and OK/Cancel buttons; assigning SelectFamiliesVm wires the data context, the
 * view model's back-reference and the list source.
 */
using System.Windows;
using ProjectWise.Integrations.Common.Utils;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Controls.Primitives;
using PwdiProjectPresentation;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public partial class SelectFamiliesWindow : Window
    {
        public SelectFamiliesWindow()
        {
            WindowInteropHelper windowInteropHelper = new WindowInteropHelper(this);
            // The owner is set from the plugin's main-window handle before InitializeComponent, so
            // the dialog is tied to the host window.
            windowInteropHelper.Owner = Application.MainWindow;
            InitializeComponent();
            Loaded += (sender, e) => this.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));

            // Deferred to SourceInitialized, which fires once the native window handle exists.
            SourceInitialized += (x, y) =>
            {
                this.HideMinimizeAndMaximizeButtons();
            };
        }

        public SelectFamiliesVm SelectFamiliesVm
        {
            get { return DataContext as SelectFamiliesVm; }
            set
            {
                DataContext = value;
                value.SelectFamiliesWindow = this;
                listFamily.ItemsSource = value.FamilyItems;
                // The default view is grouped by the string "Category", which must match the
                // FamilyItem.Category property name; ItemsSource is assigned first because the
                // view is fetched for that collection.
                var cv = System.Windows.Data.CollectionViewSource.GetDefaultView(listFamily.ItemsSource)
                    as System.Windows.Data.CollectionView;
                if (cv.GroupDescriptions != null)
                    cv.GroupDescriptions.Add(new System.Windows.Data.PropertyGroupDescription("Category"));
            }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // Only OK sets DialogResult to true; Cancel closes without setting it.
            DialogResult = true;
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void CheckBox_Checked(object sender, RoutedEventArgs e)
        {
            SelectFamiliesVm.FamilyItems.ForEach(fi => fi.IsSelected = true);
        }

        private void CheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            SelectFamiliesVm.FamilyItems.ForEach(fi => fi.IsSelected = false);
        }
    }
}
