using ConnectProjectsIntegration.Ui.CommonControls;
using ConnectProjectsIntegration.Ui.ProjectChooser;

namespace ConnectProjectsIntegration.Ui.ProjectPropertiesPage
{
    /// <summary>
    /// Configures the control for display when printing user feedback messages in bindingErrorView.
    /// </summary>
    internal class ErrorViewModel
    {
        /// <param name="errorEventArgs">Determines the type of the displayed message</param>
        /// <param name="allowModification">Determines if views will display controls that allow to change bindings and if the control should update button enabled states based on binding update progress (canceling, etc).</param>
        public ErrorViewModel( ErrorEventArgs errorEventArgs, bool allowModification )
        {
            this.ErrorViewContext = new CommonControls.ErrorViewModel( errorEventArgs );
            this.AssociationButtonContext = new AssociationSplitButtonViewModel( allowModification );
        }

        /// <summary>
        /// Configures the error view.
        /// </summary>
        public CommonControls.ErrorViewModel ErrorViewContext
        {
            get;
            private set;
        }

        /// <summary>
        /// Configures the project association split button control.
        /// </summary>
        public AssociationSplitButtonViewModel AssociationButtonContext
        {
            get;
            private set;
        }
    }
}
