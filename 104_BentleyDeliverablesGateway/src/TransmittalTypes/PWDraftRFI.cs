/*
 * Represents an RFI that has not been issued. The subject and both due dates are fixed at
 * construction, while the id, question, comment, classification, template, recipients, attachments
 * and attributes are filled in afterwards through the Set methods. Every issuing, review, recall,
 * rejection, response and audit member returns null, DateTime.MinValue or a fixed value, because
 * the class stores none of them.
 */
using System;
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    public class PWDraftRFI : PWRFI
    {
        #region Properties
        private Guid? m_id;
        private readonly String m_subject;
        private String m_comment;
        private String m_classification;
        private readonly PWScheduleEntry m_acknowledgementDueDate;
        private readonly PWScheduleEntry m_responseDueDate;
        private string m_question;
        private Guid? m_forwardedFrom;
        private Guid m_questionId;
        private PWRFIRecipient m_mainRecipient;
        private IEnumerable<PWRFIRecipient> m_ccRecipients;
        private IEnumerable<PWRFIAttachment> m_attachments;
        private IEnumerable<PWRFIAttribute> m_attributes;
        private DraftTemplateType m_templateType;
        private Guid? m_templateGuid;
        #endregion

        /// <summary>
        /// Only the subject and the due dates are readonly, so they cannot change after
        /// construction. The base receives null as its second argument.
        /// </summary>
        public PWDraftRFI(String bentleyConnectKey, String subject, PWScheduleEntry acknowledgementDueDate, PWScheduleEntry responseDueDate)  : base(bentleyConnectKey, null){
            m_acknowledgementDueDate = acknowledgementDueDate;
            m_responseDueDate = responseDueDate;
            m_subject = subject;
        }

        /// <summary>
        /// Null until SetId is called.
        /// </summary>
        public override Guid? Id => m_id;

        public void SetId(Guid? id) {
            m_id = id;
        }

        /// <summary>
        /// Always null for a draft, whatever has been set.
        /// </summary>
        public override String Code => null;

        public override String Subject => m_subject;

        public override String Comment => m_comment;

        public void SetComment(String comment) {
            m_comment = comment;
        }

        public override String Classification => m_classification;

        public void SetClassification(String classification) {
            m_classification = classification;
        }

        public override DraftIssuingStates DraftIssuingState => DraftIssuingStates.None;

        public override PWTrExternalPerson IssuedBy => null;

        public override DateTime? IssuedDate => null;

        public override PWScheduleEntry AcknowledgementDueDate => m_acknowledgementDueDate;

        public override PWScheduleEntry ResponseDueDate => m_responseDueDate;

        public override Guid? Reviewer => null;

        public override Guid? SenderForReview => null;
        public override String ReviewComment => null;

        public override string RecallReason => null;

        public override DateTime? RecalledDate => null;

        public override PWTrExternalPerson RecalledBy => null;

        public override string RejectReason => null;

        public override DateTime? RejectedDate => null;

        public override PWTrExternalPerson RejectedBy => null;

        public override IEnumerable<PWRelatedVersion> RelatedVersions => null;

        /// <summary>
        /// The status is always Draft, independent of the setters.
        /// </summary>
        public override RFIStatuses RFIStatus => RFIStatuses.Draft;

        public override String Question => m_question;
        public void SetQuestion(String question) {
            m_question = question;
        }

        /// <summary>
        /// Null until SetForwardedFrom is called; passing null clears it.
        /// </summary>
        public override Guid? ForwardedFrom => m_forwardedFrom;
        public override DraftTemplateType TemplateType => m_templateType;
        public override Guid? TemplateGuid => m_templateGuid;


        /// <summary>
        /// Type and guid are set in one call, so the template pair always changes together.
        /// </summary>
        public void SetTemplate(DraftTemplateType templateType, Guid? templateGuid) {
            m_templateType = templateType;
            m_templateGuid = templateGuid;
        }

        public void SetForwardedFrom(Guid? guid) {
            m_forwardedFrom = guid;
        }

        /// <summary>
        /// Guid.Empty until SetQuestionID is called, because the field is a non-nullable Guid.
        /// </summary>
        public override Guid QuestionID => m_questionId;
        public void SetQuestionID(Guid question) {
            m_questionId = question;
        }

        /// <summary>
        /// The priority is fixed at Medium and has no setter.
        /// </summary>
        public override PackageQuestionPriority QuestionPriority => PackageQuestionPriority.Medium;

        public override string FoundBy => null;

        public override DateTime? FoundDate => null;

        public override PWRFIRecipient MainRecipient => m_mainRecipient;

        public void SetMainRecipient(PWRFIRecipient mainRecipient) {
            m_mainRecipient = mainRecipient;
        }

        public override IEnumerable<PWRFIRecipient> CCRecipients => m_ccRecipients;

        /// <summary>
        /// Stores the given sequence as is, so a deferred query passed here runs again on each read
        /// of CCRecipients.
        /// </summary>
        public void SetCCRecipients(IEnumerable<PWRFIRecipient> recipients) {
            m_ccRecipients = recipients;
        }

        public override IEnumerable<PWRFIRecipient> AdvisoryRecipients => null;

        public override IEnumerable<PWRFIAttachment> Attachments => m_attachments;

        public void SetAttachments(IEnumerable<PWRFIAttachment> attachments) {
            m_attachments = attachments;
        }

        /// <summary>
        /// Responses and advisory recipients are null rather than empty, so callers must check for
        /// null before enumerating.
        /// </summary>
        public override IEnumerable<PWRFIResponse> Responses => null;

        public override PWTrExternalPerson CreatedBy => null;

        /// <summary>
        /// The non-nullable dates use DateTime.MinValue to mean no value.
        /// </summary>
        public override DateTime CreatedDate => DateTime.MinValue;

        public override PWTrExternalPerson LastModifiedBy => null;

        public override DateTime LastModifiedDate => DateTime.MinValue;

        public override IEnumerable<PWRFIAttribute> Attributes => m_attributes;

        public void SetAttributes(IEnumerable<PWRFIAttribute> attributes) {
            m_attributes = attributes;
        }
    }
}
