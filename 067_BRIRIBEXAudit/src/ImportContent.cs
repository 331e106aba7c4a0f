/*
 * Records content imported to a target path: each imported item with its file details and
 * attribute values, held in nested types.
 */
using System.Collections.Generic;

namespace BRIRIBEX.Audit
{
    public class ImportContent : IBtsAuditEntity
    {
        public IEnumerable<ImportedItem> Items { get;  set; }
        public string TargetPath { get;  set; }

        public class ImportedItem
        {
            public System.Guid Id { get;  set; }
            public string Name { get;  set; }
            public System.Guid FileId { get;  set; }
            public int Revision { get;  set; }
            public string FileName { get;  set; }
            public long Size { get;  set; }
            public string FileUrl { get;  set; }
            public Model.Enum.FileType? FileType { get;  set; }
            public IEnumerable<ItemAttribute> ItemAttributes { get;  set; }
        }

        public class ItemAttribute
        {
            /// <summary>
            /// Typed as object, so Json.NET fills it with a primitive or a token tree rather than a
            /// fixed type.
            /// </summary>
            public object Value { get;  set; }
            public System.Guid Id { get; set; }
        }
    }



}
