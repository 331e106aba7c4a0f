namespace Bentley.CONNECT.Analytics.UploadClient
{
    /// <summary>
    /// Source of security tokens for a service realm.
    /// </summary>
    public interface ISecurityTokenProvider
    {
        /// <summary>
        /// Returns a token header for the given service realm.
        /// </summary>
        ITokenHeader GetServiceSecurityToken(string serviceRealm);

        /// <summary>
        /// Tells the provider that a token it gave was refused by the service.
        /// </summary>
        void TakeNoteOfSuspectedToken(string serviceRealm, ITokenHeader suspectedToken);
    }
}
