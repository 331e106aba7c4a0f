namespace ProjectWiseBundleUI
{
    using System;
    using System.Linq;
    using System.Security;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Media;
    using WixInstallBA;
    using WixInstallBA = global::WixInstallBA;

    public partial class OrchestrationFrameworkConfigUserControl : UserControlBase
    {
        private Brush _originalBrush;

        public OrchestrationFrameworkConfigUserControl()
        {
            InitializeComponent();
            DataContext = new OrchestrationFrameworkSettings(OFConfigPage.Name);
        }

        #region Event Handlers

        /// <summary>
        /// When The Next Button Is Clicked, Handle Moving To The Next Page And Perform Validation.
        /// </summary>
        /// <param name="sender">The object sender.</param>
        /// <param name="e">Button press event arguments.</param>
        private void ButtonClick_Next(object sender, RoutedEventArgs e)
        {
            if (!HandlePageLeave())
            {
                e.Handled = true;
            }
            else
            {
                base.ButtonClick_PageChangeNext(sender, e);
            }
        }

        /// <summary>
        /// When The Back To Summary Button Is Clicked, Handle Moving Back To The Summary Page.
        /// </summary>
        /// <param name="sender">The object sender.</param>
        /// <param name="e">Button press event arguments.</param>
        private void ButtonClick_BackToSummary(object sender, RoutedEventArgs e)
        {
            // First update setup model with changes we would make in HandlePageLeave.
            if (!HandlePageLeave())
            {
                // We failed to update setup model caused by validation problem, don't change page.
                e.Handled = true;
            }
            else
            {
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(this.OFConfigPage.Name + "_CONFIGURED", "yes");
                Utilities.ButtonClick_PageChange_SummaryModal(sender, e);
            }
        }

        /// <summary>
        /// Called from both ButtonClick_Next and ButtonClick_BackToSummary to when moving off the page, to validate and send model property changes.
        /// </summary>
        /// <returns>True if valid and user can move off the page, false otherwise.</returns>
        private bool HandlePageLeave()
        {
            if (!AreFieldsValid())
            {
                return false;
            }

            var settings = DataContext as OrchestrationFrameworkSettings;
            WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("OF_SHEPHERD_PASSWORD", this.TextUserPassword.Password);
            WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(this.OFConfigPage.Name + "_CONFIGURED", "yes");
            string userName = settings.DomainName + @"\" + settings.UserName;
            WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("OF_CRED_STRING", userName);
            WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("OF_CRED_STRING_FOR_RIGHT", userName);
            WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("OF_CRED_VALID", "1");
            return true;
        }

        private bool AreFieldsValid()
        {
            if (_originalBrush == null)
            {
                _originalBrush = this.TextDomainName.BorderBrush;
            }

            ResetFieldsErrors();
            bool isEmpty = AreAnyInputFieldEmpty();
            if (isEmpty)
            {
                return false;
            }

            if (!ValidateCredentials())
            {
                HandleInvalidCredentials();
                return false;
            }

            return true;
        }

        private bool ValidateCredentials()
        {
            var settings = DataContext as OrchestrationFrameworkSettings;
            Mouse.OverrideCursor = Cursors.Wait;
            bool valid = Utilities.ValidateUserCredentials(settings.DomainName, settings.UserName, this.TextUserPassword.SecurePassword);
            Mouse.OverrideCursor = null;
            return valid;
        }

        private bool AreAnyInputFieldEmpty()
        {
            bool anyEmpty = false;

            // Make sure that the domain name is not empty.
            if (string.IsNullOrEmpty(this.TextDomainName.Text))
            {
                anyEmpty = true;
                this.TextDomainName.BorderBrush = Brushes.Red;
                this.DomainEmptyError.Visibility = Visibility.Visible;
                this.DomainErrorIcon.Visibility = Visibility.Visible;
            }

            if (string.IsNullOrEmpty(this.TextUserName.Text))
            {
                anyEmpty = true;
                this.TextUserName.BorderBrush = Brushes.Red;
                this.UserNameEmptyError.Visibility = Visibility.Visible;
                this.UserNameErrorIcon.Visibility = Visibility.Visible;
            }

            if (string.IsNullOrEmpty(this.TextUserPassword.Password))
            {
                anyEmpty = true;
                this.TextUserPassword.BorderBrush = Brushes.Red;
                this.PasswordEmptyError.Visibility = Visibility.Visible;
                this.PasswordErrorIcon.Visibility = Visibility.Visible;
            }

            return anyEmpty;
        }

        private void HandleInvalidCredentials()
        {
            this.TextDomainName.BorderBrush = Brushes.Red;
            this.DomainErrorIcon.Visibility = Visibility.Visible;
            this.TextUserName.BorderBrush = Brushes.Red;
            this.TextUserPassword.BorderBrush = Brushes.Red;
            this.InvalidCredText.Visibility = Visibility.Visible;
            this.UserNameErrorIcon.Visibility = Visibility.Visible;
            this.PasswordErrorIcon.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Reset the error message on the password and user inputs.
        /// </summary>
        private void ResetFieldsErrors()
        {
            this.TextDomainName.BorderBrush = _originalBrush;
            this.TextUserName.BorderBrush = _originalBrush;
            this.TextUserPassword.BorderBrush = _originalBrush;
            this.DomainEmptyError.Visibility = Visibility.Hidden;
            this.UserNameEmptyError.Visibility = Visibility.Hidden;
            this.PasswordEmptyError.Visibility = Visibility.Hidden;
            this.InvalidCredText.Visibility = Visibility.Hidden;
            this.DomainErrorIcon.Visibility = Visibility.Hidden;
            this.UserNameErrorIcon.Visibility = Visibility.Hidden;
            this.PasswordErrorIcon.Visibility = Visibility.Hidden;
        }

        /// <summary>
        ///     This event handler removes leading and trailing white spaces of the text in the selected text box.
        ///     When a text box loses focus, it raises the LostFocus event.
        /// </summary>
        /// <param name="sender">The object that generates the event.</param>
        /// <param name="e">Provides data for event that trims the text of the text box.</param>
        private void TextDomainName_LostFocus(object sender, RoutedEventArgs e)
        {
            Utilities.TrimText(this.TextDomainName);
        }

        /// <summary>
        ///     This event handler removes leading and trailing white spaces of the text in the selected text box.
        ///     When a text box loses focus, it raises the LostFocus event.
        /// </summary>
        /// <param name="sender">The object that generates the event.</param>
        /// <param name="e">Provides data for event that trims the text of the text box.</param>
        private void TextUserName_LostFocus(object sender, RoutedEventArgs e)
        {
            Utilities.TrimText(this.TextUserName);
        }
        #endregion
    }

    #region ViewModel Classes

    class OrchestrationFrameworkSettings : ConfigurationPageSettings
    {
        public OrchestrationFrameworkSettings(string pageName)
        {
            PageName = pageName;
            SetupModel setupModel = WixInstallBA.WixInstallBA.SetupModel;
            setupModel.BundlePropertyChanged += BundlePropertyChanged;
        }

        private void BundlePropertyChanged(object sender, string propertyName, string propertyValue)
        {
            if (propertyName.EndsWith("_SHOW"))
                OnPropertyChanged(nameof(RequestorInfo));
        }

        public string DomainName
        {
            get
            {
                return WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("OF_SHEPHERD_DOMAIN_NAME"));
            }
            set
            {
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("OF_SHEPHERD_DOMAIN_NAME", value);
                OnPropertyChanged(nameof(DomainName));
                OnPropertyChanged(nameof(IsConfigurationValid));
            }
        }

        public string UserName
        {
            get
            {
                return WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("OF_SHEPHERD_USER_NAME"));
            }
            set
            {
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("OF_SHEPHERD_USER_NAME", value);
                OnPropertyChanged(nameof(UserName));
                OnPropertyChanged(nameof(IsConfigurationValid));
            }
        }

        public string RequestorInfo
        {
            get
            {
                var tests = WixInstallBA.WixInstallBA.SetupModel.LayoutSettings.Properties.Where((p) => p.Id.EndsWith("_REQUIRES") && p.Value.Contains("ProjectWiseOrchestrationFramework"));
                foreach (var test in tests)
                {
                    string requestorId = test.Id.Substring(0, test.Id.IndexOf("_REQUIRES"));
                    FeatureViewModel requestor = WixInstallBA.WixInstallBA.SetupViewModel.FlatenedFeatureList.Single((f) => f.Id == requestorId);
                    if (!CustomBundleState.FeatureUncheckedOrInstalled(requestor))
                    {
                        return string.Format(Properties.Resources.FeatureRequiresOFConfiguration, requestor.Name);
                    }
                }
                return string.Empty;
            }
        }
    }
    #endregion
}
