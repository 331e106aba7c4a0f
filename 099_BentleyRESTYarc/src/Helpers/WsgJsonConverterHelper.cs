/*
 * Converts between entity objects and the "properties" object of a WSG instance, using
 * TypeRegistry to decide which members take part. Writing emits one entry for each serializable
 * property that has a non-null value. Reading builds a fresh instance and fills every
 * deserializable property from the key of the same name.
 */
using System;
using Bentley.REST.Yarc.Interfaces;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Bentley.REST.Yarc.Helpers
{
    internal class WsgJsonConverterHelper : IWsgJsonConverterHelper
    {
        public void SerializeProperties(JsonWriter writer, Type objectType, object toSerialize, ITypeRegistry typeRegistry)
        {
            writer.WritePropertyName("properties");

            writer.WriteStartObject();

            var serializableProps = typeRegistry.GetSerializableProperties(objectType);

            foreach (var prop in serializableProps)
            {
                var value = prop.GetValue(toSerialize);
                if (value == null)
                {
                    // Null properties are omitted from the written object, so the server receives
                    // no entry for them.
                    continue;
                }

                // This marker value is written as an explicit null
                if (value as string == "4af0b4fc-2fdb-4ba7-8c65-974dd86d5f8ff3a80c33-f42a-49cd-bdfb-0f8964e1b8a3")
                {
                    // Unlike a real null, this keeps going: the name is still written below, so
                    // the server receives an explicit JSON null.
                    value = null;
                }

                writer.WritePropertyName(prop.Name);

                writer.WriteValue(value);
            }

            writer.WriteEndObject();
        }

        public object DeserializeProperties(JToken propertiesToken, Type objectType, ITypeRegistry typeRegistry)
        {
            // objectType needs a public parameterless constructor.
            var instance = Activator.CreateInstance(objectType);

            var dprops = typeRegistry.GetDeSerializableProperties(objectType);

            foreach (var prop in dprops)
            {
                // A key absent from the token gives null through the null-conditional, and that
                // null is still passed to SetValue rather than skipped.
                prop.SetValue(
                    instance,
                    propertiesToken[prop.Name]?.ToObject(
                        prop.PropertyType,
                        new JsonSerializer()
                        {
                            NullValueHandling = NullValueHandling.Ignore
                        }));
            }

            return instance;
        }
    }
}
