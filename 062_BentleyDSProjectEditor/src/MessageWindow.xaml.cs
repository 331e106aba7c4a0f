/*
 * A modal WPF dialog that displays an MvModel and reports which button closed it. Show creates the
 * window over the application's main window, binds the model as its DataContext and returns the
 * button choice recorded by the click handlers. Clicking a data shortcut entry in the dialog
 * selects that shortcut's project and its row in the main window grid. Clicking text that begins
 * with "pw:" passes that text to Process.Start.
 */
using CivilDataShortcut;

using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Bentley.DSProjectEditor
{
    public partial class MessageWindow : Window
    {
        public MessageWindow()
        {
            InitializeComponent();
        }

        private void TextBlock_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var tb = sender as TextBlock;
            // Only text with the "pw:" prefix is passed on; any other text, or a sender that is
            // not a TextBlock, is ignored.
            if (tb != null && tb.Text.StartsWith("pw:")) System.Diagnostics.Process.Start(tb.Text);
        }

        private void DsTextBlock_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var tb = sender as TextBlock;
            if (tb == null) return;
            
            // The shortcut comes from the TextBlock's Tag, so the XAML must bind each entry's Tag
            // to its DataShortcut.
            var ds = tb.Tag as DataShortcut;
            if (ds == null) return;

            // This casts the application's main window to MainWindow, so it relies on that window
            // being the editor's MainWindow.
            var pem = ((MainWindow)Application.Current.MainWindow).ProjectEditorViewModel;

            // выбрать проект которому принадлежит ds
            var pnv = pem.OpenedProjects.FirstOrDefault(p => p.ProjectModel.Project == ds.Project);
            // Selecting the project node comes first so that DatashortcutList can then contain
            // this project's shortcuts. pnv is null when the project is not open.
            pem.SelectedNode = pnv;

            // выбрать dsvm
            var dsvm = pem.DatashortcutList.FirstOrDefault(vm => vm.DataShortcut == ds);
            if (dsvm != null)
            {
                (Application.Current.MainWindow as MainWindow).DataGrid.SelectedItem = dsvm;
                (Application.Current.MainWindow as MainWindow).DataGrid.ScrollIntoView(dsvm);
            }

            // This clears IsPopupOpened on whichever node ended up selected, which can be none if
            // the project was not found.
            if (pem.SelectedNode != null)
            {
                pem.SelectedNode.IsPopupOpened = false;
            }
        }

        public static MessageBoxResult Show(MvModel model)
        {
            var mw = new MessageWindow {Owner = Application.Current.MainWindow, DataContext = model};
            // When the user closes the window without pressing a button, the result stays None. It
            // then becomes No for YesNo and Cancel for every other button set, so pressing X on a
            // YesNo question returns No.
            if (!mw.ShowDialog().HasValue || mw.MessageBoxResult == MessageBoxResult.None) return (model.Buttons == MessageBoxButton.YesNo) ? MessageBoxResult.No : MessageBoxResult.Cancel;
            return mw.MessageBoxResult;
        }


        /// <summary>
        /// This backing field starts at None and is set only by the four button handlers.
        /// </summary>
        MessageBoxResult _messageBoxResult;
        MessageBoxResult MessageBoxResult { get => _messageBoxResult; set => _messageBoxResult = value; }

        
        // кнопки

        private void okBtn_Click(object sender, RoutedEventArgs e)
        {
            MessageBoxResult = MessageBoxResult.OK;
            DialogResult = true;
            Close();
        }

        private void yesBtn_Click(object sender, RoutedEventArgs e)
        {
            MessageBoxResult = MessageBoxResult.Yes;
            DialogResult = true;
            Close();
        }

        private void noBtn_Click(object sender, RoutedEventArgs e)
        {
            MessageBoxResult = MessageBoxResult.No;
            // DialogResult is false here, but Show returns the recorded No rather than the dialog
            // result.
            DialogResult = false;
            Close();
        }

        private void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            MessageBoxResult = MessageBoxResult.Cancel;
            DialogResult = false;
            Close();
        }
    }
}
