using System;

namespace Bentley.Deliverables.Common
{
    /// <summary>    PW Attribute.</summary>
    ///
    /// <example>
    /// <code>
    /// {
    ///     "value": [
    ///         {
    ///             "definitionId": 1528,
    ///             "name": "LOCATION_CODE",
    ///             "instanceId": 10177,
    ///             "hidden": false,
    ///             "hasLookup": true,
    ///             "values": [
    ///                 {
    ///                     "id": "1",
    ///                     "text": "NORTH_FIELD"
    ///                 },
    ///                 {
    ///                     "id": "2",
    ///                     "text": "SOUTH_FIELD"
    ///                 }
    ///             ],
    ///             "lookupTable": {
    ///                 "instanceId": 10179,
    ///                 "isTransient": false
    ///             },
    ///             "dependents": [
    ///                 {
    ///                     "definitionId": 1532,
    ///                     "name": "AREA_CODE",
    ///                     "instanceId": 10183,
    ///                     "hidden": false,
    ///                     "hasLookup": true,
    ///                     "values": [
    ///                         {
    ///                             "id": "1",
    ///                             "text": "NORTH_FIELD"
    ///                         },
    ///                         {
    ///                             "id": "3",
    ///                             "text": "EAST_FIELD"
    ///                         }
    ///                     ],
    ///                     "lookupTable": {
    ///                         "instanceId": 10185,
    ///                         "isTransient": false
    ///                     },
    ///                     "lookupTableRel": {
    ///                         "instanceId": 10189,
    ///                         "isTransient": false
    ///                     },
    ///                     "dependents": []
    ///                 }
    ///             ]
    ///         }
    ///     ]
    /// }
    /// </code>
    /// </example>
    internal class ProjectWiseAttribute
    {
        public ProjectWiseAttribute(int id)
        {
            ColumnId = id;
        }

        /// <summary>    Gets the identifier of the column. </summary>
        ///
        /// <value>    The identifier of the column. </value>
        public int ColumnId { get; }
        public bool IsDate { get; set; }
        public bool IsRequired { get; set; }
    }
}
