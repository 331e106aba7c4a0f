using System;
using BTSTypes.Operation.GetIncomingPackage;
using BTSTypes.Operation.GetOutgoingPackage;
using System.Linq;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    /// <summary>
    /// Transmittal purpose
    /// </summary>
    public class TransmittalPurpose
    {
        /// <summary>
        /// Transmittal purpose ID
        /// </summary>
        public Guid Id;

        /// <summary>
        /// ProjectWise EnterpriseBridge URI of this transmit purpose
        /// </summary>
        public string EBUri;

        /// <summary>
        /// Name of the transmittal purpose
        /// </summary>
        public string Name;

        /// <summary>
        /// Are recipients supposed to acknowledge this incoming transmission
        /// </summary>
        public bool IsAckRequired;

        /// <summary>
        /// Are recipients supposed to pick a response preceding this transmittal
        /// </summary>
        public bool IsResponseRequired;

        /// <summary>
        /// Are non-recipient users not allowed to view this incoming transmittal
        /// </summary>
        public bool IsConfidential;

        /// <summary>
        /// Possible responses to the transmittal
        /// </summary>
        public TransmittalResponse[] Responses;

        /// <summary>
        /// Default constructor
        /// </summary>
        public TransmittalPurpose()
        {
        }

        /// <summary>
        /// Constructor based on incoming package info
        /// </summary>
        public TransmittalPurpose(IncomingPackageInfo package)
        {
            Id = Guid.Empty;
            EBUri = null;

            Name = package.PurposeName;
            IsAckRequired = package.Recipients.Any(r => r.IsAcknowledgeRequired);
            IsResponseRequired = package.Recipients.Any(r => r.IsResponseRequired);
            Responses = package.PossibleResponses.OrderBy(r => r.SequenceNumber).Select(r => new TransmittalResponse { Id = r.Id, EBUri = null, Name = r.Name, Type = TransmittalTypes.ResponseTypeExtensions.ToPWResponseType(r.Type), SequenceNumber = r.SequenceNumber}).ToArray();
        }

        /// <summary>
        /// Constructor based on outgoing package info
        /// </summary>
        public TransmittalPurpose(OutgoingPackageInfo package)
        {
            Id = Guid.Empty;
            EBUri = null;

            Name = package.PurposeName;
            IsAckRequired = package.IsAcknowledgeRequired;
            IsResponseRequired = package.IsResponseRequired;
            Responses = package.PossibleResponses.OrderBy(r => r.SequenceNumber).Select(r => new TransmittalResponse { Id = r.Id, EBUri = null, Name = r.Name, Type = TransmittalTypes.ResponseTypeExtensions.ToPWResponseType(r.Type), SequenceNumber = r.SequenceNumber }).ToArray();
        }

        internal TransmittalPurpose(BTSTypes.OutgoingPackage package)
        {
            var forcePurpose = package.IssuedDate.HasValue;

            var responses = !forcePurpose && package.PurposeTemplate != null
                ? package.PurposeTemplate.Responses.Select(x => (BTSTypes.PurposeResponse)x)
                : package.PossibleResponses.Select(x => (BTSTypes.PurposeResponse)x);

            Id = package.PurposeTemplate == null ? Guid.Empty : package.PurposeTemplate.Id;
            EBUri = null;
            Name = package.PurposeTemplate != null && !string.IsNullOrEmpty(package.PurposeTemplate.Name) ? package.PurposeTemplate.Name : package.PurposeName;
            IsAckRequired = package.IsAcknowledgeRequired;
            IsResponseRequired = package.IsResponseRequired;
            Responses = responses.OrderBy(r => r.SequenceNumber).Select(r => new TransmittalResponse { Id = r.Id, EBUri = null, Name = r.Name, Type = TransmittalTypes.ResponseTypeExtensions.ToPWResponseType(r.Type), SequenceNumber = r.SequenceNumber }).ToArray();
        }
    }

    /// <summary>
    /// Transmittal response
    /// </summary>
    public class TransmittalResponse
    {
        /// <summary>
        /// Transmittal response ID
        /// </summary>
        public Guid Id;

        /// <summary>
        /// ProjectWise EnterpriseBridge URI of this transmit response
        /// </summary>
        public string EBUri;

        /// <summary>
        /// Name of the transmittal response
        /// </summary>
        public string Name;

        /// <summary>
        /// Type of the transmittal response
        /// </summary>
        public PWResponseType Type;

        /// <summary>
        /// Ordering
        /// </summary>
        public int SequenceNumber = -1;

        /// <summary>
        /// Default constructor
        /// </summary>
        public TransmittalResponse()
        {
        }
    }

    /// <summary>
    /// Parameters used for validation when creating transmittal
    /// </summary>
    public class ValidationParameter
    {
        /// <summary>
        /// Name of the parameter
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Maximum length of the parameter value
        /// </summary>
        public int MaxLength { get; set; }

        /// <summary>
        /// Minimum length of the parameter value
        /// </summary>
        public int MinLength { get; set; }

        /// <summary>
        /// Mandatory value or not
        /// </summary>
        public bool IsMandatory { get; set; }
    }
}
