/*
 * Implementers raise OpenDialog with OpenDialogEventArgs to request a modal dialog from their
 * subscribers.
 */
using System;
using System.Windows;
using Bentley.CONNECT.Analytics.UploadServiceConfig.View.Controls;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    public interface IModalDialogOpener
    {
        event EventHandler<OpenDialogEventArgs> OpenDialog;
    }
}
