/*
 * Adds recipients to outgoing transmittals and RFIs in four ways: for a transmittal or for an RFI,
 * each either from full participant details or from an invite id. Each way has a direct method
 * that returns the OutgoingPackageRecipient and takes an optional token. Each also has a request
 * builder that returns an ICreateRequestMessage and takes none.
 */
using BRIRIBEX.Model.Enum;
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IOutgoingPackageRecipientClass : IClass<OutgoingPackageRecipient>
    {
        /// <summary>
        /// In the details form, projectLinkId, recipientUri, recipientEmail, recipientRole and
        /// recipientRoleTitle are all required. The acknowledge and response flags are nullable and
        /// default to null, so omitting them passes null rather than false.
        /// </summary>
        OutgoingPackageRecipient CreateByTransmittal(string repositoryId,
            Guid transmittalId,
            Guid projectLinkId,
            string recipientUri,
            string recipientEmail,
            ProjectParticipantRole recipientRole,
            string recipientRoleTitle,
            bool? isAcknowledgeRequired = null,
            bool? isResponseRequired = null,
            string comment = null,
            string authenticationToken = null);

        ICreateRequestMessage<OutgoingPackageRecipient> CreateByTransmittalRequest(string repositoryId,
            Guid transmittalId,
            Guid projectLinkId,
            string recipientUri,
            string recipientEmail,
            ProjectParticipantRole recipientRole,
            string recipientRoleTitle,
            bool? isAcknowledgeRequired = null,
            bool? isResponseRequired = null,
            string comment = null);

        /// <summary>
        /// The RFI form drops the acknowledge and response flags and instead requires an
        /// RFIRecipientType.
        /// </summary>
        OutgoingPackageRecipient CreateByRFI(string repositoryId,
            Guid rfiId,
            Guid projectLinkId,
            string recipientUri,
            string recipientEmail,
            ProjectParticipantRole recipientRole,
            string recipientRoleTitle,
        	RFIRecipientType recipientType,
            string comment = null,
            string authenticationToken = null);

        /// <summary>
        /// This is the request counterpart of CreateByRFI with the same parameters minus the token;
        /// the two names differ in case, so a case-sensitive search for one will not find the
        /// other.
        /// </summary>
        ICreateRequestMessage<OutgoingPackageRecipient> CreateByRfiRequest(string repositoryId,
            Guid rfiId,
            Guid projectLinkId,
            string recipientUri,
            string recipientEmail,
            ProjectParticipantRole recipientRole,
            string recipientRoleTitle,
            RFIRecipientType recipientType,
            string comment = null);

        /// <summary>
        /// In the invite form, the recipient is named only by inviteId, with no link, URI, email or
        /// role arguments.
        /// </summary>
        OutgoingPackageRecipient CreateByTransmittalByInvite(string repositoryId,
            Guid transmittalId,
            Guid inviteId,
            bool? isAcknowledgeRequired = null,
            bool? isResponseRequired = null,
            string comment = null,
            string authenticationToken = null);

        ICreateRequestMessage<OutgoingPackageRecipient> CreateByTransmittalByInviteRequest(string repositoryId,
            Guid transmittalId,
            Guid inviteId,
            bool? isAcknowledgeRequired = null,
            bool? isResponseRequired = null,
            string comment = null);

        /// <summary>
        /// In the invite form for an RFI, recipientType stays required, as in CreateByRFI.
        /// </summary>
        OutgoingPackageRecipient CreateByRfiByInvite(string repositoryId,
            Guid rfiId,
            Guid inviteId,
            RFIRecipientType recipientType,
            string comment = null,
            string authenticationToken = null);

        ICreateRequestMessage<OutgoingPackageRecipient> CreateByRfiByInviteRequest(string repositoryId,
            Guid rfiId,
            Guid inviteId,
            RFIRecipientType recipientType,
            string comment = null);
    }
}
