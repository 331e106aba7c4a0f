/*
 * View model for the summary page. It subscribes to bundle property changes when constructed and
 * re-announces IsEverythingConfigured whenever a variable ending in _CONFIGURED or _SHOW changes.
 * ApplyCommand is passed straight through from the shared setup view model.
 */
using WixInstallBA;

namespace ProjectWiseBundleUI {
    internal class SummarySettings : SetupNotifyPropertyChanged {
        public SummarySettings() {
            WixInstallBA.WixInstallBA.SetupModel.BundlePropertyChanged += 
                new BundlePropertyChanged(BundlePropertyChanged);
        }

        private void BundlePropertyChanged(
            object sender, string propertyName, string propertyValue) {
            //if we see we're configured, broadcast the IsEverythingConfigured property
            //in case the button should no longer be disabled
            if (propertyName.EndsWith("_CONFIGURED") || propertyName.EndsWith("_SHOW"))
                OnPropertyChanged("IsEverythingConfigured");
        }

        public bool IsEverythingConfigured {
            get {
                // True also when there are no active configuration pages, since both lengths are
                // then zero.
                return CustomBundleState.ActiveConfigurationPages.Length
                    == CustomBundleState.ActiveConfiguredPages.Length;
            }
        }

        public RelayCommand ApplyCommand {
            get {
                return WixInstallBA.WixInstallBA.SetupViewModel.ApplyCommand;
            }
        }
    }

}
