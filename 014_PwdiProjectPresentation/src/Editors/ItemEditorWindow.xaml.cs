/*
 * A dialog for editing an item, owned by the main window and hiding its minimize and maximize
 * buttons; once loaded it focuses the first control and calls the view model's OnLoad.
 */
using System.Windows;

using System.Windows.Controls;
using System.Windows.Input;

using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Interaction logic for ItemEditorWindow.xaml
    /// </summary>
    public partial class ItemEditorWindow : Window
    {
        public ItemEditorWindow()
        {
            // The interop helper sets the owner as a native handle before the XAML loads.
            System.Windows.Interop.WindowInteropHelper wih = new System.Windows.Interop.WindowInteropHelper(this);
            wih.Owner = ProjectBrowserViewModel.MainWindow;
            InitializeComponent();
            WindowLocationHolder wlh = new WindowLocationHolder(this, "ItemEditor",false);
            // Traversing Next from the window focuses its first focusable control.
            this.Loaded += (sender, e) => this.MoveFocus(new System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.Next));
            this.Loaded += delegate { OnLoad(); };
            SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // Under ShowDialog this makes the call return true.
            this.DialogResult = true;
            this.Close();

        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // DialogResult stays unset, so ShowDialog returns false.
            this.Close();
        }

        private void OnLoad()
        {
            // With any other DataContext, loading does nothing.
            if (this.DataContext is ItemEditorViewModel)
            {
                ((ItemEditorViewModel)this.DataContext).OnLoad();
            }
        }
    }
}
