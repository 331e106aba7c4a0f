using OutgoingRecipientInfo = BTSTypes.Operation.GetDraft.OutgoingRecipientInfo;
namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
	using BTSTypes;
	using System;
	using BTSTypes.Operation.GetOutgoingPackage;

	/// <summary>
	/// Transmittal specific recipient
	/// </summary>
	public class PWTrRecipient : IGuidObject
	{
		/// <summary>
		/// Gets or sets person info for the current recipient
		/// </summary>
		public PWTrExternalPerson Person;

		/// <summary>
		/// Flag indicating whether user is required to submit acknowledgment
		/// </summary>
		public bool NeedsToAcknowledge;

		/// <summary>
		/// Flag indicating whether user is required to submit a response
		/// </summary>
		public bool NeedsToRespond;

		/// <summary>
		/// Flag indicating whether recipient is advisory user
		/// </summary>
		public bool IsAdvisory;

		/// <summary>
		/// Flag indicating whether recipient is delegate
		/// </summary>
		public bool IsDelegate;

		/// <summary>
		/// Flag indicating whether recipient is standard user
		/// </summary>
		public bool IsStandardRecipient;

		/// <summary>
		/// Flag indicating whether user has already responded
		/// </summary>
		public bool HasResponded;

		/// <summary>
		/// Acknowledgment status of the user
		/// </summary>
		public PWAckStatus AckStatus;

		/// <summary>
		/// Date and time of the acknowledgment, should be NULL if not acknowledged yet
		/// </summary>
		public DateTime? AcknowledgedOn;

		/// <summary>
		/// Comment provided by the sending team member to a recipient.
		/// </summary>
		public string Comment;

		/// <summary>
		/// Flag indicating whether recipient is from DxM.
		/// </summary>
		public bool IsFromDxM;

		/// <summary>
		/// Id of the delegate who already responded on behalf of reciepient who's delegate
		/// </summary>
		public Guid? DelegatedToId;

		/// <summary>
		/// Gets or sets Id of the participant
		/// </summary>
		public Guid Id { get; set; }

		/// <summary>
		/// Gets or sets Uri of the participant
		/// </summary>
		public string Uri { get; set; }

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrRecipient"/> class.
		/// </summary>
		public PWTrRecipient()
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrRecipient"/> class based on outgoing recipient info gathered from DB.
		/// </summary>
		/// <param name="recipient">Outgoing recipient info.</param>
		public PWTrRecipient(OutgoingRecipientInfo recipient)
		{
			this.Id = recipient.Id;
			this.Uri = null;
			this.NeedsToAcknowledge = recipient.IsAcknowledgeRequired;
			this.NeedsToRespond = recipient.IsResponseRequired;
			this.IsAdvisory = false;
			this.IsDelegate = false;
			this.IsStandardRecipient = true;
			this.Comment = recipient.Comment;
			this.AckStatus = recipient.RejectedDate != null
				? PWAckStatus.Rejected
				: recipient.AcknowledgedDate != null
					? PWAckStatus.Acknowledged
					: PWAckStatus.None;
			this.AcknowledgedOn = recipient.AcknowledgedDate;
			this.IsFromDxM = recipient.FromDxM;
			this.Person = new PWTrExternalPerson(recipient);
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrRecipient"/> class.
		/// </summary>
		/// <param name="recipient">Outgoing recipient DB object.</param>
		public PWTrRecipient(OutgoingPackageRecipient recipient)
		{
			this.Id = recipient.Id;
			this.Uri = recipient.RecipientUri;
			this.NeedsToAcknowledge = recipient.IsAcknowledgeRequired;
			this.NeedsToRespond = recipient.IsResponseRequired;
			this.IsAdvisory = false;
			this.IsDelegate = false;
			this.IsStandardRecipient = true;
			this.Comment = recipient.Comment;
			this.AckStatus = recipient.RejectedDate != null
				? PWAckStatus.Rejected
				: recipient.AcknowledgedDate != null
					? PWAckStatus.Acknowledged
					: PWAckStatus.None;
			this.AcknowledgedOn = recipient.AcknowledgedDate;
			this.IsFromDxM = recipient.FromDxM;
			this.Person = new PWTrExternalPerson(recipient);
		}
	}
}
