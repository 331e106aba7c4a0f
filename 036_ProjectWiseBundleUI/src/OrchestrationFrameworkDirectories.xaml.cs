/*
 * Code-behind for an installer page that collects an install directory. Its view model is built
 * from the page name. Clicking Next validates the full path derived from the text box, saves that
 * path to the view model, sets the bundle variable "<page name>_CONFIGURED" to "yes", and only
 * then moves on to the next page.
 */
using System.Windows;
using System.Windows.Controls;

namespace ProjectWiseBundleUI {
    public partial class OrchestrationFrameworkDirectories : WixInstallBA.UserControlBase {
        public OrchestrationFrameworkDirectories() {
            InitializeComponent();
            DataContext = new OrchestrationFrameworkInstallDirectorySettings(OFDirectoriesPage.Name);
        }

        private void ButtonClick_Next(object sender, RoutedEventArgs e) {
            // Marking the event handled when validation fails keeps the user on this page, so
            // nothing is saved and the page is not marked configured.
            if (!HandlePageLeave()) e.Handled = true;
            else ButtonClick_PageChangeNext(sender, e);
        }
        private bool HandlePageLeave() {
            var resultFromValidation = Utilities.ValidatePath(GetFullPathFromTextBox(TextInstallDirectory));
            if (resultFromValidation != PathValidation.Valid)
            {
                return false;
            }

            // get the view model
            OrchestrationFrameworkInstallDirectorySettings ofInstallDirectorySettings = DataContext as OrchestrationFrameworkInstallDirectorySettings;

            // save our configuration values to the model
            ofInstallDirectorySettings.InstallDirectory = GetFullPathFromTextBox(TextInstallDirectory);
            // SummarySettings watches variables ending in _CONFIGURED, so setting this
            // re-evaluates whether every configuration page is done.
            WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(OFDirectoriesPage.Name + "_CONFIGURED", "yes");

            return true;
        }
        private string GetFullPathFromTextBox(TextBox textBox)
        {
            Utilities.TryGetFullPath(textBox.Text, out var path);
            return path;
        }
    }
}
