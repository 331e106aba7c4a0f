namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
	using Bentley.Deliverables.Gateway.Helpers;

	/// <summary>
	/// Transmittal specif ProjectWise Participant
	/// </summary>
	public class PWTrParticipant : InternalUserPermissions
	{
		/// <summary>
		/// Type of the participant role
		/// </summary>
		public ProjectWiseParticipantType Type;

		/// <summary>
		/// Key of the participant
		/// </summary>
		public string Key;

		/// <summary>
		/// Name of the participant
		/// </summary>
		public string Name;

		/// <summary>
		/// Role description of the participant
		/// </summary>
		public string Role { get; set; }

		/// <summary>
		/// Original participant role (Before change)
		/// </summary>
		public string OriginalRole { get; set; }

		public InternalUserPermissions OriginalState { get; set; }

		/// <summary>
		/// Flag if the user is explicitly added
		/// </summary>
		public bool ExplicitlyAdded;
	}
}
