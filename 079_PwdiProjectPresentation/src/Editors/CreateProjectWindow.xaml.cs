/*
 * Dialog for creating a project. It is owned by a native host window, and its view model lives in
 * DataContext.
 */
using System;
using System.Windows;
using System.Windows.Interop;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Interaction logic for CreateProjectWindow.xaml
    /// </summary>
    public partial class CreateProjectWindow : Window
    {
        public CreateProjectWindow(IntPtr owner)
        {
            // Setting Owner on the helper ties the dialog to the native owner handle. The helper
            // object itself is not kept.
            new WindowInteropHelper(this) { Owner = owner };
            InitializeComponent();
        }

        public CreateProjectVm CreateProjectVm
        {
            get { return DataContext as CreateProjectVm; }
            // Assigning the view model replaces DataContext, which rebinds the XAML.
            set { DataContext = value; }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }
    }
}
