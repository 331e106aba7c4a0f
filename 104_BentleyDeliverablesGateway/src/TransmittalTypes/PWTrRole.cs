namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
	public class PWTrRole : InternalUserPermissions
	{
		/// <summary>
		/// Role Id
		/// </summary>
		public int Id;
	}
}
