using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;

using f = WixInstallBA.WixInstallBA;

using WixInstallBA;

// Namespace name must match with type_ID.txt file and "ProviderKey" in the Bundle.
namespace Bentley.ProjectWise.Bundle.Extensions
{
    internal class ProjectWiseClientBundleExtension : IBeBootstrapperApplication
    {
        public Engine Engine { get; private set; }

        private const string V8iPackageName = "MicroStationV8iIntegration";
        private const string V8iConsentParameterName = "Consent_V8i_Application_Integration";

        private string[] FeaturesCheckList = new string[]
        {
            "ProjectWiseExplorerPackage_CADIntegration",
            "ProjectWiseExplorerPackage_RevitIntegration",
        };

        private const string ADDLOCAL = "ADDLOCAL";
        private const string REMOVE = "REMOVE";
        private const string ALLFeatures = "ALL";

        #region ImplementingIBootstrapperExtension

        public void Register(BootstrapperApplication baApplication)
        {
            Engine = baApplication.Engine;

            Engine.Log(LogLevel.Standard, "Registered ProjectWise Client Bundle Extension");

            baApplication.DetectRelatedBundle += DetectPhaseExtensions.OnDetectRelatedBundle;
            baApplication.DetectRelatedMsiPackage += DetectPhaseExtensions.DetectRelatedMsiPackage;
            // Order of registrations decides the order of execution for the same event
            // This custom logic must be after the one inside WixInstallBA.:48
            baApplication.DetectComplete += DetectPhaseExtensions.OverridePwInstallDirectories;
            baApplication.DetectComplete += DetectPhaseExtensions.OverrideOfInstallDirectory;
            baApplication.DetectBegin += BaApplication_DetectBegin;

            f.SetupModel.PlannedActionChanged += PlannedActionChanged;
        }

        private void BaApplication_DetectBegin(object sender, DetectBeginEventArgs e)
        {
            f.SetupModel.Engine.Log(LogLevel.Standard, "ProjectWiseClientBundle - DetectBegin");

            if (f.RunningSilent)
            {
                // Perform V8i integration package action
                // For silent passive mode no additional features are selectable, so no FeaturesCheckList is needed
                switch (f.SetupModel.Command.Action)
                {
                    case (LaunchAction.Install):
                    case (LaunchAction.Modify):
                        CheckAddLocalForV8iPackage(); // for silent usage only, for interactive ADDLOCAL can't be de/selected
                        break;

                    // Architecture of the bundle does not support handling BUTTON_OPTIONS for /uninstall+/passive+/quiet scenario yet
                    // Such a scenario would require a BA, which reads the install state of all features, and based on that removes from ADDLOCAL list
                    // and adds the Feature to the REMOVE list
                }
            }
        }

        private void PlannedActionChanged(Object sender, LaunchAction plannedAction)
        {
            // This specific handler is only an example, can change logic here according to action (planned/ install/repair(modify)/ uninstall/ well eg. by planned patch action?)

            // just disable feature if none of its sub-features are available
            switch (plannedAction)
            {
                    // only do for Install / Modify, not relevant for Uninstalls
                    case LaunchAction.Install:
                    DisableFeaturesWithoutAvailableSubFeatures();
                    break;
                    case LaunchAction.Modify:
                    DisableFeaturesWithoutAvailableSubFeatures();
                    break;
            }
        }

        private void DisableFeaturesWithoutAvailableSubFeatures()
        {  
            foreach (var featureId in FeaturesCheckList) 
            {
                // Take reference to UI FEATURE element
                FeatureViewModel featureViewModel = f.SetupViewModel.FlatenedFeatureList.SingleOrDefault(f => f.Id == featureId);
                if (featureViewModel != null)
                    {
                         DisableFeaturesWithoutAvailableSubFeatures(featureViewModel);
                }
            }
        }
        private void DisableFeaturesWithoutAvailableSubFeatures(FeatureViewModel feature)
        {
            var anyVisibleSubFeaturesAvailable = feature.SubFeatures != null && feature.SubFeatures.Any(subfeature => subfeature.IsVisible && subfeature.IsSelectionEnabled);
            if (!anyVisibleSubFeaturesAvailable)
            {
                Engine.Log(LogLevel.Standard, $"No subfeatures available for {feature.Id}. Mark it hidden and unselectable.");
                // hide feature from user
                feature.IsSelectionEnabled = false;
                feature.IsVisible = false;
                // disable selection overrides visibility
            }
        }

