namespace Bentley.Deliverables.Common
{
    internal class EnvironmentInfo
    {
        public EnvironmentInfo(int id)
        {
            Id = id;
        }

        /// <summary>    Gets the identifier. </summary>
        ///
        /// <value>    The identifier. </value>
        public int Id { get; }

        /// <summary>    Gets or sets the identifier of the table. </summary>
        ///
        /// <value>    The identifier of the table. </value>
        public int TableId { get; set; }

        /// <summary>    Gets or sets the create attributes. </summary>
        ///
        /// <value>    The create attributes. </value>
        public bool CreateAttributes { get; set; }
    }
}
