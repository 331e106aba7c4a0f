/*
 * Recipient entry of a transmittal, exposing Id for IGuidObject. Two constructors fill it the same
 * way from outgoing recipient records of different service types. They copy the id, acknowledge
 * and response requirements, comment and source flag, mark the recipient standard rather than
 * advisory or delegate, derive AckStatus, and build Person with the matching PWTrExternalPerson
 * constructor. The empty constructor leaves everything default and is the base call for
 * PWRFIRecipient.
 */
using BTSTypes;
using System;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    using Managed.Properties;
    using BRIRIBEX.Model.Enum;
    using BTSTypes.Operation.GetOutgoingPackage;
    using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
    using BTSTypes.Operations;
    public class PWTrRecipient : IGuidObject
    {
        public Guid Id { get; set; }
        public PWTrExternalPerson Person;
        public bool NeedsToAcknowledge;
        public bool NeedsToRespond;
        public bool IsAdvisory;
        public bool IsDelegate;
        public bool IsStandardRecipient; // non delegate
        public bool HasResponded;

        public PWAckStatus AckStatus;
        public DateTime? AcknowledgedOn;
        public string Comment;
        public bool IsFromDxM;
        public Guid? DelegatedToId;

        public PWTrRecipient()
        {
        }

        public PWTrRecipient(OutgoingRecipientInfo recipient)
        {
            Id = recipient.Id;
            NeedsToAcknowledge = recipient.IsAcknowledgeRequired;
            NeedsToRespond = recipient.IsResponseRequired;
            IsAdvisory = false;
            IsDelegate = false;
            IsStandardRecipient = true;

            Comment = recipient.Comment;
            // Rejection wins over acknowledgement. Both RejectedDate and AcknowledgedDate set
            // gives Rejected, only AcknowledgedDate gives Accepted, and neither gives Pending.
            AckStatus =
                recipient.RejectedDate.HasValue ?
                PWAckStatus.Rejected :
                recipient.AcknowledgedDate.HasValue ?
                PWAckStatus.Accepted :
                PWAckStatus.Pending;
            // Copied even when AckStatus is Rejected, so a rejected recipient may still carry an
            // acknowledgement date.
            AcknowledgedOn = recipient.AcknowledgedDate;
            IsFromDxM = recipient.FromDxM;

            // Person is built from the same record, so its RecipientId equals this Id.
            Person = new PWTrExternalPerson(recipient);
        }
        public PWTrRecipient(OutgoingPackageRecipient recipient)
        {
            Id = recipient.Id;
            NeedsToAcknowledge = recipient.IsAcknowledgeRequired;
            NeedsToRespond = recipient.IsResponseRequired;
            IsAdvisory = false;
            IsDelegate = false;

            IsStandardRecipient = true;

            Comment = recipient.Comment;
            // Same precedence as the other constructor: rejected, then accepted, then pending.
            AckStatus =
                recipient.RejectedDate.HasValue ?
                PWAckStatus.Rejected :
                recipient.AcknowledgedDate.HasValue ?
                PWAckStatus.Accepted :
                PWAckStatus.Pending;
            AcknowledgedOn = recipient.AcknowledgedDate;
            IsFromDxM = recipient.FromDxM;

            // As above, Person.RecipientId ends up equal to this Id.
            Person = new PWTrExternalPerson(recipient);
        }
    }
}
