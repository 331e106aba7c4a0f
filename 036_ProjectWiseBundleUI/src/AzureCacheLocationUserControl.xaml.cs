/*
 * Binds a WPF configuration page to three installer bundle variables: a cache folder, a maximum
 * item count and a maximum size. The control creates an AzureCacheLocationSettings object as its
 * DataContext. That object reads each value from the setup model on every get, writes it back on
 * set, and re-reads it when the model reports a bundle property change. On construction it takes
 * the values from the bundle variables if the location is already set, or otherwise from a native
 * call that reads the installed configuration file.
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
    /// Interaction logic for AzureCacheLocationUserControl.xaml
    /// </summary>
    public partial class AzureCacheLocationUserControl : UserControlBase
    {
        public AzureCacheLocationUserControl()
        {
            InitializeComponent();

            DataContext = new AzureCacheLocationSettings(AzureCacheLocationConfigPage.Name);
        }

        private void ButtonClick_Next(object sender, RoutedEventArgs e)
        {
            // The page is flagged as configured on Next even if nothing was edited, so a loaded or
            // default location still counts as accepted.
            WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(AzureCacheLocationConfigPage.Name + "_CONFIGURED", "yes");
            ButtonClick_PageChangeNext(sender, e);
        }

        private void ButtonClick_BackToSummary(object sender, RoutedEventArgs e)
        {
            // Sets the same flag as Next, then returns to the modal page named by
            // AzureCacheLocationConfigPage instead of moving forward.
            WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(AzureCacheLocationConfigPage.Name + "_CONFIGURED", "yes");
            ButtonClick_PageChange_ModalBack(sender, e, AzureCacheLocationConfigPage);
        }

        private void ButtonClick_Back(object sender, RoutedEventArgs e)
        {
            // Go back to modal form or the default back page
            AzureCacheLocationSettings settings = DataContext as AzureCacheLocationSettings;
            // When the page was opened from the summary, Back returns there as a modal; otherwise
            // it goes to the normal previous page.
            if (settings.IsFromSummary)
            {
                ButtonClick_PageChange_ModalBack(sender, e, AzureCacheLocationConfigPage);
            }
            else
                ButtonClick_PageChangeBack(sender, e);
        }
    }

    class AzureCacheLocationSettings : ConfigurationPageSettings
    {
        /// <summary>
        /// These are the bundle variable names the page reads and writes, and the change handler
        /// switches on these exact strings.
        /// </summary>
        public const string AZURE_CACHE_LOCATION_VARIABLE = "PWS_AZURE_CACHE_LOCATION";
        public const string AZURE_CACHE_MAX_COUNT_VARIABLE = "PWS_AZURE_CACHE_MAX_COUNT";
        public const string AZURE_CACHE_MAX_SIZE_VARIABLE = "PWS_AZURE_CACHE_MAX_SIZE";

        /// <summary>
        /// Holds the last text given to AzureCacheLocation, even when it failed validation, so the
        /// tooltip shows what was typed.
        /// </summary>
        private string m_azureCacheLocationTooltip;
        /// <summary>
        /// Holds the error message for the location; an empty string means the current text was
        /// accepted.
        /// </summary>
        private string m_InvalidLocationText;

        /// <summary>
        /// InvalidLocationText is cleared after SetupAzureCacheLocation, so a stored location that
        /// fails validation shows no error when the page first appears.
        /// </summary>
        public AzureCacheLocationSettings(string pageName)
        {
            PageName = pageName;

            WixInstallBA.WixInstallBA.SetupModel.BundlePropertyChanged += new BundlePropertyChanged(BundlePropertyChanged);

            SetupAzureCacheLocation();
            InvalidLocationText = string.Empty;
        }

        /// <summary>
        /// The handler ignores propertyValue and re-reads the expanded variable from the model. A
        /// location change goes through the validating setter. For the two numbers, any text that
        /// Convert.ToUInt64 rejects, such as "", "-5" or "abc", becomes 0.
        /// </summary>
        private void BundlePropertyChanged(object sender, string propertyName, string propertyValue)
        {
            switch (propertyName)
            {
                case AZURE_CACHE_LOCATION_VARIABLE:
                    AzureCacheLocation = WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(AZURE_CACHE_LOCATION_VARIABLE));
                    break;

                case AZURE_CACHE_MAX_COUNT_VARIABLE:
                    try
                    {
                        AzureCacheMaxCount = Convert.ToUInt64(WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(AZURE_CACHE_MAX_COUNT_VARIABLE)));
                    }
                    catch (Exception) { AzureCacheMaxCount = 0; }
                    break;

                case AZURE_CACHE_MAX_SIZE_VARIABLE:
                    try
                    {
                        AzureCacheMaxSize = Convert.ToUInt64(WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(AZURE_CACHE_MAX_SIZE_VARIABLE)));
                    }
                    catch (Exception) { AzureCacheMaxSize = 0; }
                    break;

                default:
                    break;
            }
        }

        public String AzureCacheLocation
        {
            get
            {
                return WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(AZURE_CACHE_LOCATION_VARIABLE));
            }
            // Only an absolute, already normalised path is stored, because GetFullPath must return
            // the same text, ignoring case. "C:\Cache" passes. "Cache" resolves against the
            // current directory, and "C:\Cache\..\X" becomes "C:\X", so both fail; a malformed
            // value throws and also fails. On failure the bundle variable, and so the getter,
            // keeps its old value, while the tooltip holds the rejected text.
            set
            {
                AzureCacheLocationTooltip = value;
                bool isAbsolutePath = false;
                try
                {
                    isAbsolutePath = System.IO.Path.GetFullPath(value).Equals(value, StringComparison.OrdinalIgnoreCase);
                }
                catch { }
                if (!isAbsolutePath)
                {
                    InvalidLocationText = SetupPagesLib.Properties.Resources.ErrorText_InvalidPath;
                }
                else
                {
                    InvalidLocationText = string.Empty;
                    WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(AZURE_CACHE_LOCATION_VARIABLE, value);
                    WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(PageName + "_CONFIGURED", "yes");
                }
                OnPropertyChanged("AzureCacheLocation");
            }
        }

        public string AzureCacheLocationTooltip
        {
            get
            {
                // When nothing has been typed yet, the tooltip falls back to the stored location
                // and caches it.
                if (string.IsNullOrEmpty(m_azureCacheLocationTooltip))
                    m_azureCacheLocationTooltip = AzureCacheLocation;
                return m_azureCacheLocationTooltip;
            }
            set
            {
                m_azureCacheLocationTooltip = value;
                OnPropertyChanged("AzureCacheLocationTooltip");
            }
        }

        public UInt64 AzureCacheMaxCount
        {
            // Unparsable or negative text reads as 0 rather than throwing into the binding.
            get
            {
                try
                {
                    return Convert.ToUInt64(WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(AZURE_CACHE_MAX_COUNT_VARIABLE)));
                }
                catch (Exception) { }
                return 0;
            }
            set
            {
                // The value is stored as decimal text, so 500 becomes "500" for the getter to
                // parse back. Unlike the location, it is not range-checked and does not set the
                // configured flag.
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(AZURE_CACHE_MAX_COUNT_VARIABLE, value.ToString());
                OnPropertyChanged("AzureCacheMaxCount");
            }
        }

        public UInt64 AzureCacheMaxSize
        {
            get
            {
                try
                {
                    return Convert.ToUInt64(WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(AZURE_CACHE_MAX_SIZE_VARIABLE)));
                }
                catch (Exception) { }
                return 0;
            }
            set
            {
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(AZURE_CACHE_MAX_SIZE_VARIABLE, value.ToString());
                OnPropertyChanged("AzureCacheMaxSize");
            }
        }

        public string InvalidLocationText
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
        /// A non-empty location variable takes precedence, and the count and size are then also
        /// read from the bundle, each falling back to 0. Otherwise all three come from
        /// bin\dmskrnl.cfg under the PWS_INSTALLDIR64 folder.
        /// </summary>
        private void SetupAzureCacheLocation()
        {
            string cacheLocation = WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(AZURE_CACHE_LOCATION_VARIABLE));
            if (cacheLocation.Length > 0)
            {
                AzureCacheLocation = cacheLocation;

                try
                {
                    AzureCacheMaxCount = Convert.ToUInt64(WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(AZURE_CACHE_MAX_COUNT_VARIABLE)));
                }
                catch (Exception) { AzureCacheMaxCount = 0; }

                try
                {
                    AzureCacheMaxSize = Convert.ToUInt64(WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(AZURE_CACHE_MAX_SIZE_VARIABLE)));
                }
                catch (Exception) { AzureCacheMaxSize = 0; }
            }
            else
            {
                string configFile = System.IO.Path.Combine(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("PWS_INSTALLDIR64"), @"bin\dmskrnl.cfg");
                StringBuilder cachePath = new StringBuilder(260);
                UInt64 cacheMaxCount = 0;
                UInt64 cacheMaxSize = 0;

                uint uiResult = NativeMethods.pwsetup_RetrieveAzureCacheLocation(configFile, cachePath, cachePath.Capacity, ref cacheMaxCount, ref cacheMaxSize);

                // A result of zero means success, and the location still passes through the
                // validating setter. Any other result leaves all three values unchanged.
                if (uiResult == 0)
                {
                    AzureCacheLocation = cachePath.ToString();
                    AzureCacheMaxCount = cacheMaxCount;
                    AzureCacheMaxSize = cacheMaxSize;
                }
            }
        }
    }
}
