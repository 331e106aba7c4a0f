/*
 * Hosts the person editor as an owned dialog that focuses its first control and hides the minimize
 * and maximize buttons; OK writes the selections back and sets DialogResult true.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;

using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.Editors
    {
    public partial class PresonEditorWindow : Window
        {
        public PresonEditorWindow()
            {
            // The native owner keeps the dialog tied to the main window.
            var helper = new WindowInteropHelper(this)
                {
                Owner = ProjectBrowserViewModel.MainWindow
                };
            InitializeComponent();
            Loaded += (sender, e) =>
            {
                MoveFocus(new System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.Next));
            };

            SourceInitialized += (x, y) =>
                {
                    this.HideMinimizeAndMaximizeButtons();
                };
            }

        private void Ok_Click(object sender, RoutedEventArgs e)
            {
            (DataContext as PersonEditorViewModel).UpdateDataFromModelToObject();
            DialogResult = true;
            Close();
            }

        /// <summary>
        /// Name and user edits have already reached the person, so closing here drops only the list
        /// selections.
        /// </summary>
        private void Cancel_Click(object sender, RoutedEventArgs e)
            {
            Close();
            }
        }
    }
