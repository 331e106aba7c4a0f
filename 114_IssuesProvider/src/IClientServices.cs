namespace IssuesProvider
{
    /// <summary>
    /// What the host hands to IrsClient.Initialise: message logging and box, and the user session.
    /// </summary>
    public interface IClientServices : IMessageProvider, ISessionProvider
    {
    }
}
