using System;

namespace Bentley.Connect.Cloud.Interface
{
    /// <summary>
    /// Cloud Notification Event Arguments
    /// </summary>
    public class CloudNotificationEventArgs : EventArgs
    {
        /// <summary>
        /// Constructor - CloudNotificationEventArgs.
        /// </summary>
        /// <param name="title">Notification title</param>
        /// <param name="message">Notification message</param>
        public CloudNotificationEventArgs(string title, string message)
        {
            this.Title = title;
            this.Message = message;
        }

        /// <summary>
        /// Notification title.
        /// </summary>
        public string Title
        {
            get;
            internal set;
        }

        /// <summary>
        /// Notification message.
        /// </summary>
        public string Message
        {
            get;
            internal set;
        }

    }
}
