/*
 * Describes one entry of an incoming-package list as JSON for Newtonsoft.Json, together with
 * nested types for the issuer or rejecter, the last response, feedback status and the current
 * user's statuses. Every class is opt-in, so only members carrying JsonProperty are read or
 * written. Most members are marked Required.AllowNull, meaning the key must be present even though
 * its value may be null. Several JSON names differ from the property names, such as PackageGuid
 * for Id and Name for Subject.
 */
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json.Serialization;
using System;

namespace BTSTypes.Objects
{
    /// <summary>
    /// Properties without a Required setting (RecallReason, RecallDate and ContextStatus) may be
    /// absent from the JSON; every other key of this class must appear.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class IncomingPackageListItem
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "IsProjectEnabled", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsProjectEnabled { get; set; }

        /// <summary>
        /// The JSON key PackageGuid is read into Id, and its GUID string becomes a System.Guid.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageGuid", Required = Newtonsoft.Json.Required.AllowNull)]
        public System.Guid Id { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageCode", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Code { get; set; }

        /// <summary>
        /// Here the JSON key Name holds the package's subject, whereas in IncomingRecipientInfo the
        /// key FirstName maps to a property called Name.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "Name", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Subject { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ClassificationLabel", Required = Newtonsoft.Json.Required.AllowNull)]
        public string ClassificationLabel { get; set; }

        /// <summary>
        /// IssuedDate is a non-nullable DateTime, while RecallDate and RejectedDate are nullable
        /// and can carry null.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "IssuedDate", Required = Newtonsoft.Json.Required.AllowNull)]
        public System.DateTime IssuedDate { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "CanIssue", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool CanIssue { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "Recalled", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool Recalled { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "RecallReason")]
        public string RecallReason { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "RecallDate")]
        public System.Nullable<DateTime> RecallDate { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IsArchived", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsArchived { get; set; }

        /// <summary>
        /// Type holds the enum value, while TypeName and PurposeName carry text; the JSON key
        /// PackagePurpose maps to PurposeName.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageType", Required = Newtonsoft.Json.Required.AllowNull)]
        public PackageType Type { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageTypeName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string TypeName { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackagePurpose", Required = Newtonsoft.Json.Required.AllowNull)]
        public string PurposeName { get; set; }

        /// <summary>
        /// The issuer and the rejecter share IncomingRecipientInfo; RejectedBy pairs with the
        /// nullable RejectedDate.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "IssuedBy", Required = Newtonsoft.Json.Required.AllowNull)]
        public IncomingRecipientInfo IssuedBy { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IssuedPackageCode", Required = Newtonsoft.Json.Required.AllowNull)]
        public string IssuedPackageCode { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "RejectedBy", Required = Newtonsoft.Json.Required.AllowNull)]
        public IncomingRecipientInfo RejectedBy { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "RejectedDate", Required = Newtonsoft.Json.Required.AllowNull)]
        public Nullable<DateTime> RejectedDate { get; set; }

        /// <summary>
        /// Acknowledgements and responses each have an expected and a sent counter. They are plain
        /// ints, and nothing in this class ties a sent count to its expected count.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "AcknowledgementsExpected", Required = Newtonsoft.Json.Required.AllowNull)]
        public int AcknowledgementsExpected { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "AcknowledgementsSent", Required = Newtonsoft.Json.Required.AllowNull)]
        public int AcknowledgementsSent { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ResponsesExpected", Required = Newtonsoft.Json.Required.AllowNull)]
        public int ResponsesExpected { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ResponsesSent", Required = Newtonsoft.Json.Required.AllowNull)]
        public int ResponsesSent { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "OptionalResponsesSentCount", Required = Newtonsoft.Json.Required.AllowNull)]
        public int OptionalResponsesSentCount { get; set; }

        /// <summary>
        /// Package-wide acknowledgement and response states share IncomingFeedbackStatus, while the
        /// current user's versions use subclasses that add their own fields.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageAcknowledgeStatus", Required = Newtonsoft.Json.Required.AllowNull)]
        public IncomingFeedbackStatus PackageAcknowledgeStatus { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "CurrentUserAcknowledgeStatus", Required = Newtonsoft.Json.Required.AllowNull)]
        public CurrentUserAcknowledgeStatus CurrentUserAcknowledgeStatus { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageResponseStatus", Required = Newtonsoft.Json.Required.AllowNull)]
        public IncomingFeedbackStatus PackageResponseStatus { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "CurrentUserResponseStatus", Required = Newtonsoft.Json.Required.AllowNull)]
        public CurrentUserResponseStatus CurrentUserResponseStatus { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "CurrentUserApprovalStatus", Required = Newtonsoft.Json.Required.AllowNull)]
        public CurrentUserApprovalStatus CurrentUserApprovalStatus { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "AssignedToMe", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool AssignedToMe { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "InCc", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool InCc { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "CanModify", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool CanModify { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IssuedFromCompanyName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string IssuedFromCompanyName { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "CurrentResponseCycle", Required = Newtonsoft.Json.Required.AllowNull)]
        public int CurrentResponseCycle { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageContentStatus", Required = Newtonsoft.Json.Required.AllowNull)]
        public PackageContentStatus PackageContentStatus { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "LastResponse", Required = Newtonsoft.Json.Required.AllowNull)]
        public IncomingLastResponse LastResponse { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ResponseOverdue", Required = Newtonsoft.Json.Required.AllowNull)]
        public int ResponseOverdue { get; set; }

        /// <summary>
        /// Typed as object, so the JSON value is kept in whatever shape it arrives; Newtonsoft
        /// gives a JToken for objects and arrays.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "PackageUrls", Required = Newtonsoft.Json.Required.AllowNull)]
        public object PackageUrls { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ContextStatus")]
        public ContextStatus ContextStatus { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ConfidentialPackageAccess", Required = Newtonsoft.Json.Required.AllowNull)]
        public ConfidentialPackageAccess ConfidentialPackageAccess { get; set; }
    }

    /// <summary>
    /// The status and both dates are nullable, so a package with no response yet can carry null in
    /// all three.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class IncomingLastResponse
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "Status", Required = Newtonsoft.Json.Required.AllowNull)]
        public System.Nullable<BRIRIBEX.Model.Enum.LastAnswerStatus> Status { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "Date", Required = Newtonsoft.Json.Required.AllowNull)]
        public Nullable<DateTime> Date { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ReactedDate", Required = Newtonsoft.Json.Required.AllowNull)]
        public Nullable<DateTime> ReactedDate { get; set; }
    }

    /// <summary>
    /// Name and Surname hold the JSON keys FirstName and LastName, and FullName is computed from
    /// them.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class IncomingRecipientInfo
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "FirstName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Name { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "LastName", Required = Newtonsoft.Json.Required.AllowNull)]
        public string Surname { get; set; }

        /// <summary>
        /// FullName has no setter and uses the default requirement, so it is written out on
        /// serialization and always recomputed from Name and Surname. It is null only when both
        /// parts are null; otherwise the two are joined with one space, so Name "First" with
        /// Surname null gives "First " with a trailing space.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "FullName", Required = Newtonsoft.Json.Required.Default)]
        public string FullName
        {
            get
            {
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

    /// <summary>
    /// Shared base for feedback states: whether feedback is required and completed, the completion
    /// and due dates, and an optional ReminderDaysCount.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class IncomingFeedbackStatus
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "IsRequired", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsRequired { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IsCompleted", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsCompleted { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "CompletedDate", Required = Newtonsoft.Json.Required.AllowNull)]
        public Nullable<DateTime> CompletedDate { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "DueDate", Required = Newtonsoft.Json.Required.AllowNull)]
        public Nullable<DateTime> DueDate { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "ReminderDaysCount", Required = Newtonsoft.Json.Required.AllowNull)]
        public Nullable<int> ReminderDaysCount { get; set; }
    }

    /// <summary>
    /// Adds the current user's AdditionalResponder flag and IsAdditionalActionRequired, which may
    /// be absent from the JSON. The base class's JsonProperty members are serialized as well.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class CurrentUserAcknowledgeStatus : IncomingFeedbackStatus
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "AdditionalResponder", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool AdditionalResponder { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IsAdditionalActionRequired")]
        public bool IsAdditionalActionRequired { get; set; }
    }

    /// <summary>
    /// Carries the same two additions as the acknowledge variant plus IsInProgress. It is a
    /// separate class, so the two status types are not interchangeable.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class CurrentUserResponseStatus : IncomingFeedbackStatus
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "AdditionalResponder", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool AdditionalResponder { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IsInProgress", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsInProgress { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "IsAdditionalActionRequired")]
        public bool IsAdditionalActionRequired { get; set; }
    }

    /// <summary>
    /// Holds only IsRequired and does not derive from IncomingFeedbackStatus, so it carries no
    /// dates and no completion flag.
    /// </summary>
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class CurrentUserApprovalStatus
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "IsRequired", Required = Newtonsoft.Json.Required.AllowNull)]
        public bool IsRequired { get; set; }
    }
}
