/*
 * Drives a page where the user picks one server type, and each pick rewrites the checked and
 * visible state of a shared set of bundle features. The first time the page becomes visible,
 * PageVisibleChanged snapshots the current state of those features into
 * m_defaultFeatureSelections. It then enables server commands based on which servers are already
 * installed and runs a default command. Each command first calls ResetDynamicFeatures, which
 * restores that snapshot and hides every dynamic feature, and then checks and shows only its own
 * server. Because of this, no command may run before the first show, since the snapshot does not
 * exist until then.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Bentley.ProjectWise.Utils;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using WixInstallBA;

#pragma warning disable SA1305

#pragma warning disable SA1501

namespace ProjectWiseBundleUI
{

    #region Main Embedded UserControl Class

    public partial class ServerSelectionUserControl : UserControlBase
    {
        public ServerSelectionUserControl() 
        {
            InitializeComponent();

            // When the Integration Server is not yet installed, this command checks it and
            // pre-selects its sub-features from the package's AddLocal list. SQL Express is shown
            // alongside it.
            IntegrationServerCommand = new SimpleCommand(
                (obj) =>
                {
                    ResetDynamicFeatures();
                    CustomBundleState.SelectedServer = CustomBundleState.IntegrationServerFeature.Name;
                    if (!CustomBundleState.FeatureInstalled(CustomBundleState.IntegrationServerFeature))
                    {
                        var integrationServerPackageName = "ProjectWiseIntegrationServer";
                        var addLocalFeatureList = Utilities.GetAddLocalListForPackage(integrationServerPackageName);

                        // Set state of feature to checked and ensure that AddLocal property set on FeatureTreeNodeState change.
                        CustomBundleState.IntegrationServerFeature.IsCheckedInFeatureTree = FeatureTreeNodeState.Checked;

                        // Each visible child is first set to Indeterminate. The helper then checks
                        // only those of its own sub-features whose ids match an AddLocal entry, so
                        // entries that do not match keep their restored state.
                        foreach (FeatureViewModel dataModel in CustomBundleState.IntegrationServerFeature.VisibleSubFeatures)
                        {
                            dataModel.IsCheckedInFeatureTree = FeatureTreeNodeState.Indeterminate;
                            CheckSubFeaturesOnAddLocalList(integrationServerPackageName, dataModel, addLocalFeatureList);
                        }
                    }

                    CustomBundleState.IntegrationServerFeature.IsVisible = true;
                    CustomBundleState.IntegrationServerFeature.IsSelected = true;
                    CustomBundleState.SqlExpressFeature.IsVisible = true;
                }, true);

            // The Caching and Gateway commands check only the top-level feature, and only when it
            // is not installed. Their sub-features keep whatever Restore left.
            CachingServerCommand = new SimpleCommand(
                (obj) =>
                {
                    ResetDynamicFeatures();
                    CustomBundleState.SelectedServer = CustomBundleState.CachingServerFeature.Name;
                    if (!CustomBundleState.FeatureInstalled(CustomBundleState.CachingServerFeature))
                    {
                        CustomBundleState.CachingServerFeature.IsCheckedInFeatureTree = FeatureTreeNodeState.Checked;
                    }

                    CustomBundleState.CachingServerFeature.IsVisible = true;
                    CustomBundleState.CachingServerFeature.IsSelected = true;
                }, true);

            GatewayServiceCommand = new SimpleCommand(
                (obj) =>
                {
                    ResetDynamicFeatures();
                    CustomBundleState.SelectedServer = CustomBundleState.GatewayServiceFeature.Name;
                    if (!CustomBundleState.FeatureInstalled(CustomBundleState.GatewayServiceFeature))
                    {
                        CustomBundleState.GatewayServiceFeature.IsCheckedInFeatureTree = FeatureTreeNodeState.Checked;
                    }

                    CustomBundleState.GatewayServiceFeature.IsVisible = true;
                    CustomBundleState.GatewayServiceFeature.IsSelected = true;
                }, true);

            // Nothing is checked here. Composition Server and SQL Express are only made visible
            // for the user to choose, and SelectedServer is given the resource text rather than a
            // feature name.
            AdditionalSoftwareCommand = new SimpleCommand(
                (obj) =>
                {
                    ResetDynamicFeatures();
                    CustomBundleState.SelectedServer = Properties.Resources.AdditionalSoftware;
                    CustomBundleState.CompositionServerFeature.IsVisible = true;
                    CustomBundleState.SqlExpressFeature.IsVisible = true;
                }, true);
        }

        public SimpleCommand IntegrationServerCommand { get; private set; }

        public SimpleCommand CachingServerCommand { get; private set; }

        public SimpleCommand GatewayServiceCommand { get; private set; }

        public SimpleCommand AdditionalSoftwareCommand { get; private set; }

        /// <summary>
        /// NewValue is the new visibility as a bool. The body runs only on the first transition to
        /// visible.
        /// </summary>
        private void PageVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Only need to do this the first time this page is shown to set the initial default options
            // based on which servers have been installed before.
            if (!m_firstShow || !((bool)e.NewValue))
            {
                return;
            }

            m_firstShow = false;
            // The snapshot is taken before any command executes, so every later Restore returns
            // the features to the state they had when the page was first shown.
            m_defaultFeatureSelections = FeatureSelectionMemory.Create(m_dynamicFeatures);

            var servers = new List<ServerInfo>
            {
                new ServerInfo { Package = CustomBundleState.IntegrationServerFeature, Command = IntegrationServerCommand, Button = IntegrationServerButton },
                new ServerInfo { Package = CustomBundleState.CachingServerFeature, Command = CachingServerCommand, Button = CachingServerButton },
                new ServerInfo { Package = CustomBundleState.GatewayServiceFeature, Command = GatewayServiceCommand, Button = GatewayServiceButton }
            };

            // Get any installed servers first
            var installedServers = servers.Where(server => CustomBundleState.FeatureInstalled(server.Package));

            foreach (var server in servers)
            {
                server.Package.IsSelectionEnabled = false;
                // If no server is installed, all three commands are enabled. Otherwise only the
                // installed ones are enabled. For example, with only Caching installed,
                // Integration and Gateway get CanExecute false. IsSelectionEnabled is cleared on
                // each server feature above.
                server.Command.CanExecute = !installedServers.Any() ||
                                            installedServers.Any(installedServer => installedServer == server);
            }

            // Call the command and toggle button for the first enabled server, or Additional Software if none are enabled
            ServerInfo defaultServer = servers.FirstOrDefault(server => server.Command.CanExecute);
            // List order sets the preference: Integration, then Caching, then Gateway. If Gateway
            // alone is installed, FirstOrDefault picks Gateway and runs its command.
            if (defaultServer != null)
            {
                defaultServer.Button.IsChecked = true;
                defaultServer.Command.Execute(null);
            }
            else
            {
                AdditionalSoftwareButton.IsChecked = true;
                AdditionalSoftwareButton.Command.Execute(null);
            }
        }

        /// <summary>
        /// All five dynamic features are hidden after the restore. The calling command then
        /// re-shows only the ones that belong to its choice.
        /// </summary>
        private void ResetDynamicFeatures()
        {
            m_defaultFeatureSelections.Restore();
            foreach (FeatureViewModel feature in m_dynamicFeatures)
            {
                feature.IsVisible = false;
            }
        }

        private class ServerInfo
        {
            public FeatureViewModel Package;
            public SimpleCommand Command;
            public RadioButton Button;
        }

        /// <summary>
        /// Sub-feature ids take the form packageName + "_" + name. The prefix is stripped and the
        /// rest is compared case-insensitively with the AddLocal entries. For example,
        /// "ProjectWiseIntegrationServer_Docs" matches "docs". Ids without the prefix are skipped.
        /// This method only ever sets Checked; it never unchecks.
        /// </summary>
        private void CheckSubFeaturesOnAddLocalList(string packageName, FeatureViewModel feature, List<string> addLocalFeatures)
        {
            var packageFeatureIdPrefix = packageName + "_";
            var packageNameLength = packageFeatureIdPrefix.Length;
            foreach (var subFeature in feature.VisibleSubFeatures)
            {
                if (!subFeature.Id.StartsWith(packageFeatureIdPrefix))
                {
                    continue;
                }

                var subFeatureName = subFeature.Id.Substring(packageNameLength);
                if (addLocalFeatures.Contains(subFeatureName, StringComparer.InvariantCultureIgnoreCase))
                {
                    WixInstallBA.WixInstallBA.SetupModel.Engine.Log(
                        LogLevel.Standard,
                        string.Format("Feature {0} is on the AddLocal list. Set IsCheckedInFeatureTree to Checked for it.", subFeature.Id));

                    subFeature.IsCheckedInFeatureTree = FeatureTreeNodeState.Checked;
                }
            }
        }

        // UI Control Member Variables & Other Local Variables:
        private bool m_firstShow = true;
        /// <summary>
        /// Records each feature's IsCheckedInFeatureTree together with the feature itself, as a
        /// flat list for Restore to replay.
        /// </summary>
        private class FeatureSelectionMemory
        {
            public static FeatureSelectionMemory Create(IEnumerable<FeatureViewModel> features)
            {
                var featureCheckedStates = new List<FeatureCheckedState>();

                foreach (var feature in features)
                {
                    featureCheckedStates.Add(new FeatureCheckedState { m_feature = feature, m_checkedState = feature.IsCheckedInFeatureTree });
                    if (feature.IsCheckedInFeatureTree != FeatureTreeNodeState.Unchecked)
                    {
                        // The method recurses into sub-features only for features that are not
                        // Unchecked. The sub-features of an unchecked feature are never recorded,
                        // so Restore leaves them as they are.
                        featureCheckedStates.AddRange(Create(feature.SubFeatures).m_featureCheckedStates);
                    }
                }

                return new FeatureSelectionMemory(featureCheckedStates);
            }

            public void Restore()
            {
                foreach (var featureState in m_featureCheckedStates)
                {
                    featureState.m_feature.IsCheckedInFeatureTree = featureState.m_checkedState;
                }
            }

            private FeatureSelectionMemory(IEnumerable<FeatureCheckedState> featureCheckedStates)
            {
                m_featureCheckedStates = featureCheckedStates;
            }

            private class FeatureCheckedState
            {
                public FeatureViewModel m_feature;
                public FeatureTreeNodeState m_checkedState;
            }

            private IEnumerable<FeatureCheckedState> m_featureCheckedStates;
        }

        /// <summary>
        /// The five features whose visibility and checked state this page controls. The array is
        /// read from CustomBundleState when the control is constructed, and it is the source of
        /// both the snapshot and the hiding in ResetDynamicFeatures.
        /// </summary>
        private FeatureViewModel[] m_dynamicFeatures = new FeatureViewModel[]
        {
            CustomBundleState.IntegrationServerFeature,
            CustomBundleState.CachingServerFeature,
            CustomBundleState.GatewayServiceFeature,
            CustomBundleState.CompositionServerFeature,
            CustomBundleState.SqlExpressFeature
        };

        /// <summary>
        /// Null until the first show. ResetDynamicFeatures dereferences it.
        /// </summary>
        private FeatureSelectionMemory m_defaultFeatureSelections;
    }
    #endregion

}
