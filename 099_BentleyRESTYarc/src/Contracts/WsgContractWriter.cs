/*
 * Writes entity change states and request options as JSON properties into an object the caller has
 * already opened. An instance is written as an instance object holding an optional instanceId, the
 * className and schemaName from the type registry, a properties object, and a changeState of new
 * or modified.
 */
using System;
using System.Collections.Generic;
using Bentley.REST.Yarc.Constants;
using Bentley.REST.Yarc.Exceptions;
using Bentley.REST.Yarc.Interfaces;
using Bentley.REST.Yarc.Interfaces.Contracts;
using Newtonsoft.Json;

namespace Bentley.REST.Yarc.Contracts
{
    internal class WsgContractWriter : IWsgContractWriter
    {

        /// <summary>
        /// Consulted only for ChangeState.New; modified instances always carry an id.
        /// </summary>
        public bool NewChangeStateIncludesInstanceId { get; set; }
        /// <summary>
        /// Writes only the properties the registry marks serializable and whose values are
        /// non-null. Arrays become JSON arrays of their elements, and other values are written
        /// directly.
        /// </summary>
        private void SerializePropertiesObject(JsonWriter writer, Type objectType, object toSerialize, ITypeRegistry typeRegistry)
        {
            writer.WritePropertyName("properties");
            writer.WriteStartObject();
            foreach (var property in typeRegistry.GetSerializableProperties(objectType))
            {
                var propertyValue = property.GetValue(toSerialize);
                if (propertyValue != null)
                {
                    //because of bim01, needs to write its EmptyNavigationalValue
                    var valStr = propertyValue as string;
                    // A string equal to this fixed marker is written as JSON null instead of being
                    // skipped, because the null check has already passed.
                    if (valStr != null && valStr == "4af0b4fc-2fdb-4ba7-8c65-974dd86d5f8ff3a80c33-f42a-49cd-bdfb-0f8964e1b8a3")
                        propertyValue = null;
                    writer.WritePropertyName(property.Name);
                    if (property.PropertyType.IsArray)
                    {
                        writer.WriteStartArray();
                        // Elements are written one by one as plain values, not as nested objects.
                        foreach (var arrayValue in (Array) propertyValue)
                        {
                            writer.WriteValue(arrayValue);
                        }
                        writer.WriteEndArray();
                    }
                    else
                    {
                        writer.WriteValue(propertyValue);
                    }
                }
            }
            writer.WriteEndObject();
        }

        public void WriteInstanceChangeState<TObject>(ITypeRegistry registry, JsonWriter writer, TObject entity, ChangeState changeState)
            where TObject : IWsgRepositoryEntity, new()
        {
            var type = typeof (TObject);
            writer.WritePropertyName("instance");
                writer.WriteStartObject();
            // For example, New with NewChangeStateIncludesInstanceId false writes no instanceId at
            // all. Modified, or New with the flag true, requires a non-empty id.
            if (changeState == ChangeState.Modified || (changeState == ChangeState.New && NewChangeStateIncludesInstanceId))
            {
                if (!string.IsNullOrEmpty(entity.InstanceId))
                {
                    writer.WritePropertyName("instanceId");
                    writer.WriteValue(entity.InstanceId);
                }
                else
                {
                    throw new RepositoryException("Writing a modified instance should not provide an empty instance id for entity.");
                }
            }

            writer.WritePropertyName("className");
            writer.WriteValue(registry.GetEntityName(type));

            writer.WritePropertyName("schemaName");
            writer.WriteValue(registry.GetEntitySchemaName(type));

                SerializePropertiesObject(writer, type, entity, registry);
                writer.WritePropertyName("changeState");
                // Any state other than New is written as modified.
                writer.WriteValue(changeState == ChangeState.New ? "new" : "modified");
                writer.WriteEndObject();
        }

        public void WriteRequestOptions(JsonWriter writer, Dictionary<string, string> requestOptions)
        {
            // An empty dictionary still writes requestOptions holding an empty CustomOptions
            // object.
            if (requestOptions == null)
                throw new ArgumentNullException("requestOptions");
            writer.WritePropertyName("requestOptions");
            writer.WriteStartObject();
            writer.WritePropertyName("CustomOptions");
            writer.WriteStartObject();
            // Each option becomes a string property inside CustomOptions, in the dictionary's
            // enumeration order.
            foreach (var key in requestOptions.Keys)
            {
                writer.WritePropertyName(key);
                writer.WriteValue(requestOptions[key]);
            }
            writer.WriteEndObject();
            writer.WriteEndObject();
        }
    }
}
