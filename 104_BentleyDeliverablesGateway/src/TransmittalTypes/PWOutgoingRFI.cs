/*
 * Presents an outgoing RFI package through the PWRFI display members, mostly by reading the
 * package's fields directly. Only the first entry in the package's Questions is used, for the
 * question text, priority, attachments, responses and the standard attributes. The rejecting
 * recipient and the converted recipient sequence are worked out on first use and then kept for the
 * life of the instance. Attributes and Responses are rebuilt on every read, and Attributes can
 * block while background label work started by base helpers completes.
 */
namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using global::Bentley.Deliverables.Gateway.Helpers;
    using global::Bentley.Deliverables.Gateway.Properties;
    using global::BRIRIBEX.Model.Enum;
    using global::BTSTypes;
    using static global::BTSTypes.Project;

    /// <summary>
    /// Wrapper that exposes the <see cref="OutgoingRFI"/> as the <see cref="IPWTransmittalForDisplay"/> interface
    /// </summary>
    public class PWOutgoingRFI : PWRFI
    {
        /// <summary>
        /// Every override reads from this package; the constructor stores it without a null check,
        /// so a null package fails on first member access.
        /// </summary>
        private readonly OutgoingRFI m_package;
        /// <summary>
        /// Caches the result of EnsureRejectedBy, which may legitimately be null when no recipient
        /// rejected.
        /// </summary>
        private OutgoingPackageRecipient m_rejectedBy;
        /// <summary>
        /// Separates "not yet looked up" from "looked up and found nobody", since a null
        /// m_rejectedBy alone cannot tell the two apart.
        /// </summary>
        private bool m_isRejectedByInitialized;
        /// <summary>
        /// Used only to build the value list of the classification attribute in Attributes.
        /// </summary>
        private readonly IList<Classification> m_availableClassifications;
        private readonly bool m_isClassificationRequired;
        private readonly ILogContext m_context;

        public PWOutgoingRFI(string bentleyConnectKey, ILogContext logScope, OutgoingRFI package, string currentUser, 
            IList<Classification> availableClassifications, bool isClassificationRequired) :
            base(bentleyConnectKey, currentUser)
        { 
            m_package = package;
            m_availableClassifications = availableClassifications;
            m_isClassificationRequired = isClassificationRequired;

            // The same log scope is handed to the base helpers that build attributes and
            // responses, and receives the completion message in Attributes.
            m_context = logScope;
        }

        #region Overrides of PWTransmittalBase

        public override Guid? Id => m_package.Id;
        public override string Code => m_package.Code;

        public override string Subject => m_package.Name;
        public override string Comment => m_package.Comment;
        
        public override string Classification => m_package.ClassificationLabel;

        public override DraftIssuingStates DraftIssuingState => GetDraftIssueState(m_package);

        /// <summary>
        /// Maps package issue status to the display state; NotIssued is split by review state, e.g.
        /// NotIssued with ReviewState.Rejected gives RejectedByReviewer, while NotIssued with any
        /// other review state, or any unlisted status, gives None.
        /// </summary>
        private static DraftIssuingStates GetDraftIssueState(OutgoingRFI rfi)
        {
            switch (rfi.IssueStatus)
            {
                case IssueStatus.BeingIssued: return DraftIssuingStates.PackingIssuingInProgress;
                case IssueStatus.ReceivedForReview: return DraftIssuingStates.ReceivedForReview;
                case IssueStatus.SentForReview: return DraftIssuingStates.SentForReview;
                case IssueStatus.NotIssued:
                    return rfi.ReviewState == ReviewState.Rejected ? DraftIssuingStates.RejectedByReviewer : DraftIssuingStates.None;
                default:
                    return DraftIssuingStates.None;
            }
        }
        
        public override PWTrExternalPerson IssuedBy => PWTrExternalPerson.Create(m_package.IssuedBy, true);

        public override DateTime? IssuedDate => m_package.IssuedDate;
        
        /// <summary>
        /// Both due entries use the same base ScheduleFrom helper, fed either the acknowledge or
        /// the response group of four package fields.
        /// </summary>
        public override PWScheduleEntry AcknowledgementDueDate => ScheduleFrom(m_package.AcknowledgeDueActiveType, m_package.AcknowledgeDueDate, m_package.AcknowledgeDueReminderDaysCount, m_package.AcknowledgeDueDaysAfterIssue);

        public override PWScheduleEntry ResponseDueDate => ScheduleFrom(m_package.ResponseDueActiveType, m_package.ResponseDueDate, m_package.ResponseDueReminderDaysCount, m_package.ResponseDueDaysAfterIssue);
        
        public override Guid? Reviewer => m_package.SentForReviewTo?.Id;

        public override Guid? SenderForReview => m_package.SentForReviewBy?.Id;

        public override string ReviewComment => m_package.ReviewComment;
        
        public override string RecallReason => m_package.RecallReason;
        public override DateTime? RecalledDate => m_package.RecalledDate;
        public override PWTrExternalPerson RecalledBy => PWTrExternalPerson.Create(m_package.RecalledBy, true);

        /// <summary>
        /// Picks the first recipient who must respond and has a rejected date. When Recipients is
        /// null the flag stays false, so the search is retried on the next call; once it runs, the
        /// answer is fixed even if the package's recipients later change.
        /// </summary>
        private OutgoingPackageRecipient EnsureRejectedBy()
        {
            if (!m_isRejectedByInitialized && m_package.Recipients != null)
            {
                m_rejectedBy = m_package.Recipients.FirstOrDefault(x => x.IsResponseRequired && x.RejectedDate.HasValue);
                m_isRejectedByInitialized = true;
            }

            return m_rejectedBy;
        }

        /// <summary>
        /// RejectReason and RejectedDate are null when no recipient matched in EnsureRejectedBy.
        /// </summary>
        public override string RejectReason => EnsureRejectedBy()?.RejectReason;

        public override DateTime? RejectedDate => EnsureRejectedBy()?.RejectedDate;

        public override PWTrExternalPerson RejectedBy
        {
            get
            {
                var rejectedBy = EnsureRejectedBy();
                // A new person object is built on each read of RejectedBy.
                return rejectedBy != null ? new PWTrExternalPerson(rejectedBy) : null;
            }
        }

        /// <summary>
        /// Returns null rather than an empty sequence, so callers must handle null.
        /// </summary>
        public override IEnumerable<PWRelatedVersion> RelatedVersions => null;

        #endregion

        #region Overrides of PWRFI
        public override RFIStatuses RFIStatus => GetRFIStatus(m_package);

        /// <summary>
        /// Questions is dereferenced without a null check; an empty list yields a null question
        /// text.
        /// </summary>
        public override string Question => m_package.Questions.FirstOrDefault()?.Text;

            public override Guid? ForwardedFrom => m_package.ForwardedFromIncomingRfiId;

        public override DraftTemplateType TemplateType => DraftTemplateType.NoTemplate;

        public override Guid? TemplateGuid => null;

        /// <summary>
        /// With no question, the ID falls back to Guid.Empty and the priority below falls back to
        /// Medium.
        /// </summary>
        public override Guid QuestionID => m_package.Questions.FirstOrDefault()?.Id ?? Guid.Empty;

        public override PackageQuestionPriority QuestionPriority => m_package.Questions.FirstOrDefault()?.Priority ?? PackageQuestionPriority.Medium;

        public override string FoundBy => m_package.Questions.FirstOrDefault()?.FoundBy;

        public override DateTime? FoundDate => m_package.Questions.FirstOrDefault()?.FoundDate;

        private IEnumerable<PWRFIRecipient> m_recipients;
        /// <summary>
        /// Only the query is cached, not its results: Select is deferred, so every enumeration
        /// calls ConvertRfiRecipient again and yields fresh PWRFIRecipient objects. A null
        /// recipient list at first access is cached as empty for good.
        /// </summary>
        private IEnumerable<PWRFIRecipient> Recipients => m_recipients ?? (m_recipients = m_package.Recipients?.Select(ConvertRfiRecipient) ?? Enumerable.Empty<PWRFIRecipient>());

        /// <summary>
        /// The main recipient is the first one required to respond; every other recipient counts as
        /// CC.
        /// </summary>
        public override PWRFIRecipient MainRecipient => Recipients.FirstOrDefault(x => x.NeedsToRespond);

        public override IEnumerable<PWRFIRecipient> CCRecipients => Recipients.Where(x => !x.NeedsToRespond);

        /// <summary>
        /// Every recipient comes from ConvertRfiRecipient, which sets IsAdvisory to false, so this
        /// sequence is always empty.
        /// </summary>
        public override IEnumerable<PWRFIRecipient> AdvisoryRecipients => Recipients.Where(x => x.IsAdvisory);

        /// <summary>
        /// Null, not empty, when the package has no question.
        /// </summary>
        public override IEnumerable<PWRFIAttachment> Attachments => m_package.Questions.FirstOrDefault()?.Files.Select(ConvertRfiAttachment);

        public override IEnumerable<PWRFIResponse> Responses
        {
            get
            {
                // Null when there is no question; otherwise the answers are converted and sorted
                // by Iteration.
                var question = m_package.Questions.FirstOrDefault();
                return question
                    ?.Answers
                    .Select((qa) => CreateRFIResponse(m_context, qa, question.RecipientAnswerPropertyTemplates, EbSettings))
                    .OrderBy(x => x.Iteration);
            }
        }

        /// <summary>
        /// Rejection takes precedence in AckStatus: a recipient with both a rejected and an
        /// acknowledged date is reported as Rejected.
        /// </summary>
        private static PWRFIRecipient ConvertRfiRecipient(OutgoingPackageRecipient recipient)
        {
            return new PWRFIRecipient
            {
                Id = recipient.Id,
                Uri = recipient.RecipientUri,
                NeedsToAcknowledge = recipient.IsAcknowledgeRequired,
                NeedsToRespond = recipient.IsResponseRequired,
                IsAdvisory = false,
                IsDelegate = false,
                Comment = recipient.Comment,
                AckStatus = recipient.RejectedDate != null ? PWAckStatus.Rejected : recipient.AcknowledgedDate != null ? PWAckStatus.Acknowledged : PWAckStatus.None,
                AcknowledgedOn = recipient.AcknowledgedDate,
                HasResponded = recipient.RespondedDate != null,
                Person = new PWTrExternalPerson(recipient)
            };
        }

        /// <summary>
        /// Adapts the question file to the base overload taking the file's ID and file record.
        /// </summary>
        private static PWRFIAttachment ConvertRfiAttachment(OutgoingRFIQuestionFile item)
        {
            return ConvertRfiAttachment(item.Id, item.File);
        }

        public override DateTime CreatedDate => m_package.CreatedDate;

        public override PWTrExternalPerson CreatedBy => PWTrExternalPerson.Create(m_package.CreatedBy, true);

        public override DateTime LastModifiedDate => m_package.LastModifiedDate;

        public override PWTrExternalPerson LastModifiedBy => PWTrExternalPerson.Create(m_package.LastModifiedBy, true);

        public override IEnumerable<PWRFIAttribute> Attributes
        {
            get
            {
                // The list is rebuilt on every read of Attributes; nothing is cached.
                var atts = new List<PWRFIAttribute>();
                var question = m_package.Questions.FirstOrDefault();
                
                if (question != null)
                {
                    // The classification attribute is prepared and then added only when there is a
                    // value list or a non-empty current label.
                    var classificationAttribute =
                        new PWRFIAttribute(CreateRfiAttributeId((int)PWOutgoingRFIStandardProperties.Classification, AttributeDataType.String), Resources.Label_RFI_Classification, m_package.ClassificationLabel)
                        {
                            ValueList = CreateClassificationAttributeValueList(m_availableClassifications, m_package.ClassificationLabel),
                            IsRequired = m_isClassificationRequired
                        };
                    
                    // The priority is stored as its numeric enum value in text, e.g. a priority
                    // whose underlying value is 2 becomes "2".
                    var priorityAttribute = new PWRFIAttribute(CreateRfiAttributeId((int)PWOutgoingRFIStandardProperties.Priority, AttributeDataType.String), Resources.Label_RFI_Priority, ((int)question.Priority).ToString())
                        {
                            ValueList = CreatePriorityAttributeValueList(),
                            Role = PWRFIAttributeRole.Priority
                        };

                            if (classificationAttribute.ValueList != null ||
                                    !string.IsNullOrEmpty(m_package.ClassificationLabel))
                            {
                                atts.Add(classificationAttribute);
                            }

                            atts.Add(priorityAttribute);
                    atts.Add(new PWRFIAttribute(CreateRfiAttributeId((int)PWOutgoingRFIStandardProperties.FoundBy, AttributeDataType.String), Resources.Label_RFI_Found_By, question.FoundBy));
                    // The found date is converted to local time and formatted with the current
                    // culture.
                    atts.Add(new PWRFIAttribute(CreateRfiAttributeId((int)PWOutgoingRFIStandardProperties.FoundDate, AttributeDataType.String), Resources.Label_RFI_Date_Found, question.FoundDate?.ToLocalTime().ToString()));
                }

                var tasks = new List<Task>();
                // Templatable values are keyed by template ID; if two share an ID, the later one
                // in the package wins.
                var templates = new Dictionary<Guid, OutgoingPackageTemplatableProperty>();
                if (m_package.TemplatableProperties != null)
                {
                    foreach (var tp in m_package.TemplatableProperties)
                    {
                        templates[tp.Template.Id] = tp;
                    }
                }

                if (m_package.TemplatablePropertyTemplates != null)
                    foreach (var template in m_package.TemplatablePropertyTemplates)
                    {
                        // Each template yields an attribute even without a stored value, in which
                        // case null is passed.
                        var value = templates.ContainsKey(template.Id) ? templates[template.Id].Value : null;
                        // The helper may add pending work to tasks, which is awaited below before
                        // the list is returned.
                        CreatePWRFIAttribute(m_context, atts, value, template, EbSettings, tasks, false);
                    }

                if (tasks.Any())
                {
                    // The boolean from WaitAll is not inspected, so the attributes are returned
                    // and the message is logged whether or not all tasks finished within
                    // EbLabelTimeout.
                    Task.WaitAll(tasks.ToArray(), EbLabelTimeout);
                    m_context.Log("Finished pending tasks");
                }

                // Sorting by Id puts the standard attributes and template attributes in one stable
                // order.
                return atts.OrderBy(a => a.Id);
            }
        }

        #endregion

        /// <summary>
        /// Builds one response from an answer. RecipientId comes from MainRecipient, and
        /// attachments become an empty array when the answer has no files. Document ID, binding ID
        /// and sequence number are each read from the file's bindings through PWHelper, and custom
        /// attributes are collected from the question's answer templates.
        /// </summary>
        private PWRFIResponse CreateRFIResponse(ILogContext logScope, OutgoingRFIQuestionAnswer qa, OutgoingPackageItemAttributeTemplate[] attributeTemplates, ICollection<EBStorageSettings> ebStorageSettings)
        {
            return new PWRFIResponse
            {
                Id = qa.Id,
                RecipientId = MainRecipient.Id,
                Text = qa.Text,
                Type = qa.Type,
                Attachments = qa.Files?.Select(qaf => new PWResponseAttachment
                {
                    FileInstanceId = qaf.File.Id,
                    FileName = qaf.File.Name,
                    TransmittalDocUri = new Uri(qaf.File.Url),
                    PWAttachmentGuid = PWHelper.GetPWDocId(qaf.File.Bindings),
                    BindingId = PWHelper.GetPWBindingId(qaf.File.Bindings),
                    PwSequenceNo = PWHelper.GetPWDocSequence(qaf.File.Bindings),
                    Size = qaf.File.Size
                }).ToArray() ?? Array.Empty<PWResponseAttachment>(),
                Iteration = qa.Iteration,
                AnswerDueDate = qa.DueDate,
                AnsweredDate = qa.Date,
                ReactionText = qa.ReactionText,
                ReactedDate = qa.ReactedDate,
                ReactionType = qa.ReactionType,
                ReactionDueDate = qa.ReactionDueDate,
                ReactedBy = PWTrExternalPerson.Create(qa.ReactedBy, true),
                CustomAttributes = CollectCustomAttributes(logScope,
                    attributeTemplates,
                    qa.TemplatableProperties,
                    ebStorageSettings,
                    false)
            };
        }
    }
}
