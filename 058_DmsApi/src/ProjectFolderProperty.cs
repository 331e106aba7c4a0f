namespace DmsApi
{
    /// <summary>
    /// Property of a project folder
    /// </summary>
    public class ProjectFolderProperty
    {
        public string Name { get; set; }

        public string DisplayName { get; set; }

        public string Value { get; set; }
    }
}
