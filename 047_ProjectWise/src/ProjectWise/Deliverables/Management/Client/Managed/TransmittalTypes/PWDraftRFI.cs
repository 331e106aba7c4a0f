/*
 * Holds an RFI that exists only as a client-side draft. The subject and the two due-date schedules
 * are fixed by the constructor. The id, comment, classification, question, template, forwarding
 * source, recipients, attachments and attributes are filled in afterwards through the Set methods.
 * The overrides with no backing field return fixed values: null for people, dates, review, recall,
 * rejection, response and advisory data, MinValue for the two non-nullable dates, Draft for the
 * status, Normal for priority and None for the issuing state. Code reading it through the PWRFI
 * base therefore sees an RFI that has never been issued.
 */
using System;
using System.Collections.Generic;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWDraftRFI : PWRFI
    {
        /// <summary>
        /// Only the subject and the two schedule entries are set here, and they stay readonly. The
        /// second base argument, which the outgoing type fills with the current user, is null here.
        /// Every other field starts at its default (null, Guid.Empty or the enum's zero value)
        /// until its Set method is called.
        /// </summary>
        public PWDraftRFI(string bentleyConnectKey, string subject, PWScheduleEntry acknowledgementDueDate,
           PWScheduleEntry responseDueDate) :
            base(bentleyConnectKey, null)
        {
            this.m_acknowledgementDueDate = acknowledgementDueDate;
            this.m_responseDueDate = responseDueDate;
            this.m_subject = subject;
        }

        /// <summary>
        /// Null until SetId is called; SetId can also set it back to null.
        /// </summary>
        private Guid? m_id;

        public override Guid? Id
        {
            get { return this.m_id; }
        }

        public void SetId(Guid? id)
        {
            this.m_id = id;
        }

        /// <summary>
        /// A draft has no code, so this is null whatever else has been set.
        /// </summary>
        public override string Code
        {
            get { return null; }
        }

        private readonly string m_subject;

        public override string Subject
        {
            get { return this.m_subject; }
        }

        private string m_comment;

        public override string Comment
        {
            get { return this.m_comment; }
        }

        public void SetComment(string comment)
        {
            this.m_comment = comment;
        }

        private string m_classification;

        public override string Classification
        {
            get { return this.m_classification; }
        }

        public void SetClassification(string classification)
        {
            this.m_classification = classification;
        }

        public override DraftIssuingStates DraftIssuingState
        {
            get { return DraftIssuingStates.None; }  // we should never get here, because this is an RFI from BL
        }

        public override PWTrExternalPerson IssuedBy
        {
            get { return null; }  // RFI didn't leave the BL yet (it is not even issued there)
        }

        public override DateTime? IssuedDate
        {
            get { return null; }  // RFI didn't leave the BL yet (it is not even issued there)
        }

        private readonly PWScheduleEntry m_acknowledgementDueDate;

        public override PWScheduleEntry AcknowledgementDueDate
        {
            get { return this.m_acknowledgementDueDate; }
        }

        private readonly PWScheduleEntry m_responseDueDate;

        public override PWScheduleEntry ResponseDueDate
        {
            get { return this.m_responseDueDate; }
        }

        public override Guid? Reviewer
        {
            get { return null; } // not used in a draft RFI
        }

        public override Guid? SenderForReview
        {
            get { return null; } // not used in a draft RFI
        }

        public override string ReviewComment
        {
            get { return null; } // not used in a draft RFI
        }

        public override string RecallReason
        {
            get { return null; } // not used in a draft RFI
        }

        public override DateTime? RecalledDate
        {
            get { return null; } // not used in a draft RFI
        }

        public override PWTrExternalPerson RecalledBy
        {
            get { return null; } // not used in a draft RFI
        }

        public override string RejectReason
        {
            get { return null; } // not used in a draft RFI
        }

        public override DateTime? RejectedDate
        {
            get { return null; } // not used in a draft RFI
        }

        public override PWTrExternalPerson RejectedBy
        {
            get { return null; } // not used in a draft RFI
        }

        public override IEnumerable<PWRelatedVersion> RelatedVersions
        {
            get { return null; }
        }

        /// <summary>
        /// Fixed at Draft, since no setter touches the status; the outgoing type instead derives
        /// its status from the package.
        /// </summary>
        public override RFIStatuses RFIStatus
        {
            get { return RFIStatuses.Draft; }
        }

        private string m_question;

        public override string Question
        {
            get { return this.m_question; }
        }

        public void SetQuestion(string question)
        {
            this.m_question = question;
        }

        private Guid? m_forwardedFrom;

        public override Guid? ForwardedFrom
        {
            get { return this.m_forwardedFrom; }
        }


        /// <summary>
        /// Holds the enum's default value until SetTemplate runs. SetTemplate writes it together
        /// with m_templateGuid, so the type and the Guid always come from the same call.
        /// </summary>
        private DraftTemplateType m_templateType;

        public override DraftTemplateType TemplateType
        {
            get { return this.m_templateType; }
        }

        private Guid? m_templateGuid;

        public override Guid? TemplateGuid
        {
            get { return this.m_templateGuid; }
        }

        public void SetTemplate(DraftTemplateType templateType, Guid? templateGuid)
        {
            this.m_templateType = templateType;
            this.m_templateGuid = templateGuid;
        }

        public void SetForwardedFrom(Guid? guid)
        {
            this.m_forwardedFrom = guid;
        }

        /// <summary>
        /// Stays Guid.Empty until SetQuestionID is called, which matches what the outgoing type
        /// returns when it has no question.
        /// </summary>
        private Guid m_questionId;

        public override Guid QuestionID
        {
            get { return this.m_questionId; }
        }

        public void SetQuestionID(Guid question)
        {
            this.m_questionId = question;
        }

        /// <summary>
        /// Fixed at Normal; a draft has no setter for its priority.
        /// </summary>
        public override BRIRIBEX.Model.Enum.PackageQuestionPriority QuestionPriority
        {
            get { return BRIRIBEX.Model.Enum.PackageQuestionPriority.Normal; }
        }

        public override string FoundBy
        {
            get { return null; }
        }

        public override DateTime? FoundDate
        {
            get { return null; }
        }

        private PWRFIRecipient m_mainRecipient;

        public override PWRFIRecipient MainRecipient
        {
            get { return this.m_mainRecipient; }
        }

        public void SetMainRecipient(PWRFIRecipient mainRecipient)
        {
            this.m_mainRecipient = mainRecipient;
        }

        /// <summary>
        /// Stored as the caller passes it, so if the argument is a lazy query, every read of
        /// CCRecipients runs it again.
        /// </summary>
        private IEnumerable<PWRFIRecipient> m_ccRecipients;

        public override IEnumerable<PWRFIRecipient> CCRecipients
        {
            get { return this.m_ccRecipients; }
        }

        public void SetCCRecipients(IEnumerable<PWRFIRecipient> recipients)
        {
            this.m_ccRecipients = recipients;
        }

        public override IEnumerable<PWRFIRecipient> AdvisoryRecipients
        {
            get { return null; } // not used in a draft RFI
        }

        /// <summary>
        /// Null until SetAttachments is called; the sequence is stored as given, just like the
        /// recipients.
        /// </summary>
        private IEnumerable<PWRFIAttachment> m_attachments;
        public override IEnumerable<PWRFIAttachment> Attachments
        {
            get { return this.m_attachments; }
        }

        public void SetAttachments(IEnumerable<PWRFIAttachment> attachments)
        {
            this.m_attachments = attachments;
        }

        public override IEnumerable<PWRFIResponse> Responses
        {
            get { return null; } // we should never get here, because this is an RFI from BL
        }

        public override PWTrExternalPerson CreatedBy
        {
            get { return null; } // not used in a draft RFI
        }

        /// <summary>
        /// DateTime is not nullable, so MinValue is returned here where the other unused members
        /// return null.
        /// </summary>
        public override DateTime CreatedDate
        {
            get { return DateTime.MinValue; } // not used in a draft RFI
        }

        public override PWTrExternalPerson LastModifiedBy
        {
            get { return null; } // not used in a draft RFI
        }

        public override DateTime LastModifiedDate
        {
            get { return DateTime.MinValue; } // not used in a draft RFI
        }

        /// <summary>
        /// Holds whatever SetAttributes last stored, or null. The outgoing type, by contrast,
        /// rebuilds its attributes from its package on every read.
        /// </summary>
        private IEnumerable<PWRFIAttribute> m_attributes;
        public override IEnumerable<PWRFIAttribute> Attributes
        {
            get { return this.m_attributes; }
        }

        public void SetAttributes(IEnumerable<PWRFIAttribute> attributes)
        {
            this.m_attributes = attributes;
        }
    }
}
