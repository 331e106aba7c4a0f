/*
 * Records an RFI being forwarded: the new draft package, its questions and its recipients, none of
 * them initialized.
 */
using System.Collections.Generic;

namespace BRIRIBEX.Audit
{
    public  class ForwardRFI : IBtsAuditEntity
    {
        public System.Guid Id { get; set; }
        public OutgoingPackageRFIDraft NewPackage { get; set; }
        public ICollection<SaveRFIDraft.Question> Questions { get; set; }
        public ICollection<OutgoingPackageRecipient> Recipients { get; set; }
    }
}
