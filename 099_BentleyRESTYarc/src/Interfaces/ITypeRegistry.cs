/*
 * Metadata lookup for entity types. It gives entity and schema names, the relationship attribute
 * linking a type to a related type, and generic list creation with its Add method. It also lists
 * which properties serialize, deserialize or hold relationships.
 */
using System;
using System.Reflection;
using System.Collections.Generic;
using Bentley.REST.Yarc.Attributes.Wsg;

namespace Bentley.REST.Yarc.Interfaces
{
	internal interface ITypeRegistry
	{
		string GetEntityName(Type registeredType);
		string GetEntitySchemaName(Type registeredType);
		WsgRelationshipAttribute GetMatchingRelationship(Type registeredType, Type registeredRelatedType);
		object CreateGenericList(Type listType, out MethodInfo AddFunction);

		IEnumerable<PropertyInfo> GetSerializableProperties(Type registeredType);
		IEnumerable<PropertyInfo> GetDeSerializableProperties(Type registeredType);
		IEnumerable<PropertyInfo> GetRelationshipProperties(Type registeredType);
	}
}
