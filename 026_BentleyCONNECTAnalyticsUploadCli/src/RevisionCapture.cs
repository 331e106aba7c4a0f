namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System;
    using System.Runtime.Serialization;

    /// <summary>
    /// Record of a revision to be captured by the target service.
    /// </summary>
    [DataContract]
    public class RevisionCapture
    {
        /// <summary>
        /// Constructor for a revision capture.
        /// </summary>
        public RevisionCapture(ulong captureRowId, RevisionRecord record)
        {
            if (record.Header.RevTimestampUtc.Kind != DateTimeKind.Utc)
            {
                throw new ArgumentException("record.Header.RevTimestampUtc");
            }

            this.Record = record;
            this.ObjectRevisionNumber = record.Header.RevisionId;
            this.CaptureRowId = captureRowId;
            this.OrdinalNumber = ComputeOrdinalNumber(new UtcDateTime(record.Header.RevTimestampUtc), this.ObjectRevisionNumber);
        }

        /// <summary>
        /// Revision counter of this change.
        /// </summary>
        [DataMember(Name = "dataSID", EmitDefaultValue = true, IsRequired = true, Order = 1)]
        public ulong CaptureRowId { get; private set; }
        
        /// <summary>
        /// The per-object ordinal number of this change / revision first captured at.
        /// </summary>
        [DataMember(Name = "revisionSID", EmitDefaultValue = true, IsRequired = true, Order = 2 )]
        public ulong ObjectRevisionNumber { get; private set; }

        /// <summary>
        /// Ordinal Number in the Connect Realm-Global Sequence.
        /// </summary>
        [DataMember(Name = "capOrdNumF", EmitDefaultValue = true, IsRequired = true, Order = 3)]
        public ulong OrdinalNumber { get; private set; }

        /// <summary>
        /// Revision record itself.
        /// </summary>
        [DataMember(Name = "revision", EmitDefaultValue = false, IsRequired = false, Order = 4)]
        public RevisionRecord Record { get; private set; }

        /// <summary>
        /// Computes the ordinal number for a given timestamp and revision number. Caution: Only for legacy use.
        /// </summary>
        /// <param name="timestampUts"></param>
        /// <param name="revisionNumber"></param>
        /// <returns></returns>
        public static ulong ComputeOrdinalNumber(UtcDateTime timestampUts, ulong revisionNumber)
        {
            UInt64 ordinal = ((UInt64)(timestampUts.Value.Ticks & ~0xfffffL) |
                            ((UInt64)revisionNumber & 0xfffff));

            return ordinal;
        }

        /// <summary>
        /// Helper to create a revision capture for a project association change.
        /// </summary>
        public static RevisionCapture MakeProjectAdCapture(Guid projAdGuid, Guid tmsProjGuid, Guid dmsProjGuid, Guid ownerGuid, 
            ulong revisionId, ulong eventRevisionId, DateTime revTimestampUtc)
        {
            RevisionRecordHeader header = new RevisionRecordHeader("BentleyTransmittals.ProjectAd", projAdGuid, 
                revisionId, eventRevisionId, revTimestampUtc, RevisionRecordOrigin.InsertOperation);

            RevisionRecordContent content = new RevisionRecordContent(
                new System.Collections.Generic.Dictionary<string, object>
                {
                    { "PwGuid", dmsProjGuid },
                    { "TrGuid", tmsProjGuid },
                    { "OwnerGuid", ownerGuid }
                }
                , "1.0");

            RevisionRecord record = new RevisionRecord(header, content);

            RevisionCapture revisionCapture = new RevisionCapture(revisionId, record);

            return revisionCapture;
        }

        /// <summary>
        /// Helper to create a revision capture for a project owner change.
        /// </summary>
        public static RevisionCapture MakeProjectOwnerCapture(Guid projOwnerGuid, Guid tmsProjGuid, Guid dmsProjGuid,
            ulong revisionId, ulong eventRevisionId, DateTime revTimestampUtc)
        {
            RevisionRecordHeader header = new RevisionRecordHeader("BentleyTransmittals.ProjectOwner", projOwnerGuid, 
                revisionId, eventRevisionId, revTimestampUtc, RevisionRecordOrigin.InsertOperation);

            RevisionRecordContent content = new RevisionRecordContent(
                new System.Collections.Generic.Dictionary<string, object>
                {
                    { "PwGuid", dmsProjGuid },
                    { "TrGuid", tmsProjGuid }
                }
                , "1.0");

            RevisionRecord record = new RevisionRecord(header, content);

            RevisionCapture revisionCapture = new RevisionCapture(revisionId, record);

            return revisionCapture;
        }
    }
}
