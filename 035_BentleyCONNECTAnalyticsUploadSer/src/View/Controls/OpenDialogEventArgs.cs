using System;
using System.Windows.Input;
using Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.View.Controls
{
  /// <summary>
  /// EventArgs which encapsulates the needed data for a ModalDialog
  /// </summary>
  public class OpenDialogEventArgs : EventArgs
  {
    public OpenDialogEventArgs(IDialogContentViewModel dataContext, ICommand commitCommand = null , ICommand closeCommand = null)
    {
      CloseCommand = closeCommand;
      CommitCommand = commitCommand;
      DataContext = dataContext;
    }

    /// <summary>
    /// The Viewmodel which determines the content of the dialog. It must implement IDialogContentViewModel.
    /// </summary>
    /// <returns>
    /// The Datacontext as IDialogContentViewModel
    /// </returns>
    public IDialogContentViewModel DataContext { get; private set; }

    /// <summary>
    /// A Command to be issued when 'OK' is pressed on the dialog. 
    /// </summary>
    /// <returns>
    /// An ICommand used to issue OK event of the dialog
    /// </returns>
    public ICommand CommitCommand { get; private set; }

    /// <summary>
    /// A Command to be issued when the dialog is closed. 
    /// </summary>
    /// <returns>
    /// An ICommand used to issue close of the dialog
    /// </returns>
    public ICommand CloseCommand { get; private set; }
  }
}
