/*
 * Extension that wraps a dialog view model and an optional commit callback in OpenDialogEventArgs
 * and raises the given dialog-opening event, with the opener as sender.
 */
using System;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Command;
using Bentley.CONNECT.Analytics.UploadServiceConfig.View.Controls;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    public static class ModalDialogOpenerExtension
    {
        /// <summary>
        /// Starts an <see cref="IDialogContentViewModel"/> such that the view model is shown in a modal dialog.
        /// </summary>
        public static void DoModal<TViewModel>(this IModalDialogOpener launcher, EventHandler<OpenDialogEventArgs> handler, TViewModel viewModel, Action<TViewModel> onCommit = null) where TViewModel : IDialogContentViewModel
        {
            // If nothing handles the event, no dialog opens and the callback never runs.
            if (handler != null)
            {
                // Without onCommit the OK command is null; otherwise it closes over viewModel, so
                // the callback gets the same instance the dialog edited.
                var okCommand = (onCommit == null) ? null : new RelayCommand(() => onCommit(viewModel));
                OpenDialogEventArgs e = new OpenDialogEventArgs(viewModel, okCommand);
                handler(launcher, e);
            }
        }
    }
}
