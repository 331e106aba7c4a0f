/*
 * Response states 0 to 4; NotSent (0) is the default for unset values.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum RFIResponseStates
    {
        NotSent = 0,
        PreliminaryResponseSent = 1,
        ResponseSent = 2,
        ResponseRejected = 3,
        ResponseAccepted = 4
    }
}
