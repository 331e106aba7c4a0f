/*
 * Records a sender deleting an invite. The deleter is stored as separate email, name and surname
 * fields rather than as an Info.User.
 */
namespace BRIRIBEX.Audit
{
    public class InviteDeletedBySender : IBtsAuditEntity
    {
        public System.Guid PackageId { get; set; }
        public System.Guid DeleterParticipantId { get; set; }

        public string DeleterEmail { get; set; }
        public string DeleterName { get; set; }
        public string DeleterSurname { get; set; }

        public string RecipientEmail { get; set; }
        public System.Guid RecipientId { get; set; }

        public bool IsResponseRequiredFromRecipient { get; set; }
    }
}
