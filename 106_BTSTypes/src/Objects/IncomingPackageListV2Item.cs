/*
 * Models one entry of the incoming package list (version 2) as read from JSON. Each
 * IncomingPackageListV2Item wraps a package record and an untyped PackageUrls value. The package
 * nests issuer details, the reading user's own acknowledgement and response state, and
 * package-wide FeedbackInfo tallies. Opt-in serialization maps only attributed members. AllowNull
 * makes each such key mandatory while still permitting null, but only reference and Nullable
 * members can actually hold a null.
 */
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json.Serialization;
using System;

namespace BTSTypes.Objects
{
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class IncomingPackageListV2Package
    {
        /// <summary>
        /// JSON "PackageGuid" fills Id; a missing key makes deserialization fail.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageGuid", Required = Newtonsoft.Json.Required.AllowNull)]
        public Guid Id { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "Name", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Name { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageCode", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Code { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageType", Required = Newtonsoft.Json.Required.AllowNull)]
        public PackageType Type { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IsConfidential", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsConfidential { get; set; }

        /// <summary>
        /// The per-user view of what the reader must still do, kept apart from the package-wide
        /// tallies in Acknowledgement and Response below.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "CurrentUser", Required = Newtonsoft.Json.Required.AllowNull)]
        public CurrentUserInfo CurrentUser { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "OutgoingPackageCode", Required = Newtonsoft.Json.Required.AllowNull)]
        public string OutgoingPackageCode { get; set; }

        /// <summary>
        /// Read from JSON "IssuedBy", as an object holding the issuer's name and organization.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "IssuedBy", Required = Newtonsoft.Json.Required.AllowNull)]
        public IncomingIssuerInfo Issuer { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ClassificationLabel", Required = Newtonsoft.Json.Required.AllowNull)]
        public string ClassificationLabel { get; set; }

        /// <summary>
        /// Not nullable, so the JSON must carry a real date here; a null cannot be converted.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "IssueDate", Required = Newtonsoft.Json.Required.AllowNull)]
        public DateTime IssueDate { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IsArchived", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsArchived { get; set; }

        /// <summary>
        /// Archived, recalled and rejected are separate flags, and nothing here stops more than one
        /// of them from being set.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "IsRecalled", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsRecalled { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IsRejected", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsRejected { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "CanModify", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool CanModify { get; set; }

        /// <summary>
        /// Package-wide tallies of sent versus expected, as opposed to the per-user flags under
        /// CurrentUser.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "Acknowledgement", Required = Newtonsoft.Json.Required.AllowNull)]
        public FeedbackInfo Acknowledgement { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "Response", Required = Newtonsoft.Json.Required.AllowNull)]
        public FeedbackInfo Response { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "TypeName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string TypeName { get; set; }

        /// <summary>
        /// A plain int, so the key must be present and non-null.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "NumOptionalResponsesSent", Required = Newtonsoft.Json.Required.AllowNull)]
        public int NumOptionalResponsesSent { get; set; }

        /// <summary>
        /// Nullable with AllowNull: the key must appear, but a null value is accepted and leaves
        /// the property without a value.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "LastResponseStatus", Required = Newtonsoft.Json.Required.AllowNull)]
        public Nullable<LastAnswerStatus> LastResponseStatus { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ResponseCycle", Required = Newtonsoft.Json.Required.AllowNull)]
        public int ResponseCycle { get; set; }

        /// <summary>
        /// Stored as delivered; nothing here computes it from a due date.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "NumDaysResponseOverdue", Required = Newtonsoft.Json.Required.AllowNull)]
        public int NumDaysResponseOverdue { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "Purpose", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Purpose { get; set; }
    }

    /// <summary>
    /// Outer list entry: the package data and its URLs travel side by side.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class IncomingPackageListV2Item
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "Package", Required = Newtonsoft.Json.Required.AllowNull)]
        public IncomingPackageListV2Package Package { get; set; }

        /// <summary>
        /// Untyped, so any JSON shape under "PackageUrls" is kept as it is.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageUrls", Required = Newtonsoft.Json.Required.AllowNull)]
        public object PackageUrls { get; set; }
    }

    /// <summary>
    /// The issuer shown on an incoming package; both fields may be null.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class IncomingIssuerInfo
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "FullName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string FullName { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "OrganizationName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string OrganizationName { get; set; }
    }

    /// <summary>
    /// State of the reading user for one package.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class CurrentUserInfo
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "IsAssigned", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsAssigned { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IsApprovalRequired", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsApprovalRequired { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "Acknowledgement", Required = Newtonsoft.Json.Required.AllowNull)]
        public AcknowledgementInfo Acknowledgement { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "Response", Required = Newtonsoft.Json.Required.AllowNull)]
        public ResponseInfo Response { get; set; }

        /// <summary>
        /// The only optional member in this class: with no Required setting, the key may be absent
        /// and the value then stays null.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "IsActionRequired")]
        public Nullable<bool> IsActionRequired { get; set; }
    }

    /// <summary>
    /// Per-user acknowledgement: whether one is needed and whether it is done.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class AcknowledgementInfo
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "IsRequired", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsRequired { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IsCompleted", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsCompleted { get; set; }
    }

    /// <summary>
    /// Unlike AcknowledgementInfo, this adds an in-progress flag and a due date. It is
    /// BTSTypes.Objects.ResponseInfo, separate from the ResponseInfo declared in the GetDraft
    /// namespace.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class ResponseInfo
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "IsRequired", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsRequired { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IsCompleted", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsCompleted { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IsInProgress", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsInProgress { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "DueDate", Required = Newtonsoft.Json.Required.AllowNull)]
        public Nullable<DateTime> DueDate { get; set; }
    }

    /// <summary>
    /// Package-wide feedback tallies, used for both acknowledgement and response.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class FeedbackInfo
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "IsRequired", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsRequired { get; set; }

        /// <summary>
        /// NumSent and NumExpected are stored side by side, for example 2 of 5. The class computes
        /// nothing from them.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "NumSent", Required = Newtonsoft.Json.Required.AllowNull)]
        public int NumSent { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "NumExpected", Required = Newtonsoft.Json.Required.AllowNull)]
        public int NumExpected { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "DueDate", Required = Newtonsoft.Json.Required.AllowNull)]
        public Nullable<DateTime> DueDate { get; set; }

        /// <summary>
        /// A plain int, so unlike DueDate it has no null for "no reminder"; the key must carry a
        /// number.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "NumDaysBeforeReminder", Required = Newtonsoft.Json.Required.AllowNull)]
        public int NumDaysBeforeReminder { get; set; }
    }
}
