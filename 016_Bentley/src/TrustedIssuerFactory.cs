namespace Bentley
{
	/// <summary>
	/// Default implementation of <see cref="ITrustedIssuerFactory"/>.
	/// </summary>
	internal class TrustedIssuerFactory : ITrustedIssuerFactory
	{
		/// <summary>
		/// <para>Implementation of <see cref="ITrustedIssuerFactory.CreateTrustedIssuer"/>.</para>
		/// </summary>
		public virtual ITrustedIssuer CreateTrustedIssuer()
		{
			return new TrustedIssuer();
		}
	}
}
