/*
 * Creates outgoing package recipients in four shapes: for a transmittal or for an RFI, each
 * reached through either a project link or a project link invite. The project link shapes also
 * carry the recipient's URI, email, role and role title. Every shape has one method that runs
 * Create and one that returns a create request message instead. The transmittal shapes build their
 * property list with an expression builder, so the acknowledge and response flags are written only
 * when the caller passes them. The RFI shapes always write both flags, derived from the recipient
 * type. Related entities are stubs that carry only an Id.
 */
using System;
using System.Linq.Expressions;
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingPackageRecipientClass : Class<OutgoingPackageRecipient>, IOutgoingPackageRecipientClass
    {
        public OutgoingPackageRecipientClass(Client client, string className) : base(client, className)
        { }

        /// <summary>
        /// The property list is built in steps: one Add for the properties that are always sent,
        /// then one Add for each flag that is not null. For example, isAcknowledgeRequired true
        /// with isResponseRequired null sends IsAcknowledgeRequired as true and leaves
        /// IsResponseRequired out entirely.
        /// </summary>
        public OutgoingPackageRecipient CreateByTransmittal(string repositoryId, Guid transmittalId, Guid projectLinkId, string recipientUri, string recipientEmail, ProjectParticipantRole recipientRole, string recipientRoleTitle, bool? isAcknowledgeRequired = null, bool? isResponseRequired = null, string comment = null, string authenticationToken = null)
        {
            // Create receives the whole builder, so every Add made below is part of this one call.
            var exprBuilder = m_client.CreateExpressionBuilder<OutgoingPackageRecipient>();

            var item = new OutgoingPackageRecipient()
            {
                Transmittal = new OutgoingPackage() { Id = transmittalId },
                ProjectLink = new ProjectLink() { Id = projectLinkId },
                RecipientUri = recipientUri,
                RecipientEmail = recipientEmail,
                RecipientRole = recipientRole,
                RecipientRoleTitle = recipientRoleTitle,
                Comment = comment,
            };
            // Comment is in this always-sent list even when it is null.
            exprBuilder.Add(item, x => new { x.Transmittal, x.ProjectLink, x.RecipientUri, x.RecipientEmail, x.RecipientRole, x.RecipientRoleTitle, x.Comment });

            // A null flag is skipped rather than sent as false.
            if (isAcknowledgeRequired != null)
            {
                item.IsAcknowledgeRequired = (bool)isAcknowledgeRequired;
                // This selector names only the flag, and the item is the same instance used in the
                // first Add.
                exprBuilder.Add(item, x => x.IsAcknowledgeRequired);
            }

            if (isResponseRequired != null)
            {
                item.IsResponseRequired = (bool)isResponseRequired;
                exprBuilder.Add(item, x => x.IsResponseRequired);
            }

            return Create(repositoryId, exprBuilder, authenticationToken);
        }

        /// <summary>
        /// Mirrors CreateByTransmittal step for step but passes the builder to CreateRequest and
        /// returns the message, so any change to one method must be copied to the other.
        /// </summary>
        public ICreateRequestMessage<OutgoingPackageRecipient> CreateByTransmittalRequest(string repositoryId, Guid transmittalId, Guid projectLinkId, string recipientUri, string recipientEmail, ProjectParticipantRole recipientRole, string recipientRoleTitle, bool? isAcknowledgeRequired = null, bool? isResponseRequired = null, string comment = null)
        {
            var exprBuilder = m_client.CreateExpressionBuilder<OutgoingPackageRecipient>();

            var item = new OutgoingPackageRecipient()
            {
                Transmittal = new OutgoingPackage() { Id = transmittalId },
                ProjectLink = new ProjectLink() { Id = projectLinkId },
                RecipientUri = recipientUri,
                RecipientEmail = recipientEmail,
                RecipientRole = recipientRole,
                RecipientRoleTitle = recipientRoleTitle,
                Comment = comment,
            };
            exprBuilder.Add(item, x => new { x.Transmittal, x.ProjectLink, x.RecipientUri, x.RecipientEmail, x.RecipientRole, x.RecipientRoleTitle, x.Comment });

            if (isAcknowledgeRequired != null)
            {
                item.IsAcknowledgeRequired = (bool)isAcknowledgeRequired;
                exprBuilder.Add(item, x => x.IsAcknowledgeRequired);
            }

            if (isResponseRequired != null)
            {
                item.IsResponseRequired = (bool)isResponseRequired;
                exprBuilder.Add(item, x => x.IsResponseRequired);
            }

            return CreateRequest(repositoryId, exprBuilder);
        }

        /// <summary>
        /// RFI recipients always send both flags. A Responder gets true for both, and any other
        /// RFIRecipientType gets false for both. Unlike the transmittal path, one selector on the
        /// base Create lists every property.
        /// </summary>
        public OutgoingPackageRecipient CreateByRFI(string repositoryId, Guid rfiId, Guid projectLinkId, string recipientUri, string recipientEmail, ProjectParticipantRole recipientRole, string recipientRoleTitle, RFIRecipientType recipientType, string comment = null, string authenticationToken = null)
        {
            var item = new OutgoingPackageRecipient()
            {
                RFI = new OutgoingRFI() { Id = rfiId },
                ProjectLink = new ProjectLink() { Id = projectLinkId },
                RecipientUri = recipientUri,
                RecipientEmail = recipientEmail,
                RecipientRole = recipientRole,
                RecipientRoleTitle = recipientRoleTitle,
                Comment = comment,
                IsAcknowledgeRequired = recipientType == RFIRecipientType.Responder,
                IsResponseRequired = recipientType == RFIRecipientType.Responder,
            };

            return Create(repositoryId, item, x => new { x.RFI, x.ProjectLink, x.RecipientUri, x.RecipientEmail, x.RecipientRole, x.RecipientRoleTitle, x.Comment, x.IsAcknowledgeRequired, x.IsResponseRequired }, authenticationToken);
        }

        /// <summary>
        /// Builds the same item as CreateByRFI. Unlike the other Request methods, it calls
        /// m_client.CreateRequest directly instead of the class's CreateRequest with a builder.
        /// </summary>
        public ICreateRequestMessage<OutgoingPackageRecipient> CreateByRfiRequest(string repositoryId, Guid rfiId, Guid projectLinkId, string recipientUri, string recipientEmail, ProjectParticipantRole recipientRole, string recipientRoleTitle, RFIRecipientType recipientType, string comment = null)
        {
            var item = new OutgoingPackageRecipient()
            {
                RFI = new OutgoingRFI() { Id = rfiId },
                ProjectLink = new ProjectLink() { Id = projectLinkId },
                RecipientUri = recipientUri,
                RecipientEmail = recipientEmail,
                RecipientRole = recipientRole,
                RecipientRoleTitle = recipientRoleTitle,
                Comment = comment,
                IsAcknowledgeRequired = recipientType == RFIRecipientType.Responder,
                IsResponseRequired = recipientType == RFIRecipientType.Responder,
            };

            return m_client.CreateRequest(item, x => new { x.RFI, x.ProjectLink, x.RecipientUri, x.RecipientEmail, x.RecipientRole, x.RecipientRoleTitle, x.Comment, x.IsAcknowledgeRequired, x.IsResponseRequired }, repositoryId);
        }

        /// <summary>
        /// Shared by both invite-based transmittal methods, so the direct and the request variant
        /// send the same properties: Transmittal, ProjectLinkInvite and Comment, plus any non-null
        /// flag. No recipient URI, email or role is set on this path.
        /// </summary>
        private IExpressionBuilder<OutgoingPackageRecipient> CreateByTransmittalByInviteExpression(Guid transmittalId, Guid inviteId, bool? isAcknowledgeRequired = null, bool? isResponseRequired = null, string comment = null)
        {
            var exprBuilder = m_client.CreateExpressionBuilder<OutgoingPackageRecipient>();

            var item = new OutgoingPackageRecipient()
            {
                Transmittal = new OutgoingPackage() { Id = transmittalId },
                ProjectLinkInvite = new ProjectLinkInvite() { Id = inviteId },
                Comment = comment,
            };
            // Comment is sent even when it is null, just as in the project link variant.
            exprBuilder.Add(item, x => new { x.Transmittal, x.ProjectLinkInvite, x.Comment });

            if (isAcknowledgeRequired != null)
            {
                item.IsAcknowledgeRequired = (bool)isAcknowledgeRequired;
                exprBuilder.Add(item, x => x.IsAcknowledgeRequired);
            }

            if (isResponseRequired != null)
            {
                item.IsResponseRequired = (bool)isResponseRequired;
                exprBuilder.Add(item, x => x.IsResponseRequired);
            }
            return exprBuilder;
        }

        /// <summary>
        /// Runs Create on the shared builder; null flags stay out of the request.
        /// </summary>
        public OutgoingPackageRecipient CreateByTransmittalByInvite(string repositoryId, Guid transmittalId, Guid inviteId, bool? isAcknowledgeRequired = null, bool? isResponseRequired = null, string comment = null, string authenticationToken = null)
        {
            var exprBuilder = CreateByTransmittalByInviteExpression(transmittalId, inviteId, isAcknowledgeRequired, isResponseRequired, comment);

            return Create(repositoryId, exprBuilder, authenticationToken);
        }

        /// <summary>
        /// Returns the request message for the same builder instead of running Create.
        /// </summary>
        public ICreateRequestMessage<OutgoingPackageRecipient> CreateByTransmittalByInviteRequest(string repositoryId, Guid transmittalId, Guid inviteId, bool? isAcknowledgeRequired = null, bool? isResponseRequired = null, string comment = null)
        {
            var exprBuilder = CreateByTransmittalByInviteExpression(transmittalId, inviteId, isAcknowledgeRequired, isResponseRequired, comment);

            return CreateRequest(repositoryId, exprBuilder);
        }

        /// <summary>
        /// Shared by both invite-based RFI methods. The flags follow the same Responder rule as
        /// CreateByRFI and are always included.
        /// </summary>
        private IExpressionBuilder<OutgoingPackageRecipient> CreateByRfiByInviteExpression(Guid rfiId, Guid inviteId, RFIRecipientType recipientType, string comment = null)
        {
            var exprBuilder = m_client.CreateExpressionBuilder<OutgoingPackageRecipient>();

            var item = new OutgoingPackageRecipient()
            {
                RFI = new OutgoingRFI() { Id = rfiId },
                ProjectLinkInvite = new ProjectLinkInvite() { Id = inviteId },
                Comment = comment,
                IsAcknowledgeRequired = recipientType == RFIRecipientType.Responder,
                IsResponseRequired = recipientType == RFIRecipientType.Responder,
            };

            // All five properties go in one Add, because none of them is optional on this path.
            exprBuilder.Add(item, x => new { x.RFI, x.ProjectLinkInvite, x.Comment, x.IsAcknowledgeRequired, x.IsResponseRequired });

            return exprBuilder;
        }

        /// <summary>
        /// Runs Create on the builder from CreateByRfiByInviteExpression and returns the created
        /// recipient.
        /// </summary>
        public OutgoingPackageRecipient CreateByRfiByInvite(string repositoryId, Guid rfiId, Guid inviteId, RFIRecipientType recipientType, string comment = null, string authenticationToken = null)
        {
            var exprBuilder = CreateByRfiByInviteExpression(rfiId, inviteId, recipientType, comment);

            return Create(repositoryId, exprBuilder, authenticationToken);
        }

        /// <summary>
        /// Returns the request message for the same builder, without running Create.
        /// </summary>
        public ICreateRequestMessage<OutgoingPackageRecipient> CreateByRfiByInviteRequest(string repositoryId, Guid rfiId, Guid inviteId, RFIRecipientType recipientType, string comment = null)
        {
            var exprBuilder = CreateByRfiByInviteExpression(rfiId, inviteId, recipientType, comment);

            return CreateRequest(repositoryId, exprBuilder);
        }
    }
}
