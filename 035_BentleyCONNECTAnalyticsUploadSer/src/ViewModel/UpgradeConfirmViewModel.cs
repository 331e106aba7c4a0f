/*
 * Dialog view model with no data of its own: it only provides the property-change event and a
 * RequestClose event that CloseDialog raises with the chosen result.
 */
using System;
using System.ComponentModel;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    public class UpgradeConfirmViewModel : IDialogContentViewModel, INotifyPropertyChanged
	{		
		public event PropertyChangedEventHandler PropertyChanged;
		protected virtual void OnPropertyChanged(string propertyName)
		{
			var handler = PropertyChanged;
			if (handler != null)
			{
				handler(this, new PropertyChangedEventArgs(propertyName));
			}
		}

		public event EventHandler<RequestCloseEventArgs> RequestClose;
		protected virtual void CloseDialog(bool dialogResult)
		{
			var handler = RequestClose;
			if (handler != null)
			{
				handler(this, new RequestCloseEventArgs(dialogResult));
			}
		}
	}
}
