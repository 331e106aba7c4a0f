/*
 * Helpers for subclasses that read typed values out of a string-keyed property dictionary. When a
 * key is missing they return a sentinel, -1 or null, instead of throwing.
 */
using System.Collections.Generic;
using System.Linq;

namespace IssuesProvider.IrsModel
{
    public class BasicPropsWrapper
    {
        /// <summary>
        /// The unboxing cast succeeds only for a boxed int; a boxed long, a double or a string such
        /// as "5" fails and falls through to -1, as does a missing key. A stored -1 therefore
        /// cannot be told apart from an error.
        /// </summary>
        protected int GetInt(Dictionary<string, object> props, string key)
        {
            object oValue;
            if (props.TryGetValue(key, out oValue))
            {
                try
                {
                    return (int)oValue;
                }
                catch
                {

                }
            }
            return -1; //error
        }

        /// <summary>
        /// Returns null both for a missing key and for a non-string value.
        /// </summary>
        protected string GetValue(Dictionary<string, object> props, string key)
        {
            object oValue;
            if (props.TryGetValue(key, out oValue))
                return oValue as string;
            return null;
        }
        /// <summary>
        /// A string is itself IEnumerable, so a string value yields a list of its boxed chars
        /// rather than null.
        /// </summary>
        protected List<object> GetCollection(Dictionary<string, object> props, string key)
        {
            object oValue;
            if (props.TryGetValue(key, out oValue))
            {
                var col = oValue as System.Collections.IEnumerable;
                if (null != col)
                    return (from iTag in col.Cast<object>() select iTag).ToList();
            }
            return null;
        }
        /// <summary>
        /// A null element passes Cast&lt;string&gt;, but any other non-string element makes ToList
        /// throw InvalidCastException.
        /// </summary>
        protected List<string> GetStringCollection(Dictionary<string, object> props, string key)
        {
            var col = GetCollection(props, key);
            if (null != col)
                return (from iItem in col.Cast<string>() select iItem).ToList();
            return null;
        }
    }
}
