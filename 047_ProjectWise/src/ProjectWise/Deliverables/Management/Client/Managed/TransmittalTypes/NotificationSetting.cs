/*
 * A property bag for one notification setting: its subject, body text and footer, plus the
 * notification, reminder and recipient types it applies to, all freely settable.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
	/// <summary>
	/// A notification setting as managed by the BTS server.
	/// </summary>
	public class NotificationSetting
	{
		public int NotificationSettingId { get; set; }
		public string NotificationPurpose { get; set; }
		public string PurposeExplanation { get; set; }
		public string Subject { get; set; }
		public string EmailBodyText { get; set; }
		public string Footer { get; set; }
		public NotificationType Type { get; set; }
		public ReminderType ForReminderType { get; set; }
		public RecipientType ForRecipientType { get; set; }
	}
}
