/*
 * Base view-model for a setup configuration page that builds its subtitle from the setup model. It
 * finds the first selected feature whose configuration-page property lists PageName, and the
 * page's position among the active pages of the Install UI sequence. The constructor subscribes to
 * bundle variable changes and raises TitleText again when the summary flag or any page-visibility
 * variable changes. PageName must be set before TitleText is read.
 */
using System.Linq;
using WixInstallBA;

namespace ProjectWiseBundleUI
{
    class ConfigurationPageSettings : SetupNotifyPropertyChanged
    {
        public ConfigurationPageSettings()
        {
            WixInstallBA.WixInstallBA.SetupModel.BundlePropertyChanged += BundlePropertyChanged;
        }

        private void BundlePropertyChanged(object sender, string propertyName, string propertyValue)
        {
            switch (propertyName)
            {
                case "SummaryPage_REACHED":
                    OnPropertyChanged("IsFromSummary");
                    OnPropertyChanged("TitleText");
                    break;
            }
            // Any variable ending in _SHOW can change how many pages are active, so each one
            // refreshes the title.
            if (propertyName.EndsWith("_SHOW"))
                OnPropertyChanged("TitleText");
        }

        public bool IsFromSummary => WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("SummaryPage_REACHED").Equals("yes");

        public virtual bool IsConfigurationValid => true;

        public string PageName { get; set; }

        public string TitleText
        {
            get
            {
                string selectedFeatureName = string.Empty;

                // Search for the feature/s that require this page
                var flatenedFeatureList = WixInstallBA.WixInstallBA.SetupViewModel.FlatenedFeatureList;
                // A property may list several pages separated by commas, and only an exact name
                // match counts.
                var configurationProperties = WixInstallBA.WixInstallBA.SetupModel.LayoutSettings.Properties
                                                        .Where(p =>
                                                                   p.Value.Split(',').Any(x => x.Equals(this.PageName)));

                foreach (var property in configurationProperties)
                {
                    // Property ids have the form <featureId>_CONFIGURATIONPAGE, so cutting at the
                    // suffix gives the feature id, e.g. Foo_CONFIGURATIONPAGE gives Foo.
                    var featureID = property.Id.Substring(0, property.Id.IndexOf(CustomBundleState.FEATURE_CONFIGURATION_PAGE_POSTFIX));
                    var selectedFeature = flatenedFeatureList
                                                .SingleOrDefault(f => f.Id.Equals(featureID) && f.IsCheckedInFeatureTree != FeatureTreeNodeState.IsUnChecked);
                    if (selectedFeature != null)
                    {
                        selectedFeatureName = selectedFeature.Name;
                        break;
                    }
                }

                // Get Page data (number and total pages)
                string[] allPages = WixInstallBA.WixInstallBA.SetupModel.LayoutSettings.UISequences.Single(seq => seq.Action.Equals("Install")).Sequence.Split(',');

                int totalPages = 0;
                int pageNumber = 0;

                // Only active pages are counted, in sequence order: for sequence A,B,C with A and
                // C active and PageName C, totalPages is 2 and pageNumber is 2. An inactive page
                // keeps pageNumber 0.
                for (int i = 0; i < allPages.Length; i++)
                {
                    if (CustomBundleState.IsConfigurationPageActive(allPages[i]))
                    {
                        totalPages++;
                        if (allPages[i] == this.PageName)
                            pageNumber = totalPages;
                    }
                }

                // Format the Title Text
                string titleText;
                // When the page is reached from the summary, the title shows only the feature
                // name, with no page numbering.
                if (IsFromSummary)
                    titleText = selectedFeatureName;
                else
                {
                    titleText = string.Format(Properties.Resources.Configuration_SubTitle, pageNumber, totalPages, selectedFeatureName);
                }
                return titleText;
            }
        }
    }
}
