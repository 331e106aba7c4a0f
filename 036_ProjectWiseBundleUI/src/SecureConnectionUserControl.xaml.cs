/*
 * Drives a WPF page that configures a secure connection and a certificate common name through two
 * installer bundle variables. The control's SecureConnectionSettings DataContext forces the
 * connection flag to "1". It reads the certificate name from the bundle or, when that is empty,
 * from the installed configuration file through a native call. A browse button asks native code
 * for a certificate name and stores it, and the navigation handlers mark the page configured
 * before leaving.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using WixInstallBA;

namespace ProjectWiseBundleUI
{
    /// <summary>
    /// Interaction logic for SecureConnectionUserControl.xaml
    /// </summary>
    public partial class SecureConnectionUserControl : UserControlBase
    {
        public SecureConnectionUserControl()
        {
            InitializeComponent();

            DataContext = new SecureConnectionSettings(SecureConnectionConfigPage.Name);
        }

        private void ButtonClick_Next(object sender, RoutedEventArgs e)
        {
            // The page is flagged as configured on Next even when the certificate name is
            // unchanged.
            WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(SecureConnectionConfigPage.Name + "_CONFIGURED", "yes");
            ButtonClick_PageChangeNext(sender, e);
        }

        private void ButtonClick_BackToSummary(object sender, RoutedEventArgs e)
        {
            // After setting the flag, navigation is handed to the shared summary helper rather
            // than to this page's own modal target.
            WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(SecureConnectionConfigPage.Name + "_CONFIGURED", "yes");
            Utilities.ButtonClick_PageChange_SummaryModal(sender, e);
        }

        private void ButtonClick_Back(object sender, RoutedEventArgs e)
        {
            // Go back to modal form or the default back page
            SecureConnectionSettings settings = DataContext as SecureConnectionSettings;
            // When the page was opened from the summary, Back returns there as a modal; otherwise
            // it goes to the previous page in sequence.
            if (settings.IsFromSummary)
            {
                ButtonClick_PageChange_ModalBack(sender, e, SecureConnectionConfigPage);
            }
            else
                ButtonClick_PageChangeBack(sender, e);
        }
        /// <summary>
        /// The native picker writes into a 260-character buffer. Only a zero result updates
        /// CertificateCommonName, which also marks the page configured; any other result keeps the
        /// existing name.
        /// </summary>
        private void ButtonClick_BrowseCertificate(object sender, RoutedEventArgs e)
        {
            SecureConnectionSettings settings = DataContext as SecureConnectionSettings;
            StringBuilder certificateCommonName = new StringBuilder(260);

            uint uiResult = NativeMethods.pwsetup_SelectCertificateCommonName(certificateCommonName, certificateCommonName.Capacity);

            if (uiResult == 0)
            {
                settings.CertificateCommonName = certificateCommonName.ToString();
            }
        }
    }

    class SecureConnectionSettings : ConfigurationPageSettings
    {
        public const string SECURE_CONNECTION_VARIABLE = "PWS_SECURE_CONNECTION";
        public const string CERTIFICATE_COMMON_NAME_VARIABLE = "PWS_CERTIFICATE_COMMON_NAME";

        /// <summary>
        /// Subscribes to bundle changes and then loads the values, which also forces the secure
        /// flag to "1".
        /// </summary>
        public SecureConnectionSettings(string pageName)
        {
            PageName = pageName;

            WixInstallBA.WixInstallBA.SetupModel.BundlePropertyChanged += new BundlePropertyChanged(BundlePropertyChanged);

            SetupSecureConnection();
        }

        static int BooleanValueToInt(string value)
        {
            if (value.Equals("1"))
                return 1;
            else if (value.Equals("0"))
                return 0;
            else if (value.Equals("yes", StringComparison.OrdinalIgnoreCase))
                return 1;
            else if (value.Equals("no", StringComparison.OrdinalIgnoreCase))
                return 0;
            else
                throw new Exception("Unexpected boolean value " + value);
        }

        /// <summary>
        /// A change to the certificate variable is re-read from the model with expansion instead of
        /// taken from propertyValue. A change to the secure connection variable, whatever its new
        /// value, writes "1" back through the setter.
        /// </summary>
        private void BundlePropertyChanged(object sender, string propertyName, string propertyValue)
        {
            switch (propertyName)
            {
                case CERTIFICATE_COMMON_NAME_VARIABLE:
                    CertificateCommonName = WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(CERTIFICATE_COMMON_NAME_VARIABLE));
                    break;

                case SECURE_CONNECTION_VARIABLE:
                    SecureConnection = 1;
                    break;

                default:
                    break;
            }
        }

        public string CertificateCommonName
        {
            get
            {
                return WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(CERTIFICATE_COMMON_NAME_VARIABLE));
            }
            set
            {
                // Any text, including an empty string, is stored without validation, and the page
                // is flagged as configured.
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(CERTIFICATE_COMMON_NAME_VARIABLE, value);
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(PageName + "_CONFIGURED", "yes");
                OnPropertyChanged("CertificateCommonName");
            }
        }

        /// <summary>
        /// The getter returns 1 regardless of the bundle variable, and the setter ignores its
        /// argument and always writes "1". The setter also raises change events for the two boolean
        /// views so their bindings refresh.
        /// </summary>
        public int SecureConnection
        {
            get
            {
                return 1;
            }
            set
            {
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(SECURE_CONNECTION_VARIABLE, "1");
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(PageName + "_CONFIGURED", "yes");
                OnPropertyChanged("SecureConnection");
                OnPropertyChanged("SecureConnectionIsSecure");
                OnPropertyChanged("SecureConnectionIsInsecure");
            }
        }

        /// <summary>
        /// These are fixed views of the connection state: secure is always true and insecure is
        /// always false, and assigning either has no effect.
        /// </summary>
        public bool SecureConnectionIsSecure
        {
            get
            {
                return true;
            }
            set
            {
            }
        }

        public bool SecureConnectionIsInsecure
        {
            get
            {
                return false;
            }
            set
            {
            }
        }

        /// <summary>
        /// The flag is written first, then a non-empty certificate variable wins and returns early.
        /// An exception while reading that variable is swallowed, and the code falls through to
        /// bin\dmskrnl.cfg under PWS_INSTALLDIR64.
        /// </summary>
        private void SetupSecureConnection()
        {
            SecureConnection = 1;
            try
            {
                string certificateCommonName = WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(CERTIFICATE_COMMON_NAME_VARIABLE));
                if (certificateCommonName.Length > 0)
                {
                    CertificateCommonName = certificateCommonName;
                    return;
                }
            }
            catch (Exception) { }

            string configFile = System.IO.Path.Combine(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("PWS_INSTALLDIR64"), @"bin\dmskrnl.cfg");
            StringBuilder certificateCommonName2 = new StringBuilder(260);
            int secureConnection = 1;

            uint uiResult = NativeMethods.pwsetup_RetrieveSecureConnection(configFile, ref secureConnection, certificateCommonName2, certificateCommonName2.Capacity);

            // On a zero result the name from the file is stored even if it is empty; otherwise the
            // current name is left unchanged.
            if (uiResult == 0)
            {
                CertificateCommonName = certificateCommonName2.ToString();
            }
        }
    }
}
