/*
 * Shapes one row of a draft package list as exchanged in JSON, together with its feedback-status
 * and recipient types. Under opt-in serialization only members that carry JsonProperty are mapped,
 * and several of them use different JSON names. An AllowNull member must appear in the JSON but
 * may be null. A member with no Required setting may be missing and then keeps its default.
 * DraftRecipientInfo derives a FullName from the first and last names for output.
 */
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json.Serialization;
using System;
using System.Collections.Generic;

namespace BTSTypes.Objects
{
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class DraftPackageListItem
    {
        /// <summary>
        /// Read from "PackageGuid". AllowNull makes the key mandatory, but a JSON null cannot be
        /// converted into the non-nullable Guid, so a real value is needed.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageGuid", Required = Newtonsoft.Json.Required.AllowNull)]
        public Guid Id { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageType", Required = Newtonsoft.Json.Required.AllowNull)]
        public PackageType Type { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageTypeName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string TypeName { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageCode", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Code { get; set; }

        /// <summary>
        /// JSON "Name" lands in Subject, not in a member called Name.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "Name", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Subject { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ClassificationLabel", Required = Newtonsoft.Json.Required.AllowNull)]
        public string ClassificationLabel { get; set; }

        /// <summary>
        /// Nullable, so unlike Id this accepts an explicit JSON null.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "CreatedDate", Required = Newtonsoft.Json.Required.AllowNull)]
        public Nullable<DateTime> CreatedDate { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackagePurpose", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Purpose { get; set; }

        /// <summary>
        /// Holds a nested DraftFeedbackStatus object. The key is required, but its value may be
        /// null.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "PlannedIssueStatus", Required = Newtonsoft.Json.Required.AllowNull)]
        public DraftFeedbackStatus PlannedIssueStatus { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IssueStatus", Required = Newtonsoft.Json.Required.AllowNull)]
        public IssueStatus IssueStatus { get; set; }

        /// <summary>
        /// The key is required, and a null leaves Recipients null, so callers cannot count on an
        /// empty sequence.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "Recipients", Required = Newtonsoft.Json.Required.AllowNull)]
        public IEnumerable<DraftRecipientInfo> Recipients { get; set; }

        /// <summary>
        /// No Required setting: the key may be absent, and then the property keeps its default.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "ReviewState")]
        public DraftReviewState ReviewState { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "SentForReviewComment")]
        public string SentForReviewComment { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ReviewComment")]
        public string ReviewComment { get; set; }

        /// <summary>
        /// The key is required, and a JSON null cannot fill the non-nullable bool.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "CanIssue", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool CanIssue { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "CanDelete", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool CanDelete { get; set; }

        /// <summary>
        /// Typed as object, so whatever JSON shape arrives is kept without a fixed schema.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageUrls", Required = Newtonsoft.Json.Required.AllowNull)]
        public object PackageUrls { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "Owned", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool Owned { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ToReview", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool ToReview { get; set; }

        /// <summary>
        /// The due-date group below (active type, fixed date, days after issue) is entirely
        /// nullable and optional, so any of these values may be missing or null.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "AcknowledgeDueActiveType")]
        public System.Nullable<ActiveDueDateType> AcknowledgeDueActiveType { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "AcknowledgeDueDate")]
        public System.Nullable<System.DateTime> AcknowledgeDueDate { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "AcknowledgeDueDaysAfterIssue")]
        public System.Nullable<int> AcknowledgeDueDaysAfterIssue { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ResponseDueActiveType")]
        public System.Nullable<ActiveDueDateType> ResponseDueActiveType { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ResponseDueDate")]
        public System.Nullable<System.DateTime> ResponseDueDate { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ResponseDueDaysAfterIssue")]
        public System.Nullable<int> ResponseDueDaysAfterIssue { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ContextStatus")]
        public ContextStatus ContextStatus { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ConfidentialPackageAccess", Required = Newtonsoft.Json.Required.AllowNull)]
        public ConfidentialPackageAccess ConfidentialPackageAccess { get; set; }
    }

    /// <summary>
    /// Records whether feedback on a draft is required and completed, with an optional due date and
    /// reminder interval.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class DraftFeedbackStatus
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "IsRequired", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsRequired { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IsCompleted", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsCompleted { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "DueDate", Required = Newtonsoft.Json.Required.AllowNull)]
        public Nullable<DateTime> DueDate { get; set; }

        /// <summary>
        /// Nullable, so a null here means no reminder count was supplied.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "ReminderDaysCount", Required = Newtonsoft.Json.Required.AllowNull)]
        public Nullable<int> ReminderDaysCount { get; set; }
    }

    /// <summary>
    /// A recipient of a draft; its serialized FullName is computed rather than stored.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class DraftRecipientInfo
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "FirstName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Name { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "LastName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Surname { get; set; }

        /// <summary>
        /// Get-only: the value is written on output and ignored when reading, since there is no
        /// setter.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "FullName", Required = Newtonsoft.Json.Required.Default)]
        public string FullName
        {
            get
            {
                // If both parts are null, the result is null. Otherwise string.Format renders a
                // null part as empty: Name "X" with Surname null gives "X " with a trailing space,
                // and Name null with Surname "Y" gives " Y".
                if (this.Name == null && this.Surname == null)
                {
                    return null;
                }
                return string.Format("{0} {1}", this.Name, this.Surname);
            }
        }

        [Newtonsoft.Json.JsonProperty(PropertyName = "EmailAddress", Required = Newtonsoft.Json.Required.AllowNull)]
        public string EmailAddress { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "CompanyName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string CompanyName { get; set; }
    }
}
