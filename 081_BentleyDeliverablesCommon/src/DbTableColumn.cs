namespace Bentley.Deliverables.Common
{
    /// <summary>
    /// Unilityclass containing Database Table info.
    /// 
    /// ProjectKeys are from PW.
    /// </summary>
    ///
    /// <example>
    /// {
    ///     "value": [
    ///         {
    ///             "name": "AREA_CODE",
    ///             "isRequired": true,
    ///             "propertySetId": 1407,
    ///             "propertyType": 1,
    ///             "settings": {
    ///                 "description": "Maps to PW_WORKAREA#CODE",
    ///                 "maximumLength": 0,
    ///                 "precision": 20
    ///             }
    ///         }
    ///     ]
    /// }
    /// </example>
    internal class DbTableColumn
    {
        public DbTableColumn(int id)
        {
            ColumnId = id;
        }

        /// <summary>    Gets the identifier of the column. </summary>
        ///
        /// <value>    The identifier of the column. </value>
        public int ColumnId { get; }

        /// <summary>    Gets or sets the name. </summary>
        ///
        /// <value>    The name. </value>
        public string Name { get; set; }

        /// <summary>    Gets or sets the SQL type. </summary>
        ///
        /// <value>    The type of the SQL. </value>
        public ISqlType SqlType { get; set; }
    }
}
