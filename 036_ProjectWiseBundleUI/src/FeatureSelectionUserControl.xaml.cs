/*
 * Runs a bundle setup page where the user picks features in a tree. It keeps the action, back and
 * cancel buttons in step with the planned launch action, fills a description pane from the
 * selected feature, and routes button clicks to the shared setup view. A dependency property bound
 * to the data context's PlannedAction fires IsLaunchActionChanged, which reads the action from the
 * static SetupModel rather than from the changed value. Selection, click and mouse-down handlers
 * all lead to UpdateDescriptionPane, and SetInstallButtonCommand re-evaluates the install command
 * after clicks and visibility changes. The SummaryPage_REACHED bundle variable decides whether the
 * page shows a return-to-summary layout or the normal navigation.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Collections.Generic;

using SetupPagesLib;
using SetupPagesLib.Properties;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using WixInstallBA;
using WixInstallBA.LayoutUtil;

namespace ProjectWiseBundleUI {
    /// <summary>
    /// Class to extend FeatureSelect User Control
    /// </summary>
    public partial class FeatureSelectionUserControl : UserControlBase {
        /// <summary>
        /// FeatureSelectionUserControl Constructor
        /// </summary>
        public FeatureSelectionUserControl() {
            InitializeComponent();
            // ShieldIcon is only assigned when the system shield converts to an image; otherwise
            // it keeps whatever source the markup gave it.
            var Icon = Util.GetSystemImage(System.Drawing.SystemIcons.Shield);
            if (Icon != null) {
                ShieldIcon.Source = Icon;
            }
        }


        /// <summary>
        /// Rebinds FeatureUserControlProperty to the PlannedAction of the new data context each
        /// time the context changes, so later changes to that value raise IsLaunchActionChanged.
        /// </summary>
        void FeaturePage_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e) {
            var seDataContext = this.DataContext;
            // An explicit Source ties the binding to the context object captured here, not to
            // whatever DataContext becomes later.
            var myBinding = new System.Windows.Data.Binding("PlannedAction")
            {
                Source = seDataContext
            };
            this.SetBinding(FeatureUserControlProperty, myBinding);
        }

        /// <summary>
        /// Dependency property bound to the PlannedAction of the data context
        /// </summary>
        public static readonly DependencyProperty FeatureUserControlProperty = DependencyProperty.Register(
            "PlannedAction",
            typeof(LaunchAction),
            typeof(FeatureSelectionUserControl),
            new PropertyMetadata(LaunchAction.Unknown, IsLaunchActionChanged)
            );

        /// <summary>
        /// Method will Set Properties of buttons based on LaunchAction
        /// </summary>
        static void IsLaunchActionChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) {
            // The changed value in e is never read, which is why
            // FeatureConfigPage_IsVisibleChanged can call this with empty event arguments to
            // reapply the layout.
            var UserControl = d as FeatureSelectionUserControl;
            if (UserControl == null) {
                return;
            }

            // Both strings start as the enum name, the same result the default branch gives for
            // actions without a dedicated case.
            string tooltip = WixInstallBA.WixInstallBA.SetupModel.PlannedAction.ToString();
            string name = WixInstallBA.WixInstallBA.SetupModel.PlannedAction.ToString();

            switch (WixInstallBA.WixInstallBA.SetupModel.PlannedAction) {
                // Despite their names, tooltip ends up as the button text and name as its tooltip.
                // Install moves the back button to grid column 3 and hides cancel.
                case LaunchAction.Install: {
                        tooltip = SetupPagesLib.Properties.Resources.NextButton_Title;
                        name = SetupPagesLib.Properties.Resources.NextButton_NextPageToolTip;
                        Grid.SetColumn(UserControl.FeaturePageBackButtom, 3);
                        UserControl.FeaturePageCancelButton.Visibility = Visibility.Hidden;
                    }
                    break;
                // Layout puts the back button in column 1 and leaves cancel visibility untouched,
                // so cancel keeps whatever state an earlier call or the visibility handler gave
                // it.
                case LaunchAction.Layout: {
                        tooltip = SetupPagesLib.Properties.Resources.ActionButtonName_Layout;
                        name = SetupPagesLib.Properties.Resources.ActionButtonToolTip_Layout;
                        Grid.SetColumn(UserControl.FeaturePageBackButtom, 1);
                    }
                    break;
                case LaunchAction.Modify: {
                        tooltip = SetupPagesLib.Properties.Resources.NextButton_Title;
                        name = SetupPagesLib.Properties.Resources.ActionButtonToolTip_Modify;
                        Grid.SetColumn(UserControl.FeaturePageBackButtom, 3);
                        UserControl.FeaturePageCancelButton.Visibility = Visibility.Hidden;
                    }
                    break;
                case LaunchAction.Repair: {
                        tooltip = SetupPagesLib.Properties.Resources.ActionButtonName_Repair;
                        name = SetupPagesLib.Properties.Resources.ActionButtonToolTip_Repair;
                        Grid.SetColumn(UserControl.FeaturePageBackButtom, 3);
                        UserControl.FeaturePageCancelButton.Visibility = Visibility.Hidden;
                    }
                    break;
                case LaunchAction.Uninstall: {
                        tooltip = SetupPagesLib.Properties.Resources.ActionButtonName_Uninstall;
                        name = SetupPagesLib.Properties.Resources.ActionButtonToolTip_Uninstall;
                        Grid.SetColumn(UserControl.FeaturePageBackButtom, 3);
                        UserControl.FeaturePageCancelButton.Visibility = Visibility.Hidden;
                    }
                    break;
                default: {
                        tooltip = WixInstallBA.WixInstallBA.SetupModel.PlannedAction.ToString();
                        name = WixInstallBA.WixInstallBA.SetupModel.PlannedAction.ToString();
                    }
                    break;
            }
            
            // Applied after the switch, so every branch, including default, updates both the text
            // and the tooltip.
            UserControl.FeaturePageActionButtonText.Text = tooltip;
            UserControl.FeaturePageActionButtonName.ToolTip = name;
        }

        /// <summary>
        /// Method created to update description pane in Features Data Template;
        /// </summary>
        private void UpdateDescriptionPane() {
            // The cast throws if the selected item is something other than a FeatureViewModel; a
            // null selection passes through as null.
            var feature = FeatureTreeView;
            var featureViewModel = (FeatureViewModel)feature.SelectedItem;

            // The requirement text is cleared first so a prerequisite message from a previously
            // selected feature does not linger.
            FeatureRequirementTextBLock.Text = string.Empty;

            // With nothing selected it returns here, leaving the description text block showing
            // the last feature's text.
            if (featureViewModel == null) {
                return;
            }

            // Lines are gathered in order (description or name, size, download size, comments) and
            // joined with "\n". A description of "0" counts as missing, so the feature name is
            // used instead.
            var lines = new List<string>();

            // Feature description or name
            if (featureViewModel.Description != "0" && !string.IsNullOrEmpty(featureViewModel.Description))
                lines.Add(featureViewModel.Description);
            else
                lines.Add(featureViewModel.Name);

            // SIZE & DOWNLOAD SIZE
            if (featureViewModel.Size > 0) {
                // Sizes of zero or less are left out, so a feature with no recorded size shows
                // only its description line.
                lines.Add(string.Format(SetupPagesLib.Properties.Resources.FeatureDescription_Size, WixInstallBA.WixInstallBA.SizeSuffix(featureViewModel.Size)));
            }
            if (featureViewModel.DownloadSize > 0) {
                lines.Add(string.Format(SetupPagesLib.Properties.Resources.FeatureDescription_DownloadSize, WixInstallBA.WixInstallBA.SizeSuffix(featureViewModel.DownloadSize)));
            }

            // Feature comments
            if (ShouldShowCommentsForFeature(featureViewModel))
                lines.Add(string.Format(SetupPagesLib.Properties.Resources.FeatureDescription_State, featureViewModel.Comments));

            // Missing prereq string
            if (!featureViewModel.IsSelectionEnabled) {
                // The missing-prerequisite message goes to its own text block and only appears
                // when the feature cannot be selected.
                FeatureRequirementTextBLock.Text = CustomBundleState.MissingPrerequisitesString(featureViewModel.Id);
            }

            FeatureDiscriptionTextBlock.Text = string.Join("\n", lines.ToArray());
        }

        /// <summary>
        /// Method to Set Command to PageChange_Install
        /// </summary>
        private void SetInstallButtonCommand() {
            // Only PWE bundles are affected. While the integration is being installed the command
            // is set to null, so pressing the button does not run ApplyCommand.
            if (CustomBundleState.IsPWEBundle) {
                InstallButton.Command = CustomBundleState.MicroStationV8iIntegrationBeingInstalled ? null : WixInstallBA.WixInstallBA.SetupViewModel.ApplyCommand;
            }
        }

        /// <summary>
        /// Method that handles the Click event of a Feature Item
        /// </summary>
        private void FeatureItem_Click(object sender, RoutedEventArgs e) {
            // A click updates the pane and then re-evaluates the install command, so the command
            // follows the current integration flag.
            UpdateDescriptionPane();
            SetInstallButtonCommand();
        }

        /// <summary>
        /// Method that handles the MouseDown event of a Feature Item
        /// </summary>
        private void FeatureItem_MouseDown(object sender, MouseButtonEventArgs e) {
            UpdateDescriptionPane();
        }

        /// <summary>
        /// Method that Handles the Visibility of Custom Feature Page
        /// </summary>
        private void FeatureConfigPage_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e) {
            // The title is reset to the selected server on every visibility change, both when the
            // page is shown and when it is hidden.
            FeaturePageTitle.Text = CustomBundleState.SelectedServer;
            // Once the summary page has been reached, showing this page hides normal navigation
            // and offers only the back-to-summary button. Hiding the page changes nothing in this
            // branch.
            if (WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("SummaryPage_REACHED").YesNoToBool()) {
                if ((bool)e.NewValue) {
                    FeaturePageActionButtonName.Visibility = Visibility.Hidden;
                    FeaturePageBackButtom.Visibility = Visibility.Hidden;
                    FeaturePageCancelButton.Visibility = Visibility.Hidden;

                    BackToSummaryButton.Visibility = Visibility.Visible;
                    InstallButton.Visibility = Visibility.Hidden;
                }
            } else {
                // PWE bundles show InstallButton in place of the action button. Every other bundle
                // shows the action button.
                bool IsPWE = CustomBundleState.IsPWEBundle;
                BackToSummaryButton.Visibility = Visibility.Hidden;
                FeaturePageActionButtonName.Visibility = IsPWE ? Visibility.Hidden : Visibility.Visible;
                InstallButton.Visibility = IsPWE ? Visibility.Visible : Visibility.Hidden;

                FeaturePageBackButtom.Visibility = Visibility.Visible;
                FeaturePageCancelButton.Visibility = Visibility.Visible;
                
                // This must run after cancel is made visible, because Install, Modify, Repair and
                // Uninstall hide cancel and move the back button again.
                IsLaunchActionChanged(this, new DependencyPropertyChangedEventArgs());
                // The back button is hidden when the UI sequence has no back page and the page is
                // becoming visible.
                if (!WixInstallBA.WixInstallBA.SetupView.IsUISequenceContainsBackPage && true == (bool)e.NewValue) 
                    FeaturePageBackButtom.Visibility = Visibility.Hidden;
            }
            SetInstallButtonCommand();
        }

        /// <summary>
        /// Method that handles the KeyDown event of a tree view
        /// </summary>
        private void FeatureTreeView_KeyDown(object sender, KeyEventArgs e) {
            // If nothing is selected, the first visible top-level FeatureViewModel becomes the
            // selection; nested items are not searched.
            var feature = (TreeView)sender;
            if (!feature.HasItems) {
                return;
            }

            FeatureViewModel targetFeature = feature.SelectedItem as FeatureViewModel;
            if (targetFeature == null) {
                foreach (var item in feature.Items) {
                    var featureViewModelTemp1 = item as FeatureViewModel;
                    if (featureViewModelTemp1 == null) {
                        continue;
                    }
                    if (featureViewModelTemp1.IsVisible) {
                        featureViewModelTemp1.IsSelected = true;
                        targetFeature = featureViewModelTemp1;
                        break;
                    }
                }
            }
            // Space toggles the feature: Checked or Indeterminate becomes Unchecked, and Unchecked
            // becomes Checked. Features whose selection is disabled are left unchanged.
            if (Key.Space == e.Key) {
                if (targetFeature != null && targetFeature.IsSelectionEnabled) {
                    var isChecked = FeatureTreeNodeState.Checked == targetFeature.IsCheckedInFeatureTree;
                    var isIntermediate = FeatureTreeNodeState.Indeterminate == targetFeature.IsCheckedInFeatureTree;
                    if (isChecked || isIntermediate) {
                        targetFeature.IsCheckedInFeatureTree = FeatureTreeNodeState.Unchecked;
                    } else {
                        targetFeature.IsCheckedInFeatureTree = FeatureTreeNodeState.Checked;
                    }
                }
            }
        }

        /// <summary>
        /// Method that handles the SelectedItemChanged event of a tree view
        /// </summary>
        private void FeatureTreeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e) {
            UpdateDescriptionPane();
        }

        /// <summary>
        /// Method used to clear the selection state of a feature if mouse down action if performed outside the feature page
        /// </summary>
        private void FeatureSelectionPage_MouseDown(object sender, MouseButtonEventArgs e) {
            // Only for a layout action does a mouse-down on the page clear the selected feature;
            // other actions keep their selection.
            if (WixInstallBA.WixInstallBA.SetupViewModel.IsLayoutAction) {
                var feature = FeatureTreeView;
                var featureViewModel = (FeatureViewModel)feature.SelectedItem;
                if (featureViewModel != null) featureViewModel.IsSelected = false;
            }
        }

        /// <summary>
        /// Method that handles the Click event of the Cancel button
        /// </summary>
        private void ButtonClick_PageChange_Cancel(object sender, RoutedEventArgs e) {
            WixInstallBA.WixInstallBA.SetupView.ButtonClick_PageChange_Cancel(sender, e);
        }

        /// <summary>
        /// Method to enable prerequisites and required configuration pages before going to next page
        /// </summary>
        private void ButtonClick_PageChange_Next(object sender, RoutedEventArgs e) {
                // Prerequisites and required configuration pages are enabled before navigating, so
                // the next page in the sequence already accounts for them.
                CustomBundleState.EnablePrerequisites();
            CustomBundleState.EnableRequiredConfigurationPages();
            WixInstallBA.WixInstallBA.SetupView.ButtonClick_PageChangeNext(sender, e);
        }

        /// <summary>
        /// Method to go to next page or progress page depending on whether the integration is being installed
        /// </summary>
        private void ButtonClick_PageChange_Install(object sender, RoutedEventArgs e) {
            // When the integration is being installed, ExplorerSummaryPage_SHOW is set to yes and
            // the normal Next path runs, including its prerequisite enabling. Otherwise the flag
            // is set to no and the page jumps directly to the progress page.
            if (CustomBundleState.MicroStationV8iIntegrationBeingInstalled) {
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("ExplorerSummaryPage_SHOW", true.BoolToYesNo());
                ButtonClick_PageChange_Next(sender, e); 
            } else {
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("ExplorerSummaryPage_SHOW", false.BoolToYesNo());
                WixInstallBA.WixInstallBA.SetupView.ButtonClick_PageChange_ProgressPage(sender, e);
            }
        }

        /// <summary>
        /// Method to go to modal page (summary page as of now);
        /// </summary>
        private void ButtonClick_PageChange_BackToSummary(object sender, RoutedEventArgs e) {
            // This enables the same pages as Next before returning to the summary modal, so the
            // summary reflects the current feature choices.
            CustomBundleState.EnablePrerequisites();
            CustomBundleState.EnableRequiredConfigurationPages();
            Utilities.ButtonClick_PageChange_SummaryModal(sender, e);
        }

        /// <summary>
        /// Method to determine if a feture should show a comment
        /// </summary>
        private bool ShouldShowCommentsForFeature(FeatureViewModel dataContext) {
            // Comments are shown only when they are non-empty, and they are suppressed for
            // features that are both disabled and unchecked. For example, a disabled but checked
            // feature still shows its comment.
            if (string.IsNullOrEmpty(dataContext.Comments)) return false;
            if (dataContext.IsDisabled && dataContext.IsCheckedInFeatureTree == FeatureTreeNodeState.Unchecked) return false;
            return true;
        }
    }
}
