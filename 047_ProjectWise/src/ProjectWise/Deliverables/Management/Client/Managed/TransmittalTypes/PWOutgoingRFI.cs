/*
 * Wraps an OutgoingRFI package and exposes it through the PWRFI base members, reading most values
 * straight from the package on each call. The question members use the package's first question.
 * Recipients are converted through one cached query and split by whether a response is required.
 * The rejecting recipient is looked up lazily and then remembered. Attributes combine built-in
 * entries with custom ones made by a base helper, which may start tasks that are awaited with a
 * timeout before the list is sorted by Id.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using System.Threading.Tasks;
using BRIRIBEX.Model.Utilities;
using Bentley.Bts.Utilities;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWOutgoingRFI : PWRFI
    {
        private readonly OutgoingRFI m_package;
        /// <summary>
        /// Cache for EnsureRejectedBy. The flag tells "not searched yet" apart from "searched and
        /// nobody rejected", because m_rejectedBy is null in both cases.
        /// </summary>
        private OutgoingPackageRecipient m_rejectedBy;
        private bool m_isRejectedByInitialized;
        /// <summary>
        /// Used only to build the classification attribute's value list and its required flag.
        /// </summary>
        private readonly IList<BTSTypes.Project.Classification> m_availableClassifications;
        private readonly bool m_isClassificationRequired;
        private readonly ILogContext m_context;

        /// <summary>
        /// Only stores its arguments and reads nothing from the package, so package values are read
        /// only when a member is called.
        /// </summary>
        public PWOutgoingRFI(string bentleyConnectKey, ILogContext logScope, OutgoingRFI package, string currentUser, IList<BTSTypes.Project.Classification> availableClassifications, bool isClassificationRequired) :
            base(bentleyConnectKey, currentUser)
        {
            this.m_package = package;
            this.m_availableClassifications = availableClassifications;
            this.m_isClassificationRequired = isClassificationRequired;
            this.m_context = logScope;
        }

        public override Guid? Id
        {
            get { return (Guid?) this.m_package.Id; }
        }

        public override string Code
        {
            get { return this.m_package.Code; }
        }

        public override string Subject
        {
            get { return this.m_package.Name; }
        }

        public override string Comment
        {
            get { return this.m_package.Comment; }
        }

        public override string Classification
        {
            get { return this.m_package.ClassificationLabel; }
        }

        public override DraftIssuingStates DraftIssuingState
        {
            get { return GetDraftIssueState(this.m_package); }
        }

        /// <summary>
        /// Maps the package's issue status, and only Draft also looks at the review state. For
        /// example, Draft with ReviewState.Rejected gives RejectedByReviewer, Draft with any other
        /// review state gives None, and statuses not listed also give None.
        /// </summary>
        private static DraftIssuingStates GetDraftIssueState(OutgoingRFI rfi)
        {
            switch (rfi.IssueStatus)
            {
                case IssueStatus.InPackaging:
                    return DraftIssuingStates.PackingIssuingInProgress;
                case IssueStatus.ReceivedForReview:
                    return DraftIssuingStates.ReceivedForReview;
                case IssueStatus.SentForReview:
                    return DraftIssuingStates.SentForReview;
                case IssueStatus.Draft:
                    return rfi.ReviewState == ReviewState.Rejected
                        ? DraftIssuingStates.RejectedByReviewer
                        : DraftIssuingStates.None;
                default:
                    return DraftIssuingStates.None;
            }
        }

        public override PWTrExternalPerson IssuedBy
        {
            get { return PWTrExternalPerson.Create(this.m_package.IssuedBy, true); }
        }

        public override DateTime? IssuedDate
        {
            get { return this.m_package.IssuedDate; }
        }

        public override PWScheduleEntry AcknowledgementDueDate
        {
            get
            {
                // Both due-date schedules go through ScheduleFrom, using the package's active
                // type, fixed date, reminder day count and days after issue. The acknowledgement
                // and response schedules are therefore built the same way.
                return ScheduleFrom(this.m_package.AcknowledgeDueActiveType, this.m_package.AcknowledgeDueDate,
                    this.m_package.AcknowledgeDueReminderDaysCount, this.m_package.AcknowledgeDueDaysAfterIssue);
            }
        }

        public override PWScheduleEntry ResponseDueDate
        {
            get
            {
                return ScheduleFrom(this.m_package.ResponseDueActiveType, this.m_package.ResponseDueDate,
                    this.m_package.ResponseDueReminderDaysCount, this.m_package.ResponseDueDaysAfterIssue);
            }
        }

        public override Guid? Reviewer
        {
            // Null when the package has no review target; otherwise only that person's Id is
            // returned.
            get { return this.m_package.SentForReviewTo != null ? (Guid?)this.m_package.SentForReviewTo.Id : null; }
        }

        public override Guid? SenderForReview
        {
            get { return this.m_package.SentForReviewBy != null ? (Guid?)this.m_package.SentForReviewBy.Id : null; }
        }

        public override string ReviewComment
        {
            get { return this.m_package.ReviewComment; }
        }

        public override string RecallReason
        {
            get { return this.m_package.RecallReason; }
        }

        public override DateTime? RecalledDate
        {
            get { return this.m_package.RecalledDate; }
        }

        public override PWTrExternalPerson RecalledBy
        {
            get { return PWTrExternalPerson.Create(this.m_package.RecalledBy, true); }
        }

        private OutgoingPackageRecipient EnsureRejectedBy()
        {
            // When Recipients is null, the flag stays false, so a later call searches again. Once
            // a search has run, its result is reused, even when it is null.
            if (this.m_isRejectedByInitialized || this.m_package.Recipients == null)
                return this.m_rejectedBy;

            // Picks the first recipient who must respond and has a rejection date. A recipient
            // without IsResponseRequired is skipped even if they rejected.
            this.m_rejectedBy = this.m_package.Recipients.FirstOrDefault(x => x.IsResponseRequired && x.RejectedDate != null);
            this.m_isRejectedByInitialized = true;
            return this.m_rejectedBy;
        }

        public override string RejectReason
        {
            get
            {
                // RejectReason, RejectedDate and RejectedBy all read the one cached recipient, so
                // the three always describe the same person.
                var rejectedBy = EnsureRejectedBy();
                return rejectedBy == null ? null : rejectedBy.RejectReason;
            }
        }

        public override DateTime? RejectedDate
        {
            get
            {
                var rejectedBy = EnsureRejectedBy();
                return rejectedBy == null ? null : rejectedBy.RejectedDate;
            }
        }

        public override PWTrExternalPerson RejectedBy
        {
            get
            {
                var rejectedBy = EnsureRejectedBy();
                // Builds a new person object on each read, straight from the recipient, rather
                // than through PWTrExternalPerson.Create as the other person members do.
                return rejectedBy == null ? null : new PWTrExternalPerson(rejectedBy);
            }
        }

        public override IEnumerable<PWRelatedVersion> RelatedVersions
        {
            get { return null; }
        }

        public override RFIStatuses RFIStatus
        {
            get { return GetRFIStatus(this.m_package); }
        }

        public override string Question
        {
            // Only the first question counts. With no questions this returns null, QuestionID
            // returns Guid.Empty and QuestionPriority returns Normal.
            get { return this.m_package.Questions.FirstOrDefault()?.Text; }
        }

        public override Guid? ForwardedFrom
        {
            get { return this.m_package.ForwardedFromIncomingRfiId; }
        }

        public override DraftTemplateType TemplateType  // not used in outgoing RFIs
        {
            get { return DraftTemplateType.NoTemplate; }
        }

        public override Guid? TemplateGuid  // not used in outgoing RFIs
        {
            get { return null; }
        }

        public override Guid QuestionID
        {
            get { return this.m_package.Questions.FirstOrDefault()?.Id ?? Guid.Empty; }
        }

        public override PackageQuestionPriority QuestionPriority
        {
            get { return this.m_package.Questions.FirstOrDefault()?.Priority ?? PackageQuestionPriority.Normal; }
        }

        public override string FoundBy
        {
            get { return this.m_package.Questions.FirstOrDefault()?.FoundBy; }
        }

        public override DateTime? FoundDate
        {
            get { return this.m_package.Questions.FirstOrDefault()?.FoundDate; }
        }

        private IEnumerable<PWRFIRecipient> Recipients
        {
            // Caches the Select query, not its results. Each enumeration of MainRecipient,
            // CCRecipients or AdvisoryRecipients therefore runs ConvertRfiRecipient again and
            // yields new objects.
            get { return this.m_recipients ?? (this.m_recipients = this.m_package.Recipients.Select(ConvertRfiRecipient)); }
        }

        private IEnumerable<PWRFIRecipient> m_recipients;

        public override PWRFIRecipient MainRecipient
        {
            // The first recipient who must respond is the main one. CCRecipients holds only
            // recipients who need not respond, so a second response-required recipient appears in
            // neither list.
            get { return Recipients.FirstOrDefault(x => x.NeedsToRespond); }
        }

        public override IEnumerable<PWRFIRecipient> CCRecipients
        {
            get { return Recipients.Where(x => !x.NeedsToRespond); }
        }

        public override IEnumerable<PWRFIRecipient> AdvisoryRecipients  // not used in outgoing RFIs
        {
            // ConvertRfiRecipient sets IsAdvisory to false for every recipient, so this sequence
            // is always empty.
            get { return Recipients.Where(x => x.IsAdvisory); }
        }

        public override IEnumerable<PWRFIAttachment> Attachments
        {
            get
            {
                // Returns null, not an empty sequence, when the package has no questions.
                return this.m_package.Questions.FirstOrDefault()?.Files.Select(ConvertRfiAttachment);
            }
        }

        public override IEnumerable<PWRFIResponse> Responses
        {
            get
            {
                var question = this.m_package.Questions.FirstOrDefault();
                if (question == null)
                    return null;

                // Each answer becomes a PWRFIResponse built with the question's answer property
                // templates. OrderBy is deferred, so the conversion runs when the result is
                // enumerated; for example, answers with iterations 2 and 1 come back as 1, 2.
                var responses = question.Answers.Select(qa => CreateRFIResponse(this.m_context, qa, question.RecipientAnswerPropertyTemplates, EbSettings)).OrderBy(x => x.Iteration);
                return responses;
            }
        }

        public override PWTrExternalPerson CreatedBy
        {
            get { return PWTrExternalPerson.Create(this.m_package.CreatedBy, true); }
        }

        public override DateTime CreatedDate
        {
            get { return this.m_package.CreatedDate; }
        }

        public override PWTrExternalPerson LastModifiedBy
        {
            get { return PWTrExternalPerson.Create(this.m_package.LastModifiedBy, true); }
        }

        public override DateTime LastModifiedDate
        {
            get { return this.m_package.LastModifiedDate; }
        }

        public override IEnumerable<PWRFIAttribute> Attributes
        {
            get
            {
                // The built-in attributes are added only when a first question exists, but the
                // custom attributes further down are added either way.
                var attributes = new List<PWRFIAttribute>();
                var question = this.m_package.Questions.FirstOrDefault();

                if (question != null)
                {
                    // Built first, before anything is added, so that its value list can decide
                    // below whether it is included at all.
                    var classification = new PWRFIAttribute(CreateRfiAttributeId(-40, AttributeDataType.Choice, 0),
                        Resources.Label_RFI_Classification, this.m_package.ClassificationLabel)
                    {
                        ValueList =
                            CreateClassificationAttributeValueList(this.m_availableClassifications,
                                this.m_package.ClassificationLabel),
                        IsRequired = this.m_isClassificationRequired
                    };

                    // The value is the priority enum's integer as text; for example, a priority
                    // whose underlying value is 1 gives "1".
                    var priority = new PWRFIAttribute(CreateRfiAttributeId(-32, AttributeDataType.Choice, 0),
                        Resources.Label_RFI_Priority, ((int) question.Priority).ToString()) {ValueList = CreatePriorityAttributeValueList(), Role = PWRFIAttributeRole.Priority};
                    // The classification attribute is left out only when there is no value list
                    // and the label is null or empty.
                    if (classification.ValueList != null || !string.IsNullOrEmpty(this.m_package.ClassificationLabel))
                        attributes.Add(classification);

                    attributes.Add(priority);

                    attributes.Add(new PWRFIAttribute(CreateRfiAttributeId(-24, AttributeDataType.Choice, 0),
                        Resources.Label_RFI_Found_By, question.FoundBy));

                    attributes.Add(new PWRFIAttribute(CreateRfiAttributeId(-16, AttributeDataType.Choice, 0),
                        Resources.Label_RFI_Date_Found, question.FoundDate));
                }

                // get custom attributes

                var tasks = new List<Task>();
                {
                    // Create a dictionary to be able to
                    // get the value of the TemplatableProperties associated with a specific Template ID
                    var templatePropertyDict = new Dictionary<Guid, OutgoingPackageTemplatableProperty>();
                    // Uses the indexer rather than Add, so a later property with the same template
                    // Id overwrites the earlier one instead of throwing on a duplicate key.
                    if (this.m_package.TemplatableProperties != null)
                    {
                        foreach (var templatableProperty in this.m_package.TemplatableProperties)
                        {
                            templatePropertyDict[templatableProperty.Template.Id] = templatableProperty;
                        }
                    }

                    // Here we are going through the templatable properties of the RFI
                    // and return the value of it straight from the BTS Client Package
                    // we use the TemplatePropertyDict to get the appropriate value by the templatable property Id
                    if (this.m_package.TemplatablePropertyTemplates != null)
                    {
                        foreach (OutgoingPackageItemAttributeTemplate rfitemplate in this.m_package.TemplatablePropertyTemplates)
                        {
                            // A template with no matching property still produces an attribute,
                            // with a null value.
                            string value = templatePropertyDict.ContainsKey(rfitemplate.Id)
                                ? templatePropertyDict[rfitemplate.Id].Value
                                : null;
                            // The helper adds to attributes and may append pending work to tasks,
                            // and that work is awaited below before the list is returned.
                            PWRFI.CreatePWRFIAttribute(this.m_context, attributes, value, rfitemplate, EbSettings, tasks, false);
                        }
                    }

                    if (tasks.Any())
                    {
                        // Blocks until every task has ended or EbLabelTimeout has elapsed,
                        // whichever comes first; the log line is written in both cases.
                        Task.WaitAll(tasks.ToArray(), EbLabelTimeout);
                        this.m_context.Log("Finished pending tasks");
                    }

                    // Sorting by Id gives one order for built-in and custom attributes, no matter
                    // which order they were added in.
                    return attributes.OrderBy(a => a.Id);
                }
            }
        }

        /// <summary>
        /// AckStatus puts rejection first. A recipient with both RejectedDate and AcknowledgedDate
        /// set is Denied, one with only AcknowledgedDate is Acknowledged, and one with neither is
        /// NotYetSet.
        /// </summary>
        private static PWRFIRecipient ConvertRfiRecipient(OutgoingPackageRecipient recipient)
        {
            return new PWRFIRecipient
            {
                Id = recipient.Id,
                NeedsToAcknowledge = recipient.IsAcknowledgeRequired,
                NeedsToRespond = recipient.IsResponseRequired,
                IsAdvisory = false,  // not used in outgoing RFIs
                IsDelegate = false,  // not used in outgoing RFIs
                Comment = recipient.Comment,
                AckStatus = recipient.RejectedDate != null ? PWAckStatus.Denied : recipient.AcknowledgedDate != null ? PWAckStatus.Acknowledged : PWAckStatus.NotYetSet,
                AcknowledgedOn = recipient.AcknowledgedDate,
                HasResponded = recipient.RespondedDate.HasValue,
                Person = new PWTrExternalPerson(recipient)
            };
        }

        /// <summary>
        /// Passes only the question file's Id and File on to the base converter.
        /// </summary>
        private static PWRFIAttachment ConvertRfiAttachment(OutgoingRFIQuestionFile item)
        {
            return PWRFI.ConvertRfiAttachment(item.Id, item.File);
        }

        /// <summary>
        /// Called once per answer from Responses. RecipientId comes from MainRecipient, which runs
        /// the recipient conversion again on every call. A null Files list yields an empty
        /// attachment array.
        /// </summary>
        private PWRFIResponse CreateRFIResponse(ILogContext logScope, OutgoingRFIQuestionAnswer qa, OutgoingPackageItemAttributeTemplate[] attributeTemplates, ICollection<EBStorageSettings> ebStorageSettings)
        {
            var rfiResponse = new PWRFIResponse
            {
                Id = qa.Id,
                RecipientId = this.MainRecipient.Id, // note: there should be no delegation for Client RFIs
                Text = qa.Text,
                Type = qa.Type,
                Attachments =
                    qa.Files != null ?
                    qa.Files.Select(qaf => new PWResponseAttachment
                    {
                        FileInstanceId = qaf.File.Id,
                        FileName = qaf.File.Name,
                        TransmittalDocUri = new Uri(qaf.File.Url),
                        PWAttachmentGuid = qaf.File.Bindings.GetPWDocId(),
                        BindingId = qaf.File.Bindings.GetPWBindingId(),
                        PwSequenceNo = qaf.File.Bindings.GetPWDocSequence(),
                        Size = qaf.File.Size
                    }).ToArray()
                    : new PWResponseAttachment[0],
                Iteration = qa.Iteration,
                AnswerDueDate = qa.DueDate,
                AnsweredDate = qa.Date,
                ReactionText = qa.ReactionText,
                ReactedDate = qa.ReactedDate,
                ReactionType = qa.ReactionType,
                ReactionDueDate = qa.ReactionDueDate,
                ReactedBy = PWTrExternalPerson.Create(qa.ReactedBy, true),
                CustomAttributes = CollectCustomAttributes(logScope, attributeTemplates, qa.TemplatableProperties, ebStorageSettings, isOutgoingRFI:false)
            };
            return rfiResponse;
        }
    }
}
