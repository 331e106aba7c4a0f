/*
 * Reflection helpers that tell whether a type is a sequence and find the type of its elements. A
 * sequence is an array, a constructed IEnumerable<T>, or any type whose interfaces include one.
 * Both helpers check the type itself first and then its interfaces.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace WSGSharp
{
    internal static class TypeExtensions
    {
        public static Type GetArrayElementType(this Type type)
        {
            Type toR = null;
            if (type.IsArray)
            {
                toR = type.GetElementType();
            }
            else
            {
                Type enumerableType = typeof(IEnumerable<>);
                Type genType;
                // GetInterfaces does not list a type as its own interface, so IEnumerable<T>
                // itself is matched directly. List<int> is matched through its interfaces instead,
                // which yields int.
                if (type.IsGenericType && type.GetGenericTypeDefinition() == enumerableType)
                    genType = type;
                else
                    genType = type.GetInterfaces()
                                .Where(x => x.IsGenericType && x.GetGenericTypeDefinition() == enumerableType)
                                .Select(x => x)
                                .FirstOrDefault();
                // When a type implements several IEnumerable<> interfaces, the first one
                // reflection returns wins. If none matches, genType is null and the exception
                // below is thrown.
                toR = genType?.GenericTypeArguments[0];
            }
            if (toR == null)
            {
                throw new ArgumentException("Type is not an array or IEnumerable<>");
            }
            return toR;
        }

        public static bool IsArrayOrList(this Type type)
        {
            // String implements IEnumerable<char>, so it is excluded here. GetArrayElementType has
            // no such check and would return char for string.
            if (type == typeof(string))
                return false;
            return type.IsArray || IsGenericsArray(type);
        }
        private static bool IsGenericsArray(Type type)
        {
            Type enumerableType = typeof(IEnumerable<>);
            if (type.IsGenericType && type.GetGenericTypeDefinition() == enumerableType)
                return true;

            return IsSubclassOfRawGeneric(enumerableType, type);
        }

        private static bool IsSubclassOfRawGeneric(Type generic, Type toCheck)
        {
            return toCheck.GetInterfaces()
                    .Any(x => x.IsGenericType && x.GetGenericTypeDefinition() == generic);
        }
    }
}
