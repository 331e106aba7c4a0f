/*
 * Draft of an RFI package: every OutgoingPackageDraft field plus a nullable FwFromId.
 */
using System;
using BRIRIBEX.Model.Enum;

namespace BRIRIBEX.Audit
{
    public class OutgoingPackageRFIDraft : OutgoingPackageDraft, ICalraLiaEntity
    {
        public Guid? FwFromId { get; set; }
    }
}
