namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils
{
    /// <summary>
    /// Stores information about a single database column.
    /// </summary>
    public class DbColumnInfo
    {
        /// <summary>
        /// Gets or sets the column's name.
        /// </summary>
        /// <value>
        /// The column's name.
        /// </value>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the column's data type.
        /// </summary>
        /// <value>
        /// The column's data type.
        /// </value>
        public string DataType { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this column's value can be set to a SQL NULL.
        /// </summary>
        /// <value>
        /// True when this column is nullable.
        /// </value>
        public bool IsNullable { get; set; }
    }
}
