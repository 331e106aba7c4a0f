using System;
using System.Collections.Generic;
using System.Linq;

using BTSTypes;
using BTSTypes.Operation.GetIncomingPackage;
using BTSTypes.Operation.GetOutgoingPackage;

using IncomingRecipientInfo = BTSTypes.Operation.GetIncomingPackage.IncomingRecipientInfo;
using OutgoingRecipientInfo = BTSTypes.Operation.GetDraft.OutgoingRecipientInfo;
using PackageItemAttributeTemplateInfo = BTSTypes.Operation.GetIncomingPackage.PackageItemAttributeTemplateInfo;
using Operation_Attribute = BTSTypes.Operation.GetIncomingPackage.Attribute;
using OutgoingPackageInfo = BTSTypes.Operation.GetOutgoingPackage.OutgoingPackageInfo;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    /// <summary>
    /// Transmittal Purpose response info for Outgoing or Incoming Transmittal
    /// </summary>
    public class TransmittalPurpose
    {
        /// <summary>
        /// Gets or sets the id.
        /// </summary>
        /// <value>The id of the purpose template.</value>
        public Guid Id;
        /// <summary>
        /// Gets or sets the eb URI.
        /// </summary>
        /// <value>The EB URI of the package template.</value>
        public string EBUri;
        /// <summary>
        /// Gets or sets the name.
        /// </summary>
        /// <value>The name.</value>
        public string Name;
        /// <summary>
        /// Gets or sets a value indicating whether this instance is ack required.
        /// </summary>
        /// <value><c>true</c> if this instance is ack required; otherwise, <c>false</c>.</value>
        public bool IsAckRequired;
        /// <summary>
        /// Gets or sets a value indicating whether this instance is response required.
        /// </summary>
        /// <value>
        /// 	<c>true</c> if this instance is response required; otherwise, <c>false</c>.
        /// </value>
        public bool IsResponseRequired;
        /// <summary>
        /// Gets or sets a value indicating whether this instance is confidential.
        /// </summary>
        /// <value>
        /// 	<c>true</c> if this instance is confidential; otherwise, <c>false</c>.
        /// </value>
        public bool IsConfidential;
        /// <summary>
        /// Gets or sets the responses.
        /// </summary>
        /// <value>The responses.</value>
        public TransmittalResponse[] Responses;

        /// <summary>
        /// Initializes a new instance of the <see cref="TransmittalPurpose"/> class.
        /// </summary>
        public TransmittalPurpose()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="TransmittalPurpose"/> class.
        /// </summary>
        /// <param name="package">The package.</param>
        public TransmittalPurpose(IncomingPackageInfo package)
        {
            Id = Guid.Empty;
            EBUri = null;
            Name = package.PurposeName;
            IsAckRequired = package.Recipients.Any(r => r.IsAcknowledgeRequired);
            IsResponseRequired = package.Recipients.Any(r => r.IsResponseRequired);
            Responses = package.PossibleResponses.OrderBy(r => r.SequenceNumber).Select(r =>
                new TransmittalResponse
                {
                    Id = r.Id,
                    EBUri = null,
                    Name = r.Name,
                    Type = r.Type.ToPWResponseType(),
                    SequenceNumber = r.SequenceNumber
                }).ToArray();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="TransmittalPurpose"/> class.
        /// </summary>
        /// <param name="package">The package.</param>
        public TransmittalPurpose(OutgoingPackageInfo package)
        {
            Id = Guid.Empty;
            EBUri = null;
            Name = package.PurposeName;
            IsAckRequired = package.IsAcknowledgeRequired;
            IsResponseRequired = package.IsResponseRequired;
            Responses = package.PossibleResponses.OrderBy(r => r.SequenceNumber).Select(r =>
                new TransmittalResponse
                {
                    Id = r.Id,
                    EBUri = null,
                    Name = r.Name,
                    Type = r.Type.ToPWResponseType(),
                    SequenceNumber = r.SequenceNumber
                }).ToArray();
        }

        internal TransmittalPurpose(BTSTypes.OutgoingPackage package)
        {
            IEnumerable<BTSTypes.PurposeResponse> responses = (package.IssuedDate.HasValue || package.PurposeTemplate == null) ? package.PossibleResponses.Select(x => x) :
                            package.PurposeTemplate.Responses.Select<BTSTypes.ProjectPurposeResponse, BTSTypes.PurposeResponse>(x => x);

            Id = package.PurposeTemplate != null ? package.PurposeTemplate.Id : Guid.Empty;
            EBUri = null;
            Name = ((package.PurposeTemplate != null) && !string.IsNullOrEmpty(package.PurposeTemplate.Name)) ? package.PurposeTemplate.Name : package.PurposeName;
            IsAckRequired = package.IsAcknowledgeRequired;
            IsResponseRequired = package.IsResponseRequired;
            Responses = responses.OrderBy(r => r.SequenceNumber).Select(r =>
                new TransmittalResponse
                {
                    Id = r.Id,
                    EBUri = null,
                    Name = r.Name,
                    Type = r.Type.ToPWResponseType(),
                    SequenceNumber = r.SequenceNumber
                }).ToArray();
        }
    }
}
