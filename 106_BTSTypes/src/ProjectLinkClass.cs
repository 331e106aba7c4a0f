using WSGSharp;

namespace BTSTypes
{
    /// <summary>
    /// ProjectLink class.
    /// </summary>
    public class ProjectLinkClass : Class<ProjectLink>, IProjectLinkClass
    {
        /// <summary>
        /// Construct an instance of ProjectLink class.
        /// </summary>
        public ProjectLinkClass(Client client, string className) : base(client, className)
        {
        }
    }
}
