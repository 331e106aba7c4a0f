/*
 * Parsed form of one distribution-matrix row: its number, a maximum response period, and lists of
 * named attributes and recipients. DistributionMatrixRow.GetParsedData deserializes row JSON into
 * this type.
 */
using System.Collections.Generic;

namespace BTSTypes.Objects
{
    public class DxMRowData
    {
        public int RowNumber { get; set; }

        public int MaxRespPeriod { get; set; }

        public ICollection<Attribute> Attributes { get; set; }

        public ICollection<Recipient> Recipients { get; set; }

        /// <summary>
        /// Because the lists start empty, JSON that omits Attributes or Recipients still leaves
        /// non-null collections.
        /// </summary>
        public DxMRowData()
        {
            Attributes = new List<Attribute>();
            Recipients = new List<Recipient>();
        }

        public class Attribute
        {
            public string Name { get; set; }
            public string Value { get; set; }
        }

        public class Recipient
        {
            public string ColumnLetter { get; set; }
            public int Id { get; set; }
            public string Email { get; set; }

            public string ProjectCode { get; set; }

            public string ResponseType { get; set; }

            /// <summary>
            /// No default array is set, so this may be null when not supplied.
            /// </summary>
            public int[] AdditionalReviewIds { get; set; }

            public string Comment { get; set; }
        }
    }
}
