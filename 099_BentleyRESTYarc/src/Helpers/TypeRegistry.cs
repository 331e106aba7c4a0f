/*
 * Caches, per CLR entity type, the reflection-derived metadata that serialization, select building
 * and relationship navigation need. This covers the WSG class and schema names, which properties
 * are written, read or treated as relationships, and the relationship attribute for each related
 * type. Every public getter goes through RegisterType, so a type is inspected on its first lookup
 * and served from the concurrent dictionary afterwards. One process-wide instance is exposed
 * through Instance.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Bentley.REST.Yarc.Attributes;
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Exceptions;
using Bentley.REST.Yarc.Interfaces;

namespace Bentley.REST.Yarc.Helpers
{
    internal class TypeRegistry : ITypeRegistry
    {
        private static TypeRegistry s_instance;
        private ConcurrentDictionary<Type, TypeRegistration> Registry { get; } = new ConcurrentDictionary<Type, TypeRegistration>();

        public static ITypeRegistry Instance
        {
            get { return s_instance ?? (s_instance = new TypeRegistry()); }
        }

        private TypeRegistration RegisterType(Type toRegister)
        {
            // A type whose registration throws, for example because its schema attribute is
            // missing, is never stored, so each later lookup re-runs the inspection and throws
            // again.
            if (Registry.ContainsKey(toRegister))
            {
                return Registry[toRegister];
            }

            var result = new TypeRegistration(toRegister);
            Registry.TryAdd(toRegister, result);

            return result;
        }

        public string GetEntityName(Type registeredType)
        {
            return RegisterType(registeredType).EntityName;
        }

        public string GetEntitySchemaName(Type registeredType)
        {
            return RegisterType(registeredType).EntitySchemaName;
        }

        public WsgRelationshipAttribute GetMatchingRelationship(Type registeredType, Type registeredRelatedType)
        {
            var registration = RegisterType(registeredType);

            if (registration.RelationshipDictionary.ContainsKey(registeredRelatedType))
            {
                return registration.RelationshipDictionary[registeredRelatedType];
            }

            // Reached when the related type is not the element type of any relationship property
            // on registeredType that carries a WsgRelationship attribute.
            throw new Exception("Registered type: " + registeredType.Name + " does not have a matching WsgRelationship to " + registeredRelatedType.Name);
        }

        public object CreateGenericList(Type registeredType, out MethodInfo AddFunction)
        {
            var type = RegisterType(registeredType).GenericListType;

            // Creates an empty List of registeredType and hands back its Add method through the
            // out parameter, so callers can fill the list by reflection without knowing the type
            // at compile time.
            var list = Activator.CreateInstance(type);
            AddFunction = type.GetMethod("Add");
            return list;
        }

        public IEnumerable<PropertyInfo> GetSerializableProperties(Type registeredType)
        {
            return RegisterType(registeredType).SerializableProperties;
        }

        public IEnumerable<PropertyInfo> GetDeSerializableProperties(Type registeredType)
        {
            return RegisterType(registeredType).DeSerializableProperties;
        }

        public IEnumerable<PropertyInfo> GetRelationshipProperties(Type registeredType)
        {
            return RegisterType(registeredType).RelationshipProperties;
        }

        #region RegistrationClass

        private class TypeRegistration
        {
            public Dictionary<Type, WsgRelationshipAttribute> RelationshipDictionary { get; } = new Dictionary<Type, WsgRelationshipAttribute>();

            public string EntityName { get; }

            public string EntitySchemaName { get; }

            public Type GenericListType { get; }

            public IEnumerable<PropertyInfo> SerializableProperties { get; }

            public IEnumerable<PropertyInfo> DeSerializableProperties { get; }

            public IEnumerable<PropertyInfo> RelationshipProperties { get; }

            public TypeRegistration(Type toRegister)
            {
                // Without a WsgClassName attribute, the CLR type name is used as the WSG class
                // name.
                EntityName = Attribute.IsDefined(toRegister, typeof(WsgClassNameAttribute)) 
                    ? toRegister.GetCustomAttribute<WsgClassNameAttribute>().ClassName 
                    : toRegister.Name;

                if (!Attribute.IsDefined(toRegister, typeof(WsgSchemaAttribute)))
                {
                    // The schema attribute is required: without it the constructor throws and no
                    // registration is produced.
                    throw new WsgSchemaNotDefinedException();
                }

                EntitySchemaName = toRegister.GetCustomAttribute<WsgSchemaAttribute>().SchemaName;

                // props is a deferred query, and the property sets below are built on it, so they
                // are re-evaluated each time they are enumerated.
                var props =
                    toRegister
                        .GetProperties()
                        .Where(p => !Attribute.IsDefined(p, typeof(WsgIgnoreAttribute)));

                // A relationship property is a generic enumerable whose first type argument
                // implements IRepositoryEntity, such as a List of some entity type. A string
                // property is enumerable but has no type arguments, so it is excluded.
                RelationshipProperties = props
                    .Where(p => typeof(IEnumerable).IsAssignableFrom(p.PropertyType) && p.PropertyType.GetGenericArguments().Any() 
                            && typeof(IRepositoryEntity).IsAssignableFrom(p.PropertyType.GetGenericArguments().First()));

                foreach (var prop in RelationshipProperties)
                {
                    if (Attribute.IsDefined(prop, typeof(WsgRelationshipAttribute)))
                    {
                        // The dictionary is keyed by element type, so two attributed relationship
                        // properties with the same element type make Add throw ArgumentException
                        // during registration.
                        RelationshipDictionary.Add(prop.PropertyType.GetGenericArguments()[0], prop.GetCustomAttribute<WsgRelationshipAttribute>());
                    }
                }

                var listType = typeof(List<>);
                GenericListType = listType.MakeGenericType(toRegister);

                // Identity and metadata members and relationship collections are never filled from
                // the properties object.
                DeSerializableProperties = props.Where(p => p.Name != nameof(IWsgRepositoryEntity.InstanceId) 
                                                && p.Name != nameof(IWsgRepositoryEntity.SchemaName) 
                                                && p.Name != nameof(IWsgRepositoryEntity.ClassName))
                                            .Except(RelationshipProperties);

                // Properties marked ReadOnly are still read back from responses but left out when
                // writing.
                SerializableProperties = DeSerializableProperties.Where(p => !Attribute.IsDefined(p, typeof(ReadOnly)));
            }
        }

        #endregion
    }
}
