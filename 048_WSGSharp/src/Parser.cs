/*
 * Converts between CLR objects and the WSG instance JSON shape, driven by ObjNode and JsonNode
 * trees that say which members and relationships take part. To read, it loads the response JSON
 * with dates left as strings and flattens each instance with SimplifyRelations. DeserializeObject
 * then renames the flattened members to those of the ObjNode tree, and Newtonsoft's ToObject
 * builds the result. To write, SerializeObject wraps the object in an instance envelope and fills
 * its properties and relationshipInstances by reflection. MakeSelect builds the matching $select
 * query from a JsonNode tree. The type-to-class-name map filled by RegisterType is read by
 * GetPrefix, GetTypeName and serialization, so types must be registered before those calls.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;

namespace WSGSharp
{
    internal class Parser
    {
        /// <summary>
        /// Joins schema and class as Schema.Class when a RelatedClassAttribute supplies a schema
        /// name.
        /// </summary>
        private const char c_relatedSchemaSeparator = '.';
        /// <summary>
        /// Separates relationship class, direction and related class in relation keys such as
        /// HasChild-forward-Item; BuildRelatedJObjets splits the key again on the same character.
        /// </summary>
        private const char c_relatedClassSeparator = '-';

        /// <summary>
        /// Maps each registered CLR type to its WSG class name; serialization looks up the runtime
        /// type here, so a type that is not registered throws.
        /// </summary>
        private readonly Dictionary<Type, string> m_types = new Dictionary<Type, string>();
        /// <summary>
        /// When true, a selected member named Id is written as $id in the select clause.
        /// </summary>
        private readonly bool m_useLegacyWSGId;

        /// <summary>
        /// The schema becomes the schemaName of every serialized instance, and of related instances
        /// unless their RelationInfo names another.
        /// </summary>
        public Parser(string schema, bool useLegacyWSGId = true)
        {
            Schema = schema;
            m_useLegacyWSGId = useLegacyWSGId;
        }

        public string Schema { get; }

        /// <summary>
        /// Inserts the names of all named ancestors at the current end of select, working outward
        /// so that each higher ancestor lands in front. The nearest parent is followed by '.' and
        /// higher ancestors by '/'. For Name under b under a under an unnamed root, it inserts
        /// a/b., and the caller's next append gives a/b.Name. An unnamed parent is skipped but
        /// still switches the separator.
        /// </summary>
        public static void AppendParentPropertyPath(StringBuilder select, JsonNode jsonNode)
        {
            JsonNode parent = jsonNode.Parent;
            char separator = '.';
            int index = select.Length;

            while (parent != null)
            {
                if (parent.Name != null)
                {
                    select.Insert(index, separator);
                    select.Insert(index, parent.Name);
                }
                separator = '/';
                parent = parent.Parent;
            }
        }

        /// <summary>
        /// Prepends each named node up the chain with '/' for a relation or '.' otherwise, stops at
        /// the first unnamed node, then drops the leading separator. A relation x under the root
        /// gives x, a plain y under x gives x.y, and the root alone gives an empty string.
        /// </summary>
        private static string GetPropertyPath(JsonNode jsonNode)
        {
            StringBuilder propertyPath = new StringBuilder();
            JsonNode parent = jsonNode;
            while (parent?.Name != null)
            {
                propertyPath.Insert(0, $"{(parent.IsRelation ? '/' : '.')}{parent.Name}");
                parent = parent.Parent;
            }
            propertyPath = propertyPath.Length > 0 ? propertyPath.Remove(0, 1) : propertyPath;
            return propertyPath.ToString();
        }

        /// <summary>
        /// Converts one received WSG instance into object-shaped JSON for objNode and then maps it
        /// to T. With child nodes the converted object maps straight to T. A non-array leaf node
        /// takes the value of the converted object's first property. An array leaf collects the
        /// primitive values inside the converted objects' properties into one JArray.
        /// </summary>
        public static T DeserializeObject<T>(JToken receivedJson, ObjNode objNode)
        {
            T result;
            JToken convertedJson = ConvertWsgJsonToObjJson(receivedJson, objNode);
            if (objNode.Childs.Any())
            {
                result = convertedJson.ToObject<T>();
            }
            else if (objNode.IsArray == false)
            {
                result = convertedJson.First.First.ToObject<T>();
            }
            else
            {
                JArray jArray = new JArray();
                foreach (JValue val in convertedJson.Values<JObject>().Values<JProperty>().Values<JValue>())
                {
                    jArray.Add(val);
                }
                result = jArray.ToObject<T>();
            }
            return result;
        }

        public static async Task<T> DeserializeObjectAsync<T>(HttpResponseMessage response, ObjNode objNode, Func<JObject, JToken> selectNode)
        {
            return await DeserializeObjectAsync<T>(response.Content, objNode, selectNode).ConfigureAwait(false);
        }

        public static async Task<T> DeserializeObjectAsync<T>(HttpContent responseContent, ObjNode objNode, Func<JObject, JToken> selectNode)
        {
            // DateParseHandling.None keeps date text as strings until ToObject maps them onto the
            // target member types.
            JsonTextReader reader = new JsonTextReader(new StringReader(await responseContent.ReadAsStringAsync().ConfigureAwait(false)));
            reader.DateParseHandling = DateParseHandling.None;
            JObject json = JObject.Load(reader);
            // selectNode picks the instance out of the response body; a null pick returns
            // default(T) without deserializing.
            JToken jToken = selectNode.Invoke(json);
            if (jToken is null)
            {
                return default;
            }
            return DeserializeObject<T>(jToken, objNode);
        }

        /// <summary>
        /// Loads the body the same way as the single-object overload, but selectNode yields an
        /// array and each element uses the same objNode. A null array returns null, not an empty
        /// sequence.
        /// </summary>
        public static async Task<IEnumerable<T>> DeserializeObjectsAsync<T>(HttpContent responseContent, ObjNode objNode, Func<JObject, JArray> selectNode)
        {
            JsonTextReader reader = new JsonTextReader(new StringReader(await responseContent.ReadAsStringAsync().ConfigureAwait(false)));
            reader.DateParseHandling = DateParseHandling.None;
            JObject json = JObject.Load(reader);
            JArray jArray = selectNode.Invoke(json);
            if (jArray is null)
            {
                return null;
            }
            return DeserializeObjects<T>(jArray, objNode);
        }

        /// <summary>
        /// Deserializes elements in order and returns them through a read-only wrapper, so callers
        /// cannot add or remove items.
        /// </summary>
        public static IEnumerable<T> DeserializeObjects<T>(JArray receivedJson, ObjNode objNode)
        {
            List<T> result = new List<T>();
            foreach (JToken jToken in receivedJson)
            {
                result.Add(DeserializeObject<T>(jToken, objNode));
            }

            return result.AsReadOnly();
        }

        /// <summary>
        /// Merges two JSONs.
        /// </summary>
        public static void Merge(JObject left, JToken right)
        {
            // Merge properties
            JObject properties = (JObject) right.SelectToken("properties");
            // Right's property values overwrite left's values of the same name, and names found
            // only on left remain. When left has no properties object, right's whole object is
            // attached.
            if (properties != null)
            {
                JObject leftProperties = (JObject) left.SelectToken("properties");
                if (leftProperties == null)
                {
                    left.Add("properties", properties);
                }
                else
                {
                    foreach (JProperty prop in properties.Children<JProperty>())
                    {
                        leftProperties[prop.Name] = prop.Value;
                    }
                }
            }
            
            // Merge relationshipInstances
            JArray rightRelationshipInstances = (JArray) right.SelectToken("relationshipInstances");
            // Without relationships on the right, left's relationships stay as they are.
            if (rightRelationshipInstances == null)
            {
                return;
            }
            JArray leftRelationshipInstances = (JArray) left.SelectToken("relationshipInstances");
            if (leftRelationshipInstances == null)
            {
                left.Add("relationshipInstances", rightRelationshipInstances);
                return;
            }
            // A right relationship matching a left one only replaces the related instanceId,
            // keeping the left's other fields. Unmatched right relationships are appended.
            foreach (JObject rightRelationshipInstance in rightRelationshipInstances)
            {
                JObject leftRelationshipInstance = SelectRelationShipInstance(leftRelationshipInstances, rightRelationshipInstance);

                if (leftRelationshipInstance != null)
                {
                    leftRelationshipInstance["relatedInstance"]["instanceId"] =
                        rightRelationshipInstance["relatedInstance"]["instanceId"];
                }
                else
                {
                    leftRelationshipInstances.Add(rightRelationshipInstance);
                }
            }
        }

        /// <summary>
        /// Builds the JSON key for a member. The class name comes from RelatedClassAttribute,
        /// qualified as Schema.Class when a schema is given; otherwise from the registered name of
        /// the member's type; otherwise from its JsonProperty name or member name. With the
        /// attribute the key becomes relation-direction-class: RelationName HasChild, ClassName
        /// Item and Forward give HasChild-forward-Item. An attribute with an empty ClassName still
        /// wraps the fallback name.
        /// </summary>
        public string GetPrefix(MemberInfo prop)
        {
            RelatedClassAttribute attr = prop.GetCustomAttribute<RelatedClassAttribute>();
            string type;

            if (!string.IsNullOrEmpty(attr?.ClassName))
            {
                type = string.IsNullOrEmpty(attr?.SchemaName)
                    ? attr.ClassName
                    : $"{attr.SchemaName}{c_relatedSchemaSeparator}{attr.ClassName}";
            }
            else if (!m_types.TryGetValue(prop.GetPropertyOrFieldType(), out type))
            {
                type = prop.GetCustomAttribute<Newtonsoft.Json.JsonPropertyAttribute>()?.PropertyName ?? prop.Name;
            }

            return (attr == null) ? type : $"{attr.RelationName}{c_relatedClassSeparator}{(attr.Direction == Direction.Forward ? "forward" : "backward")}{c_relatedClassSeparator}{type}";
        }

        /// <summary>
        /// Throws KeyNotFoundException for a type that was never registered.
        /// </summary>
        public string GetTypeName(Type t)
        {
            return m_types[t];
        }

        /// <summary>
        /// Writes ?$select= followed by the entries for the tree; the first flag is shared by
        /// reference through the recursion, so commas appear only between entries.
        /// </summary>
        public void MakeSelect(StringBuilder select, JsonNode jsonNode)
        {
            select.Append("?$select=");
            bool first = true;
            AppendSelect(select, jsonNode, ref first);
        }

        /// <summary>
        /// Dictionary.Add throws on a second registration of the same type.
        /// </summary>
        public void RegisterType(Type t, string path)
        {
            m_types.Add(t, path);
        }

        /// <summary>
        /// The flag is inverted because the builders take an include flag: with ignoreNullValues
        /// false, null members become explicit JSON nulls.
        /// </summary>
        public JObject SerializeObject<T>(T o, ObjNode objTree, SerializationReason reason, bool ignoreNullValues)
        {
            return BuildJObject(o, objTree, reason, ignoreNullValues is false);
        }

        /// <summary>
        /// Reshapes each element with the per-object overload below; every element must be a
        /// JObject.
        /// </summary>
        private static JToken DeserializeArray(JArray jArray, ObjNode objNode)
        {
            JArray result = new JArray();
            foreach (JToken jToken in jArray)
            {
                result.Add(DeserializeObject((JObject)jToken, objNode));
            }
            return result;
        }

        /// <summary>
        /// Reshapes a simplified instance into the layout the target type expects. Relation
        /// children go under their ObjNode name and other children under their JSON name. The _Head
        /// metadata is kept only for the root and for relation nodes.
        /// </summary>
        private static JObject DeserializeObject(JObject jToken, ObjNode objNode)
        {
            JObject result = new JObject();
            foreach (ObjNode childObjNode in objNode.Childs)
            {
                JToken childJToken = jToken.SelectToken(childObjNode.JsonNode.Name);
                // A missing, JSON null or empty-object value is handled here. An array member gets
                // an empty array, and a relation with RelationInfo retries under its
                // relation-direction-class key. Anything else is left out of the result.
                if (childJToken.IsNull())
                {
                    if (childObjNode.IsArray)
                    {
                        childJToken = new JArray();
                    }
                    else if (childObjNode.IsRelation && childObjNode.RelationInfo != null)
                    {
                        childJToken = jToken.SelectToken($"{childObjNode.RelationInfo.RelationName}{c_relatedClassSeparator}{(childObjNode.RelationInfo.Direction == Direction.Forward ? "forward" : "backward")}{c_relatedClassSeparator}{childObjNode.RelationInfo.ClassName}");
                        if (childJToken.IsNull())
                        {
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }
                }

                // SimplifyRelations stores every relationship as an array, so a single-valued
                // relation must hold exactly one element; Single throws on zero or several.
                if (childObjNode.IsRelation && childObjNode.IsArray == false)
                {
                    childJToken = ((JArray)childJToken).Single();
                }

                // Nested nodes recurse: an array member reshapes each element, and a single member
                // reshapes its one object.
                if (childObjNode.Childs.Any())
                {
                    if (childObjNode.IsArray)
                    {
                        JArray childArray = new JArray();
                        foreach (JToken childJToken_InArray in (JArray)childJToken)
                        {
                            childArray.Add(DeserializeObject((JObject)childJToken_InArray, childObjNode));
                        }
                        childJToken = childArray;
                    }
                    else if (childObjNode.IsRelation)
                    {
                        childJToken = DeserializeObject((JObject)childJToken, childObjNode);
                    }
                    else
                    {
                        childJToken = DeserializeObject((JObject)childJToken, childObjNode);
                    }
                }

                result.Add(childObjNode.IsRelation ? childObjNode.Name : childObjNode.JsonNode.Name, childJToken);
            }

            // _Head carries the instance's non-property members gathered by SimplifyRelations.
            if (objNode.IsRelation || objNode.Parent == null)
            {
                result.Add("_Head", jToken.SelectToken("_Head"));
            }

            return result;
        }

        /// <summary>
        /// An array node accepts an array or a single token; a single token is wrapped in a
        /// one-element array, and each element is simplified and reshaped. A non-array node
        /// simplifies and reshapes just the one token.
        /// </summary>
        private static JToken ConvertWsgJsonToObjJson(JToken jToken, ObjNode objNode)
        {
            var simplifiedJToken = objNode.IsArray ? null : SimplifyRelations(jToken);

            JToken result;

            if (objNode.IsArray)
            {
                JArray childArray = new JArray();
                foreach (JToken chilJToken in jToken as JArray ?? new JArray(jToken))
                {
                    childArray.Add(DeserializeObject((JObject)SimplifyRelations(chilJToken), objNode));
                }
                result = childArray;
            }
            else
            {
                result = DeserializeObject(simplifiedJToken as JObject ?? ((JArray)simplifiedJToken)[0] as JObject, objNode);
            }

            return result;
        }

        /// <summary>
        /// Returns the first relationship with the same className, schemaName and direction whose
        /// related instance has the same className and schemaName. The instanceId is not compared,
        /// and null means no match.
        /// </summary>
        private static JObject SelectRelationShipInstance(JArray array, JObject relationshipInstance)
        {
            foreach (JObject relationship in array)
            {
                if (relationship["className"].Value<string>() != relationshipInstance["className"].Value<string>()) { continue; }
                if (relationship["schemaName"].Value<string>() != relationshipInstance["schemaName"].Value<string>()) { continue; }
                if (relationship["direction"].Value<string>() != relationshipInstance["direction"].Value<string>()) { continue; }
                if (relationship["relatedInstance"]["className"].Value<string>() != relationshipInstance["relatedInstance"]["className"].Value<string>()) { continue; }
                if (relationship["relatedInstance"]["schemaName"].Value<string>() != relationshipInstance["relatedInstance"]["schemaName"].Value<string>()) { continue; }
                return relationship;
            }

            return null;
        }

        /// <summary>
        /// Flattens a WSG instance. Its properties become top-level members, and its other members,
        /// filtered by path against properties and relationshipInstances, go under _Head. Each
        /// relationship adds its recursively simplified related instance to an array keyed
        /// relationClass-direction-relatedClass.
        /// </summary>
        private static JToken SimplifyRelations(JToken wsgJson)
        {
            JObject simplifiedJson = new JObject(wsgJson["properties"].Children())
            {
                {
                    "_Head",
                    new JObject(wsgJson.Children().Where(x => x.Path != (wsgJson.Path + ".properties") && x.Path != (wsgJson.Path + ".relationshipInstances")))
                }
            };

            // Not to brake the backware compatibility
            if (simplifiedJson.Property("Id") is null)
            {
                // instanceId fills Id only when no property named Id exists; an existing Id
                // property takes precedence.
                simplifiedJson.Add("Id", wsgJson["instanceId"]);
            }

            JArray relations = wsgJson["relationshipInstances"] as JArray ?? new JArray();
            foreach (JObject relation in relations)
            {
                JObject related = (JObject)relation["relatedInstance"];
                string relatedClassName;

                // EBBaseClass!poly special case
                if (related["schemaName"].ToString() == "EB_ECPLUGIN_SCHEMA" && relation["className"].ToString() == "AllItemsInFolder")
                {
                    // For this schema and relationship class the key uses EBBaseClass!poly instead
                    // of the related instance's own class name.
                    relatedClassName = $"{relation["className"]}{c_relatedClassSeparator}{relation["direction"]}{c_relatedClassSeparator}EBBaseClass!poly";
                }
                else
                {
                    // For example className HasChild, direction forward and related class Item
                    // give the key HasChild-forward-Item.
                    relatedClassName = $"{relation["className"]}{c_relatedClassSeparator}{relation["direction"]}{c_relatedClassSeparator}{related["className"]}";
                }

                // Relationships that share a key accumulate in one array in the order they appear.
                if (!(simplifiedJson[relatedClassName] is JArray childArray))
                {
                    simplifiedJson[relatedClassName] = childArray = new JArray();
                }

                childArray.Add(SimplifyRelations(related));
            }

            return simplifiedJson;
        }

        /// <summary>
        /// Recursive walk that emits one entry per selected member. A non-root, non-relation node
        /// emits its full path. The root or a relation taking all properties emits * or path.*,
        /// then visits only relation children, since the wildcard covers plain properties.
        /// Otherwise every child is visited. With an unnamed root taking all properties and a
        /// relation HasChild-forward-Item selecting Name, the output is
        /// ?$select=*,HasChild-forward-Item.Name.
        /// </summary>
        private void AppendSelect(StringBuilder select, JsonNode jsonNode, ref bool first)
        {
            if (jsonNode.Parent != null && !jsonNode.IsRelation)
            {
                if (!first)
                {
                    select.Append(',');
                }
                else
                {
                    first = false;
                }

                AppendParentPropertyPath(select, jsonNode);

                select.Append((m_useLegacyWSGId && jsonNode.Name == "Id") ? "$id" : jsonNode.Name);
            }
            else
            {
                if (jsonNode.ContainsAllProperties)
                {
                    if (!first)
                    {
                        select.Append(',');
                    }
                    else
                    {
                        first = false;
                    }

                    string propertyPath = GetPropertyPath(jsonNode);

                    select.Append(string.IsNullOrEmpty(propertyPath) ? "*" : $"{propertyPath}.*");

                    foreach (var child in jsonNode.Childs.Where(x => x.IsRelation))
                    {
                        AppendSelect(select, child, ref first);
                    }
                }
                else
                {
                    foreach (var child in jsonNode.Childs)
                    {
                        AppendSelect(select, child, ref first);
                    }
                }
            }
        }

        /// <summary>
        /// Builds {instance:{className, schemaName, changeState, properties,
        /// relationshipInstances}}. The className comes from the registered name of the object's
        /// runtime type, and an unregistered type throws KeyNotFoundException.
        /// </summary>
        private JObject BuildJObject(object input, ObjNode objNode, SerializationReason reason, bool includeNullValues)
        {
            Type type = input.GetType();

            string serializationReason = GetChangeState(reason);

            List<JProperty> instanceProperites = new List<JProperty>
            {
                new JProperty("className", m_types[type]),
                new JProperty("schemaName", Schema)
            };

            // changeState is written only for Create, as new; updates carry none.
            if (!string.IsNullOrWhiteSpace(serializationReason))
            {
                instanceProperites.Add(new JProperty("changeState", serializationReason));
            }

            var json = new JObject();
            json.Add("instance", new JObject(instanceProperites));

            if (objNode.Childs.Any())
            {
                BuildWsgJObject(input, objNode.Childs, (JObject)json["instance"], includeNullValues);
            }

            return json;
        }

        private static string GetChangeState(SerializationReason reason)
        {
            switch (reason)
            {
                case SerializationReason.Create:
                    return "new";
                case SerializationReason.Update:
                default:
                    return null;
            }
        }

        /// <summary>
        /// Builds one property from the member named objNode.Name, read by reflection; GetMember
        /// must find exactly one match. A null value returns null, so the property is dropped,
        /// unless includeNullValues writes it as JSON null. Array members become a JArray. With
        /// nested nodes each element becomes an object of its child properties; otherwise it
        /// becomes a plain value.
        /// </summary>
        private JProperty BuildProperty(object input, ObjNode objNode, bool includeNullValues)
        {
            JProperty jToken = new JProperty(objNode.JsonNode.Name);

            object val = input.GetType().GetMember(objNode.Name).Single().GetPropertyOrFieldValue(input);

            if (val == null)
            {
                if (includeNullValues is false)
                {
                    jToken = null;
                }
                else
                {
                    jToken.Value = null;
                }
            }
            else
            {
                // A single value is wrapped in a one-element array so that one loop serves both
                // cases; Single below unwraps it again.
                IEnumerator values = objNode.IsArray ? ((IEnumerable)val).GetEnumerator() : new object[] { val }.GetEnumerator();
                var childs = new List<JToken>();
                while (values.MoveNext())
                {
                    object currentValue = values.Current;

                    if (objNode.Childs.Any())
                    {
                        JObject child = new JObject();
                        foreach (ObjNode currentObjNode in objNode.Childs)
                        {
                            JProperty childJProperty = BuildProperty(currentValue, currentObjNode, includeNullValues);
                            if (childJProperty != null)
                            {
                                child.Add(childJProperty);
                            }
                        }
                        childs.Add(child);
                    }
                    else
                    {
                        childs.Add(new JValue(currentValue));
                    }
                }

                jToken.Value = objNode.IsArray ? new JArray(childs) : childs.Single();
            }

            return jToken;
        }

        /// <summary>
        /// Produces one WSG relationship object per related value, or none when the member is null.
        /// The JSON name must split on '-' into exactly three parts (relationship class, direction,
        /// related class), such as HasChild-forward-Item; any other count throws ArgumentException.
        /// </summary>
        private IEnumerable<JObject> BuildRelatedJObjets(object input, ObjNode objNode, bool includeNullValues)
        {
            object val = input.GetType().GetMember(objNode.Name).Single().GetPropertyOrFieldValue(input);

            if (val == null)
            {
                return Enumerable.Empty<JObject>();
            }

            IEnumerator relationVals = objNode.IsArray ? ((IEnumerable)val).GetEnumerator() : new object[] { val }.GetEnumerator();


            var jTokens = new List<JObject>();
            var relationClasses = objNode.JsonNode.Name.Split('-');
            if (relationClasses.Length != 3)
                throw new ArgumentException("Relation class metadata was not found.");

            // The Id member is looked up on the first related value's type and then reused, so
            // later values are read through that same member.
            MemberInfo relationIdInfo = null;
            ObjNode idObjNode = objNode.Childs.FirstOrDefault(x => x.Name == "Id");

            while (relationVals.MoveNext())
            {
                object relationId = idObjNode != null
                    ? (relationIdInfo ?? (relationIdInfo = relationVals.Current.GetType().GetMember(idObjNode.Name).Single()))
                    .GetPropertyOrFieldValue(relationVals.Current)
                    : null;

                // The related instance gets the Id value as instanceId, or null when there is no
                // Id child. Its className and schemaName come from RelationInfo when present, else
                // from the key's third part and the parser's schema.
                var jToken = new JObject()
                {
                    { "className", relationClasses[0] },
                    { "schemaName", Schema },
                    { "direction", relationClasses[1] },
                    {
                        "relatedInstance",
                        new JObject { { "instanceId", new JValue(relationId) } }

                    }
                };

                (jToken["relatedInstance"] as JObject).Add("className", objNode.RelationInfo?.ClassName ?? relationClasses[2]);
                (jToken["relatedInstance"] as JObject).Add("schemaName", objNode.RelationInfo?.SchemaName ?? Schema);

                ObjNode[] relationChilds = objNode.Childs.Where(x => x != idObjNode).ToArray(); // Id already set in previous step.

                // The remaining children fill the related instance's own properties and nested
                // relationships.
                BuildWsgJObject(relationVals.Current, relationChilds, (JObject)jToken["relatedInstance"], includeNullValues);

                jTokens.Add(jToken);
            }

            return jTokens;
        }

        /// <summary>
        /// Splits nodes into plain properties and relationships and attaches each collection only
        /// when non-empty, so an instance with neither has no such keys. Each relation list is
        /// passed as an enumerable, which JArray.Add expands into separate items.
        /// </summary>
        private JObject BuildWsgJObject(object input, IEnumerable<ObjNode> objNodes, JObject jObject, bool includeNullValues)
        {
            JObject properties = new JObject();
            JArray relations = new JArray();

            foreach (ObjNode currentChildObjNode in objNodes)
            {
                if (currentChildObjNode.IsRelation)
                {
                    relations.Add(BuildRelatedJObjets(input, currentChildObjNode, includeNullValues));
                }
                else
                {
                    JProperty prop = BuildProperty(input, currentChildObjNode, includeNullValues);
                    if (prop != null)
                    {
                        properties.Add(prop);
                    }
                }
            }

            if (properties.Count != 0)
                jObject["properties"] = properties;

            if (relations.Count != 0)
                jObject["relationshipInstances"] = relations;

            return jObject;
        }

        /// <summary>
        /// Create maps to changeState new; Update writes no changeState.
        /// </summary>
        public enum SerializationReason
        {
            Create,
            Update
        }
    }
}
