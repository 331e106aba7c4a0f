namespace Bentley
{
	/// <summary>
	/// IMS implementation of <see cref="ITrustedIssuerFactory"/>.
	/// </summary>
	internal class ImsTrustedIssuerFactory : ITrustedIssuerFactory
	{
		/// <summary>
		/// <para>Implementation of <see cref="ITrustedIssuerFactory.CreateTrustedIssuer"/>.</para>
		/// </summary>
		public virtual ITrustedIssuer CreateTrustedIssuer()
		{
			return new ImsTrustedIssuer();
		}
	}
}
