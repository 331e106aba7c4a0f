/*
 * Notification kinds with consecutive values 0x00 through 0x11 (0 to 17) and no gaps, so an unset
 * value reads as NewTransmittal; the hex literals are sequence numbers, so combining them
 * collides, e.g. 0x01 | 0x02 gives 0x03, TransmittalRecall.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum NotificationType
    {
        NewTransmittal = 0x00,
        ExternalUserCreated = 0x01,
        FullResponseReceived = 0x02,
        TransmittalRecall = 0x03,
        IntIssueDateReminder = 0x04,
        ExtAckDateReminder = 0x05,
        ExtRespOverdue = 0x06,
        IntRespOverdue = 0x07,
        ExtAckOverdue = 0x08,
        IntAckOverdue = 0x09,
        SentForInternalReview = 0x0A,
        SentForInternalReviewIssued = 0x0B,
        SomeResponsesReceived = 0x0C,
        ExtPasswordRecovery = 0x0D,
        ExtRespDateReminder = 0x0E,
        IntIssueDateOverdue = 0x0F,
        IntReviewRejected = 0x10,
        TrIssueFailed = 0x11
    }
}
