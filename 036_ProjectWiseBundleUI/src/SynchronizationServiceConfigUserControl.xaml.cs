/*
 * Checks the Synchronization Service account page before the installer moves on. Both the Next and
 * Back-to-summary buttons go through HandlePageLeave. It first flags any empty domain, user or
 * password box. Only when all three are filled does it call Utilities.ValidateUserCredentials,
 * passing the domain and user from the SynchronizationServiceSettings data context and the
 * password box's SecureString. On success, the password and a "<page name>_CONFIGURED" flag are
 * written as engine variables; on failure, the click is marked handled and the page stays open
 * with red borders and error texts. Each validation first undoes the error styling by restoring a
 * border brush captured on the first validation.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using WixInstallBA;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using System.Windows.Media;
using System.Security.Cryptography;
using System.Diagnostics.CodeAnalysis;
using SetupPagesLib;

namespace ProjectWiseBundleUI
{
    /// <summary>
    /// Interaction logic for SynchronizationServiceConfigUserControl.xaml
    /// </summary>
    public partial class SynchronizationServiceConfigUserControl : UserControlBase
    {
        /// <summary>
        /// Border brush of the domain box before any error styling is applied. It is filled on the
        /// first AreFieldsValid call and then reused to reset all three boxes.
        /// </summary>
        Brush _originalBrush = null;

        public SynchronizationServiceConfigUserControl()
            : base()
        {
            // Initialize our datacontext to our custom bindings
            this.InitializeComponent();
            // The settings object reads and writes the domain and user name as engine variables.
            // The page name also keys the configured flag set when the page is left.
            this.DataContext = new SynchronizationServiceSettings(SSConfigPage.Name);
        }

        private void ButtonClick_Next(object sender, RoutedEventArgs e)
        {
            if (!HandlePageLeave())
            {
                // Marking the event handled and returning keeps the user on this page, so the page
                // change runs only after validation and storing succeed.
                e.Handled = true;
                return;
            }

            ButtonClick_PageChangeNext(sender, e);
        }

        private void ButtonClick_BackToSummary(object sender, RoutedEventArgs e)
        {
            if (!HandlePageLeave())
            {
                e.Handled = true;
                return;
            }

            Utilities.ButtonClick_PageChange_SummaryModal(sender, e);
        }

        /// <summary>
        /// Returns false without writing to the engine when validation fails. The password is
        /// stored straight from the box because the settings object has no password property.
        /// </summary>
        private bool HandlePageLeave()
        {
            if (!AreFieldsValid())
            {
                return false;
            }
            else
            {
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("PWS_SSPASSWORD", TextUserPassword.Password);
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(SSConfigPage.Name + "_CONFIGURED", "yes");
                return true;
            }
        }

        private bool AreFieldsValid()
        {
            // The brush is captured before ResetFieldsErrors runs, so the first reset assigns the
            // untouched brush rather than null. Once set, it is never reassigned here.
            if (_originalBrush == null)
            {
                _originalBrush = TextDomainName.BorderBrush;
            }

            ResetFieldsErrors();
            bool foundEmptyField = AreAnyInputFieldEmpty();

            // An empty field stops validation here, so no logon is attempted with incomplete
            // input.
            if (foundEmptyField)
                return false;

            if (!ValidateCredentials())
            {
                HandleInvalidCredentials();
                return false;
            }

            return true;
        }

        private bool ValidateCredentials()
        {
            // Domain and user come from the engine variables through the settings properties, with
            // embedded variables expanded, not directly from the text boxes.
            var dataContext = this.DataContext as SynchronizationServiceSettings;
            // The wait cursor covers the blocking logon call; setting it back to null restores the
            // normal cursor.
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait;
            var validCredentials = Utilities.ValidateUserCredentials(dataContext.DomainName, dataContext.UserName, this.TextUserPassword.SecurePassword);
            Mouse.OverrideCursor = null;

            return validCredentials;
        }

        private bool AreAnyInputFieldEmpty()
        {
            // All three boxes are checked without stopping at the first, so every empty field is
            // flagged in one pass.
            bool foundEmptyField = false;

            if (string.IsNullOrEmpty(TextDomainName.Text))
            {
                foundEmptyField = true;
                TextDomainName.BorderBrush = Brushes.Red;
                DomainEmptyError.Visibility = Visibility.Visible;
                DomainErrorIcon.Visibility = Visibility.Visible;
            }

            if (string.IsNullOrEmpty(TextUserName.Text))
            {
                foundEmptyField = true;
                TextUserName.BorderBrush = Brushes.Red;
                UserNameEmptyError.Visibility = Visibility.Visible;
                UsernameErrorIcon.Visibility = Visibility.Visible;
            }

            if (string.IsNullOrEmpty(TextUserPassword.Password))
            {
                foundEmptyField = true;
                TextUserPassword.BorderBrush = Brushes.Red;
                PasswordEmptyError.Visibility = Visibility.Visible;
                PasswordErrorIcon.Visibility = Visibility.Visible;
            }

            return foundEmptyField;
        }

        /// <summary>
        /// Credentials fail as a whole, so all three boxes turn red and one shared message is shown
        /// instead of the per-field empty texts.
        /// </summary>
        private void HandleInvalidCredentials()
        {
            TextDomainName.BorderBrush = Brushes.Red;
            DomainErrorIcon.Visibility = Visibility.Visible;

            TextUserName.BorderBrush = Brushes.Red;
            TextUserPassword.BorderBrush = Brushes.Red;
            InvalidCredText.Visibility = Visibility.Visible;
            UsernameErrorIcon.Visibility = Visibility.Visible;
            PasswordErrorIcon.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Undoes everything set by AreAnyInputFieldEmpty and HandleInvalidCredentials, so each
        /// validation starts from an unmarked display.
        /// </summary>
        private void ResetFieldsErrors()
        {
            TextDomainName.BorderBrush = _originalBrush;
            TextUserName.BorderBrush = _originalBrush;
            TextUserPassword.BorderBrush = _originalBrush;

            DomainEmptyError.Visibility = Visibility.Collapsed;
            UserNameEmptyError.Visibility = Visibility.Collapsed;
            PasswordEmptyError.Visibility = Visibility.Collapsed;

            InvalidCredText.Visibility = Visibility.Collapsed;
            DomainErrorIcon.Visibility = Visibility.Collapsed;
            UsernameErrorIcon.Visibility = Visibility.Collapsed;
            PasswordErrorIcon.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Removes leading and trailing whitespace once focus leaves; a box holding only spaces
        /// becomes empty and is then flagged by the empty check.
        /// </summary>
        private void TextDomainName_LostFocus(object sender, RoutedEventArgs e)
        {
            Utilities.TrimText(TextDomainName);
        }

        private void TextUserName_LostFocus(object sender, RoutedEventArgs e)
        {
            Utilities.TrimText(TextUserName);
        }
    }
}
