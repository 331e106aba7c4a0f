namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System.Collections.Generic;
    using System.Runtime.Serialization;

    /// <summary>
    /// Data of a revision record: the properties of the object at that revision.
    /// </summary>
    [DataContract]
    public class RevisionRecordContent
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public RevisionRecordContent(IDictionary<string, object> data, string schemaVersion)
        {
            Data = data;
            SchemaVersion = schemaVersion;
        }

        /// <summary>
        /// Property values by name.
        /// </summary>
        [DataMember(Order = 1)]
        public IDictionary<string, object> Data { get; private set; }

        /// <summary>
        /// Version of the schema of the data.
        /// </summary>
        [DataMember(Order = 2)]
        public string SchemaVersion { get; private set; }
    }
}
