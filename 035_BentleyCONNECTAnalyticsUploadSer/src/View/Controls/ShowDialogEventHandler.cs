using System;
using System.Windows;
using System.Windows.Controls;
using Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.View.Controls
{
    /// <summary>
    /// This EventHandler is used in conjunction with a IModalDialogOpener, which handles the User Interaction via Behavior. When requested, it creates a Modal Dialog with ContentView
    /// </summary>
    /// <typeparam name="TDialog">The Type of Dialog which will be shown. The ContentView will be set inside the Dialog</typeparam>
    /// <typeparam name="TViewModel">The type of Viewmodel the opener supplies. The viewmodel must implement IDialogContentViewModel.</typeparam>
    /// <remarks>The ContentView will be allowed to close the dialog by implementing IDialogContentViewModel, which exports RequestClose. The Dialog will honor any parameters of DialogResult.</remarks>
    public class ShowDialogEventHandler<TDialog, TViewModel> : UserControl
        where TDialog : Window, new()
    {
        protected override void OnInitialized(EventArgs e)
        {
            base.OnInitialized(e);

            DataContextChanged += (sender, args) =>
                {
                    var oldopener = args.NewValue as IModalDialogOpener;

                    if (oldopener != null)
                    {
                        oldopener.OpenDialog += OnDoModal;
                    }

                    var newopener = args.OldValue as IModalDialogOpener;

                    if (newopener != null)
                    {
                        newopener.OpenDialog -= OnDoModal;
                    }
                };
        }

        private void OnDoModal(object sender, OpenDialogEventArgs eventArgs)
        {
            if (eventArgs.DataContext is TViewModel)
            {
                var window = Window.GetWindow(this);

                var dialog = new TDialog {Owner = window, DataContext = eventArgs.DataContext, ShowInTaskbar = false};

                bool? result;
                using (new DialogCloser(dialog:dialog,
                    before: _ => eventArgs.DataContext.RequestClose += _.OnCloseRequest,
                    after: _ => eventArgs.DataContext.RequestClose -= _.OnCloseRequest))
                {
                    result = dialog.ShowDialog();
                }

                if (result == true && eventArgs.CommitCommand != null && eventArgs.CommitCommand.CanExecute(null))
                {
                    eventArgs.CommitCommand.Execute(null);
                }
            }
        }

        private class DialogCloser : IDisposable
        {
            public DialogCloser(TDialog dialog, Action<DialogCloser> before, Action<DialogCloser> after)
            {
                Window = dialog;
                before(this);
                After = after;
            }

            private TDialog Window { get; set; }

            private Action<DialogCloser> After { get; set; }

            public void OnCloseRequest(object sender, RequestCloseEventArgs e)
            {
                (Window).DialogResult = e.DialogResult;
            }

            public void Dispose()
            {
                var d = After;
                After = null;

                if (d != null)
                {
                    d(this);
                }
            }
        }

    }
}
