/*
 * Turns stored audit JSON back into objects. It picks the class by the record's type name and
 * falls back to an untyped Json.NET token tree for names that have no class.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace BRIRIBEX.Audit
{
    public static class AuditDataDeserializer
    {
        /// <summary>
        /// Built once when the type loads, from top-level concrete classes that implement
        /// IBtsAuditEntity, keyed by simple name. Two such classes with the same name would make
        /// ToDictionary throw.
        /// </summary>
        private static readonly Dictionary<string, Type> s_TypeDictionary = Assembly.GetExecutingAssembly().GetTypes().Where(t => !t.IsNested && !t.IsAbstract && t.GetInterface(nameof(IBtsAuditEntity)) != null).ToDictionary(t => t.Name);
        public static object Deserialize(string dataType, string json)
        {
            // we don't create a type for those items, instead we use generic type
            if (!s_TypeDictionary.ContainsKey(dataType))
                return JsonConvert.DeserializeObject(json);

            return JsonConvert.DeserializeObject(json, s_TypeDictionary[dataType]);
        }
    }
}
