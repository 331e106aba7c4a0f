/*
 * Advisory answer state; Pending is 0, so unset values read as Pending.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum PWAdvisoryAnswerStatus
    {
        Pending = 0,
        Answered = 1,
        NotRequired = 2,
    }
}
