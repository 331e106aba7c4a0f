/*
 * Turns a stored attribute value into a collection of strings according to its data type. Only the
 * list-of-strings family of types is parsed, as a JSON array of strings. Every other listed type,
 * and any type not listed, yields an empty array, as does a null value.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;



namespace ProjectWise.Deliverables.Management.Client.Managed
{

    public static class PropertyConverter
    {
        /// <summary>
        /// A JSON value such as ["a","b"] with LIST_OF_STRINGS gives a collection holding "a" and
        /// "b", while "abc" with String gives an empty array. The JSON text null deserializes to
        /// null and is returned as is.
        /// </summary>
        public static ICollection<string> ParsePropertyValues(string value, AttributeDataType dataType)
        {
            if (value == null)
                return new string[0];

            ICollection<string> result = null;
            switch (dataType)
            {
                case AttributeDataType.LIST_OF_STRINGS:
                case AttributeDataType.HYPERLINK_IN_LIST_OF_STRINGS:
                case AttributeDataType.PROJECTWISE_DOCUMENT_LINK_IN_LIST_OF_STRINGS:
                case AttributeDataType.PROJECTWISE_DOCUMENT_LINK_IN_HIDDEN_LIST_OF_STRINGS:
                case AttributeDataType.PRESENTATION_LINK_IN_LIST_OF_STRINGS:
                case AttributeDataType.PRESENTATION_LINK_IN_HIDDEN_LIST_OF_STRINGS:
                    // Text that is not a JSON array, such as plain abc, raises a JsonException
                    // subtype and becomes an empty array instead of propagating to the caller.
                    try
                    {
                        result = JsonConvert.DeserializeObject<ICollection<string>>(value);
                    }
                    catch (JsonException)
                    {
                        result = new string[0];
                    }
                    break;
                // Single-valued and other types are not split here; they all fall through to the
                // empty result of the default branch.
                case AttributeDataType.String:
                case AttributeDataType.HYPERLINK:
                case AttributeDataType.PROJECTWISE_DOCUMENT_LINK:
                case AttributeDataType.PROJECTWISE_DOCUMENT_LINK_NONOBJECT:     // removed, returns empty result for now
                case AttributeDataType.PROJECTWISE_DOCUMENT_LINK_NONOBJECT_ID:  // removed, returns empty result for now
                case AttributeDataType.HIDDEN_STRING:
                case AttributeDataType.BOOLEAN:
                case AttributeDataType.INTEGER:
                case AttributeDataType.FLOAT:
                case AttributeDataType.SINGLE_INSTANCE_ELEMENT_SELECT:
                case AttributeDataType.SINGLE_INSTANCE_ELEMENT_SELECT_USE_KEY:
                case AttributeDataType.MULTI_INSTANCE_ELEMENT_SELECT:
                case AttributeDataType.MULTI_INSTANCE_ELEMENT_SELECT_USE_KEY:
                case AttributeDataType.TIMESTAMP:
                case AttributeDataType.TIMESTAMP_UTC:
                case AttributeDataType.UNIQUE_ID:
                case AttributeDataType.TWO_LEVEL_SELECT_LIST:
                case AttributeDataType.ADVANCED_SELECT_LIST:
                case AttributeDataType.GEOGRAPHIC_INFORMATION_LINK:
                case AttributeDataType.GEOGRAPHIC_INFORMATION_LINK_IN_LIST_OF_STRINGS:
                case AttributeDataType.RECOMMENDATION_LINK_IN_HIDDEN_LIST_OF_STRINGS:
                case AttributeDataType.ALL:
                default:
                    result = new string[0];
                    break;
            }
            return result;
        }
    }
}
