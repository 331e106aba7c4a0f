/*
 * Shows a settings dialog for the default project source and the size of the recent list, backed
 * by SettingsViewModel. The view model loads both values from the application settings when it is
 * constructed, and the dialog binds to it. OK writes the selections back and saves them; closing
 * without OK saves nothing here.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using ProjectWise.Integrations.Common.Utils;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Interaction logic for SettingsControl.xaml
    /// </summary>
    public partial class SettingsControl : Window
    {
        private readonly WindowInteropHelper helper;

        public SettingsViewModel SettingsVM;

        public SettingsControl(IntPtr mainWindow, bool projectCanBeHostedOnShare)
        {
            helper = new WindowInteropHelper(this)
            {
                Owner = mainWindow
            };

            // Centres the dialog on the screen when the owner is maximized, and on the owner
            // otherwise.
            if (WindowOptions.IsWindowMaximized(helper.Owner))
                WindowStartupLocation = WindowStartupLocation.CenterScreen;
            else
                WindowStartupLocation = WindowStartupLocation.CenterOwner;

            // The view model is created and set as DataContext before InitializeComponent, so the
            // markup's bindings find it when they are first resolved.
            SettingsVM                       = new SettingsViewModel();
            SettingsVM.ProjectCanBeHostedOnShare     = projectCanBeHostedOnShare;
            DataContext             = SettingsVM;
            
            InitializeComponent();
        }

        private void OK_Click(object sender, RoutedEventArgs e)
        {
            SettingsVM.ApplySettings();
            DialogResult = true;
            Close();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            this.RemoveIcon();
        }
    }

    /// <summary>
    /// Pairs a localized display name with the SourceType it stands for. The setting stores that
    /// SourceType as an integer.
    /// </summary>
    public class DefSourceItem
    {
        public string                             Name       { get; set; }
        public ProjectPresentation.SourceType     SourceType { get; set; }
    }

    public class SettingsViewModel : PropertyObservable
    {
        /// <summary>
        /// The order here is the order offered to the user. The first entry stands for having no
        /// default source.
        /// </summary>
        private readonly System.Collections.Generic.List<DefSourceItem> _defaultSourceItemsValues =
            new System.Collections.Generic.List<DefSourceItem>
            {
                new DefSourceItem {Name = LocalizedStrings.SettingsViewModel__defaultSourceItemsValues_Do_Not_Use, SourceType = ProjectPresentation.SourceType.NotSet},
                new DefSourceItem {Name = LocalizedStrings.SettingsViewModel__defaultSourceItemsValues_CONNECT, SourceType = ProjectPresentation.SourceType.Connect},
                new DefSourceItem {Name = LocalizedStrings.SettingsViewModel__defaultSourceItemsValues_ProjectWise, SourceType = ProjectPresentation.SourceType.ProjectWise}
            };

        private readonly System.Collections.Generic.List<int> _numberOfItemsValues =
            new System.Collections.Generic.List<int> {5, 10, 15, 25};

        private DefSourceItem _selectedSourceItem;
        private int           _selectedRecentListSize;

        public SettingsViewModel()
        {
            // Picks the entry whose SourceType, cast to int, equals the stored setting; if none
            // matches, SelectedSource stays null. The stored list size is taken as is, even when
            // it is not one of 5, 10, 15 or 25.
            SelectedSource = AllowedSources.FirstOrDefault(s =>
                (int) s.SourceType == Properties.Settings.Default.DefaultProjectSource);
            SelectedRecentListSize = Properties.Settings.Default.MaxListSize;
        }

        public void ApplySettings()
        {
            // Writes back the integer form of the selected SourceType, matching the lookup in the
            // constructor, then saves both settings together.
            Properties.Settings.Default.DefaultProjectSource = (int) SelectedSource.SourceType;
            Properties.Settings.Default.MaxListSize = SelectedRecentListSize;
            Properties.Settings.Default.Save();
        }

        public System.Collections.Generic.List<DefSourceItem> AllowedSources => _defaultSourceItemsValues;

        public DefSourceItem SelectedSource
        {
            get => _selectedSourceItem;
            set => _selectedSourceItem = value;
        }

        public System.Collections.Generic.List<int> AllowedRecentListSizes => _numberOfItemsValues;

        public int SelectedRecentListSize
        {
            get => _selectedRecentListSize;
            set => _selectedRecentListSize = value;
        }

        /// <summary>
        /// Set from the SettingsControl constructor argument; nothing in this class reads it.
        /// </summary>
        public bool ProjectCanBeHostedOnShare { get; set; }
    }
}
