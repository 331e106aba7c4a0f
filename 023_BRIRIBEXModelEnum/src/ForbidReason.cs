/*
 * Reasons are numbered 1 to 6 by declaration order; zero names no reason, so default(ForbidReason)
 * is unnamed.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum ForbidReason
    {
        RecalledTransmittal = 1,
        NotAcknowledgedCurrentRecipient,
        NoneAcknowledgementsForAdmin,
        NotAcknowledgedParticipants,
        RecalledRfi,
        NotAcknowledgedMainRecipient
    }
}
