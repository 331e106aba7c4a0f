namespace ProjectWise.Deliverables.Management.Client.Managed
{
	/// <summary>
	/// Extension methods for ILogContext.
	/// </summary>
	public static class LogContextHelper
	{
		/// <summary>
		/// Creates a scope using a Bentley Connect Project ID as context.
		/// </summary>
		/// <param name="context">Context containing this method.</param>
		/// <param name="scopeName">Scope name.</param>
		/// <param name="bentleyConnectKey">ID of Bentley Connect Project</param>
		public static ILogContext CreateProjectScope(this ILogContext context, string scopeName, string bentleyConnectKey)
		{
			return context.CreateScope("{0} ({1})", scopeName, bentleyConnectKey);
		}

		/// <summary>
		/// Creates a scope using a ProjectWise site ID as context.
		/// </summary>
		/// <param name="context">Context containing this method.</param>
		/// <param name="scopeName">Scope name.</param>
		/// <param name="projectId">ProjectWise site ID</param>
		public static ILogContext CreatePWProjectScope(this ILogContext context, string scopeName, int projectId)
		{
			return context.CreateScope("{0} ({1})", scopeName, projectId);
		}

		/// <summary>
		/// Creates a scope using a Transmittal ID as context.
		/// </summary>
		/// <param name="context">Context containing this method.</param>
		/// <param name="scopeName">Scope name.</param>
		/// <param name="transmittalUri">Transmittal ID</param>
		public static ILogContext CreateTransmittalScope(this ILogContext context, string scopeName, PackageId transmittalUri)
		{
			return context.CreateScope("{0} ({1})", scopeName, transmittalUri);
		}
	}
}
