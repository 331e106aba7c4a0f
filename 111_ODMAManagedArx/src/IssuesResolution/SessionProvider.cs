/*
 * Adapts the host session to the issues service's IClientServices. Sign-in changes from the
 * connect client are raised again as this object's own event. User names and delegate tokens are
 * read from the connect client on each call. Log messages go to the ODMA client's native log, with
 * an optional message box. Nothing is cached but the event source, so each property reflects the
 * client at the moment it is read.
 */
using System;
using System.Windows;
using Bentley.Connect.Client.API.V1;
using IssuesProvider;
using ODMAManagedArx;

namespace IssuesResolution
{
    /// <summary>
    /// The issues service's view of the host session: the signed-in user and the delegate token from the sign-in
    /// client, the CAD main window, the ODMA client's log
    /// </summary>
    public class SessionProvider : IClientServices
    {
        private readonly ConnectClientEvents _events = new ConnectClientEvents();

        public SessionProvider()
        {
            // Relays every connect client sign-in change as a SignInStatusChanged of this object;
            // with no subscribers the change is dropped.
            _events.SignInStatusChanged += change =>
            {
                if (SignInStatusChanged != null)
                    SignInStatusChanged(this, new IssuesProvider.SignInStatusChangedEventArgs { Change = change });
            };
        }

        public event EventHandler<IssuesProvider.SignInStatusChangedEventArgs> SignInStatusChanged;

        public string CurrentUserName { get { return ConnectClient.Instance.CurrentUserName; } }

        public string CurrentUserDisplay { get { return ConnectClient.Instance.CurrentUserFullName; } }

        public string GetToken(string party)
        {
            return new ConnectClientAPI().GetSerializedDelegateSecurityToken(party);
        }

        public IntPtr MainWindow { get { return Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Handle; } }

        public void LogMessage(string message, LogSeverity severity = LogSeverity.Info, bool userVisible = false, Exception ex = null)
        {
            // Error and Warning keep their level; every other severity, Info included, is logged
            // at debug level.
            var level = severity == LogSeverity.Error ? odmaClient.LOGGER_SEVERITY.LOG_ERROR
                      : severity == LogSeverity.Warning ? odmaClient.LOGGER_SEVERITY.LOG_WARNING : odmaClient.LOGGER_SEVERITY.LOG_DEBUG;
            // An exception adds only its Message, e.g. "Save failed" with "Access denied" logs
            // "Save failed: Access denied".
            odmaClient.NativeMethods.writeLogMessage(level, ex == null ? message : message + ": " + ex.Message);
            // The box shows the message without the exception text, always under the Error
            // caption; only Info gets the information icon, and Warning gets the error icon.
            if (userVisible)
                MsgBox(message, ODMAManagedArx.LocalizedStrings.Error, MessageBoxButton.OK, severity == LogSeverity.Info ? MessageBoxImage.Information : MessageBoxImage.Error);
        }

        public MessageBoxResult MsgBox(string message, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error)
        {
            return MessageBox.Show(message, caption, btn, image);
        }
    }
}
