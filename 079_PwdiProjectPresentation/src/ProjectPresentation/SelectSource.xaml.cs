/*
 * Lets the user choose the source for a project (Local, Connect or ProjectWise) in a small modal
 * window, and skips the window when the choice is already settled. The static SelectSourceDlg
 * overloads build a SelectSourceVm, set it as the DataContext, show the window and read back
 * SelectedSource. When DefaultIsSet is true, the choice is stored in settings for later calls.
 * They return null when the window closes without OK.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using ProjectWise.Integrations.Common.Utils;

namespace PwdiProjectPresentation.ProjectPresentation
{
    /// <summary>
    /// Interaction logic for SelectSource.xaml
    /// </summary>
    public partial class SelectSource : System.Windows.Window
    {
        public SelectSource(IntPtr mainWindow)
        {
            var helper = new System.Windows.Interop.WindowInteropHelper(this);
            // Setting the owner to a native handle keeps this window above that window.
            helper.Owner = mainWindow;
            InitializeComponent();
            // Hides the caption buttons once the native window exists, and moves focus to the
            // first focusable element after the window loads.
            this.SourceInitialized += (x, y) => WindowExtensions.HideMinimizeAndMaximizeButtons(this);
            this.Loaded += (sender, e) => this.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
        }

        public static SourceType? SelectSourceDlg(IntPtr mainWindow, SourceType sourceTypes)
        {
            // NotSet means all three sources.
            if (sourceTypes == SourceType.NotSet)
                sourceTypes = SourceType.ProjectWise | SourceType.Connect | SourceType.Local;

            // A single flag leaves no choice and is returned directly; a combination such as
            // Local|Connect shows the window with those two entries.
            if (sourceTypes == SourceType.Local || sourceTypes == SourceType.Connect || sourceTypes == SourceType.ProjectWise)
            {
                return sourceTypes; //just one source - no need to show selection dialog;
            }

            var dlg = new SelectSource(mainWindow);
            dlg.SelectSourceVm = new SelectSourceVm(sourceTypes);

            if (dlg.ShowDialog() == true)
            {
                if (dlg.SelectSourceVm.DefaultIsSet)
                {
                    // Stored as its int value; the second overload reads it back and skips the
                    // window.
                    Properties.Settings.Default.DefaultProjectSource = (int)dlg.SelectSourceVm.SelectedSource.Type;
                }
                return dlg.SelectSourceVm.SelectedSource.Type;
            }

            return null;
        }

        public static SourceType? SelectSourceDlg(ProjectBrowserViewModel model)
        {
            // Projects that cannot be hosted on a share go to ProjectWise before any stored
            // default is considered.
            if (model != null && !model.ProjectCanBeHostedOnShare)
                return SourceType.ProjectWise;

            // A stored default other than NotSet is returned without asking.
            if (Properties.Settings.Default.DefaultProjectSource != (int)SourceType.NotSet)
            {
                return (SourceType)Properties.Settings.Default.DefaultProjectSource;
            }

            var dlg = new SelectSource(ProjectBrowserViewModel.MainWindow);
            // This path offers only Connect and ProjectWise.
            dlg.SelectSourceVm = new SelectSourceVm();

            if (dlg.ShowDialog() == true)
            {
                if (dlg.SelectSourceVm.DefaultIsSet)
                {
                    Properties.Settings.Default.DefaultProjectSource = (int)dlg.SelectSourceVm.SelectedSource.Type;
                }
                return dlg.SelectSourceVm.SelectedSource.Type;
            }

            return null;
        }

        public SelectSourceVm SelectSourceVm
        {
            get
            {
                // The view model is the DataContext itself, so the bindings and these methods see
                // the same instance.
                return DataContext as SelectSourceVm;
            }
            set
            {
                DataContext = value;
            }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // Only this path makes DialogResult true, which the callers require before they read
            // SelectedSource.
            this.DialogResult = true;
            this.Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void ListView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Double-click accepts only when a source is selected, so callers never read a null
            // selection on this path.
            if (SelectSourceVm.SelectedSource != null)
            {
                Ok_Click(sender, null);
            }
        }
    }

    public class SourceVm : PropertyObservable
    {
        public String Name { get; set; }

        public String Image { get; set; }

        public SourceType Type { get; set; }

        public bool IsPreview { get; set; }

        public string Tooltip { get; set; }
    }
    public class SelectSourceVm : PropertyObservable
    {
        public SelectSourceVm() : this(SourceType.Connect | SourceType.ProjectWise)
        {

        }

        public SelectSourceVm(SourceType types)
        {
            Sources = new List<SourceVm>();
            // Entries appear in a fixed order, Local, Connect, ProjectWise, and each is added only
            // if its flag is set.
            if ((types & SourceType.Local) != 0)
                Sources.Add(new SourceVm { Name = "Local", Image = "/PwdiProjectPresentation;component/Images/hdd32.png", Tooltip = "Place the project on Local Disk", Type = SourceType.Local });
            if ((types & SourceType.Connect) != 0)
                Sources.Add(new SourceVm { Name = LocalizedStrings.SelectSourceVM_SelectSourceVM_CONNECT, Image = "/PwdiProjectPresentation;component/Images/ProjectShare32.png",
                    Tooltip = LocalizedStrings.SelectSourceVm_SelectSourceVm_Place_the_project_on_ProjectWise_Share__Technology_Preview_, Type = SourceType.Connect });
            if ((types & SourceType.ProjectWise) != 0)
                Sources.Add(new SourceVm { Name = LocalizedStrings.SelectSourceVM_SelectSourceVM_ProjectWise, Image = "/PwdiProjectPresentation;component/Images/Pw32.png",
                    Tooltip = LocalizedStrings.SelectSourceVm_SelectSourceVm_Place_the_project_on_ProjectWise_datasource, Type = SourceType.ProjectWise });
        }

        public List<SourceVm> Sources { get; set; }

        SourceVm _selectedSource;
        public SourceVm SelectedSource
        {
            get
            {
                return _selectedSource;
            }
            set
            {
                _selectedSource = value;
                // Notifies CanSelect rather than SelectedSource, so controls bound to CanSelect
                // update on each selection change.
                OnPropertyChanged(name: PropertySupport.ExtractPropertyName(() => CanSelect));
            }
        }

        public bool HasPreviewNotice
        {
            get
            {
                // True when any listed source is marked IsPreview.
                return Sources.Any(s => s.IsPreview);
            }
        }

        public bool DefaultIsSet { get; set; }

        public bool CanSelect { get { return SelectedSource != null; } }
    }
}
