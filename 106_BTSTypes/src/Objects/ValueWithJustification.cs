/*
 * Pairs a string value with its justification, serialized by Newtonsoft.Json under the lowercase
 * names value and justification.
 */
using Newtonsoft.Json;

namespace BTSTypes.Objects
{
    public class ValueWithJustification
    {
        [JsonProperty(PropertyName = "justification")]
        public string Justification { get; set; }

        [JsonProperty(PropertyName = "value")]
        public string Value { get; set; }
    }

}
