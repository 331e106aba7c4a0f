namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System;
    using System.Runtime.Serialization;

    /// <summary>
    /// Metadata header of a revision record: which object, which revision, when and why.
    /// </summary>
    [DataContract]
    public class RevisionRecordHeader
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public RevisionRecordHeader(string objectType, Guid objectId, ulong revisionId, ulong eventRevisionId, DateTime revTimestampUtc, RevisionRecordOrigin revisionRecordOrigin)
        {
            ObjectType = objectType;
            ObjectId = objectId;
            RevisionId = revisionId;
            EventRevisionId = eventRevisionId;
            RevTimestampUtc = revTimestampUtc;
            RevisionRecordOrigin = revisionRecordOrigin;
        }

        /// <summary>
        /// Type of the revised object.
        /// </summary>
        [DataMember(Order = 1)]
        public string ObjectType { get; private set; }

        /// <summary>
        /// Identifier of the revised object.
        /// </summary>
        [DataMember(Order = 2)]
        public Guid ObjectId { get; private set; }

        /// <summary>
        /// Revision number of the object.
        /// </summary>
        [DataMember(Order = 3)]
        public ulong RevisionId { get; private set; }

        /// <summary>
        /// Revision number of the event that made this revision.
        /// </summary>
        [DataMember(Order = 4)]
        public ulong EventRevisionId { get; private set; }

        /// <summary>
        /// Time of the revision (UTC).
        /// </summary>
        [DataMember(Order = 5)]
        public DateTime RevTimestampUtc { get; private set; }

        /// <summary>
        /// What made the revision.
        /// </summary>
        [DataMember(Order = 6)]
        public RevisionRecordOrigin RevisionRecordOrigin { get; private set; }
    }
}
