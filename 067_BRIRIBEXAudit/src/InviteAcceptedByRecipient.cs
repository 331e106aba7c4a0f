/*
 * Records a recipient accepting a package invite, with the sender and recipient users and whether
 * a response is required.
 */
namespace BRIRIBEX.Audit
{
    public class InviteAcceptedByRecipient :  IBtsAuditEntity
    {
        public System.Guid PackageId { get; set; }

        public Info.User Sender { get; set; }

        public Info.User Recipient { get; set; }
        public System.Guid RecipientId { get; set; }


        public bool IsResponseRequiredFromRecipient { get; set; }
    }
}
