/*
 * A project browser window is reused rather than closed. Closing cancels and hides it, and clears
 * its view model. Show(pbvm) rebinds the model and shows it again. Its placement is handled by
 * WindowLocationHolder, and once its handle exists the minimize and maximize buttons and the icon
 * are removed.
 */
using System.ComponentModel;
using ProjectWise.Integrations.Common.Utils;
using System.Windows;
using PwdiProjectPresentation;
using PwdiProjectPresentation.ProjectPresentation;

namespace ProjectPlugin.ProjectEditors
{
    /// <summary>
    /// Interaction logic for ProjectWindow.xaml
    /// </summary>
    public partial class ProjectWindow
    {

        public ProjectWindow(ProjectBrowserViewModel pbvm)
        {
            InitializeComponent();
            SetCurrentModel(pbvm);
            new WindowLocationHolder(this, "ProjectPallete", true);
            // Removing the buttons and the icon needs a window handle, so it waits for
            // SourceInitialized.
            SourceInitialized += (x, y) =>
            {
                this.HideMinimizeAndMaximizeButtons();
                this.RemoveIcon();
            };
        }



        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // Cancelling keeps the window object alive so Show(pbvm) can reuse it.
            e.Cancel = true;
            HideWindow();
        }


        public void SetCurrentModel(ProjectBrowserViewModel pbvm)
        {
            projectControl.ProjectBrowserViewModel = pbvm;
        }

        public void Show(ProjectBrowserViewModel pbvm)
        {
            SetCurrentModel(pbvm);
            Show();
        }

        public void HideWindow()
        {
            // Clearing the model detaches the control from the view model while the window is
            // hidden.
            SetCurrentModel(null);
            Hide();
        }
    }
}
