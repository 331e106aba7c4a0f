using System;
using System.Windows;
using System.ComponentModel.Composition;
using IssuesProvider;
using IssuesProvider.IrsModel;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ConnectClient;
using Ump = PwdiProjectPresentation.Messages.Ump;

namespace ProjectPlugin.IssuesResolution
{
    [Export(typeof(IClientServices))]
    [Export(typeof(ISessionProvider))]
    [Export(typeof(IMessageProvider))]
        
    public class SessionProvider : IClientServices, ISessionProvider, IMessageProvider
    {
        /// <summary>
        /// Initialize. Subscribe to the sign-in status changes of the connect client.
        /// </summary>
        public SessionProvider()
        {
            ConnectClient.Instance.SignInStatusChanged += Instance_SignInStatusChanged;
        }

        /// <summary>
        /// Handle the event and subsequently invoke own event to let subscribers know,
        /// that somethign had happened.
        /// </summary>
        void Instance_SignInStatusChanged(object sender, PwdiProjectPresentation.ConnectClient.SignInStatusChangedEventArgs e)
        {
            //IMPORTANT: let Collaboration data to be reloaded and then propagate event
            Application.Instance.ReloadIssuesProject();

            if (null != SignInStatusChanged)
                SignInStatusChanged(this, new IssuesProvider.SignInStatusChangedEventArgs
                {
                    Change = e.Change,                                        
                });
        }

        /// <summary>
        /// See interface description
        /// </summary>
        public event EventHandler<IssuesProvider.SignInStatusChangedEventArgs> SignInStatusChanged;

        /// <summary>
        /// Extract display users name to be used for issue attributes CreatedBy and other
        /// </summary>
        public string CurrentUserDisplay
        {
            get
            {
                try
                {
                    return ConnectClient.Instance.CurrentUserFullName;
                }
                catch
                {
                    return null;
                }
            }
        }

        public string CurrentUserName
        {
            get
            {
                try
                {
                    return ConnectClient.Instance.CurrentUserName;
                }
                catch
                {
                    return null;
                }
            }
        }

        public IntPtr MainWindow
        {
            get { return Application.MainWindow; }
        }

        /// <summary>
        /// Redirect method call to ConnetClient library of UMP
        /// </summary>
        public string GetToken(string party)
        {
            return ConnectClient.Instance.GetSerializedDelegateSecurityToken(party);
        }

        public void LogMessage(string message, IssuesProvider.LogSeverity severity, bool userVisible, Exception ex)
        {           
            switch (severity)
            {
                case IssuesProvider.LogSeverity.Error:
                    Ump.Provider.WriteError(message, userVisible);
                    break;
                case IssuesProvider.LogSeverity.Warning:
                    Ump.Provider.WriteWarning(message, userVisible);
                    break;
                case IssuesProvider.LogSeverity.Info:
                    Ump.Provider.WriteInfo(message, userVisible);
                    break;                
            }            
        }

        /// <summary>
        /// We don't need to do anything here, forward to the MsgBox
        /// </summary>
        public MessageBoxResult MsgBox(string message, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error)
        {
            return Ump.Provider.MsgBox(
                message, caption, btn, image);
        }
        
    }
}
