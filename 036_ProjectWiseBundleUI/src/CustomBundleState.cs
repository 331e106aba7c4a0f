/*
 * Static helpers that tie the bundle's layout properties and string variables to the feature tree.
 * Layout properties named <featureId>_REQUIRES, _CONFIGURATIONPAGE and _REQUIRESDURINGUNINSTALL
 * hold comma-separated feature ids or page names. Page state lives in the variables <page>_SHOW
 * and <page>_CONFIGURED, read as yes/no. EnablePrerequisites clears hidden prerequisites and then
 * checks forced and required features again, and EnableRequiredConfigurationPages works out from
 * the current selection which pages show. Other members filter the feature list from the setup
 * view-model into features still to install, and report missing outside prerequisites.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using WixInstallBA;
using LayoutUtil = WixInstallBA.LayoutUtil;

namespace ProjectWiseBundleUI
{
    public class CustomBundleState
    {
        /// <summary>
        /// These suffixes join a feature id or page name to the property or variable that holds its
        /// data, e.g. feature Foo's required features are in layout property Foo_REQUIRES and page
        /// P's visibility is in variable P_SHOW.
        /// </summary>
        public const string FEATURE_PREREQUISITE_POSTFIX = "_REQUIRES";
        public const string FEATURE_CONFIGURATION_PAGE_POSTFIX = "_CONFIGURATIONPAGE";
        public const string CONFIGURATION_PAGE_SHOW_POSTFIX = "_SHOW";
        public const string CONFIGURATION_PAGE_CONFIGURED_POSTFIX = "_CONFIGURED";
        private const string WINDOWS_FEATURE_PREFIX = "WINDOWS_FEATURE_";
        private const string SYSTEM_CONFIGURATION_PREFIX = "SYSTEM_CONFIGURATION_";

        /// <summary>
        /// Collects every page name listed by any _CONFIGURATIONPAGE property, in property order; a
        /// page named by two features appears twice. On an exception, the pages gathered so far are
        /// returned after logging.
        /// </summary>
        public static string[] ConfigurationPages
        {
            get
            {
                var configurationPages = new List<string>();
                try
                {
                    // Any property whose id ends in the suffix counts, whatever feature prefix it
                    // has.
                    var configurationProperties = WixInstallBA.WixInstallBA.SetupModel.LayoutSettings.Properties.Where(p => p.Id.EndsWith(FEATURE_CONFIGURATION_PAGE_POSTFIX));
                    foreach (var property in configurationProperties)
                        configurationPages.AddRange(property.Value.Split(','));
                }
                catch (Exception ex)
                {
                    WixInstallBA.WixInstallBA.SetupModel.Engine.Log(Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LogLevel.Error, "An exception occurred " + ex.Message);
                }
                return configurationPages.ToArray();
            }
        }

        /// <summary>
        /// Keeps the pages whose _SHOW variable reads as yes; it filters ConfigurationPages, so
        /// duplicates carry through.
        /// </summary>
        public static string[] ActiveConfigurationPages
        {
            get
            {
                var activeConfigurationPages = new List<string>();
                try
                {
                    foreach (var configurationPage in ConfigurationPages)
                        if (LayoutUtil.StrValueInterpreter.YesNoToBool(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(configurationPage + CONFIGURATION_PAGE_SHOW_POSTFIX)))
                            activeConfigurationPages.Add(configurationPage);
                }
                catch (Exception ex)
                {
                    WixInstallBA.WixInstallBA.SetupModel.Engine.Log(Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LogLevel.Error, "An exception occurred " + ex.Message);
                }
                return activeConfigurationPages.ToArray();
            }
        }

        /// <summary>
        /// Narrows the active pages further, to those whose _CONFIGURED variable also reads as yes.
        /// </summary>
        public static string[] ActiveConfiguredPages
        {
            get
            {
                var activeConfiguredPages = new List<string>();
                try
                {
                    foreach (var configurationPage in ActiveConfigurationPages)
                        if (LayoutUtil.StrValueInterpreter.YesNoToBool(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(configurationPage + CONFIGURATION_PAGE_CONFIGURED_POSTFIX)))
                            activeConfiguredPages.Add(configurationPage);
                }
                catch (Exception ex)
                {
                    WixInstallBA.WixInstallBA.SetupModel.Engine.Log(Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LogLevel.Error, "An exception occurred " + ex.Message);
                }
                return activeConfiguredPages.ToArray();
            }
        }

        public static string SelectedServer { set; get; }

        /// <summary>
        /// True for any variable value other than null or "0".
        /// </summary>
        public static bool PWEInstalled
        {
            get
            {
                var pweinstalled = WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("PWE_Installed");
                return pweinstalled != null && pweinstalled != "0";
            }
        }

        public static bool InterPlotInstalled
        {
            get
            {
                var interPlotVersion = WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("InterPlot_Version");
                if (string.IsNullOrEmpty(interPlotVersion))
                    return false;

                return new Version(interPlotVersion) > new Version(16, 0, 2, 0);
            }
        }

        public static bool IISMetabaseEnabled
        {
            get
            {
                var iSMetabaseEnabled = WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("IISMetabaseEnabled");
                return iSMetabaseEnabled != null && iSMetabaseEnabled != "0";
            }
        }


        /// <summary>
        /// MissingPrerequisitesString matches these ids as prefixes, so an entry also covers longer
        /// ids that start with it, such as the _IISFeature and _RendsvcService sub-feature ids for
        /// this first list.
        /// </summary>
        public static string[] FeaturesRequireExplorer = { "BentleyIModelCompositionServerForPDF" };

        public static string[] FeaturesRequireInterPlot =
            { "BentleyIModelCompositionServerForPDF_RendsvcService", "BentleyIModelCompositionServerForPDF_IISFeature" };

        public static string[] FeaturesRequireIIS = { "BentleyIModelCompositionServerForPDF_IISFeature" };


        /// <summary>
        /// Windows-feature nodes, marked by their id prefix, that are selected and not yet present.
        /// </summary>
        public static IEnumerable<FeatureViewModel> RequiredWindowsFeatures
        {
            get { return FlatenedFeatureList.Where(f => !FeatureUncheckedOrInstalled(f) && f.Id.StartsWith(WINDOWS_FEATURE_PREFIX)); }
        }

        /// <summary>
        /// System-configuration nodes, chosen by the same rule with their own id prefix.
        /// </summary>
        public static IEnumerable<FeatureViewModel> RequiredSystemChanges
        {
            get { return FlatenedFeatureList.Where(f => !FeatureUncheckedOrInstalled(f) && f.Id.StartsWith(SYSTEM_CONFIGURATION_PREFIX)); }
        }

        public static IEnumerable<FeatureViewModel> RequiredInternalDependencies
        {
            get
            {
                // The variable may refer to other variables, so it is expanded before being split
                // into ids; only exact id matches are returned.
                var expandedDependencies = WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("INTERNAL_DEPENDENCIES"));
                var dependenciesIds = expandedDependencies.Split(',');
                return FlatenedFeatureList.Where(f => !FeatureUncheckedOrInstalled(f) && dependenciesIds.Contains(f.Id));
            }
        }

        /// <summary>
        /// Reads the same _SHOW variable that EnableRequiredConfigurationPages writes;
        /// ConfigurationPageSettings uses it to number the pages.
        /// </summary>
        public static bool IsConfigurationPageActive(string pageName)
        {
            return LayoutUtil.StrValueInterpreter.YesNoToBool(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(pageName + CONFIGURATION_PAGE_SHOW_POSTFIX));
        }

        public static bool IsConfigurationPageConfigured(string pageName)
        {
            return LayoutUtil.StrValueInterpreter.YesNoToBool(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(pageName + CONFIGURATION_PAGE_CONFIGURED_POSTFIX));
        }

        /// <summary>
        /// Every lookup in this class reads this collection when it runs, so a node state changed
        /// earlier is seen by later queries.
        /// </summary>
        public static ObservableCollection<FeatureViewModel> FlatenedFeatureList => WixInstallBA.WixInstallBA.SetupViewModel.FlatenedFeatureList;

        /// <summary>
        /// Maps the comma-separated FORCE_INSTALL_FEATURES ids to feature nodes; Distinct drops
        /// repeated ids, and the join drops ids with no matching node.
        /// </summary>
        private static IEnumerable<FeatureViewModel> ForceInstallFeatures
        {
            get
            {
                string allForceInstallFeatures = WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("FORCE_INSTALL_FEATURES");
                return allForceInstallFeatures.Split(',').Distinct().Join(FlatenedFeatureList, featureId => featureId, feature => feature.Id, (featureId, feature) => feature);
            }
        }

        /// <summary>
        /// Unchecks every hidden feature that any _REQUIRES property names as a prerequisite, while
        /// visible prerequisites keep the user's choice. An exception is logged and ends the pass.
        /// </summary>
        private static void UnCheckAllPrerequisites()
        {
            try
            {
                var prerequisites = WixInstallBA.WixInstallBA.SetupModel.LayoutSettings.Properties.Where(p => p.Id.EndsWith(FEATURE_PREREQUISITE_POSTFIX))
                                              .SelectMany(property => property.Value.Split(','))
                                              .Distinct()
                                              .Join(FlatenedFeatureList, featureId => featureId, feature => feature.Id, (featureId, feature) => feature);

                foreach (var prerequisite in prerequisites)
                    if (!prerequisite.IsVisible)
                        prerequisite.IsCheckedInFeatureTree = FeatureTreeNodeState.IsUnChecked;
            }
            catch (Exception ex)
            {
                WixInstallBA.WixInstallBA.SetupModel.Engine.Log(Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LogLevel.Error, "An exception occurred " + ex.Message);
            }
        }

        /// <summary>
        /// Checks the forced features first. Then, for each _REQUIRES property whose feature is not
        /// unchecked, it checks the first requirement not yet checked and starts the whole pass
        /// again by recursion, so the requirements of newly checked features are handled too. In
        /// Modify, when a present feature is being deselected, its requirements named in its
        /// _REQUIRESDURINGUNINSTALL property are checked again instead of being removed.
        /// </summary>
        public static void CheckPrerequisites()
        {
            try
            {
                // Make sure forced features are being installed
                foreach (var feature in ForceInstallFeatures)
                {
                    feature.IsCheckedInFeatureTree = FeatureTreeNodeState.IsChecked;
                }

                var requirementProperties = WixInstallBA.WixInstallBA.SetupModel.LayoutSettings.Properties.Where(p => p.Id.EndsWith(FEATURE_PREREQUISITE_POSTFIX));
                foreach (var requirementProperty in requirementProperties)
                {
                    // Single throws if the feature id is missing or repeated in the list; the
                    // catch below logs it, and that ends the pass.
                    var featureWithRequirements = FlatenedFeatureList.Single(f => f.Id == requirementProperty.Id.Substring(0, requirementProperty.Id.IndexOf(FEATURE_PREREQUISITE_POSTFIX)));
                    // Evaluated lazily, so each loop below looks the features up again in the
                    // current list.
                    var requiredFeatures = requirementProperty.Value.Split(',').Select(featureId => FlatenedFeatureList.Single(f => f.Id == featureId));

                    // A partly checked node counts as selected here, since only IsUnChecked is
                    // excluded.
                    if (FeatureTreeNodeState.IsUnChecked != featureWithRequirements.IsCheckedInFeatureTree)
                    {
                        foreach (var requiredFeature in requiredFeatures)
                        {
                            if (FeatureTreeNodeState.IsChecked == requiredFeature.IsCheckedInFeatureTree)
                                continue;

                            requiredFeature.IsCheckedInFeatureTree = FeatureTreeNodeState.IsChecked;
                            // double check all requirements are also fulfilled
                            CheckPrerequisites();
                            // Stops this pass, because the recursive call has already walked every
                            // property again with the new selection.
                            break;
                        }
                    }
                    else if (WixInstallBA.WixInstallBA.SetupModel.PlannedAction == Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LaunchAction.Modify)
                    {
                        // If the feature is already installed and getting removed, check for a RequiresDuringUninstall attribute to remove required feature dependency
                        if (!featureWithRequirements.FeatureNodeMachineState.Present) continue; // not being uninstalled
                        var requiresDuringUninstall = WixInstallBA.WixInstallBA.SetupModel.LayoutSettings.Properties
                                  .SingleOrDefault(property => property.Id.Equals(featureWithRequirements.Id + "_REQUIRESDURINGUNINSTALL", StringComparison.OrdinalIgnoreCase))?.Value?
                                  .Split(',') ?? new string[0];

                        foreach (var requiredFeature in requiredFeatures)
                        {
                            // Requirements that are Windows features are never kept back for an
                            // uninstall.
                            if (FeatureTreeNodeState.IsChecked == requiredFeature.IsCheckedInFeatureTree || requiredFeature.Id.StartsWith(WINDOWS_FEATURE_PREFIX))
                                continue;

                            if (FeatureTreeNodeState.IsChecked != requiredFeature.IsCheckedInFeatureTree && requiresDuringUninstall.Contains(requiredFeature.Id, StringComparer.OrdinalIgnoreCase))
                            {
                                // The dependency is checked again so it stays for this run, and
                                // the log tells the user that a second run removes it.
                                WixInstallBA.WixInstallBA.SetupModel.Engine.Log(Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LogLevel.Standard,
                                    $"Not removing {requiredFeature.Id} feature, it is required to uninstall {featureWithRequirements.Id}." + " Run this bundle installer a second time to remove the dependency feature.");
                                requiredFeature.IsCheckedInFeatureTree = FeatureTreeNodeState.IsChecked;
                                // double check all requirements are also fulfilled
                                CheckPrerequisites();
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                WixInstallBA.WixInstallBA.SetupModel.Engine.Log(Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LogLevel.Error, "An exception occurred " + ex.Message);
            }
        }

        public static void EnablePrerequisites()
        {
            // Order matters: clearing first lets the check leave unchecked any hidden prerequisite
            // that no current selection still needs.
            UnCheckAllPrerequisites();
            CheckPrerequisites();
        }

        /// <summary>
        /// Works in two passes: it first sets the _SHOW variable to false for every listed page,
        /// then to true for pages whose owning feature passes IsConfigurationPageEnabled. A page
        /// shared by several features shows if any one of them still needs it, e.g. page P listed
        /// by A and B, with only B selected, ends as true.
        /// </summary>
        public static void EnableRequiredConfigurationPages()
        {
            try
            {
                // Built once into a list, so both queries below reuse the same feature lookups.
                // Single throws on a missing feature id before any variable is written, so on that
                // failure the variables stay as they were.
                var configurationPagesFeatures = WixInstallBA.WixInstallBA.SetupModel.LayoutSettings.Properties
                                                           .Where(property => property.Id.EndsWith(FEATURE_CONFIGURATION_PAGE_POSTFIX))
                                                           .Select(property =>
                                                           {
                                                               var featureName = property.Id.Substring(0, property.Id.IndexOf(FEATURE_CONFIGURATION_PAGE_POSTFIX));
                                                               return new
                                                               {
                                                                   Feature = FlatenedFeatureList.Single(feature => feature.Id.Equals(featureName)),
                                                                   PageNames = property.Value.Split(',')
                                                               };
                                                           }).ToList();

                // Unconfigure pages
                var enabledConfigurationPages = from fwp in configurationPagesFeatures
                                                from pageName in fwp.PageNames
                                                select pageName;

                foreach (var configurationPage in enabledConfigurationPages)
                    WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(configurationPage + CONFIGURATION_PAGE_SHOW_POSTFIX, LayoutUtil.StrValueInterpreter.BoolToYesNo(false));

                // Configure pages
                var showPages = from fwp in configurationPagesFeatures
                                from pageName in fwp.PageNames
                                where IsConfigurationPageEnabled(fwp.Feature, pageName)
                                select pageName;

                foreach (var configurationPage in showPages)
                    WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(configurationPage + CONFIGURATION_PAGE_SHOW_POSTFIX, LayoutUtil.StrValueInterpreter.BoolToYesNo(true));
            }
            catch (Exception ex)
            {
                WixInstallBA.WixInstallBA.SetupModel.Engine.Log(Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LogLevel.Error, "An exception occurred " + ex.Message);
            }
        }

        /// <summary>
        /// A feature counts as done or skipped when it is unchecked, when its Comments text says it
        /// is already installed, or when it is both present on the machine and requested present,
        /// as for a feature kept during a modify. Null states skip only that last test.
        /// </summary>
        public static bool FeatureUncheckedOrInstalled(FeatureViewModel feature)
        {
            return feature.IsCheckedInFeatureTree == FeatureTreeNodeState.IsUnChecked || string.Equals(feature.Comments, "Already Installed", StringComparison.OrdinalIgnoreCase)
                || (feature.FeatureNodeMachineState != null && feature.FeatureNodeRequestedState != null &&
                    feature.FeatureNodeMachineState.Present && feature.FeatureNodeRequestedState.Present);
        }

        /// <summary>
        /// Leaves out partly checked nodes, unlike FeatureUncheckedOrInstalled, which treats them
        /// as selected.
        /// </summary>
        public static bool FeatureBeingInstalled(FeatureViewModel feature)
        {
            return !FeatureUncheckedOrInstalled(feature) && feature.IsCheckedInFeatureTree == FeatureTreeNodeState.IsChecked;
        }

        public static bool MicroStationV8iIntegrationBeingInstalled => FeatureBeingInstalled(MicroStationV8iIntegrationFeature);

        /// <summary>
        /// Compares the bundle product name variable with one fixed name, ignoring case.
        /// </summary>
        public static bool IsPWEBundle
        {
            get
            {
                var selectedBundleName = WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("BeBundleProductName");
                return string.Equals(selectedBundleName, "ProjectWise Explorer 2023", StringComparison.InvariantCultureIgnoreCase);
            }
        }

        public static bool IsConfigurationPageEnabled(FeatureViewModel feature, string configurationPage)
        {
            // This page name is never shown, whatever the state of its feature.
            if (string.Equals(configurationPage, "SSConfigPage"))
                return false; // Hide SSconfig page

            return !FeatureUncheckedOrInstalled(feature);
        }

        public static bool FeatureInstalled(FeatureViewModel feature)
        {
            return feature.FeatureNodeMachineState != null && feature.FeatureNodeMachineState.Present;
        }

        /// <summary>
        /// Builds one resource line for each unmet outside prerequisite of the feature, matched by
        /// id prefix, and joins them with newlines. For example, an id that matches all three lists
        /// with none met gives three lines, and an id with nothing unmet gives an empty string.
        /// </summary>
        public static string MissingPrerequisitesString(string featureId)
        {
            var prerequisites = new List<string>();
            if (!PWEInstalled && FeaturesRequireExplorer.Any(x => featureId.StartsWith(x)))
                prerequisites.Add(Properties.Resources.RequiresExplorer_Text);
            if (!InterPlotInstalled && FeaturesRequireInterPlot.Any(x => featureId.StartsWith(x)))
                prerequisites.Add(Properties.Resources.RequiresInterPlot_Text);
            if (!IISMetabaseEnabled && FeaturesRequireIIS.Any(x => featureId.StartsWith(x)))
                prerequisites.Add(Properties.Resources.RequiresIIS_Text);
            if (prerequisites.Count == 0)
                return string.Empty;
            return string.Join("\n", prerequisites.ToArray());
        }

        /// <summary>
        /// Each of these accessors throws if its id is absent from the flattened list or appears in
        /// it more than once.
        /// </summary>
        public static FeatureViewModel IntegrationServerFeature => FlatenedFeatureList.Single(f => f.Id.Equals("ProjectWiseIntegrationServer"));

        public static FeatureViewModel CachingServerFeature => FlatenedFeatureList.Single(f => f.Id.Equals("ProjectWiseCachingServer"));

        public static FeatureViewModel GatewayServiceFeature => FlatenedFeatureList.Single(f => f.Id.Equals("ProjectWiseGatewayService"));

        public static FeatureViewModel CompositionServerFeature => FlatenedFeatureList.Single(f => f.Id.Equals("BentleyIModelCompositionServerForPDF"));

        public static FeatureViewModel SqlExpressFeature => FlatenedFeatureList.Single(f => f.Id.Equals("MicrosoftSQLServerExpress"));

        public static FeatureViewModel MicroStationV8iIntegrationFeature => FlatenedFeatureList.Single(f => f.Id.Equals("MicroStationV8iIntegration"));
    }
}
