/*
 * Runs a page-by-page wizard dialog over a PWDIWizardVm. Back, Next and Finish first ask the
 * current page's actor, and a non-empty string from OnBack, OnNext or OnFinish keeps the wizard
 * where it is. Moving changes SelectedPageIdx, which updates the Back and Next flags of the new
 * page, and then OnShow runs on that page's actor. VM must be set before any button is used.
 */
using System.Windows;
using System.Windows.Input;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.Controls
{
    /// <summary>
    /// Interaction logic for GenericWizard.xaml
    /// </summary>
    public partial class GenericWizard : Window
    {
        public GenericWizard()
        {
            InitializeComponent();
            // Makes the application's main window the native owner of this dialog; the helper
            // object itself is not kept.
            new System.Windows.Interop.WindowInteropHelper(this) { Owner = PwdiProjectPresentation.ProjectPresentation.ProjectBrowserViewModel.MainWindow };
            var loc = new WindowLocationHolder(this, "GenericWizard", false);
            this.Style = (Style)FindResource("WizardWindowStyle");
        }

        public PWDIWizardVm VM
        {
            get { return this.DataContext as PWDIWizardVm; }
            set { this.DataContext = value; }
        }

        public PwdiProjectPresentation.Messages.IUserMessageProvider MsgProvider { get; set; }

        void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            Close();
        }

        void btnFinish_Click(object sender, RoutedEventArgs e)
        {
            var pages = VM.WizPages;
            WizPageVm page = pages[VM.SelectedPageIdx];
            // Any non-empty string from the actor counts as a failure. Without a MsgProvider the
            // failure is silent, but the window still stays open.
            if ((page != null) && (page.PageActor != null) && (string.IsNullOrEmpty(page.PageActor.OnFinish()) == false))
            {
                if (MsgProvider != null)
                    MsgProvider.MsgBox("Failed to validate the page before finish", "ProjectWise", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            DialogResult = true;
            Close();
        }

        void btnNext_Click(object sender, RoutedEventArgs e)
        {
            var pages = VM.WizPages;
            WizPageVm page = pages[VM.SelectedPageIdx];
            if ((page != null) && (page.PageActor != null) && (string.IsNullOrEmpty(page.PageActor.OnNext()) == false))
            {
                if (MsgProvider != null)
                    MsgProvider.MsgBox("Failed to validate the page before leave", "ProjectWise", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            // On the last page Next only runs OnNext. Otherwise the page being left is marked
            // passed: with three pages, moving from 1 to 2 marks page 1 passed and sets AllowNext
            // false on page 2.
            if( VM.SelectedPageIdx < pages.Count - 1 )
            {
                pages[VM.SelectedPageIdx].IsPassed = true;
                VM.SelectedPageIdx += 1;
                if( pages[VM.SelectedPageIdx].PageActor != null )
                {
                    pages[VM.SelectedPageIdx].PageActor.OnShow();
                }
            }
        }

        void btnBack_Click(object sender, RoutedEventArgs e)
        {
            var pages = VM.WizPages;
            WizPageVm page = pages[VM.SelectedPageIdx];
            if ((page != null) && (page.PageActor != null) && (string.IsNullOrEmpty(page.PageActor.OnBack()) == false))
            {
                if (MsgProvider != null)
                    MsgProvider.MsgBox("Failed to validate the page before leave", "ProjectWise", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            if (VM.SelectedPageIdx > 0 )
            {
                // Back clears the passed mark of the page being left.
                pages[VM.SelectedPageIdx].IsPassed = false;
                VM.SelectedPageIdx -= 1;
                if (pages[VM.SelectedPageIdx].PageActor != null)
                {
                    pages[VM.SelectedPageIdx].PageActor.OnShow();
                }
            }
        }

        private void wizTabCtrl_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Handling the preview click on a tab item stops the tab control from switching pages,
            // so the buttons are the only way to move.
            if (e.Source is System.Windows.Controls.TabItem)
            {
                e.Handled = true;
                return;
            }
        }

    }
}
