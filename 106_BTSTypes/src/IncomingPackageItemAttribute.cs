/*
 * Holds one item attribute value as a string together with its declared data type, under short
 * JSON keys. The value is converted to a typed result on demand.
 */
using System;
using System.Globalization;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;

namespace BTSTypes
{
    public class IncomingPackageItemAttribute
    {
        [JsonProperty("s")]
        public int SequenceNumber { get; set;}

        [JsonProperty("d")]
        public AttributeDataType DataType { get; set;}

        [JsonProperty("v")]
        public string Value { get; set;}

        /// <summary>
        /// T must match DataType exactly: PickList or String needs string, Integer needs int,
        /// Double needs double, Boolean needs bool, and DateTime needs DateTime. Any other pairing
        /// throws InvalidCastException. Parsing uses the invariant culture, so a Value of "2.5"
        /// with Double returns 2.5 on any locale, and a string that does not parse makes Convert
        /// throw.
        /// </summary>
        public T GetValue<T>()
        {
            var valueType = typeof (T);

            // None throws a plain Exception before the switch, which keeps it separate from the
            // InvalidCastException thrown for a type mismatch.
            if (DataType == AttributeDataType.None)
            {
                throw new Exception("Cant read attribute data type");
            }

            switch (DataType)
            {
                case AttributeDataType.PickList:
                case AttributeDataType.String:
                    if (valueType != typeof (string))
                    {
                        throw new InvalidCastException();
                    }
                    // Boxing through object lets the generic return compile. The cast succeeds
                    // because T was just checked to be string.
                    return (T) ((object) (Value));

                case AttributeDataType.Integer:
                    if (valueType != typeof (int))
                    {
                        throw new InvalidCastException();
                    }
                    // A Value of "42" returns 42. A null Value returns 0, because Convert.ToInt32
                    // maps a null string to zero.
                    return (T)((object)(Convert.ToInt32(Value, CultureInfo.InvariantCulture)));
                case AttributeDataType.Double:
                    if (valueType != typeof(double))
                    {
                        throw new InvalidCastException();
                    }
                    return (T)((object)Convert.ToDouble(Value, CultureInfo.InvariantCulture));
                case AttributeDataType.Boolean:
                    if (valueType != typeof(bool))
                    {
                        throw new InvalidCastException();
                    }
                    return (T)((object)Convert.ToBoolean(Value, CultureInfo.InvariantCulture));
                case AttributeDataType.DateTime:
                    if (valueType != typeof(DateTime))
                    {
                        throw new InvalidCastException();
                    }
                    return (T)((object)Convert.ToDateTime(Value, CultureInfo.InvariantCulture));

                // Reached for any data type value not listed above.
                default:
                    throw new InvalidCastException();
            }
        }
    }
}
