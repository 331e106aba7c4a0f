/*
 * Writes an object's properties to a JSON writer and rebuilds an object of a given type from a
 * properties token, both using the type registry.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Bentley.REST.Yarc.Interfaces
{
	internal interface IWsgJsonConverterHelper
	{
		void SerializeProperties(JsonWriter writer, Type objectType, object toSerialize, ITypeRegistry typeRegistry);

		object DeserializeProperties(JToken propertiesToken, Type objectType, ITypeRegistry typeRegistry);
	}
}
