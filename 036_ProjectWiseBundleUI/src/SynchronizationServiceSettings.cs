/*
 * Exposes the Synchronization Service domain and user name as bindable properties backed by the
 * PWS_SSDOMAIN and PWS_SSUSER engine variables, keeping no copy of its own.
 */
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using WixInstallBA;
using System.Windows;
using SetupPagesLib;
using System.Security.AccessControl;

namespace ProjectWiseBundleUI
{
    /// <summary>
    /// Synchronization Services page specific setting
    /// </summary>
    class SynchronizationServiceSettings : ConfigurationPageSettings
    {
        public SynchronizationServiceSettings(string pageName)
            : base()
        {
            this.PageName = pageName;
        }

        public string DomainName
        {
            get
            {
                // Reads through the engine on every access and expands any variable references
                // inside the value. The setter stores the raw text and raises a change
                // notification for bindings.
                return WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("PWS_SSDOMAIN"));
            }
            set
            {
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("PWS_SSDOMAIN", value);
                OnPropertyChanged("DomainName");
            }
        }

        public string UserName
        {
            get
            {
                return WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("PWS_SSUSER"));
            }
            set
            {
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("PWS_SSUSER", value);
                OnPropertyChanged("UserName");
            }
        }
    }
}
