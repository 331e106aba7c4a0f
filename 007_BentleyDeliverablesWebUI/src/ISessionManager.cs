namespace Bentley.Deliverables.WebUI
{
    public interface ISessionManager
    {
        /// <summary>
        /// Activates the current PW session for the active project.
        /// </summary>
        ISession Activate();
    }
}
