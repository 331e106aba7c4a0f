namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System.Runtime.Serialization;

    /// <summary>
    /// Revision Record for a captured change to an audited object.
    /// </summary>
    [DataContract]
    public class RevisionRecord
    {
        /// <summary>
        /// Constructs a new revision record, including metadata header RevisionRecordHeader and revision data RevisionRecordContent.
        /// </summary>
        public RevisionRecord(RevisionRecordHeader header, RevisionRecordContent content)
        {
            Content = content;
            Header = header;
        }

        /// <summary>
        /// Metadata header of the revision sequence.
        /// </summary>
        [DataMember(Order = 1)]
        public RevisionRecordHeader Header { get; private set; }

        /// <summary>
        /// Revision data record.
        /// </summary>
        [DataMember(Order = 2)]
        public RevisionRecordContent Content { get; private set; }
    }
}
