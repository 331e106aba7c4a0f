/*
 * Holds notification settings for a project: subject, body, footer, sender name and address, and a
 * NotificationType. The project is identified by ProjectId as a plain Guid rather than a
 * relationship. The wrapper derives from GetClass.
 */
using System;
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{
    public class NotificationSetting : BtsEntity
    {
        public string Subject { get; set; }
        public string Body { get; set; }
        public string Footer { get; set; }
        public NotificationType Type { get; set; }
        public string SenderName { get; set; }
        public string SenderMail { get; set; }
        public Guid ProjectId { get; set; }
    }

    public class NotificationSettingClass : GetClass<NotificationSetting>, INotificationSettingClass
    {
        public NotificationSettingClass(Client client, string className)
            : base(client, className)
        { }
    }
}
