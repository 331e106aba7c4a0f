namespace Bentley.Deliverables.Storage
{
    /// <summary>
    /// Utility class for ProjectWise folders.
    /// </summary>
    public sealed partial class ProjectWiseFolder
    {
        // not to be instantiated
        private ProjectWiseFolder()
        {
        }
    }
}
