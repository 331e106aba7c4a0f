/*
 * Handles messages for the user. MsgBox shows the modal MessageWindow, and each Write method logs
 * through Dms.Provider and, when visibleForUser is set, also raises a timestamped notification.
 * Notifications raised before Application.Instance.ProjectViewModel exists are held in
 * _scheduledMessages. They are passed on, in arrival order, ahead of the first notification that
 * arrives once the view model is present.
 */
namespace ProjectPlugin.Utils
{
    using ZalteRen;
    using ZalteRenPresentation.Messages;
    using ZalteRenPresentation.ProjectPresentation;
    using ZalteRenPresentation;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows;

    public class MessageProvider: IUserMessageProvider
    {
        /// <summary>
        /// Holds notifications waiting for the view model, and also serves as the lock, so a flush
        /// and an enqueue never interleave across threads.
        /// </summary>
        private List<NotifyItem> _scheduledMessages = new List<NotifyItem>();

        /// <summary>
        /// Defaults to an OK button with the Hand icon, and returns whatever MessageWindow.Show
        /// reports.
        /// </summary>
        public MessageBoxResult MsgBox(string messge, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Hand)
        {
            return
                MessageWindow.Show(new MvModel() { Buttons = btn, Image = image, UpperText = messge, Caption = caption, });
        }

        /// <summary>
        /// Queued notifications are flushed only by a later call to this method once the view model
        /// exists.
        /// </summary>
        public void AddNotification(NotifyItem notify)
        {
            lock (_scheduledMessages)
            {
                if (Application.Instance.ProjectViewModel != null)
                {
                    if (_scheduledMessages.Any())
                    {
                        lock (_scheduledMessages)
                        {
                            foreach (var itm in _scheduledMessages) Application.Instance.ProjectViewModel.AddNotification(itm);
                            _scheduledMessages.Clear();
                        }
                    }
                    Application.Instance.ProjectViewModel.AddNotification(notify);
                }
                else _scheduledMessages.Add(notify);
            }
        }

        public void WriteError(string message, bool visibleForUser)
        {
            // The text is logged whether or not it is also shown to the user.
            if (visibleForUser) AddNotification(new NotifyItem { Type = NotifyItemType.Error, Text = message, Time = DateTime.Now });
            Dms.Provider.WriteError(message);
        }

        public void WriteInfo(string message, bool visibleForUser = false)
        {
            if (visibleForUser) AddNotification(new NotifyItem { Type = NotifyItemType.Info, Text = message, Time = DateTime.Now });
            Dms.Provider.WriteInfo(message);
        }

        public void WriteWarning(string message, bool visibleForUser)
        {
            if (visibleForUser) AddNotification(new NotifyItem { Type = NotifyItemType.Warning, Text = message, Time = DateTime.Now });
            Dms.Provider.WriteWarning(message);
        }
    }
}
