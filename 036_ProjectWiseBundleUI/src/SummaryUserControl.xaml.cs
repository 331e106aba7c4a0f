/*
 * Rebuilds the installer summary page each time it becomes visible. It first records that the
 * summary was reached, then fills panels for configurable features with status icons and configure
 * buttons, features flagged "show", required Windows features, system changes and internal
 * dependencies. Features are matched to layout properties whose ids end in _CONFIGURATIONPAGE or
 * _SUMMARYLIST, and each id's prefix must equal exactly one feature Id. A no-configuration panel
 * appears when there are no active configuration pages and all three required lists are empty.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

namespace ProjectWiseBundleUI {
    /// <summary>
    /// Interaction logic for SummaryUserControl.xaml
    /// </summary>
    public partial class SummaryUserControl : WixInstallBA.UserControlBase {
        /// <summary>
        /// Suffix on a layout property id that marks a feature for the special-features list when
        /// its value is "show", compared case-insensitively.
        /// </summary>
        private const string FEATURE_SUMMARY_LIST_POSTFIX = "_SUMMARYLIST";

        public SummaryUserControl() {
            InitializeComponent();
            DataContext = new SummarySettings();
            // The icon stays collapsed, taking no layout space, unless the system shield image is
            // obtained.
            ShieldIcon.Visibility = Visibility.Collapsed;
            BitmapImage shieldImage = WixInstallBA.Util.GetSystemImage(System.Drawing.SystemIcons.Shield);
            if (shieldImage != null) {
                ShieldIcon.Source = shieldImage;
                ShieldIcon.Visibility = Visibility.Visible;
            }
        }

        private void PageVisibleChanged(object sender, DependencyPropertyChangedEventArgs e) {
            // Work happens only when the page becomes visible; hiding does nothing. Each Show
            // method clears its panel first, so repeated visits don't duplicate rows.
            if ((bool)e.NewValue) {
                //this property is referenced by the layout when the summary page should be jumped over
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("SummaryPage_REACHED", "yes");

                ShowConfigurableFeatureList();
                ShowSpecialFeatureList();
                ShowWindowsFeatureList();
                ShowSystemChangesListPanel();
                ShowInternalDependencyList();

                //determine if there is existing configurations; if not show NoConfigPanel
                if ((CustomBundleState.ActiveConfigurationPages.Length == 0)
                    && (CustomBundleState.RequiredInternalDependencies.Count() == 0)
                    && (CustomBundleState.RequiredWindowsFeatures.Count() == 0)
                    && (CustomBundleState.RequiredSystemChanges.Count() == 0)) {
                    // The else branch uses Hidden rather than Collapsed, so the panel keeps its
                    // layout space while invisible.
                    NoConfigPanel.Visibility = Visibility.Visible;
                } else {
                    NoConfigPanel.Visibility = Visibility.Hidden;
                }                
            }
        }

        private void AddConfigurationGrid(string featureName, string configPageName) {
            // Single-page overload that wraps the name in a one-element array.
            AddConfigurationGrid(featureName, new string[] { configPageName });
        }
        /// <summary>
        /// Appends one row to FeatureConfigurationStackPanel: a success or error icon, the feature
        /// name, and a button that opens the first unconfigured page.
        /// </summary>
        private void AddConfigurationGrid(string featureName, string[] configPageNames) {
            Grid grid = new Grid();
            WrapPanel wp = new WrapPanel();

            grid.Margin = new Thickness(0, 10, 0, 0);

            //only consider the computer to be configured if 
            //. all config pages are configured
            //. there is at least one configuration page
            var isEverythingConfigured = true;
            var firstConfigPageName = (string)null;
            // Stops at the first unconfigured page, which becomes the button's target. For
            // example, A configured, B not, C gives an error icon and a button opening B.
            foreach (var configPageName in configPageNames) {
                if (CustomBundleState.IsConfigurationPageConfigured(configPageName) == false) {
                    isEverythingConfigured = false;
                    firstConfigPageName = configPageName;
                    break;
                }
            }
            // When every page is configured, the button targets the first page. An empty array
            // would make configPageNames[0] throw, so callers must pass at least one name.
            if (string.IsNullOrEmpty(firstConfigPageName))
                firstConfigPageName = configPageNames[0];

            //success/error icon
            var resourceLocater = (isEverythingConfigured)
                ? new System.Uri(@"Icons\Success_016.png", System.UriKind.Relative)
                : new System.Uri(@"Icons\Error_016.png", System.UriKind.Relative);
            BitmapImage image = new System.Windows.Media.Imaging.BitmapImage(resourceLocater);
            wp.Children.Add(new Image
                {
                    Source = image,
                    Height = 16,
                    Width = 16
                });

            //text
            wp.Children.Add(new TextBlock
                {
                    Text = featureName,
                    Margin = new Thickness(10, 0, 0, 0)
                });

            //add the encapsulating wrap panel
            grid.Children.Add(wp);

            //add the configuration button
            Button button = new Button
                {
                    Margin = new Thickness(428, -2.65, 10, 2.65),
                    Content = ProjectWiseBundleUI.Properties.Resources.Configuration_Title,
                    ToolTip = string.Format(ProjectWiseBundleUI.Properties.Resources.SummaryPageConfigurationButton_ToolTip, featureName),
                    Style = base.FindResource("SetupBrowseButton") as Style
                };
            // The lambda captures firstConfigPageName, and the page is looked up by name on click,
            // not when the row is built.
            button.Click += (sender, e) => {
                Grid nextPageElement = WixInstallBA.WixInstallBA.SetupView.GetPageByName(firstConfigPageName);
                ButtonClick_PageChange_Modal(sender, e, nextPageElement);
            };
            grid.Children.Add(button);

            FeatureConfigurationStackPanel.Children.Add(grid);
        }

        private void ShowConfigurableFeatureList() {
            //clear any current list
            FeatureConfigurationStackPanel.Children.Clear();

            //get the feature list
            var features = WixInstallBA.WixInstallBA.SetupViewModel.FlatenedFeatureList;

            //get the configuration properties
            var properties = WixInstallBA.WixInstallBA.SetupModel.LayoutSettings.Properties
                    .Where(p => p.Id.EndsWith("_CONFIGURATIONPAGE"));

            foreach (var property in properties) {
                // The feature id is the property id before the suffix, so "Foo_CONFIGURATIONPAGE"
                // gives "Foo". Single throws if no feature, or more than one, has that id.
                string featureID = property.Id.Substring(0, property.Id.IndexOf("_CONFIGURATIONPAGE"));
                var feature = features.Single(f => f.Id.Equals(featureID));
                // Only the first comma-separated page name is used: "PageA,PageB" gives "PageA".
                var configPageName = property.Value.Split(new char[] { ',' })[0];
                // A row is added only when CustomBundleState reports the feature's page as
                // enabled.
                if (CustomBundleState.IsConfigurationPageEnabled(feature, configPageName))
                    AddConfigurationGrid(feature.Name, configPageName);
            }
        }

        /// <summary>
        /// Special features always get the success icon and no configure button.
        /// </summary>
        private void AddSpecialFeature(string featureName) {
            WrapPanel wp = new WrapPanel();

            wp.Margin = new Thickness(0, 10, 0, 7);

            //success icon
            var resourceLocater = new System.Uri(@"Icons\Success_016.png", System.UriKind.Relative);
            BitmapImage image = new System.Windows.Media.Imaging.BitmapImage(resourceLocater);
            wp.Children.Add(new Image
                {
                    Source = image,
                    Height = 16,
                    Width = 16
                });

            //text
            wp.Children.Add(new TextBlock
                {
                    Text = featureName,
                    Margin = new Thickness(10, 0, 0, 0)
                });

            //add the encapsulating wrap panel
            SpecialFeaturesStackPanel.Children.Add(wp);
        }
        private void ShowSpecialFeatureList() {
            //clear any current list
            SpecialFeaturesStackPanel.Children.Clear();

            //get the feature list
            var features = WixInstallBA.WixInstallBA.SetupViewModel.FlatenedFeatureList;

            //get the configuration properties
            var properties = WixInstallBA.WixInstallBA.SetupModel.LayoutSettings.Properties
                    .Where(p => p.Id.EndsWith(FEATURE_SUMMARY_LIST_POSTFIX)
                        && p.Value.Equals("show", StringComparison.InvariantCultureIgnoreCase));

            //show
            foreach (var property in properties) {
                string featureId = property.Id.Substring(0, property.Id.IndexOf(FEATURE_SUMMARY_LIST_POSTFIX));
                var feature = features.Single(f => f.Id.Equals(featureId));
                // A feature is listed only when FeatureUncheckedOrInstalled is false and
                // IsCheckedInFeatureTree is not false.
                if ((CustomBundleState.FeatureUncheckedOrInstalled(feature) == false) && (feature.IsCheckedInFeatureTree != false))
                    AddSpecialFeature(feature.Name);
            }
        }

        /// <summary>
        /// FeaturesPanel is collapsed when no Windows features are required, so the whole section
        /// takes no space.
        /// </summary>
        private void ShowWindowsFeatureList() {
            //clear any current list
            WindowsFeatureListPanel.Children.Clear();

            //show
            foreach (var windowsFeature in CustomBundleState.RequiredWindowsFeatures)
                WindowsFeatureListPanel.Children.Add(new TextBlock { Text = windowsFeature.Name });

            //make sure the entire panel is not present if the list is empty
            FeaturesPanel.Visibility = (WindowsFeatureListPanel.Children.Count == 0)
                ? Visibility.Collapsed
                : Visibility.Visible;
        }

        /// <summary>
        /// Same pattern as the Windows feature list: refill from RequiredSystemChanges, then
        /// collapse SystemChangesPanel if the list is empty.
        /// </summary>
        private void ShowSystemChangesListPanel() {
            //clear any current list
            SystemChangesListPanel.Children.Clear();

            //show
            foreach (var systemChange in CustomBundleState.RequiredSystemChanges) {
                SystemChangesListPanel.Children.Add(new TextBlock
                {
                    Text = systemChange.Name
                });
            }

            //make sure the entire panel is not present if the list is empty
            SystemChangesPanel.Visibility = (SystemChangesListPanel.Children.Count == 0)
                ? Visibility.Collapsed
                : Visibility.Visible;
        }

        /// <summary>
        /// Same pattern again: refill from RequiredInternalDependencies and collapse
        /// DependenciesPanel if the list is empty.
        /// </summary>
        private void ShowInternalDependencyList() {
            //clear any current list
            InternalDependencyListPanel.Children.Clear();

            //show
            foreach (var internalDependencies in CustomBundleState.RequiredInternalDependencies)
                InternalDependencyListPanel.Children.Add(new TextBlock { Text = internalDependencies.Name });

            //make sure the entire panel is not present if the list is empty
            DependenciesPanel.Visibility = (InternalDependencyListPanel.Children.Count == 0)
                ? Visibility.Collapsed
                : Visibility.Visible;
        }

        private void ButtonClick_Back(object sender, RoutedEventArgs e) {
            //we may have overriden the normal page flow because we've deemed
            //everything as configured;  now we need to set the value indicating
            //going back will return to the left nav click location and not the previous page
            WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("SummaryPage_REACHED", "no");              

            // The variable is reset before navigating, so the page change sees "no".
            ButtonClick_PageChangeBack(sender, e);
        }

        private void ButtonClick_BackToSelection(object sender, RoutedEventArgs e) {
            // Jumps straight to the page named FeatureSelectionPage through the same modal page
            // change used by the configure buttons.
            Grid nextPageElement = WixInstallBA.WixInstallBA.SetupView.GetPageByName("FeatureSelectionPage");
            ButtonClick_PageChange_Modal(sender, e, nextPageElement);
        }
    }
}
