/*
 * Holds one label/value row with a hyperlink flag and a sort order, and defines how rows are
 * ordered: first by Order ascending, then by Name, then by Value, using string comparison. The
 * nested comparer lets LINQ sorts such as OrderBy use that same ordering.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace PwdiProjectPresentation.ProjectPresentation
{
    /// <summary>
    /// Represents a name/value pair.
    /// </summary>
    public class NameValue : IComparable<NameValue>
    {
        public string Name { get; set; }

        public string Value { get; set; }

        public bool IsHyperlink { get; set; }

        public int Order { get; set; }

        /// <summary>
        /// Compares by the specified order value first, then by name/value if necessary.
        /// </summary>
        public int CompareTo(NameValue other)
        {
            // Any instance sorts after null.
            if (other == null)
                return 1;

            // Order decides first, so a row with Order 1 sorts before a row with Order 2 whatever
            // their names.
            if (Order != other.Order)
                return Order.CompareTo(other.Order);

            // When this Name is null or both names are equal, the comparison falls through to
            // Value.
            if (Name != null && Name != other.Name)
                return Name.CompareTo(other.Name);

            if (Value != null && Value != other.Value)
                return Value.CompareTo(other.Value);

            return 0;
        }

        public class NameValueComparer : IComparer<NameValue>
        {
            public int Compare(NameValue x, NameValue y)
            {
                // x must not be null, because the comparison is called on it.
                return x.CompareTo(y);
            }
        }

        private static NameValueComparer _Comparer;
        public static NameValueComparer Comparer
        {
            get
            {
                // Created on first access and reused after that.
                if (_Comparer == null)
                    _Comparer = new NameValueComparer();

                return _Comparer;
            }
        }
    }
}
