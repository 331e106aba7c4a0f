/*
 * Turns WSG JSON responses into typed entities, in a mode a builder picks up front. ExpectRead
 * parses every element of the instances array, ExpectChangeset parses the single object under
 * instanceAfterChange, and ConverterFunction points at the chosen method. Each instance has its
 * properties deserialized and gets instanceId, className and schemaName copied over. When related
 * classes were registered through AddRelatedNestedInstanceClassName, its relationshipInstances are
 * also parsed recursively into typed lists on its relationship properties.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Bentley.REST.Yarc.Helpers;
using Bentley.REST.Yarc.Interfaces;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Bentley.REST.Yarc.Converters
{
    internal class WsgJsonConverter<TResult> where TResult : IWsgRepositoryEntity, new()
    {
        public Func<string, IEnumerable<TResult>> ConverterFunction { get; private set; }
        private Type ResultType { get; }
        private ITypeRegistry TypeRegistry { get; }
        /// <summary>
        /// When false, instances whose className is not the registered name of the expected type
        /// are dropped. When true, they are parsed as that type.
        /// </summary>
        public bool BasePolymorphic { get; set; }
        private static IWsgJsonConverterHelper JsonHelper { get; } = new WsgJsonConverterHelper();

        /// <summary>
        /// Related classes registered by also-related builders. While this list is empty,
        /// relationshipInstances in responses are ignored.
        /// </summary>
        private readonly List<Type> m_relatedInstanceClasses = new List<Type>();

        public WsgJsonConverter(ITypeRegistry typeRegistry)
        {
            ResultType = typeof (TResult);
            TypeRegistry = typeRegistry;
            ConverterFunction = ConvertRead;
        }

        public void ExpectRead()
        {
            ConverterFunction = ConvertRead;
        }

        public void ExpectChangeset()
        {
            ConverterFunction = ConvertChangedInstance;
        }

        public IEnumerable<TResult> ConvertChangedInstance(string message)
        {
            var result = new List<TResult>();

            using (var reader = new JsonTextReader(new StringReader(message)))
            {
                ReadUntilInstanceAfterChange(reader);
                // The reader stops on the instanceAfterChange property name, so Load reads a
                // JProperty and First is its value, the instance object.
                var jObject = JToken.Load(reader);

                result.Add((TResult) ParseInstanceWithRelationships(jObject.First, ResultType));
                return result;
            }
        }

        public IEnumerable<TResult> ConvertRead(string message)
        {
            var result = new List<TResult>();
            using (var reader = new JsonTextReader(new StringReader(message)))
            {
                // Stops at the first token whose value text is instances, then moves on to the
                // next array start.
                ReadUntilInstances(reader);
                ReadUntilStartArray(reader);
                var instances = JArray.Load(reader);
                foreach (var instanceJson in instances)
                {
                    var parsedInstance = (TResult) ParseInstanceWithRelationships(instanceJson, ResultType);
                    // Instances dropped for a className mismatch come back null and are skipped,
                    // so the result can be shorter than the array.
                    if(parsedInstance != null)
                        result.Add(parsedInstance);
                }
                return result;
            }
        }



        private object ParseInstanceWithRelationships(JToken instanceJson, Type instanceType)
        {
            // Example: with BasePolymorphic false, an element whose class is registered under
            // another name returns null before any property is read.
            if (((string) instanceJson["className"]) != TypeRegistry.GetEntityName(instanceType) && !BasePolymorphic)
                return null;
            var instance = (IWsgRepositoryEntity) JsonHelper.DeserializeProperties(instanceJson["properties"], instanceType, TypeRegistry);
            instance.InstanceId = instanceJson["instanceId"].Value<string>();
            instance.ClassName = instanceJson["className"].Value<string>();
            instance.SchemaName = instanceJson["schemaName"].Value<string>();
            if (m_relatedInstanceClasses.Any() && instanceJson["relationshipInstances"] != null)
            {
                var relationshipInterface = new Dictionary<Type, object>();
                var relAddMethods = new Dictionary<Type, MethodInfo>();
                var argsForAdd = new object[1];
                foreach (var relatedInstance in (JArray) instanceJson["relationshipInstances"])
                {
                    var relatedInstanceJson = relatedInstance["relatedInstance"];
                    //use the serialization name attribute to find the correct target type
                    var instanceTargetType =  m_relatedInstanceClasses.First(t => TypeRegistry.GetEntityName(t) == relatedInstanceJson["className"].Value<string>());
                    var deserializedInstance = ParseInstanceWithRelationships(relatedInstanceJson, instanceTargetType);
                    argsForAdd[0] = deserializedInstance;

                    // One list and its Add method are created per related class the first time
                    // that class appears, then reused for later instances of it. argsForAdd is
                    // reused as the single call argument.
                    if (!relationshipInterface.ContainsKey(instanceTargetType))
                    {
                        MethodInfo myMethod;
                        relationshipInterface[instanceTargetType] = TypeRegistry.CreateGenericList(instanceTargetType, out myMethod);
                        relAddMethods.Add(instanceTargetType, myMethod);
                    }
                    relAddMethods[instanceTargetType].Invoke(relationshipInterface[instanceTargetType], argsForAdd);
                }

                // Relationship properties are taken to be generic collections, and the first
                // generic argument picks the matching list. Properties with no related instances
                // get an empty list instead of staying unset.
                foreach (var relationshipProperty in TypeRegistry.GetRelationshipProperties(instanceType))
                {
                    var propertyArguementType = relationshipProperty?.PropertyType.GetGenericArguments().First();
                    object propertyCollection;
                    if (relationshipInterface.TryGetValue(propertyArguementType, out propertyCollection))
                    {
                        relationshipProperty.SetValue(instance, propertyCollection);
                        continue;
                    }
                    MethodInfo myMethod;
                    propertyCollection = TypeRegistry.CreateGenericList(propertyArguementType, out myMethod);
                    relationshipProperty.SetValue(instance, propertyCollection);
                }
            }
            return instance;
        }


        public void AddRelatedNestedInstanceClassName<TRelatedClass>()
        {
            m_relatedInstanceClasses.Add(typeof(TRelatedClass));
        }

        
        private static void ReadUntilInstanceAfterChange(JsonReader reader)
        {
            // Scans forward token by token and matches on the value text, so a string value equal
            // to instanceAfterChange would also stop the scan.
            while (reader.Read())
            {
                if (reader.Value?.ToString() == "instanceAfterChange")
                    break;
            }
        }

        private static void ReadUntilInstances(JsonReader reader)
        {
            while (reader.Read())
            {
                if (reader.Value?.ToString() == "instances")
                    break;
            }
        }

        private static void ReadUntilStartArray(JsonReader reader)
        {
            while (reader.Read())
            {
                if (reader.TokenType == JsonToken.StartArray)
                    break;
            }
        }
    }
}
