using System;

namespace ConnectProjectsIntegration.Ui
{
	/// <summary>
	/// Interface for the integration
	/// </summary>
	public interface IBentleyConnectAssociate
	{
		/// <summary>
		/// CONNECT project id
		/// </summary>
		Guid? ConnectProjectId { get; set; }	

		/// <summary>
		/// Update any modified information using information from UI
		/// </summary>
		bool CommitChanges();

		/// <summary>
		/// Discard changes made by user
		/// </summary>
		void RevertChanges();
	}
}
