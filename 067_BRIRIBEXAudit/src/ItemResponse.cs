/*
 * Audit record of one recipient's response to a single package item: the chosen response type, a
 * comment, the commit date and attached files. The nested types carry the response type's id, name
 * and enum kind, and each attachment's file reference.
 */
using System;
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;

namespace BRIRIBEX.Audit
{
    public class ItemResponse : ICalraLiaEntity
    {
        public Guid Id { get; set; }
        public Guid PackageItemId { get; set; }
        public ItemResponseType ResponseType { get; set; }
        public string Comment { get; set; }
        public DateTime? CommitedDate { get; set; }
        public List<Attachment> Attachments { get; set; }
        public Guid PackageRecipientId { get; set; }

        public class ItemResponseType
        {
            public Guid Id { get; set; }
            public string Name { get; set; }
            public Model.Enum.ResponseType Type { get; set; }
        }

        public class Attachment
        {
            public Guid Id { get; set; }
            public Guid FileId { get; set; }
            public string Name { get; set; }
        }
    }
}
