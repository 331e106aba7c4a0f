using System.Windows.Input;
using ConnectProjectsIntegration.Ui.Resources;
using ConnectProjectsIntegration.Ui.Utils;

namespace ConnectProjectsIntegration.Ui.ProjectChooser
{
    /// <summary>
    /// ViewModel for LicenseWarningView.
    /// Uses the Command pattern for actions because commands integrate well into the WPF command infrastructure (menus, controls, bindings).
    /// </summary>
    internal class LicenseWarningViewModel
        : NotifyPropertyChangedBase
        , IViewModel
    {
        #region Construction and Initialization

        public LicenseWarningViewModel()
        {
            this.NavigateCommand = new SimpleCommand(obj => this.NavigateCommandAction(), true);
        }

        #endregion
        #region Properties

        /// <summary>
        /// The cursor to display right now.
        /// This allows to set the cursor to "waiting" during a long running action.
        /// </summary>
        public Cursor HyperlinkCursor
        {
            get
            {
                return this.m_hyperlinkCursor;
            }
            private set
            {
                this.SetPropertyAndNotify(ref this.m_hyperlinkCursor, value);
            }
        }
        private Cursor m_hyperlinkCursor = Cursors.Hand;

        public SimpleCommand NavigateCommand
        {
            get;
            private set;
        }

        #endregion
        #region Methods

        public void NavigateCommandAction()
        {
            this.NavigateCommand.CanExecute = false;
            var oldCursor = this.HyperlinkCursor;
            this.HyperlinkCursor = Cursors.Wait;
            try
            {
                System.Diagnostics.Process.Start(UiStrings.CPI_UI_LICENSEWARNING_LINKURL);
            }
            finally
            {
                this.HyperlinkCursor = oldCursor;
                this.NavigateCommand.CanExecute = true;
            }
        }

        #endregion
    }
}
