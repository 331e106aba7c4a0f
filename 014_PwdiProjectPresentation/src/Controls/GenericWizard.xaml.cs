/*
 * Runs a tabbed wizard as a modal window over a PWDIWizardVm, which holds the page list and the
 * selected index. Next, Back and Finish first ask the current page's actor to approve. A non-empty
 * returned string blocks the move and, if MsgProvider is set, shows an error box. A move sets the
 * new index on the view model, whose setter recomputes that page's Back and Next flags, and then
 * calls OnShow on the page that became current. Each WizPageVm's IsPassed flag drives its header
 * color.
 */
namespace PwdiProjectPresentation.Controls
{
    using System.Collections.Generic;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Interop;
    using PwdiProjectPresentation.Messages;
    using PwdiProjectPresentation.ProjectPresentation;

    /// <summary>
    /// Interaction logic for GenericWizard.xaml
    /// </summary>
    public partial class GenericWizard : Window
    {
        public GenericWizard()
        {
            InitializeComponent();

            var interopHelper = new WindowInteropHelper(this);
            // The interop helper takes a native window handle as owner rather than a WPF Window.
            interopHelper.Owner = ProjectBrowserViewModel.MainWindow;

            var windowLocationHolder = new WindowLocationHolder(this, "GenericWizard", false);

            // FindResource throws if no WizardWindowStyle resource is reachable from this window.
            this.Style = (Style)FindResource("WizardWindowStyle");
        }

        public PWDIWizardVm VM
        {
            get { return DataContext as PWDIWizardVm; }
            set { DataContext = value; }
        }

        public IUserMessageProvider MsgProvider { get; set; }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
            this.Close();
        }

        private void btnFinish_Click(object sender, RoutedEventArgs e)
        {
            List<WizPageVm> wizPages = VM.WizPages;
            // Indexes by the view model's selected index, so VM must hold at least one page before
            // any button is clicked.
            WizPageVm wizPage = wizPages[VM.SelectedPageIdx];

            if (wizPage != null && wizPage.PageActor != null)
            {
                var res = wizPage.PageActor.OnFinish();
                // Any non-empty string from the actor counts as a failure; the window stays open
                // whether or not a message is shown.
                if (!string.IsNullOrEmpty(res))
                {
                    if (MsgProvider != null)
                    {
                        MsgProvider.MsgBox("Failed to validate the page before finish", "ProjectWise", MessageBoxButton.OK, MessageBoxImage.Error);
                    }

                    return;
                }
            }

            this.DialogResult = true;
            this.Close();
        }

        private void btnNext_Click(object sender, RoutedEventArgs e)
        {
            List<WizPageVm> wizPages = VM.WizPages;
            WizPageVm wizPage = wizPages[VM.SelectedPageIdx];

            if (wizPage != null && wizPage.PageActor != null)
            {
                var res = wizPage.PageActor.OnNext();
                if (!string.IsNullOrEmpty(res))
                {
                    if (MsgProvider != null)
                    {
                        MsgProvider.MsgBox("Failed to validate the page before leave", "ProjectWise", MessageBoxButton.OK, MessageBoxImage.Error);
                    }

                    return;
                }
            }

            // On the last page the actor check still runs, but no move happens.
            if (VM.SelectedPageIdx < wizPages.Count - 1)
            {
                // Marks the page being left as passed, then advances; OnShow runs after the setter
                // has already set AllowBack and AllowNext for the new page.
                wizPages[VM.SelectedPageIdx].IsPassed = true;
                VM.SelectedPageIdx++;
                if (wizPages[VM.SelectedPageIdx].PageActor != null)
                    wizPages[VM.SelectedPageIdx].PageActor.OnShow();
            }
        }

        private void btnBack_Click(object sender, RoutedEventArgs e)
        {
            List<WizPageVm> wizPages = VM.WizPages;
            WizPageVm wizPage = wizPages[VM.SelectedPageIdx];
            if (wizPage != null && wizPage.PageActor != null)
            {
                var res = wizPage.PageActor.OnBack();
                if (!string.IsNullOrEmpty(res))
                {
                    if (MsgProvider != null)
                    {
                        MsgProvider.MsgBox("Failed to validate the page before leave", "ProjectWise", MessageBoxButton.OK, MessageBoxImage.Error);
                    }

                    return;
                }
            }

            if (VM.SelectedPageIdx > 0)
            {
                // Going back clears IsPassed on the page being left, so its header returns to the
                // unpassed color.
                wizPages[VM.SelectedPageIdx].IsPassed = false;
                VM.SelectedPageIdx--;
                if (wizPages[VM.SelectedPageIdx].PageActor != null)
                    wizPages[VM.SelectedPageIdx].PageActor.OnShow();
            }
        }

        private void wizTabCtrl_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Handling presses on a tab item in the preview phase keeps header clicks from
            // switching pages. Pages then change only through the buttons and their actor checks.
            if (e.Source is TabItem)
            {
                e.Handled = true;
            }
        }
    }

    public class PWDIWizardVm : PropertyObservable
    {
        private List<WizPageVm> _wizPages;
        private int _selectedPageIdx;

        public string WizTitle { get; set; }

        public List<WizPageVm> WizPages
        {
            get { return _wizPages; }
            set
            {
                _wizPages = value;
                // Resets to the first page, and the index setter reads the new list, so it must be
                // non-null and non-empty.
                SelectedPageIdx = 0;
            }
        }

        public int SelectedPageIdx
        {
            get { return _selectedPageIdx; }
            set
            {
                _selectedPageIdx = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedPageIdx));

                // Only the newly selected page's flags change; with 3 pages and index 2, AllowBack
                // becomes true and AllowNext false.
                WizPages[_selectedPageIdx].AllowBack = _selectedPageIdx > 0;
                WizPages[_selectedPageIdx].AllowNext = _selectedPageIdx < WizPages.Count - 1;
            }
        }
    }

    public class PageContentVmBase : PropertyObservable
    {
    }

    public class WizPageVm : PropertyObservable
    {
        private bool _allowBack;
        private bool _allowNext;
        private bool _IsPassed;

        public string PageHeader { get; set; }

        public UserControl ContentControl { get; set; }

        public PropertyObservable PageContentVm
        {
            // Reads and writes the content control's DataContext, so ContentControl must be set
            // first.
            get { return ContentControl.DataContext as PropertyObservable; }
            set { ContentControl.DataContext = value; }
        }

        public IWizPageActor PageActor { get; set; }

        public bool AllowFinish { get; set; }

        public bool AllowBack
        {
            get { return _allowBack; }
            set
            {
                if (_allowBack == value)
                    return;

                _allowBack = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AllowBack));
            }
        }

        public bool AllowNext
        {
            get { return _allowNext; }
            set
            {
                if (_allowNext == value)
                    return;

                _allowNext = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AllowNext));
            }
        }

        public bool IsPassed
        {
            get { return _IsPassed; }
            set
            {
                if (_IsPassed == value)
                    return;

                _IsPassed = value;
                // Announces ItemHeaderBack rather than IsPassed, since the header brush is what
                // depends on it.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ItemHeaderBack));
            }
        }

        public System.Windows.Media.Brush ItemHeaderBack
        {
            // Builds a new brush on every read: one color for passed pages, another for the rest.
            get { return IsPassed ? new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(203, 226, 244)) : new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(234, 234, 234)); }
        }
    }
}
