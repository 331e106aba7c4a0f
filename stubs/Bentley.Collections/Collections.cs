// Stand-in for the maker's Bentley.Collections library (not served): extended-parameter dictionaries, named values
// kept in a container (session, connection) under an accessor type, and pairs.
using System;
using System.Collections.Generic;

namespace Bentley.Collections
{
    /// <summary>Named values that can be read and removed.</summary>
    public interface IReadAndRemoveNamedValues<T>
    {
        bool TryGetValueAs<TValue>(string key, out TValue value) where TValue : T;
        bool Remove(string key);
    }

    /// <summary>Named values that can be added and set.</summary>
    public interface IAddAndSetNamedValues<T>
    {
        T this[string key] { get; set; }
        void Add(string key, T value);
    }

    /// <summary>Optional named parameters handed along a call.</summary>
    public interface IExtendedParameters : IDictionary<string, object>, IReadAndRemoveNamedValues<object>, IAddAndSetNamedValues<object>
    {
        T GetValueAs<T>(string key, T defaultValue);
        bool TryGetValueAs<T>(string key, out T value);
    }

    public class ExtendedParameters : Dictionary<string, object>, IExtendedParameters
    {
        public static IExtendedParameters Create() => new ExtendedParameters();

        /// <summary>A new set of parameters holding a copy of the given ones.</summary>
        public static IExtendedParameters Create(IExtendedParameters source)
        {
            ExtendedParameters parameters = new ExtendedParameters();
            foreach (KeyValuePair<string, object> entry in source)
                parameters[entry.Key] = entry.Value;
            return parameters;
        }

        public T GetValueAs<T>(string key, T defaultValue)
        {
            T value;
            return TryGetValueAs(key, out value) ? value : defaultValue;
        }

        bool IReadAndRemoveNamedValues<object>.TryGetValueAs<TValue>(string key, out TValue value) => TryGetValueAs(key, out value);

        public bool TryGetValueAs<T>(string key, out T value)
        {
            object stored;
            if (key != null && TryGetValue(key, out stored) && stored is T)
            {
                value = (T)stored;
                return true;
            }
            value = default(T);
            return false;
        }
    }

    /// <summary>An object that holds named values (a session, a connection).</summary>
    public interface INamedValueContainer
    {
        bool Contains(string name);
        void Add(string name, object value);
        bool Remove(string name);
        object this[string name] { get; set; }
    }

    /// <summary>Reads and writes one value of type TValue in a container, named after TAccessor.</summary>
    public class NamedValueAccessor<TAccessor, TValue> where TValue : class
    {
        private static readonly string s_name = typeof(TAccessor).FullName;

        public static bool TryGetFrom(INamedValueContainer container, out TValue value)
        {
            value = container != null && container.Contains(s_name) ? container[s_name] as TValue : null;
            return value != null;
        }

        public static TValue GetFrom(INamedValueContainer container)
        {
            TValue value;
            TryGetFrom(container, out value);
            return value;
        }

        public static void SetIn(INamedValueContainer container, TValue value)
        {
            container[s_name] = value;
        }

        public static void RemoveFrom(INamedValueContainer container)
        {
            container.Remove(s_name);
        }

        /// <summary>The value kept in a set of extended parameters (such as an instance's extended data).</summary>
        public static bool TryGetFrom(IExtendedParameters parameters, out TValue value)
        {
            object stored = null;
            value = parameters != null && parameters.TryGetValue(s_name, out stored) ? stored as TValue : null;
            return value != null;
        }

        public static TValue GetFrom(IExtendedParameters parameters)
        {
            TValue value;
            TryGetFrom(parameters, out value);
            return value;
        }

        public static void SetIn(IExtendedParameters parameters, TValue value)
        {
            parameters[s_name] = value;
        }

        public static void RemoveFrom(IExtendedParameters parameters)
        {
            parameters.Remove(s_name);
        }
    }

    /// <summary>A container of named values kept in a dictionary.</summary>
    public class NamedValueContainer : INamedValueContainer
    {
        private readonly Dictionary<string, object> m_values = new Dictionary<string, object>();

        public bool Contains(string name)
        {
            lock (m_values)
                return m_values.ContainsKey(name);
        }

        public void Add(string name, object value)
        {
            lock (m_values)
                m_values.Add(name, value);
        }

        public bool Remove(string name)
        {
            lock (m_values)
                return m_values.Remove(name);
        }

        public object this[string name]
        {
            get
            {
                object value;
                lock (m_values)
                    return m_values.TryGetValue(name, out value) ? value : null;
            }
            set
            {
                lock (m_values)
                    m_values[name] = value;
            }
        }
    }

    public class Pair<TFirst, TSecond>
    {
        public Pair(TFirst first, TSecond second)
        {
            First = first;
            Second = second;
        }

        public TFirst First { get; set; }
        public TSecond Second { get; set; }
    }
}

namespace Bentley.Collections
{
    /// <summary>Presents an enumeration of one item type as another (a base type).</summary>
    public static class EnumerableAdapter
    {
        public static IEnumerable<TTarget> Create<TTarget, TSource>(IEnumerable<TSource> source) where TSource : TTarget
        {
            foreach (TSource item in source)
                yield return item;
        }
    }
}
