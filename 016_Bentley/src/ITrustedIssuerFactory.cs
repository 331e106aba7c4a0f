namespace Bentley
{
	/// <summary>
	/// Provides new instances of <see cref="ITrustedIssuer"/> implementations.
	/// </summary>
	public interface ITrustedIssuerFactory
	{
		/// <summary>
		/// Returns a new instance of <see cref="ITrustedIssuer"/>.
		/// </summary>
		ITrustedIssuer CreateTrustedIssuer();
		
	}
}
