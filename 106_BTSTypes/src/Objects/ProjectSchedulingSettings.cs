/*
 * Stores four default due-day counts for transmittals and RFIs plus an RFI due date reset flag on
 * a BtsEntity. Any count left unset is 0.
 */
namespace BTSTypes.Objects
{
    public class ProjectSchedulingSettings : BtsEntity
    {
        public int DefaultTransmittalAcknowledgementDueDaysAfterIssue { get; set; }
        public int DefaultTransmittalResponseDueDaysAfterIssue { get; set;  }
        public int DefaultRfiAcknowledgementDueDaysAfterIssue { get; set;  }
        public int DefaultRfiResponseDueDaysAfterIssue { get; set; }
        public bool IsRfiResponseDueDateResetRequired { get; set; }
    }
}
