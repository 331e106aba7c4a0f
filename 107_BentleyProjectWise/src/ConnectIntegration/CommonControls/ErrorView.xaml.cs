/*
 * Turns the error data carried by an ErrorEventArgs into read-only strings and visibility flags
 * for an error view to bind to. The constructor fills every text property once. Afterwards only
 * the stack-trace visibility changes, when ShowStackTraceCommand runs, and SetPropertyAndNotify
 * announces that change so the bound view updates.
 */
using System;
using System.Text;
using System.Windows;

using Bentley.ProjectWise.ConnectIntegration.Properties;
using Bentley.ProjectWise.ConnectIntegration.Resources;
using Bentley.ProjectWise.Logging.Managed;
using Bentley.ProjectWise.Utils;

namespace Bentley.ProjectWise.ConnectIntegration.CommonControls
{
    /*=====================================================================================**//**
    * Handles tasks related to displaying error information.
    +===============+===============+===============+===============+===============+======*/
    internal class ErrorViewModel : NotifyPropertyChangedBase, IViewModel
    {
        /*---------------------------------------------------------------------------------**//**
        * @bsimethod
        +---------------+---------------+---------------+---------------+---------------+------*/
        public ErrorViewModel(ErrorEventArgs errorEventArgs)
        {
            // A null argument is logged before the exception is thrown, so the failure also shows
            // up in the log.
            if (null == errorEventArgs)
            {
                Log.Error(SourceConfig.LoggingCategory, this, "Invalid parameter 'errorEventArgs' passed to function.");
                throw new ArgumentNullException("errorEventArgs");
            }

            // A null or empty message falls back to the localized default error text, so the view
            // shows that text instead of a blank message.
            ErrorMessage = string.IsNullOrEmpty(errorEventArgs.ErrorMessage) ?
                UiStrings.COMMON_EVM_DEFAULTERROR : errorEventArgs.ErrorMessage;

            StringBuilder errorDetails = new StringBuilder();            
            if (!string.IsNullOrEmpty(errorEventArgs.ErrorDetails))
            {
                errorDetails.Append(errorEventArgs.ErrorDetails);
            }

            // Exception.ToString gives the exception type, message, inner exceptions and stack
            // trace together. With no exception, ErrorStackTrace stays null.
            if (errorEventArgs.Exception != null)
            {
                ErrorStackTrace = errorEventArgs.Exception.ToString();
            }

            ErrorDetails = errorDetails.ToString();

            ShowStackTraceCommand = new SimpleCommand(_arg => ShowStackTraceCommandAction(), true);
        }

        #region Properties -----------------------------------------------------------------
        public string ErrorMessage { get; private set; }

        public string ErrorDetails { get; private set; }

        public Visibility ErrorDetailsVisibility
        {
            // Computed on each read with no change notification. This is enough because
            // ErrorDetails is only assigned in the constructor.
            get { return String.IsNullOrEmpty(ErrorDetails) ? Visibility.Collapsed : Visibility.Visible; } 
        }

        public string ErrorStackTrace { get; private set; }

        private Visibility m_errorStackTraceVisibility = Visibility.Collapsed;
        public Visibility ErrorStackTraceVisibility
        {
            get { return m_errorStackTraceVisibility; }
            private set { SetPropertyAndNotify(ref m_errorStackTraceVisibility, value); }
        }

        public SimpleCommand ShowStackTraceCommand { get; private set; }
        #endregion

        #region Command actions  -----------------------------------------------------------
        /// <summary>
        /// CanExecute is turned off before the trace is revealed, so a bound menu item can grey
        /// itself out. Nothing sets the visibility back to Collapsed, so the trace stays visible
        /// from then on.
        /// </summary>
        public void ShowStackTraceCommandAction()
        {
            // Disable command so that menu item is disabled
            ShowStackTraceCommand.CanExecute = false;
            ErrorStackTraceVisibility = Visibility.Visible;
        }
        #endregion
    }
}
