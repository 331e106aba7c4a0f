/*
 * Holds one row: a maximum response period plus name/value attributes and recipients, each with an
 * email, a one-character response type and a comment.
 */
using System.Collections.Generic;

namespace BRIRIBEX.Model.Enum
{
    public class DxMRowData
    {
        /// <summary>
        /// Both collections start empty and have private setters, so callers add items to them
        /// rather than replacing them.
        /// </summary>
        public DxMRowData()
        {
            Attributes = new List<Attribute>();
            Recipients = new List<Recipient>();
        }

        public int MaxRespPeriod { get; set; }

        public ICollection<Attribute> Attributes { get; private set; }

        public ICollection<Recipient> Recipients { get; private set; }

        public class Recipient
        {
            public string Email { get; set; }

            public char ResponseType { get; set; }

            public string Comment { get; set; }
        }

        public class Attribute
        {
            public string Name { get; set; }

            public string Value { get; set; }
        }
    }
}
