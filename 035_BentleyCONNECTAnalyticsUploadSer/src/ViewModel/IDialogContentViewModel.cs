/*
 * A property-notifying view model that raises RequestClose to ask to be closed.
 */
using System;
using System.ComponentModel;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    public interface IDialogContentViewModel : INotifyPropertyChanged
    {
        event EventHandler<RequestCloseEventArgs> RequestClose;
    }
}
