/*
 * Response kinds from 1 to 8; None is 6, not 0, so a default zero value matches no member.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum PWResponseType
    {
        Approved = 1,
        ApprovedWithComments = 2,
        RejectedToReviseAndResubmit = 3,
        Rejected = 4,
        DeclinedToRespond = 5,
        None = 6,
        Commented = 7,
        NotRequired = 8
    }
}
