namespace DmsApi
{
    /// <summary>
    /// Environment (attribute set) of the DMS
    /// </summary>
    public class Environment
    {
        public int Id { get; set; }

        public string Name { get; set; }

        public string Description { get; set; }
    }

    /// <summary>
    /// Attribute of an environment, with its value on a document
    /// </summary>
    public class EnvironmentAttribute
    {
        public string Name { get; set; }

        public string DisplayName { get; set; }

        public string Description { get; set; }

        /// <summary>
        /// Type of the attribute's value
        /// </summary>
        public System.Type Type { get; set; }

        public object Value { get; set; }
    }
}
