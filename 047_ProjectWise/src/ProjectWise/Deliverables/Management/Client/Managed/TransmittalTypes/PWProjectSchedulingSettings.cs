/*
 * Holds the days from issue to the acknowledgement and response due dates: a new instance starts
 * at 2 and 14 days for transmittals and at 2 and 7 for RFIs.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWProjectSchedulingSettings
    {
        public int DefaultTransmittalAcknowledgementDueDaysAfterIssue = 2;
        public int DefaultTransmittalResponseDueDaysAfterIssue = 14;
        public int DefaultRfiAcknowledgementDueDaysAfterIssue = 2;
        public int DefaultRfiResponseDueDaysAfterIssue = 7;
        public bool IsRfiResponseDueDateResetRequired;
    }
}
