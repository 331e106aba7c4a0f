/*
 * Binds a WPF page to one bundle variable that holds a storage folder. The control's
 * StorageLocationSettings DataContext reads the folder from the setup model on each get and checks
 * each new value with Utilities.ValidatePath before storing it. It re-reads the value when the
 * model reports a change. On construction it uses the bundle value if one is set, and otherwise
 * asks a native call to read the location from the installed configuration file.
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
    /// Interaction logic for StorageLocationUserControl.xaml
    /// </summary>
    public partial class StorageLocationUserControl : UserControlBase
    {
        public StorageLocationUserControl()
        {
            InitializeComponent();

            DataContext = new StorageLocationSettings(StorageLocationConfigPage.Name);
        }

        private void ButtonClick_Next(object sender, RoutedEventArgs e)
        {
            // The page is flagged as configured on Next even when the location was not edited.
            WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(StorageLocationConfigPage.Name + "_CONFIGURED", "yes");
            ButtonClick_PageChangeNext(sender, e);
        }

        private void ButtonClick_BackToSummary(object sender, RoutedEventArgs e)
        {
            WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(StorageLocationConfigPage.Name + "_CONFIGURED", "yes");
            // After the flag is set, the shared summary helper handles navigation back to the
            // summary.
            Utilities.ButtonClick_PageChange_SummaryModal(sender, e);
        }

        private void ButtonClick_Back(object sender, RoutedEventArgs e)
        {
            // Go back to modal form or the default back page
            StorageLocationSettings settings = DataContext as StorageLocationSettings;
            // IsFromSummary decides whether Back returns to the summary modal or to the previous
            // page.
            if (settings.IsFromSummary)
            {
                ButtonClick_PageChange_ModalBack(sender, e, StorageLocationConfigPage);
            }
            else
                ButtonClick_PageChangeBack(sender, e);
        }
    }

    class StorageLocationSettings : ConfigurationPageSettings
    {
        public const string STORAGE_LOCATION_VARIABLE = "PWS_STORAGE_LOCATION";

        /// <summary>
        /// Holds the last text given to StorageLocation, even if it was rejected, so the tooltip
        /// shows what was typed.
        /// </summary>
        private string m_storageLocationTooltip;
        /// <summary>
        /// Holds the validation message for the current text; it is empty when the text was
        /// accepted.
        /// </summary>
        private string m_InvalidLocationText;

        /// <summary>
        /// InvalidLocationText is cleared after loading, so a stored or file-derived path that
        /// fails validation shows no error on first display.
        /// </summary>
        public StorageLocationSettings(string pageName)
        {
            PageName = pageName;

            WixInstallBA.WixInstallBA.SetupModel.BundlePropertyChanged += new BundlePropertyChanged(BundlePropertyChanged);

            SetupStorageLocation();
            InvalidLocationText = string.Empty;
        }

        /// <summary>
        /// The handler re-reads and expands the variable from the model instead of using
        /// propertyValue, then passes it through the validating setter.
        /// </summary>
        private void BundlePropertyChanged(object sender, string propertyName, string propertyValue)
        {
            switch (propertyName)
            {
                case STORAGE_LOCATION_VARIABLE:
                    StorageLocation = WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(STORAGE_LOCATION_VARIABLE));
                    break;

                default:
                    break;
            }
        }

        public String StorageLocation
        {
            get
            {
                return WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(STORAGE_LOCATION_VARIABLE));
            }
            set
            {
                // Only PathValidation.Valid stores the value and marks the page configured. Every
                // other result sets the message from GetPathValidationMessage and leaves the
                // bundle variable, and so the getter, at its old value.
                StorageLocationTooltip = value;
                PathValidation validation = Utilities.ValidatePath(value);
                switch (validation)
                {
                    case PathValidation.Valid:
                        InvalidLocationText = string.Empty;
                        WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(STORAGE_LOCATION_VARIABLE, value);
                        WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(PageName + "_CONFIGURED", "yes");
                        break;
                    default:
                        InvalidLocationText = Utilities.GetPathValidationMessage(validation);
                        break;
                }
                OnPropertyChanged("StorageLocation");
            }
        }

        public string StorageLocationTooltip
        {
            get
            {
                // Until a value is typed, the tooltip falls back to the stored location and caches
                // it on first read.
                if (string.IsNullOrEmpty(m_storageLocationTooltip))
                    m_storageLocationTooltip = StorageLocation;
                return m_storageLocationTooltip;
            }
            set
            {
                m_storageLocationTooltip = value;
                OnPropertyChanged("StorageLocationTooltip");
            }
        }        
        
        public String InvalidLocationText
        {
            get
            {
                return m_InvalidLocationText;
            }
            set
            {
                m_InvalidLocationText = value;
                OnPropertyChanged("InvalidLocationText");
            }
        }

        /// <summary>
        /// A non-empty bundle variable wins. Otherwise the path is read from bin\dmskrnl.cfg under
        /// the PWS_INSTALLDIR64 folder into buffers of 100 and 260 characters, and it is applied
        /// only when the native call returns 0.
        /// </summary>
        private void SetupStorageLocation()
        {
            string storageLocation = WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(STORAGE_LOCATION_VARIABLE));
            if (storageLocation.Length > 0)
            {
                StorageLocation = storageLocation;
            }
            else
            {
                string configFile = System.IO.Path.Combine(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("PWS_INSTALLDIR64"), @"bin\dmskrnl.cfg");
                StringBuilder storageName = new StringBuilder(100);
                StringBuilder storagePath = new StringBuilder(260);

                uint uiResult = NativeMethods.pwsetup_GetStorageNameAndLocation(configFile, storageName, storageName.Capacity, storagePath, storagePath.Capacity);

                if (uiResult == 0)
                    StorageLocation = storagePath.ToString();
            }
        }
    }
}
