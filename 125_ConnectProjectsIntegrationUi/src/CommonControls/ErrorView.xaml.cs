/*
 * Builds display text for an error view from an ErrorEventArgs. An empty or null message is
 * replaced by a default resource string, and the details are copied as given. The exception's full
 * text is kept as a stack trace, which stays collapsed until ShowStackTraceCommand runs. Running
 * that command disables it and raises a visibility change notification, so the stack trace is
 * revealed once and cannot be hidden again from here.
 */
using System;
using System.Text;
using System.Windows;
using ConnectProjectsIntegration.Ui.Resources;

namespace ConnectProjectsIntegration.Ui.CommonControls
{
    internal class ErrorViewModel : NotifyPropertyChangedBase, IViewModel
    {
        private Visibility m_errorStackTraceVisibility = Visibility.Collapsed;

        public ErrorViewModel(ErrorEventArgs errorEventArgs)
        {
            if (null == errorEventArgs)
            {
                Utils.Logging.LogError(Utils.Logging.GetMyNameSpace(this, ".ctor"), "Invalid parameter 'errorEventArgs' passed to function.");
                throw new ArgumentNullException("errorEventArgs");
            }

            // A null or empty message falls back to the localized default, so ErrorMessage is
            // never empty unless that resource string is.
            ErrorMessage = string.IsNullOrEmpty(errorEventArgs.ErrorMessage) ? UiStrings.CPI_UI_COMMON_EVM_DEFAULTERROR : errorEventArgs.ErrorMessage;

            StringBuilder errorDetails = new StringBuilder();
            
            if (!string.IsNullOrEmpty(errorEventArgs.ErrorDetails))
            {
                errorDetails.Append(errorEventArgs.ErrorDetails);
            }

            // With no exception, ErrorStackTrace stays null. Exception.ToString gives the type,
            // message, inner exceptions and stack trace in one string.
            if (null != errorEventArgs.Exception)
            {
                ErrorStackTrace = errorEventArgs.Exception.ToString();
            }

            ErrorDetails = errorDetails.ToString();

            ShowStackTraceCommand = new Utils.SimpleCommand((obj) => ShowStackTraceCommandAction(), true);
        }

        public string ErrorMessage
        {
            get;
            private set;
        }

        public string ErrorDetails
        {
            get;
            private set;
        }

        public Visibility ErrorDetailsVisibility
        {
            get
            {
                // ErrorDetails is only assigned in the constructor, so this computed value never
                // changes and needs no change notification.
                return !string.IsNullOrEmpty(ErrorDetails) ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        public string ErrorStackTrace
        {
            get;
            private set;
        }

        public Visibility ErrorStackTraceVisibility
        {
            get
            {
                return m_errorStackTraceVisibility;
            }

            private set
            {
                SetPropertyAndNotify(ref m_errorStackTraceVisibility, value);
            }
        }

        public Utils.SimpleCommand ShowStackTraceCommand
        {
            get;
            private set;
        }

        public void ShowStackTraceCommandAction()
        {
            // Disabling the command first makes it one-shot: the CanExecute setter raises
            // CanExecuteChanged, and bound controls then disable themselves.
            ShowStackTraceCommand.CanExecute = false;
            ErrorStackTraceVisibility = Visibility.Visible;
        }
    }
}
