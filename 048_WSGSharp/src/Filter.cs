using System;
using System.Collections.Generic;
using System.Linq.Expressions;

namespace WSGSharp
{
    /// <summary>
    /// Allows to build additional filter
    /// </summary>
    public static class Filter
    {
        /// <summary>
        /// Filter is in array test
        /// </summary>
        public static bool In<T>(T inValue, IEnumerable<T> inArray)
        {
            throw new NotSupportedException("don't call directly");
        }

        /// <summary>
        /// Filter is not in array test
        /// </summary>
        public static bool NotIn<T>(T inValue, IEnumerable<T> inArray)
        {
            throw new NotSupportedException("don't call directly");
        }

        /// <summary>
        /// Filter is like value test
        /// </summary>
        public static bool Like<T>(T input, T value)
        {
            throw new NotSupportedException("don't call directly");
        }

        /// <summary>
        /// Filter is not like value test
        /// </summary>
        public static bool NotLike<T>(T input, T value)
        {
            throw new NotSupportedException("don't call directly");
        }
    }
}
