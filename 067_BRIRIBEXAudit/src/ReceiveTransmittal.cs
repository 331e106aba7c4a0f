/*
 * Audit record of a transmittal package received by a project: the IncomingTransmittal header,
 * plus recipients, created files, folders, created items with their attribute values, attribute
 * templates and purpose responses. The constructor creates five collections whose setters are
 * private, so they are not null after construction and callers add to them rather than replace
 * them. AttributeTemplates and PurposeResponses have public setters and start null. Items point to
 * folders by FolderId, and folders may point to a parent by ParentId.
 */
using System;
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;

namespace BRIRIBEX.Audit
{
    public class ReceiveTransmittal : ICalraLiaEntity
    {
        /// <summary>
        /// Outside code cannot replace these lists, because their setters are private; this
        /// constructor is the only place the class assigns them.
        /// </summary>
        public ReceiveTransmittal()
        {
            Recipients = new List<Recipient>();
            FilesCreated = new List<CreatedFile>();
            Folders = new List<Folder>();
            Items = new List<CreatedItem>();
            Attributes = new List<Attribute>();
        }

        public IncomingTransmittal Package { get; set; }

        public ICollection<CreatedFile> FilesCreated { get; private set; }

        public ICollection<Folder> Folders { get; private set; }

        public ICollection<CreatedItem> Items { get; private set; }

        public ICollection<Attribute> Attributes { get; private set; }

        public ICollection<Recipient> Recipients { get; private set; }

        public ICollection<AttributeTemplate> AttributeTemplates { get; set; }
        public ICollection<PurposeResponse> PurposeResponses { get; set; }

        public class Folder
        {
            public Guid Id { get; set; }
            public Guid? ParentId { get; set; }
            public string Name { get; set; }
            public PackageFolderType Type { get; set; }
        }

        public class Recipient
        {
            public Guid Id { get; set; }
            /// <summary>
            /// Nullable and skipped in the JSON when null, like the fields below; unlike the RFI
            /// recipient's, ProjectParticipantId may be missing here.
            /// </summary>
            [Newtonsoft.Json.JsonPropertyAttribute(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
            public Guid? ProjectParticipantId { get; set; }
            public Info.User User { get; set; }
            [Newtonsoft.Json.JsonPropertyAttribute(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
            public ProjectParticipantRole? Role { get; set; }
            [Newtonsoft.Json.JsonPropertyAttribute(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
            public bool? IsAckRequired { get; set; }
            [Newtonsoft.Json.JsonPropertyAttribute(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
            public bool? IsRespRequired { get; set; }
            [Newtonsoft.Json.JsonPropertyAttribute(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
            public string Comment { get; set; }
            /// <summary>
            /// Obsolete, so using it gives a compiler warning; it is left out of the JSON when
            /// null.
            /// </summary>
            [Obsolete]
            [Newtonsoft.Json.JsonPropertyAttribute(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
            public string Email { get; set; }
        }

        /// <summary>
        /// Attributes starts null, unlike the outer collections, because no constructor creates it.
        /// </summary>
        public class CreatedItem
        {
            public Guid Id { get; set; }
            public Guid FolderId { get; set; }
            public Guid? FileId { get; set; } // only for Dxm
            public string Name { get; set; }
            public PackageItemType Type { get; set; }
            public Guid OutgoingPackageItemId { get; set; }
            public Guid RevisionSetId { get; set; }
            public int RevisionNumber { get; set; }
            public ICollection<Attribute> Attributes { get; set; }

            /// <summary>
            /// Each value is stored as a string, and DataType tells a reader how to parse it.
            /// </summary>
            public class Attribute
            {
                public int SequenceNumber { get; set; }
                public AttributeDataType DataType { get; set; }
                public string Value { get; set; }
                public string Name { get; set; }
            }
        }

        /// <summary>
        /// A file reference with an id, an address and a display name; IncomingTransmittal uses it
        /// for its cover letter and package files.
        /// </summary>
        public class File
        {
            public Guid Id { get; set; }
            public string Url { get; set; }
            public string Name { get; set; }
        }

        public class PurposeResponse
        {
            public Guid Id { get; set; }
            public string Name { get; set; }
            public ResponseType Type { get; set; }
            public int SequenceNumber { get; set; }
        }

        public class PredefinedValue
        {
            public string Value { get; set; }
            public string Description { get; set; }
        }

        /// <summary>
        /// The constructor starts PredefinedValues empty, so a template with no predefined values
        /// serializes an empty list rather than null.
        /// </summary>
        public class AttributeTemplate
        {
            public AttributeTemplate()
            {
                PredefinedValues = new List<PredefinedValue>();
            }
            public int SequenceNumber { get; set; }
            public Model.Enum.AttributeDataType DataType { get; set; }
            public string Name { get; set; }
            public bool IsValueRequired { get; set; }
            public bool IsMultiValue { get; set; }
            public FileSystemAttributeType FileSystemAttributeType { get; set; }
            public ICollection<PredefinedValue> PredefinedValues { get; set; }
        }
    }
}
