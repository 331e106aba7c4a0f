/*
 * Modal message dialog, owned by the window handle Application.MainWindow, that binds an MvModel
 * and records which button was pressed. Show returns that choice. A dialog closed without a button
 * gives No for YesNo prompts and Cancel otherwise, and any exception while creating or showing the
 * window also gives Cancel.
 */
using ZalteRenPresentation;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;

namespace ProjectPlugin.Utils
{
    /// <summary>
    /// Логика взаимодействия для MessageWindow.xaml
    /// </summary>
    public partial class MessageWindow : Window
    {
        /// <summary>
        /// Stays None unless a button handler sets it, and Show treats None as a dismissal.
        /// </summary>
        private MessageBoxResult MessageBoxResult { get; set; }

        public MessageWindow()
        {
            InitializeComponent();
            // Puts keyboard focus on the first focusable element once the window has loaded.
            Loaded += (sender, e) => MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            // Runs on SourceInitialized so the native window already exists when the minimize and
            // maximize buttons are hidden.
            SourceInitialized += (x, y) => { this.HideMinimizeAndMaximizeButtons(); };
        }

        public static MessageBoxResult Show(MvModel model)
        {
            try
            {
                var resultWindow = new MessageWindow();
                var helper = new WindowInteropHelper(resultWindow);
                // WindowInteropHelper lets a native window handle be the owner, so the dialog
                // stays above that window.
                helper.Owner = Application.MainWindow;
                resultWindow.DataContext = model;
                var res = resultWindow.ShowDialog();
                // Example: closing a YesNo prompt from the title bar leaves MessageBoxResult at
                // None, so Show returns No.
                if (!res.HasValue || resultWindow.MessageBoxResult == MessageBoxResult.None)
                {
                    if (model.Buttons == MessageBoxButton.YesNo)
                        return MessageBoxResult.No;
                    return MessageBoxResult.Cancel;
                }
                return resultWindow.MessageBoxResult;
            }
            catch
            {
                return MessageBoxResult.Cancel;
            }
        }

        private void okBtn_Click(object sender, RoutedEventArgs e)
        {
            MessageBoxResult = MessageBoxResult.OK;
            // Setting DialogResult throws if the window was not opened with ShowDialog. The empty
            // catch lets Close still run.
            try { this.DialogResult = true; }
            catch { }
            Close();
        }

        private void yesBtn_Click(object sender, RoutedEventArgs e)
        {
            MessageBoxResult = MessageBoxResult.Yes;
            try { this.DialogResult = true; }
            catch { }
            Close();
        }

        private void noBtn_Click(object sender, RoutedEventArgs e)
        {
            MessageBoxResult = MessageBoxResult.No;
            // The bool DialogResult only ends the dialog. Show reports MessageBoxResult, so No and
            // Cancel stay distinct.
            try { this.DialogResult = false; }
            catch { }
            Close();
        }

        private void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            MessageBoxResult = MessageBoxResult.Cancel;
            try { this.DialogResult = false; }
            catch { }
            Close();
        }
    }
}
