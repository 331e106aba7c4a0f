namespace Bentley.Connect.Cloud.Interface
{
    /// <summary>
    /// <para>Defines the type of repository</para>
    /// </summary>
    public enum RepositoryType
    {
        /// <summary>
        /// Personal share repository
        /// </summary>
        PersonalShare = 0,

        /// <summary>
        /// Project share repository
        /// </summary>
        ProjectShare = 1,

        /// <summary>
        /// Future repository
        /// </summary>
        Future = 2
    }
}
