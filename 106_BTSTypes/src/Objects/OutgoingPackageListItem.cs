/*
 * Models one row of the outgoing package list as exchanged in JSON, with its last-response and
 * recipient types. Opt-in serialization maps only attributed members. Required.Default lets a key
 * be absent. AllowNull demands the key but permits null, which only reference and Nullable members
 * can hold. Counters come in expected/received pairs for acknowledgements and responses, alongside
 * recall and rejection details. OutgoingRecipientInfo builds FullName from the first and last
 * names.
 */
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json.Serialization;
using System.Collections.Generic;

namespace BTSTypes.Objects
{
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class OutgoingPackageListItem
    {
        /// <summary>
        /// Read from "PackageGuid"; under Required.Default a missing key leaves Guid.Empty.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageGuid", Required = Newtonsoft.Json.Required.Default)]
        public System.Guid Id { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageType", Required = Newtonsoft.Json.Required.Default)]
        public PackageType Type { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageTypeName", Required = Newtonsoft.Json.Required.Default)]
        public string TypeName { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageCode", Required = Newtonsoft.Json.Required.Default)]
        public string Code { get; set; }

        /// <summary>
        /// JSON "Name" lands in Subject.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "Name", Required = Newtonsoft.Json.Required.Default)]
        public string Subject { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IsArchived", Required = Newtonsoft.Json.Required.Default)]
        public bool IsArchived { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ClassificationLabel", Required = Newtonsoft.Json.Required.AllowNull)]
        public string ClassificationLabel { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IssueStatus")]
        public IssueStatus IssueStatus { get; set; }

        /// <summary>
        /// Nullable with AllowNull: the key must appear but may hold null.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "IssuedDate", Required = Newtonsoft.Json.Required.AllowNull)]
        public System.Nullable<System.DateTime> IssuedDate { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackagePurpose")]
        public string Purpose { get; set; }

        /// <summary>
        /// Expected and received counts are stored separately. For example, 3 expected and 1
        /// received means 2 are outstanding, which callers must work out themselves.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "AcknowledgementsExpected")]
        public int AcknowledgementsExpected { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "AcknowledgementsReceived")]
        public int AcknowledgementsReceived { get; set; }

        /// <summary>
        /// A status object kept beside the counts; the key is required and the value may be null.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageAcknowledgeStatus", Required = Newtonsoft.Json.Required.AllowNull)]
        public OutgoingFeedbackStatus PackageAcknowledgeStatus { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ResponsesExpected")]
        public int ResponsesExpected { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ResponsesReceived")]
        public int ResponsesReceived { get; set; }

        /// <summary>
        /// Optional responses are counted separately from ResponsesExpected and ResponsesReceived.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "OptionalResponsesReceivedCount")]
        public int OptionalResponsesReceivedCount { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageResponseStatus", Required = Newtonsoft.Json.Required.AllowNull)]
        public OutgoingFeedbackStatus PackageResponseStatus { get; set; }

        /// <summary>
        /// RecallReason and RecallDate sit alongside this flag and may be null even when it is set,
        /// since nothing here ties them together.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "Recalled", Required = Newtonsoft.Json.Required.Default)]
        public bool Recalled { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "RecallReason", Required = Newtonsoft.Json.Required.AllowNull)]
        public string RecallReason { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "RecallDate", Required = Newtonsoft.Json.Required.AllowNull)]
        public System.Nullable<System.DateTime> RecallDate { get; set; }

        /// <summary>
        /// CanIssue, Owned and Issuer are plain bools under Required.Default, so an absent key
        /// reads as false.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "CanIssue", Required = Newtonsoft.Json.Required.Default)]
        public bool CanIssue { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "Owned", Required = Newtonsoft.Json.Required.Default)]
        public bool Owned { get; set; }

        /// <summary>
        /// A bool flag under JSON "Issuer", not an issuer record.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "Issuer", Required = Newtonsoft.Json.Required.Default)]
        public bool Issuer { get; set; }

        /// <summary>
        /// An int count, like DeletedRecipientLinksCount below.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "RejectedRecipientLinks", Required = Newtonsoft.Json.Required.AllowNull)]
        public int RejectedRecipientLinks { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "DeletedRecipientLinksCount", Required = Newtonsoft.Json.Required.AllowNull)]
        public int DeletedRecipientLinksCount { get; set; }

        /// <summary>
        /// A single recipient record for the rejection; it is null when absent, and RejectedDate is
        /// likewise nullable.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "RejectedBy", Required = Newtonsoft.Json.Required.AllowNull)]
        public OutgoingRecipientInfo RejectedBy { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "RejectedDate", Required = Newtonsoft.Json.Required.AllowNull)]
        public System.Nullable<System.DateTime> RejectedDate { get; set; }

        /// <summary>
        /// A plain int with AllowNull: the key is required, and a null cannot be converted.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "CurrentResponseCycle", Required = Newtonsoft.Json.Required.AllowNull)]
        public int CurrentResponseCycle { get; set; }

        /// <summary>
        /// Status and dates of the latest response; see OutgoingLastResponse.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "LastResponse", Required = Newtonsoft.Json.Required.AllowNull)]
        public OutgoingLastResponse LastResponse { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ResponseOverdue", Required = Newtonsoft.Json.Required.AllowNull)]
        public int ResponseOverdue { get; set; }

        /// <summary>
        /// The key is required, and a null leaves Recipients null rather than empty.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "Recipients", Required = Newtonsoft.Json.Required.AllowNull)]
        public ICollection<OutgoingRecipientInfo> Recipients { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "DoesResponsesFileExist", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool DoesResponsesFileExist { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "HasAnyRejections", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool HasAnyRejections { get; set; }

        /// <summary>
        /// HasAnyRejections and FullyRejected are separate flags; nothing here derives either one
        /// from the recipient list.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "FullyRejected", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool FullyRejected { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IsResponseOriginallyRequired", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsResponseOriginallyRequired { get; set; }

        /// <summary>
        /// An untyped value, kept in whatever JSON shape arrives.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageUrls", Required = Newtonsoft.Json.Required.AllowNull)]
        public object PackageUrls { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ContextStatus")]
        public ContextStatus ContextStatus { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ConfidentialPackageAccess", Required = Newtonsoft.Json.Required.AllowNull)]
        public ConfidentialPackageAccess ConfidentialPackageAccess { get; set; }

        /// <summary>
        /// A nullable date whose key must still appear.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "LatestResponseDate", Required = Newtonsoft.Json.Required.AllowNull)]
        public System.Nullable<System.DateTime> LatestResponseDate { get; set; }
    }

    /// <summary>
    /// Outcome of the latest response: its status and two timestamps, each nullable.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class OutgoingLastResponse
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "Status", Required = Newtonsoft.Json.Required.AllowNull)]
        public System.Nullable<BRIRIBEX.Model.Enum.LastAnswerStatus> Status { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "Date", Required = Newtonsoft.Json.Required.AllowNull)]
        public System.Nullable<System.DateTime> Date { get; set; }

        /// <summary>
        /// ReactedDate is kept separate from Date; both are taken from the JSON as they are.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "ReactedDate", Required = Newtonsoft.Json.Required.AllowNull)]
        public System.Nullable<System.DateTime> ReactedDate { get; set; }
    }

    /// <summary>
    /// Recipient shape for outgoing lists. It matches DraftRecipientInfo member for member but is a
    /// separate type.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class OutgoingRecipientInfo
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "FirstName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Name { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "LastName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Surname { get; set; }

        /// <summary>
        /// Computed and get-only, so it is written on output and ignored on read.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "FullName", Required = Newtonsoft.Json.Required.Default)]
        public string FullName
        {
            get
            {
                // If both parts are null, the result is null. Otherwise string.Format turns a null
                // part into an empty string: Name "X" with Surname null gives "X ", and Name null
                // with Surname "Y" gives " Y".
                if (this.Name == null && this.Surname == null)
                {
                    return null;
                }
                else
                {
                    return string.Format("{0} {1}", this.Name, this.Surname);
                }
            }
        }

        [Newtonsoft.Json.JsonProperty(PropertyName = "EmailAddress", Required = Newtonsoft.Json.Required.AllowNull)]
        public string EmailAddress { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "CompanyName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string CompanyName { get; set; }
    }
}
