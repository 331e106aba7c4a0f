/*
 * Lets the user pick where a project is placed (Local, Connect or ProjectWise), showing a modal
 * dialog only when more than one choice remains. The static SelectSourceDlg overloads first try to
 * settle the answer without asking: from the allowed flags, from the model, or from a stored
 * default. Otherwise they show a SelectSource window whose DataContext is a SelectSourceVm, which
 * builds one SourceVm entry per allowed flag. Setting SelectedSource updates CanSelect. OK or a
 * double-click closes the window with DialogResult true. The caller then reads SelectedSource.Type
 * and, if DefaultIsSet, writes it to the DefaultProjectSource setting.
 */
using System;
using System.Linq;
using System.Windows;
using System.Collections.Generic;
using System.Windows.Input;
using PwdiProject;

namespace PwdiProjectPresentation.ProjectPresentation
{
    /// <summary>
    /// Interaction logic for SelectSource.xaml
    /// </summary>
    public partial class SelectSource
    {
        public SelectSource(IntPtr mainWindow)
        {
            // Setting Owner through WindowInteropHelper lets a native window handle, rather than a
            // WPF Window, own the dialog. It is done before the window is shown so the dialog
            // opens attached to that owner.
            var helper = new System.Windows.Interop.WindowInteropHelper(this)
            {
                Owner = mainWindow
            };

            InitializeComponent();
            

            // Deferred to SourceInitialized because the native window handle exists only from that
            // event onward.
            SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
            Loaded += SelectSource_Loaded;
        }

        void SelectSource_Loaded(object sender, RoutedEventArgs e)
        {
            // Moves keyboard focus to the first focusable element once loaded, so the dialog can
            // be used from the keyboard without a click.
            MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
        }
        
        /// <summary>
        /// SourceType.None is widened to all three sources. A value equal to exactly one flag is
        /// returned without any UI. A combination such as Local | Connect shows a dialog with those
        /// two entries. Returns null when the dialog is closed without OK.
        /// </summary>
        public static SourceType? SelectSourceDlg(IntPtr mainWindow, SourceType sourceTypes)
        {
            if (sourceTypes == SourceType.None)
            {
                sourceTypes = SourceType.Local | SourceType.Connect | SourceType.ProjectWise;
            }

            if (sourceTypes == SourceType.Local || sourceTypes == SourceType.Connect || sourceTypes == SourceType.ProjectWise)
            {
                return sourceTypes;
            }

            var selectSourceDlg = new SelectSource(mainWindow) {SelectSourceVm = new SelectSourceVm(sourceTypes)};
            // Cancel closes without setting DialogResult, so ShowDialog returns false and the
            // method yields null.
            if (!(selectSourceDlg.ShowDialog()==true && selectSourceDlg.DialogResult == true))
            {
                return null;
            }

            // The default is stored as the enum's int value, and the model-based overload later
            // returns it without showing the dialog.
            if (selectSourceDlg.SelectSourceVm.DefaultIsSet)
            {
                Properties.Settings.Default.DefaultProjectSource = (int)selectSourceDlg.SelectSourceVm.SelectedSource.Type;
            }

            return selectSourceDlg.SelectSourceVm.SelectedSource.Type;
        }