        private void CheckAddLocalForV8iPackage()
        {
            string addlocalOption = f.SetupModel.SafeStringVariable(ADDLOCAL);

            // parse current state of features & packages to install
            string[] currentAdd = addlocalOption.Split(',');
            bool isAllSelected = currentAdd.Contains(ALLFeatures, StringComparer.InvariantCultureIgnoreCase);
            bool isV8iSelected = currentAdd.Contains(V8iPackageName, StringComparer.InvariantCultureIgnoreCase);

            if (this.IsV8iIntegrationConsented)
            {
                // log some technical info
                string message = (isAllSelected || isV8iSelected)
                   ? $"Package {V8iPackageName} is consented with {V8iConsentParameterName}."
                   : $"Package {V8iPackageName} is consented with {V8iConsentParameterName}. However, it's not selected to install through parameter ADDLOCAL.";
                f.SetupModel.Engine.Log(LogLevel.Standard, message);
            }
            else if (isAllSelected)
            {
                // PW does not have user/customer consent for installation, get it off the table
                f.SetupModel.Engine.Log(LogLevel.Standard, $"ADDLOCAL={addlocalOption}. Since {V8iPackageName} is not consented, it won't be installed.");
                // keep other entries from ADDLOCAL Install List
                // move it to Uninstall List, to benefit from Plan Uninstall log messages, assuming product is already installed
                AddToRemoveList(V8iPackageName);
            }
            else if (isV8iSelected)
            {
                f.SetupModel.Engine.Log(LogLevel.Standard, $"ADDLOCAL={addlocalOption}. Since {V8iPackageName} is not consented, it won't be installed.");
                RemoveFromADDLOCALList(V8iPackageName);
            }
        }

        /// <summary>
        /// Removes a Feature from the current ADDLOCAL property list, and moves it to REMOVE list
        /// Can be useful for Silent mode when the Feature list is not visible to the user, and doesnt give ability to adjust actions for V2 features.
        /// </summary>
        private void RemoveFromADDLOCALList(string featureToRemove)
        {
            string addlocalOption = f.SetupModel.SafeStringVariable(ADDLOCAL);

            // remove MS from ADDLOCAL
            var currentAddLocals = addlocalOption.Split(',');
            currentAddLocals = currentAddLocals.Where(feature => !string.Equals(feature, featureToRemove, StringComparison.InvariantCultureIgnoreCase)).ToArray();

            addlocalOption = string.Join(",", currentAddLocals);
            // save to variable
            f.SetupModel.SetStringVariable(ADDLOCAL, addlocalOption);
        }

        /// <summary>
        /// Adds a Feature to current REMOVE property list.
        /// </summary>
        void AddToRemoveList(string featureName)
        {
            // append MS into remove list
            string uninstallFeatures = f.SetupModel.SafeStringVariable(REMOVE);
            var currentUninstallFeatures = uninstallFeatures.Split(',');

            List<string> finalUninstallList = new List<string>();
            finalUninstallList.AddRange(currentUninstallFeatures);
            finalUninstallList.Add(featureName);
            uninstallFeatures = string.Join(",", finalUninstallList);
            // save to variable
            f.SetupModel.SetStringVariable(REMOVE, uninstallFeatures);
        }

        private bool IsV8iIntegrationConsented
        {
            get
            {
                string consentInteg = f.SetupModel.SafeStringVariable(V8iConsentParameterName);

                return (string.Equals(consentInteg, "1") || string.Equals(consentInteg, "yes", StringComparison.InvariantCultureIgnoreCase));
            }
        }
        #endregion
    }
}
