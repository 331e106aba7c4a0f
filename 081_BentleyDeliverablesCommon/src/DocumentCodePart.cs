namespace Bentley.Deliverables.Common
{
    /// <summary>
    /// Utilityclass containing Code Parts to create Document Codes
    /// 
    /// ProjectKeys are from PW.
    /// </summary>
    ///
    /// <example>
    /// <code>
    /// [
    ///     {
    ///         "id": 1,
    ///         "projectId": 1406,
    ///         "mandatory": false,
    ///         "type": "label",
    ///         "value": "-",
    ///         "order": 1
    ///     },
    ///     {
    ///         "id": 2,
    ///         "projectId": 1406,
    ///         "mandatory": true,
    ///         "type": "attribute",
    ///         "value": "LOCATION_CODE",
    ///         "order": 2
    ///     }
    /// ]
    /// </code>
    /// </example>
    internal class DocumentCodePart
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="DocumentCodePart"/> class.
        /// </summary>
        ///
        /// <param name="id">   The identifier. </param>
        public DocumentCodePart(int id)
        {
            ColumnId = id;
        }

        /// <summary>
        /// Gets the identifier of the column.
        /// </summary>
        ///
        /// <value>    The identifier of the column. </value>
        public int ColumnId { get; }
    }
}
