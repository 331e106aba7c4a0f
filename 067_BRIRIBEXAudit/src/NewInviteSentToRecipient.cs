/*
 * Records an invite sent for a package, holding the same fields as the rejection record.
 */
namespace BRIRIBEX.Audit
{
    public class NewInviteSentToRecipient :  IBtsAuditEntity
    {
        public System.Guid PackageId { get; set; }

        public Info.User Sender { get; set; }

        public string RecipientEmail { get; set; }
        public System.Guid RecipientId { get; set; }

        public bool IsResponseRequiredFromRecipient { get; set; }
    }
}
