/*
 * Turns a stored attribute value into a collection of strings. Single-list and multi-select types
 * hold a JSON string array, which is deserialized. Null input, other data types and malformed JSON
 * all give an empty array.
 */
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.Gateway.Model.Properties
{
    public static class PropertyConverter
    {
        public static System.Collections.Generic.ICollection<string> ParsePropertyValues(string value, AttributeDataType dataType)
        {
            if (value == null)
            {
                return Array.Empty<string>();
            }

            ICollection<string> valuesList = null;
            if (dataType == AttributeDataType.SingleList ||
                dataType == AttributeDataType.DependentSingleList ||
                dataType == AttributeDataType.MultiSelect30 ||
                dataType == AttributeDataType.MultiSelect100 ||
                dataType == AttributeDataType.MultiSelect500 ||
                dataType == AttributeDataType.DependentMultiSelect30)
            {
                try
                {
                    // A value like ["a","b"] gives two entries.
                    valuesList = JsonConvert.DeserializeObject<ICollection<string>>(value);
                }
                catch (JsonException)
                {
                    valuesList = Array.Empty<string>();
                }
            }
            else
            {
                valuesList = Array.Empty<string>();
            }

            return valuesList;
        }
    }
}