        /// <summary>
        /// A non-null model whose project cannot be hosted on a share forces ProjectWise. A null
        /// model skips that check. A stored non-None default is returned next. Only then is a
        /// dialog shown, using the parameterless view model, which offers Connect and ProjectWise
        /// but not Local.
        /// </summary>
        public static SourceType? SelectSourceDlg(ProjectBrowserViewModel model)
        {
            if (model!=null && !model.ProjectCanBeHostedOnShare)
            {
                return SourceType.ProjectWise;
            }

            if (Properties.Settings.Default.DefaultProjectSource != (int) SourceType.None)
            {
                return (SourceType)Properties.Settings.Default.DefaultProjectSource;
            }

            var selectSourceDlg = new SelectSource(ProjectBrowserViewModel.MainWindow) { SelectSourceVm = new SelectSourceVm()};
            if (!(selectSourceDlg.ShowDialog() == true && selectSourceDlg.DialogResult == true))
            {
                return null;
            }

            if (selectSourceDlg.SelectSourceVm.DefaultIsSet)
            {
                Properties.Settings.Default.DefaultProjectSource = (int)selectSourceDlg.SelectSourceVm.SelectedSource.Type;
            }

            return selectSourceDlg.SelectSourceVm.SelectedSource.Type;
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            this.Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void ListView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // A double-click on empty space with nothing selected does nothing. With a selection
            // it behaves like OK, and the null event args are never read by Ok_Click.
            if (SelectSourceVm.SelectedSource != null)
            {
                Ok_Click(sender, null);
            }
        }

        /// <summary>
        /// The view model lives in DataContext. The getter returns null if DataContext holds some
        /// other type.
        /// </summary>
        public SelectSourceVm SelectSourceVm
        {
            get { return DataContext as SelectSourceVm; }
            set { DataContext = value; }
        }
    }

    public class SourceVm 
        :PropertyObservable
    {
        public string Name { get; set; }
        public string Image { get; set; }
        public SourceType Type { get; set; }
        public bool IsPreview { get; set; }
        public string Tooltip { get; set; }
    }

    public class SelectSourceVm : PropertyObservable
    {
        /// <summary>
        /// Default choice set: Connect and ProjectWise only.
        /// </summary>
        public SelectSourceVm()
               :this(SourceType.Connect | SourceType.ProjectWise)
        {
            
        }
        /// <summary>
        /// Adds one entry per set flag, always in the order Local, Connect, ProjectWise. For
        /// example, ProjectWise | Local yields [Local, ProjectWise].
        /// </summary>
        public SelectSourceVm(SourceType types)
        {
            Sources = new List<SourceVm>();
            if ((types & SourceType.Local) != 0)
            {
                Sources.Add(
                    new SourceVm
                    {
                        Name = "Local",
                        Image = "/PwdiProjectPresentation;component/Images/hdd32.png",
                        Tooltip = "Place the project on Local Disk",
                        Type = SourceType.Local
                    });

            }
            if ((types & SourceType.Connect) != 0)
            {
                Sources.Add(new SourceVm
                {
                    Name = LocalizedStrings.SelectSourceVM_SelectSourceVM_CONNECT,
                    Image = "/PwdiProjectPresentation;component/Images/ProjectShare32.png",
                    Tooltip = LocalizedStrings.
                        SelectSourceVm_SelectSourceVm_Place_the_project_on_ProjectWise_Share__Technology_Preview_,
                    Type = SourceType.Connect
                });

            }
            if ((types & SourceType.ProjectWise) != 0)
            {
                Sources.Add(new SourceVm
                {
                    Name = LocalizedStrings.SelectSourceVM_SelectSourceVM_ProjectWise,
                    Image = "/PwdiProjectPresentation;component/Images/Pw32.png",
                    Tooltip = LocalizedStrings.SelectSourceVm_SelectSourceVm_Place_the_project_on_ProjectWise_datasource,
                    Type = SourceType.ProjectWise
                });

            }
        }
        public List<SourceVm> Sources { get; set; }
        private SourceVm _selectedSource;

        public SourceVm SelectedSource
        {
            get { return _selectedSource; }
            // Only CanSelect is announced as changed, so the OK availability follows the
            // selection.
            set 
            { 
                _selectedSource = value;
                OnPropertyChanged(() => CanSelect);
            }
        }

        public bool HasPreviewNotice
        {
            // True when any entry is flagged IsPreview; false for an empty list.
            get { return Sources.Any(s => s.IsPreview); }
        }

        public bool DefaultIsSet { get; set; }

        public bool CanSelect
        {
            get { return SelectedSource != null; }
        }
    }
}
