namespace PwdiProject
{
    /// <summary>
    /// Represents a repository.
    /// </summary>
    public class Repository
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="Repository"/> class.
        /// </summary>
        public Repository()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Repository"/> class.
        /// </summary>
        /// <param name="source">The source.</param>
        internal Repository(string source)
        {
            this.FromString(source);
        }

        /// <summary>
        /// Gets or sets the repository id.
        /// </summary>
        public string RepositoryId { get; set; }

        /// <summary>
        /// Gets or sets the repository type.
        /// </summary>
        public RepositoryType RepositoryType { get; set; }

        /// <summary>
        /// Serializes the repository to a string.
        /// </summary>
        /// <returns>Returns the serialized repository as a string.</returns>
        public string ToString()
        {
            return string.Format("{0}|{1}", this.RepositoryId, (int)this.RepositoryType);
        }

        /// <summary>
        /// Initialzes the repository from a string.
        /// </summary>
        /// <param name="str">The string</param>
        public void FromString(string str)
        {
            string[] parts = str.Split('|');

            this.RepositoryId = parts[0];
            this.RepositoryType = (RepositoryType)int.Parse(parts[1]);
        }
    }
}
