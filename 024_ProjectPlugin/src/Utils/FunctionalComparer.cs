/*
 * Adapts a pair of delegates, one for equality and one for hashing, into an IEqualityComparer, so
 * LINQ calls or collections can compare values without a dedicated comparer class.
 */
using System;
using System.Collections.Generic;

namespace ProjectPlugin.Utils
{
    public class FunctionalComparer<T> : IEqualityComparer<T>
    {
        private readonly Func<T, T, bool> _comparer;
        private readonly Func<T, int> _hash;

        /// <summary>
        /// Delegates are stored without checks, so a null one fails only when Equals or GetHashCode
        /// is called.
        /// </summary>
        public FunctionalComparer(Func<T, T, bool> comparer, Func<T, int> hash)
        {
            _comparer = comparer;
            _hash = hash;
        }

        public static IEqualityComparer<T> Create(Func<T, T, bool> comparer, Func<T, int> hash)
        {
            return new FunctionalComparer<T>(comparer, hash);
        }

        public bool Equals(T x, T y)
        {
            return _comparer(x, y);
        }

        public int GetHashCode(T obj)
        {
            return _hash(obj);
        }
    }
}
