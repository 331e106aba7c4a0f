/*
 * Reads a field's or property's value or declared type from a MemberInfo, so Parser can treat both
 * member kinds the same way when serializing and naming types. Any other member kind, such as a
 * method, throws ArgumentOutOfRangeException.
 */
using System;
using System.Reflection;

namespace WSGSharp
{
    internal static class ReflectionExtensions
    {
        public static object GetPropertyOrFieldValue(this MemberInfo member, object instance)
        {
            switch (member.MemberType)
            {
                case MemberTypes.Field:
                    return ((FieldInfo)member).GetValue(instance);
                case MemberTypes.Property:
                    // Passing default as the index arguments reads an ordinary, non-indexed
                    // property.
                    return ((PropertyInfo)member).GetValue(instance, default);
                default:
                    throw new ArgumentOutOfRangeException(nameof(member));
            }
        }

        public static Type GetPropertyOrFieldType(this MemberInfo member)
        {
            switch (member.MemberType)
            {
                case MemberTypes.Field:
                    return ((FieldInfo)member).FieldType;
                case MemberTypes.Property:
                    return ((PropertyInfo)member).PropertyType;
                default:
                    throw new ArgumentOutOfRangeException(nameof(member));
            }
        }
    }
}
