/*
 * Modal dialog over the server tree, with a BrowserVm as DataContext. Tree selection is copied
 * into BrowserVm.SelectedNode. Ok sets DialogResult and exposes the selected node's object, a
 * document or folder, as SelectedItem. A double-click on a selectable node acts like Ok.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using PwdiProject;

namespace ProjectPlugin.RevitServer
{
    /// <summary>
    /// Interaction logic for RevitServerBrowser.xaml
    /// </summary>
    public partial class RevitServerBrowser : Window
    {
        public RevitServerBrowser()
        {
            var startuphelper = new System.Windows.Interop.WindowInteropHelper(this) { Owner = Application.MainWindow };
            InitializeComponent();
        }

        private void TreeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            // A selection that is not a BrowserNodeVm becomes null.
            BrowserVm.SelectedNode = (sender as TreeView).SelectedItem as BrowserNodeVm;
        }


        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            // Callers read SelectedItem after ShowDialog returns true and cast it to the type they
            // need.
            SelectedItem = BrowserVm.SelectedNode.Object;
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        public BrowserVm BrowserVm
        {
            get { return this.DataContext as BrowserVm; }
            set { this.DataContext = value; }
        }

        public NamedObject SelectedItem { get; set; }

        private void TreeView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Only selectable nodes confirm, so with item-only selection a double-click on a
            // folder does not close the dialog.
            if (null != BrowserVm.SelectedNode && BrowserVm.SelectedNode.IsSelectable)
                Ok_Click(sender, null);
        }
    }
}
