/*
 * Presents an incoming RFI package returned by a web service as a read-only PWRFI, mapping package
 * fields, recipients, the first question, responses and attributes into the PW model types.
 * Recipient lists are converted lazily. The rejecting recipient and the advisor-answer indexes are
 * each computed once on first use and then shared by AdvisoryRecipients, Responses and
 * IsPendingAnswerVisible. Responses is the main path: it turns each main RFI recipient answer into
 * a response with a recursively collected advisory tree, then appends either the current user's
 * pending answers or placeholder items for unanswered main-recipient answers. Custom attribute
 * values go through CreatePWRFIAttribute, whose queued tasks are awaited with a timeout before
 * results are ordered by Id.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Objects;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
using AttributeDataType = BRIRIBEX.Model.Enum.AttributeDataType;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    /// <summary>
    /// Implementation of PWRFI based on a web service call results for
    /// incoming RFI package
    /// </summary>
    public class PWIncomingRFI : PWRFI
    {
        /// <summary>
        /// Source package from the web service; every property below reads from it, so the instance
        /// reflects it without copying.
        /// </summary>
        readonly BTSTypes.IncomingRFI                                     m_package;
        /// <summary>
        /// Cached result of EnsureRejectedBy; null is a valid result, so m_isRejectedByInitialized
        /// records whether the lookup has run.
        /// </summary>
        BTSTypes.IncomingRfiRecipient                                     m_rejectedBy;
        bool                                                              m_isRejectedByInitialized;
        /// <summary>
        /// Classification labels offered in the classification attribute's value list, paired with
        /// m_isClassificationRequired for its IsRequired flag.
        /// </summary>
        readonly string[]                                                 m_availableClassifications;
        readonly bool                                                     m_isClassificationRequired;
        readonly ILogContext                                              m_context;
        /// <summary>
        /// Lazily built Select projections, not materialized lists: each enumeration runs
        /// ConvertRfiRecipient again and yields new PWRFIRecipient objects.
        /// </summary>
        IEnumerable<PWRFIRecipient>                                       m_packageRecipients;
        IEnumerable<PWRFIRecipient>                                       m_rfiRecipients;
        /// <summary>
        /// Distinct ids of advisor recipients that have at least one non-deleted advisory answer; a
        /// non-null value also marks that EnsureActiveAdvisorList has run.
        /// </summary>
        IEnumerable<Guid>                                                 m_activeAdvisors;
        /// <summary>
        /// Non-deleted advisory answers grouped by (advisor recipient id, iteration of the answer
        /// they belong to); IsPendingAnswerVisible checks membership here.
        /// </summary>
        ILookup<Tuple<Guid, int>, BTSTypes.IncomingRfiQuestionRecipientAnswerAdvisoryAnswer> m_activeAdvisorsByIteration;
        /// <summary>
        /// Every package recipient answer keyed by (package recipient id, iteration), used to walk
        /// from a person to the advisory answers they requested for that round.
        /// </summary>
        Dictionary<Tuple<Guid, int>, BTSTypes.IncomingRfiQuestionRecipientAnswer>            m_answersByIteration;

        /// <summary>
        /// Only stores its arguments; nothing is converted or indexed until a property is read.
        /// </summary>
        public PWIncomingRFI(string bentleyConnectKey, ILogContext logScope, BTSTypes.IncomingRFI package, string currentUser, string[] availableClassifications, bool isClassificationRequired) : base(bentleyConnectKey, currentUser)
        {
            m_package                  = package;
            m_availableClassifications = availableClassifications;
            m_isClassificationRequired = isClassificationRequired;
            m_context                  = logScope;
        }

        public override Guid? Id => m_package.Id;

        public override string Code => m_package.Code;

        public override string Subject => m_package.Name;

        public override string Comment => m_package.Comment;

        public override string Classification => m_package.ClassificationLabel;

        public override DraftIssuingStates DraftIssuingState => DraftIssuingStates.None;

        /// <summary>
        /// Builds a new person on every read, with the issuer's company as the single organisation
        /// membership.
        /// </summary>
        public override PWTrExternalPerson IssuedBy => new PWTrExternalPerson(m_package.IssuedBy, true)
        {
            Membership = new[]
                         {
                             new PWTrOrgMember
                             {
                                 OrgName = m_package.IssuedBy.Company
                             }
                         }
        };

        public override DateTime? IssuedDate => m_package.IssuedDate;

        /// <summary>
        /// Both due dates use the Date due type with the package's date and its reminder day count.
        /// </summary>
        public override PWScheduleEntry AcknowledgementDueDate => ScheduleFrom(ActiveDueDateType.Date,
                                                                               m_package.AcknowledgeDueDate,
                                                                               m_package.AcknowledgeDueReminderDaysCount);

        public override PWScheduleEntry ResponseDueDate => ScheduleFrom(ActiveDueDateType.Date,
                                                                        m_package.ResponseDueDate,
                                                                        m_package.ResponseDueReminderDaysCount);

        public override Guid? Reviewer => null;

        public override Guid? SenderForReview => null;

        public override string ReviewComment => null;

        public override string RecallReason => m_package.RecallReason;

        public override DateTime? RecalledDate => m_package.RecalledDate;

        public override PWTrExternalPerson RecalledBy => PWTrExternalPerson.Create(m_package.RecalledBy, true);

        /// <summary>
        /// Finds the first Main-type RFI recipient that has a rejection date and caches it, so the
        /// three rejection properties scan the recipient list only once.
        /// </summary>
        BTSTypes.IncomingRfiRecipient EnsureRejectedBy()
        {
            if (m_isRejectedByInitialized)
                return m_rejectedBy;
            // Only Main recipients count here; a CC recipient with a rejection date is ignored,
            // although GetRFIStatus still reports Rejected for it.
            m_rejectedBy = m_package.RfiRecipients.FirstOrDefault(r => r.Type == RFIRecipientType.Main && r.RejectedDate.HasValue);
            m_isRejectedByInitialized = true;
            return m_rejectedBy;
        }

        public override string RejectReason
        {
            get
            {
                var rejectedBy = EnsureRejectedBy();
                return rejectedBy?.RejectReason;
            }
        }

        public override DateTime? RejectedDate
        {
            get
            {
                var rejectedBy = EnsureRejectedBy();
                return rejectedBy?.RejectedDate;
            }
        }

        public override PWTrExternalPerson RejectedBy
        {
            get
            {
                var rejectedBy = EnsureRejectedBy();
                // A new external person is created on each read; null when no Main recipient has
                // rejected.
                return rejectedBy == null ? null : new PWTrExternalPerson(rejectedBy.Recipient, true);
            }
        }

        public override IEnumerable<PWRelatedVersion> RelatedVersions => null;

        /// <summary>
        /// Computed on every read from the package's recall and rejection dates.
        /// </summary>
        public override RFIStatuses RFIStatus => GetRFIStatus(m_package);

        public override string Question
        {
            get
            {
                // Only the first question is used; this and the question properties below return
                // null or a default when the package has no questions.
                var question = m_package.Questions.FirstOrDefault();
                return question?.Text;
            }
        }

        public override Guid? ForwardedFrom => null;

        public override Guid QuestionID
        {
            get
            {
                var question = m_package.Questions.FirstOrDefault();
                // Guid.Empty stands for no question.
                return question?.Id ?? Guid.Empty;
            }
        }

        public override PackageQuestionPriority QuestionPriority
        {
            get
            {
                var question = m_package.Questions.FirstOrDefault();
                // Falls back to Medium priority when there is no question.
                return question?.Priority ?? PackageQuestionPriority.Medium;
            }
        }

        public override string FoundBy
        {
            get
            {
                var question = m_package.Questions.FirstOrDefault();
                return question?.FoundBy;
            }
        }

        public override DateTime? FoundDate
        {
            get
            {
                var question = m_package.Questions.FirstOrDefault();
                return question?.FoundDate;
            }
        }

        IEnumerable<PWRFIRecipient> PackageRecipients
        {
            get
            {
                // Stays null while the package has no package recipients, which MainRecipient and
                // Responses treat as "no data".
                if (m_packageRecipients == null && m_package.PackageRecipients != null)
                    m_packageRecipients = m_package.PackageRecipients.Select(ConvertRfiRecipient);
                return m_packageRecipients;
            }
        }

        IEnumerable<PWRFIRecipient> RfiRecipients
        {
            get
            {
                if (m_rfiRecipients == null && m_package.RfiRecipients != null)
                    m_rfiRecipients = m_package.RfiRecipients.Select(ConvertRfiRecipient);
                return m_rfiRecipients;
            }
        }

        /// <summary>
        /// Merges package-recipient data into the Main RFI recipient, which is matched to it only
        /// by email, compared case-insensitively.
        /// </summary>
        static PWRFIRecipient MergeMainRecipientData(PWRFIRecipient sentTo, IEnumerable<PWRFIRecipient> packageRecipients)
        {
            // The passed object is changed in place and returned; because RfiRecipients
            // re-projects on each enumeration, these changes last only as long as the caller keeps
            // the returned object.
            PWRFIRecipient mainRec = sentTo;
            // The main recipient is always marked as needing to acknowledge and respond, whatever
            // its conversion set.
            mainRec.NeedsToAcknowledge = true;
            mainRec.NeedsToRespond     = true;
            PWRFIRecipient pr = packageRecipients.FirstOrDefault(x => x.Person.Email.Equals(sentTo.Person.Email, StringComparison.InvariantCultureIgnoreCase));
            if (pr != null)
            {
                mainRec.Person.RecipientId = pr.Id;
                mainRec.DelegatedToId      = pr.DelegatedToId;
                // Acknowledgement data from the RFI recipient wins; the package recipient's date
                // and status are copied only when the RFI recipient has none.
                if (!mainRec.AcknowledgedOn.HasValue)
                {
                    mainRec.AcknowledgedOn = pr.AcknowledgedOn;
                    mainRec.AckStatus      = pr.AckStatus;
                }
            }
            return mainRec;
        }

        public override PWRFIRecipient MainRecipient
        {
            get
            {
                var packageRecipients = PackageRecipients;
                var rfiRecipients     = RfiRecipients;
                // Returns null when either recipient list is missing rather than a partial
                // recipient.
                if ((packageRecipients == null) || (rfiRecipients == null))
                    return null;
                // First throws InvalidOperationException when no RFI recipient has the Main type.
                return MergeMainRecipientData(rfiRecipients.First(x => x.Type == RFIRecipientType.Main), packageRecipients);
            }
        }

        /// <summary>
        /// Null when the package has no RFI recipients; otherwise only CC-type entries.
        /// </summary>
        public override IEnumerable<PWRFIRecipient> CCRecipients => RfiRecipients?.Where(x => x.Type == RFIRecipientType.CC);

        /// <summary>
        /// Builds the three advisor indexes in one pass on first call and returns at once
        /// afterwards; m_activeAdvisors is assigned last and serves as the "already built" flag.
        /// </summary>
        void EnsureActiveAdvisorList()
        {
            if (m_activeAdvisors != null)
                return;
            // ToDictionary throws ArgumentException if one package recipient has two answers with
            // the same iteration, so each recipient must have at most one answer per round.
            m_answersByIteration = m_package.PackageRecipients
                                            .SelectMany(x => x.Answers.Select(a => new Tuple<Guid, BTSTypes.IncomingRfiQuestionRecipientAnswer>(x.Id, a)))
                                            .ToDictionary(p => new Tuple<Guid, int>(p.Item1, p.Item2.Iteration), p => p.Item2);
            // Deleted advisory answers are dropped here and below, so a withdrawn advisor neither
            // counts as active nor unlocks pending answers.
            m_activeAdvisorsByIteration = m_answersByIteration
                                          .SelectMany(r => r.Value.AdvisoryAnswers)
                                          .Where(a => !a.IsDeleted)
                                          .ToLookup(r => new Tuple<Guid, int>(r.AdvisorRecipient.Id, r.Answer.Iteration));

            m_activeAdvisors = m_answersByIteration
                               .SelectMany(r => r.Value.AdvisoryAnswers)
                               .Where(a => !a.IsDeleted)
                               .Select(a => a.AdvisorRecipient.Id).Distinct();
        }

        public override IEnumerable<PWRFIRecipient> AdvisoryRecipients
        {
            get
            {
                EnsureActiveAdvisorList();
                // Keeps delegates, plus advisory recipients that either have no recipient id or
                // have at least one non-deleted advisory answer; an advisory recipient whose every
                // request was deleted is filtered out.
                return PackageRecipients.Where(x => ((x.IsAdvisory && (!x.Person.RecipientId.HasValue || m_activeAdvisors.Contains(x.Person.RecipientId.Value))) || x.IsDelegate)).ToArray();
            }
        }

        public override IEnumerable<PWRFIAttachment> Attachments
        {
            get
            {
                var question = m_package.Questions.FirstOrDefault();
                // Null when there is no question; each question file is converted through the
                // static overload below.
                return question?.Files.Select(ConvertRfiAttachment).ToArray();
            }
        }

        static PWRFIAttachment ConvertRfiAttachment(IncomingRFIQuestionFile item) => ConvertRfiAttachment(item.Id, item.File);

        /// <summary>
        /// Builds the full response list: converted main-recipient answers first, then either the
        /// current user's own pending answers or placeholders for unanswered main-recipient
        /// answers.
        /// </summary>
        public override IEnumerable<PWRFIResponse> Responses
        {
            get
            {
                var packageRecipients = PackageRecipients;
                var rfiRecipients     = RfiRecipients;

                var question = m_package.Questions.FirstOrDefault();

                // Returns null when either recipient list is missing; the advisor indexes are
                // built only after this check.
                if ((packageRecipients == null) || (rfiRecipients == null))
                    return null;
                EnsureActiveAdvisorList();
                // The Main RFI recipient supplies the answered history; First throws if there is
                // none.
                var mainRFIRecipient = m_package.RfiRecipients.First(r => r.Type == RFIRecipientType.Main);
                // The responding package recipient is the first one that is not delegated and must
                // respond; it may be null.
                var mainRecipient    = m_package.PackageRecipients.FirstOrDefault(r => r.DelegatedTo == null && r.IsResponseRequired);

                // Root of every advisory tree: the main RFI recipient's person, carrying the
                // responding package recipient's id so advisory lookups by (id, iteration)
                // resolve; Guid.Empty when there is none.
                var rootAdvisoryResponseConsolidator = new PWTrExternalPerson(mainRFIRecipient.Recipient, true)
                {
                    RecipientId = mainRecipient?.Id ?? Guid.Empty
                };
                // When the responding package recipient is a delegate, the root person takes the
                // delegate's email and name instead of the main RFI recipient's.
                if ((mainRecipient != null) && mainRecipient.IsDelegate && (mainRecipient.ProjectParticipant != null) && (mainRecipient.ProjectParticipant.UserInfo != null))
                {
                    rootAdvisoryResponseConsolidator.Email     = mainRecipient.ProjectParticipant.UserInfo.Email;
                    rootAdvisoryResponseConsolidator.FirstName = mainRecipient.ProjectParticipant.UserInfo.FirstName;
                    rootAdvisoryResponseConsolidator.LastName  = mainRecipient.ProjectParticipant.UserInfo.LastName;
                }

                // An empty template array, not null, when there is no question, so attribute
                // collection still runs without templates.
                var attributeTemplates = question == null ? new OutgoingPackageItemAttributeTemplate[0] : question.RecipientAnswerPropertyTemplates;
                var responses = mainRFIRecipient.Answers.Select(qa => CreateRFIResponse(m_context, qa,
                                                                                        attributeTemplates,
                                                                                        m_answersByIteration,
                                                                                        packageRecipients,
                                                                                        rootAdvisoryResponseConsolidator,
                                                                                        mainRFIRecipient.Id,
                                                                                        EbSettings,
                                                                                        CurrentUserEmail))
                                               .ToList();
                // Iterations that already have an answered response; each is mapped to itself so
                // Contains can test membership.
                var completedIterations = responses.Where(r => r.AnsweredDate.HasValue)
                                                   .Select(r => r.Iteration).ToLookup(r => r, r => r);
                List<BTSTypes.IncomingRfiQuestionRecipientAnswer> pendingResponses = null;
                // The current user's own package recipient, matched case-insensitively by
                // participant email among non-delegated recipients.
                var myRecipient = m_package.PackageRecipients.FirstOrDefault(r => r.DelegatedTo == null && r.ProjectParticipant.UserInfo.Email.Equals(CurrentUserEmail, StringComparison.InvariantCultureIgnoreCase));
                var isAnswerReviewer = false;
                var isApplicableToSend = false;
                if (myRecipient != null)
                {
                    // For example, a standard recipient with unanswered answers for iterations 2
                    // and 3, where only iteration 2 is answered in responses, gets only iteration
                    // 3 as pending.
                    pendingResponses = myRecipient.Answers.Where(r => IsPendingAnswerVisible(r, myRecipient, responses, completedIterations)).ToList();
                    // Advisory recipients may send even with no pending answers.
                    isApplicableToSend = pendingResponses.Any() || myRecipient.IsAdvisoryRecipient;
                }

                if (mainRecipient != null)
                {
                    // Review requests are unanswered answers of the responding recipient that are
                    // in review with the current user as reviewer, matched case-insensitively by
                    // email.
                    var reviewRequests = mainRecipient.Answers.Where(r => !r.AnsweredDate.HasValue &&
                                                                          r.ReviewStatus == ReviewState.InReview &&
                                                                          r.Reviewer != null &&
                                                                          r.Reviewer.UserInfo.Email.Equals(CurrentUserEmail, StringComparison.InvariantCultureIgnoreCase)).ToList();
                    if (reviewRequests.Any())
                    {
                        // A reviewer sees the reviewed answers instead of their own pending ones,
                        // so pending answers are discarded.
                        pendingResponses   =  null;
                        isAnswerReviewer   =  true;
                        isApplicableToSend |= true;
                    }
                }

                // Unanswered main-recipient answers are offered only when the user is not a
                // package recipient, is an advisory recipient, or is reviewing; a standard
                // non-advisory recipient gets null here.
                var sentResponses = ((mainRecipient != null) && ((myRecipient == null) || myRecipient.IsAdvisoryRecipient || isAnswerReviewer))
                                        ? mainRecipient.Answers
                                        : null;
                if ((pendingResponses != null) && pendingResponses.Any())
                {
                    // The response's recipient id is the main RFI recipient's id when the current
                    // user is that person by email, otherwise the user's own package recipient id.
                    responses.AddRange(pendingResponses.Select(r => CreateMyRFIResponse(m_context, r, packageRecipients,
                                                                                        mainRFIRecipient.Recipient.Email.Equals(CurrentUserEmail, StringComparison.InvariantCultureIgnoreCase)
                                                                                            ? mainRFIRecipient.Id
                                                                                            : myRecipient.Id,
                                                                                        rootAdvisoryResponseConsolidator,
                                                                                        m_package.Questions.FirstOrDefault(),
                                                                                        EbSettings,
                                                                                        m_package.TemplatableProperties,
                                                                                        m_answersByIteration,
                                                                                        CurrentUserEmail)));
                }
                else if (isApplicableToSend && (sentResponses != null))
                {
                    // Only unanswered answers pass this filter, so the hasRequesterAnswered
                    // argument below is always false for these items.
                    responses.AddRange(sentResponses.Where(r => !r.AnsweredDate.HasValue)
                                                    .Select(r =>
                                                            {
                                                                var qItem = new PWRFIResponse
                                                                {
                                                                    AdvisoryResponses = CollectAdvisoryAnswers(m_context, rootAdvisoryResponseConsolidator, m_answersByIteration, packageRecipients, attributeTemplates, EbSettings, r.Iteration, CurrentUserEmail, r.AnsweredDate.HasValue, new HashSet<Guid>()),
                                                                    Id           = r.Id,
                                                                    RecipientId  = mainRecipient.Id,
                                                                    Text         = isAnswerReviewer ? r.Text : "",
                                                                    Type         = isAnswerReviewer ? r.Type : PackageQuestionAnswerType.File,
                                                                    Attachments = isAnswerReviewer && (r.Files != null)
                                                                                      ? r.Files.Select(qaf => new PWResponseAttachment
                                                                                      {
                                                                                          FileId             = qaf.Id,
                                                                                          FileInstanceId     = qaf.File.Id,
                                                                                          FileName           = qaf.File.Name,
                                                                                          TransmittalDocUri  = new Uri(qaf.File.Url),
                                                                                          FileType           = qaf.File.GetFileType(),
                                                                                          State              = PWAttachmentState.Existing,
                                                                                          PWAttachmentGuid   = PWHelper.GetPWDocId(qaf.File.Bindings),
                                                                                          PwSequenceNo       = PWHelper.GetPWDocSequence(qaf.File.Bindings),
                                                                                          BindingId          = PWHelper.GetPWBindingId(qaf.File.Bindings),
                                                                                          Size               = qaf.File.Size
                                                                                      }).ToArray()
                                                                                      : new PWResponseAttachment[0],
                                                                    Iteration           = r.Iteration,
                                                                    AnswerDueDate       = r.AnswerDueDate,
                                                                    AnsweredDate        = r.AnsweredDate,
                                                                    ReviewRequestComment = r.ReviewRequestComment,
                                                                    ReviewRequestDate    = r.ReviewRequestDate,
                                                                    ReviewStatus         = r.ReviewStatus,
                                                                    ReviewComment        = r.ReviewComment,
                                                                    ReviewDate           = r.ReviewDate,
                                                                    Reviewer             = PWTrExternalPerson.Create(r.Reviewer, true),
                                                                    CustomAttributes     = isAnswerReviewer ? CollectAnswerCustomAttributes(m_context, r.TemplatableProperties, question?.RecipientAnswerPropertyTemplates, r.Iteration, m_package.TemplatableProperties, EbSettings) : null
                                                                };

                                                                return qItem;
                                                            }));
                }

                return responses.ToArray();
            }
        }

        /// <summary>
        /// Decides whether one of the current user's own answers appears as an editable pending
        /// response; sentResponses holds only the converted main-recipient answers at this point.
        /// </summary>
        bool IsPendingAnswerVisible(BTSTypes.IncomingRfiQuestionRecipientAnswer r, BTSTypes.IncomingPackageRecipient myRecipient, List<PWRFIResponse> sentResponses, ILookup<int, int> completedIterations)
        {
            // Already answered answers are never pending.
            if (r.AnsweredDate.HasValue)
                return false;
            // Standard non-advisory recipients and delegates see an answer until its iteration has
            // an answered main-recipient response.
            if ((myRecipient.IsStandartRecipient && !myRecipient.IsAdvisoryRecipient) || myRecipient.IsDelegate)
                return !completedIterations.Contains(r.Iteration);
            // Advisors see an answer only when an advisory request to them for that iteration is
            // still active, e.g. key (my id, 2) for iteration 2.
            if (!m_activeAdvisorsByIteration.Contains(new Tuple<Guid, int>(myRecipient.Id, r.Iteration)))
                return false;
            // An advisor's answer is hidden once any main-recipient response exists for the same
            // iteration, answered or not.
            var response = sentResponses.Find(x => x.Iteration == r.Iteration);
            if (response != null)
                return false;
            return true;
        }

        /// <summary>
        /// Returns one attribute per template, in Id order, using the answer's own value by
        /// template id; an empty array when there are no templates.
        /// </summary>
        static PWRFIAttribute[] CollectAnswerCustomAttributes(ILogContext logScope, OutgoingPackageTemplatableProperty[] customAttributes, OutgoingPackageItemAttributeTemplate[] outgoingPackageItemAttributeTemplate, int iteration, TemplatableProperty[] packageAttributes, ICollection<EBStorageSettings> ebStorageSettings)
        {
            var result = new List<PWRFIAttribute>();
            var dict = new Dictionary<Guid, string>();
            if ((customAttributes != null) && (customAttributes.Length > 0))
            {
                foreach (var custAttr in customAttributes)
                    dict[custAttr.Template.Id] = custAttr.Value;
            }

            if (outgoingPackageItemAttributeTemplate != null)
            {
                var tasks = new List<Task>();
                foreach (var pit in outgoingPackageItemAttributeTemplate)
                {
                    string v = null;
                    if (dict.ContainsKey(pit.Id))
                        v = dict[pit.Id];
                    else if ((packageAttributes != null) && (iteration <= 0) && (pit.DataType == AttributeDataType.Reference))
                    {
                        var attr = packageAttributes.FirstOrDefault(a => a.Template.DataType == AttributeDataType.Reference);
                        if (attr != null)
                            v = attr.Value;
                    }
                    // Called for every template, so templates without a value still produce an
                    // attribute entry with a null value.
                    CreatePWRFIAttribute(logScope, result, v, pit, ebStorageSettings, tasks);
                }

                if (tasks.Any())
                {
                    // Waits at most EbLabelTimeout; the boolean result is not checked, so the
                    // method continues and logs even if tasks are still running.
                    Task.WaitAll(tasks.ToArray(), EbLabelTimeout);
                    logScope.Log("Finished pending tasks");
                }
            }
            return result.OrderBy(a => a.Id).ToArray();
        }

        public override PWTrExternalPerson CreatedBy => null;

        public override DateTime CreatedDate => DateTime.MinValue;

        public override PWTrExternalPerson LastModifiedBy => null;

        public override DateTime LastModifiedDate => DateTime.MinValue;

        /// <summary>
        /// Built anew on each read: fixed question attributes first, then one per templatable
        /// property of the package, ordered by Id.
        /// </summary>
        public override IEnumerable<PWRFIAttribute> Attributes
        {
            get
            {
                var result   = new List<PWRFIAttribute>();
                var question = m_package.Questions.FirstOrDefault();
                if (question != null)
                {
                    var classification = new PWRFIAttribute(CreateRfiAttributeId(-40, AttributeDataType.StringList),
                                                            Properties.Resources.Label_RFI_Classification,
                                                            m_package.ClassificationLabel)
                    {
                        ValueList  = CreateClassificationAttributeValueList(m_availableClassifications, m_package.ClassificationLabel),
                        IsRequired = m_isClassificationRequired
                    };
                    // The classification attribute is built regardless but added only when the
                    // package has a non-empty classification label.
                    if (!string.IsNullOrEmpty(m_package.ClassificationLabel))
                        result.Add(classification);

                    result.Add(new PWRFIAttribute(CreateRfiAttributeId(-32, AttributeDataType.StringList),
                                                  Properties.Resources.Label_RFI_Priority,
                                                  ToLabel(question.Priority))
                    {
                        Role = PWRFIAttributeRole.Priority, ValueList = CreatePriorityAttributeValueList()
                    });
                    result.Add(new PWRFIAttribute(CreateRfiAttributeId(-24, AttributeDataType.StringList), Properties.Resources.Label_RFI_Found_By, question.FoundBy));
                    result.Add(new PWRFIAttribute(CreateRfiAttributeId(-16, AttributeDataType.StringList), Properties.Resources.Label_RFI_Date_Found, question.FoundDate));
                }
                if (m_package.TemplatableProperties != null)
                {
                    var tasks = new List<Task>();
                    foreach (var templatableProperty in m_package.TemplatableProperties)
                        CreatePWRFIAttribute(m_context,result,templatableProperty,templatableProperty.Template,EbSettings,tasks);
                    if (tasks.Any())
                    {
                        Task.WaitAll(tasks.ToArray(), EbLabelTimeout);
                        m_context.Log("Finished pending tasks");
                    }
                }
                // Returns a deferred OrderBy over the filled list, sorted each time it is
                // enumerated.
                return result.OrderBy(a => a.Id);
            }
        }

        /// <summary>
        /// Converts an RFI-level recipient; rejection takes precedence over acknowledgement, e.g. a
        /// recipient with both dates gets AckRejected, and one with neither gets AckNotRequired.
        /// </summary>
        protected static PWRFIRecipient ConvertRfiRecipient(BTSTypes.IncomingRfiRecipient recipient)
        {
            return new PWRFIRecipient
            {
                Id             = recipient.Id,
                Type           = recipient.Type,
                AckStatus      = recipient.RejectedDate.HasValue ? PWAckStatus.AckRejected : recipient.AcknowledgedDate.HasValue ? PWAckStatus.AckAccepted : PWAckStatus.AckNotRequired,
                HasResponded   = recipient.RespondedDate.HasValue,
                AcknowledgedOn = recipient.AcknowledgedDate,
                RejectedDate   = recipient.RejectedDate,
                RejectReason   = recipient.RejectReason,
                Person         = new PWTrExternalPerson(recipient.Recipient, true)
            };
        }

        /// <summary>
        /// Converts a package-level recipient; the person carries the package recipient id, which
        /// the advisory lookups later use as key.
        /// </summary>
        protected static PWRFIRecipient ConvertRfiRecipient(BTSTypes.IncomingPackageRecipient recipient)
        {
            return new PWRFIRecipient
            {
                Id                 = recipient.Id,
                NeedsToAcknowledge = recipient.IsAcknowledgeRequired,
                NeedsToRespond     = recipient.IsResponseRequired,
                IsAdvisory         = recipient.IsAdvisoryRecipient,
                IsDelegate         = recipient.IsDelegate,
                Comment            = recipient.Comment,
                AckStatus          = recipient.RejectedDate.HasValue ? PWAckStatus.AckRejected : recipient.AcknowledgedDate.HasValue ? PWAckStatus.AckAccepted : PWAckStatus.AckNotRequired,
                AcknowledgedOn     = recipient.AcknowledgedDate,
                HasResponded       = recipient.RespondedDate.HasValue,
                Person             = new PWTrExternalPerson(recipient.ProjectParticipant.UserInfo, true)
                {
                    RecipientId = recipient.Id
                },
                DelegatedToId = recipient.DelegatedTo?.Id ?? Guid.Empty
            };
        }

        /// <summary>
        /// Recall outranks rejection: a recalled package is Recalled even if a recipient rejected
        /// it; otherwise any RFI recipient with a rejection date, of any type, makes it Rejected.
        /// </summary>
        protected static RFIStatuses GetRFIStatus(BTSTypes.IncomingRFI rfi)
        {
            if (rfi.RecalledDate != null)
                return RFIStatuses.Recalled;
            return rfi.RfiRecipients.Any(x => x.RejectedDate != null) ? RFIStatuses.Rejected : RFIStatuses.Submittal;
        }

        /// <summary>
        /// Builds a full response from one of the current user's own answers, including text,
        /// files, review data, custom attributes and advisory answers.
        /// </summary>
        private static PWRFIResponse CreateMyRFIResponse(ILogContext                                                                 logScope,
                                                         BTSTypes.IncomingRfiQuestionRecipientAnswer                                 r,
                                                         IEnumerable<PWRFIRecipient>                                                 packageRecipients,
                                                         Guid                                                                        recipientId,
                                                         PWTrExternalPerson                                                          recipient,
                                                         BTSTypes.IncomingRFIQuestion                                                question,
                                                         ICollection<EBStorageSettings>                                              ebStorageSettings,
                                                         BTSTypes.Objects.TemplatableProperty[]                                      packageAttributes,
                                                         Dictionary<Tuple<Guid, int>, BTSTypes.IncomingRfiQuestionRecipientAnswer>   advisoryAnswersByIteration,
                                                         string                                                                      currentUserEmail)
        {
            // The advisory tree is looked up under the root person's recipient id, not under the
            // answer's own recipient.
            var key =  new Tuple<Guid, int>(recipient.RecipientId ?? Guid.Empty, r.Iteration);
            var advisoryAnswers = advisoryAnswersByIteration.ContainsKey(key) ? advisoryAnswersByIteration[key].AdvisoryAnswers : null;
            var existingItem = new PWRFIResponse
            {
                AdvisoryResponses = r.AdvisoryAnswers != null
                                        ? CollectAdvisoryAnswers(logScope, recipient, advisoryAnswers, advisoryAnswersByIteration, packageRecipients, question?.RecipientAnswerPropertyTemplates, ebStorageSettings, currentUserEmail, r.AnsweredDate.HasValue,new HashSet<Guid>()).ToArray()
                                        : null,
                Id          = r.Id,
                RecipientId = recipientId,
                Text        = r.Text,
                Type        = r.Type,
                Attachments = r.Files != null
                                  ? r.Files.Select(qaf => new PWResponseAttachment
                                  {
                                      FileId = qaf.Id, FileInstanceId = qaf.File.Id, FileName = qaf.File.Name, PWAttachmentGuid = PWHelper.GetPWDocId(qaf.File.Bindings), PwSequenceNo = PWHelper.GetPWDocSequence(qaf.File.Bindings), BindingId = PWHelper.GetPWBindingId(qaf.File.Bindings),
                                      TransmittalDocUri = new Uri(qaf.File.Url), FileType = qaf.File.GetFileType(), State = PWAttachmentState.Existing, Size = qaf.File.Size
                                  })
                                  .ToArray()
                                  : new PWResponseAttachment[0],
                Iteration      = r.Iteration,
                AnswerDueDate  = r.AnswerDueDate,
                AnsweredDate   = r.AnsweredDate,
                ReviewRequestComment = r.ReviewRequestComment,
                ReviewRequestDate    = r.ReviewRequestDate,
                ReviewStatus         = r.ReviewStatus,
                ReviewComment        = r.ReviewComment,
                ReviewDate           = r.ReviewDate,
                Reviewer             =  PWTrExternalPerson.Create(r.Reviewer, true),
                CustomAttributes     = CollectAnswerCustomAttributes(logScope, r.TemplatableProperties, question?.RecipientAnswerPropertyTemplates, r.Iteration, packageAttributes, ebStorageSettings)
            };
            return existingItem;
        }

        /// <summary>
        /// Entry point of the advisory tree for one person and iteration: returns null when the
        /// person has no recipient id or no answer for that iteration, otherwise the collected
        /// array.
        /// </summary>
        static PWRFIAdvisoryResponse[] CollectAdvisoryAnswers(ILogContext                                                       logScope,
                                                              PWTrExternalPerson                                                recipient,
                                                              Dictionary<Tuple<Guid, int>, BTSTypes.IncomingRfiQuestionRecipientAnswer> advisoryAnswersByIteration,
                                                              IEnumerable<PWRFIRecipient>                                       packageRecipients,
                                                              OutgoingPackageItemAttributeTemplate[]                            attributeTemplates,
                                                              ICollection<EBStorageSettings>                                    ebStorageSettings,
                                                              int                                                               iteration,
                                                              string                                                            currentUserEmail,
                                                              bool                                                              hasRequesterAnswered,
                                                              HashSet<Guid>                                                     parents)
        {
            if (!recipient.RecipientId.HasValue)
                return null;
            // For example, recipient X at iteration 2 reads X's answer for round 2 and collects
            // the advisory answers attached to it.
            var key = new Tuple<Guid, int>(recipient.RecipientId.Value, iteration);
            if (!advisoryAnswersByIteration.ContainsKey(key))
                return null;
            return CollectAdvisoryAnswers(logScope, recipient, advisoryAnswersByIteration[key].AdvisoryAnswers, advisoryAnswersByIteration, packageRecipients, attributeTemplates, ebStorageSettings, currentUserEmail, hasRequesterAnswered, parents).ToArray();
        }

        /// <summary>
        /// Flattens all advisory answers under one answer into a single sequence, and returns an
        /// empty array when the list is null.
        /// </summary>
        static IEnumerable<PWRFIAdvisoryResponse> CollectAdvisoryAnswers(ILogContext                                         logScope,
                                                                         PWTrExternalPerson                                  recipient,
                                                                         IEnumerable<BTSTypes.IncomingRfiQuestionRecipientAnswerAdvisoryAnswer> advisoryAnswers,
                                                                         Dictionary<Tuple<Guid, int>, BTSTypes.IncomingRfiQuestionRecipientAnswer>   advisoryAnswersByIteration,
                                                                         IEnumerable<PWRFIRecipient>                         packageRecipients,
                                                                         OutgoingPackageItemAttributeTemplate[]              attributeTemplates,
                                                                         ICollection<EBStorageSettings>                      ebStorageSettings,
                                                                         string                                              currentUserEmail,
                                                                         bool                                                hasRequesterAnswered,
                                                                         HashSet<Guid>                                       parents)
        {
            if (advisoryAnswers == null)
                return new PWRFIAdvisoryResponse[0];
            // Advisors already on the current path are skipped, which stops the recursion when
            // advisors refer back to each other.
            var consolidated = advisoryAnswers.Where(a => !parents.Contains(a.AdvisorRecipient.Id)).SelectMany(qaa => CollectSingleAdvisorAnswers(logScope, recipient, qaa, advisoryAnswersByIteration, packageRecipients, attributeTemplates, ebStorageSettings, currentUserEmail, hasRequesterAnswered, parents));
            // Keeps the first entry per (advisor, person responded to) pair, removing duplicates
            // that reach the same advisor through several branches; the result is a deferred
            // sequence.
            return consolidated.GroupBy(a => new Tuple<Guid, string>(a.AdvisorRecipient.Id, a.RespondTo.Email)).Select(a => a.FirstOrDefault());
        }

        /// <summary>
        /// Produces one advisor's entry plus, recursively, everything that advisor asked their own
        /// advisors in the same iteration.
        /// </summary>
        static IEnumerable<PWRFIAdvisoryResponse> CollectSingleAdvisorAnswers(ILogContext                                 logScope,
                                                                              PWTrExternalPerson                          respondTo,
                                                                              BTSTypes.IncomingRfiQuestionRecipientAnswerAdvisoryAnswer answer,
                                                                              Dictionary<Tuple<Guid, int>, BTSTypes.IncomingRfiQuestionRecipientAnswer>   advisoryAnswersByIteration,
                                                                              IEnumerable<PWRFIRecipient>                 packageRecipients,
                                                                              OutgoingPackageItemAttributeTemplate[]      attributeTemplates,
                                                                              ICollection<EBStorageSettings>              ebStorageSettings,
                                                                              string                                      currentUserEmail,
                                                                              bool                                        hasRequesterAnswered,
                                                                              HashSet<Guid> hierarchy)
        {
            var packageRecipientsArray = packageRecipients.ToArray();
            // The advisor must be among the package recipients; First throws otherwise.
            var advisorRecipient       = packageRecipientsArray.First(x => x.Id == answer.AdvisorRecipient.Id);
            // A new set per branch, so sibling branches do not block each other; only ancestors on
            // this path are excluded.
            var newHierarchy           = new HashSet<Guid>(hierarchy) {answer.AdvisorRecipient.Id};
            // Recursion uses the advisor's own person as the new root; an answered advisor marks
            // the whole subtree as answered. Example: M asks A, A asks B; B's entry (responding to
            // A) is listed before A's entry (responding to M).
            var advisoryAnswers = (CollectAdvisoryAnswers(logScope, advisorRecipient.Person, advisoryAnswersByIteration, packageRecipientsArray, attributeTemplates, ebStorageSettings, answer.Answer.Iteration, currentUserEmail, hasRequesterAnswered || answer.AnsweredDate.HasValue, newHierarchy) ?? new PWRFIAdvisoryResponse[0]).ToList();
            // A deleted request contributes only its sub-advisors' entries, not its own.
            if (answer.IsDeleted)
                return advisoryAnswers;
            advisoryAnswers.Add( new PWRFIAdvisoryResponse
            {
                Id = answer.Id, AdvisorRecipient = advisorRecipient, AnswerDueDate = answer.AnswerDueDate, AnsweredDate = answer.AnsweredDate,
                Attachments = answer.Files.Select(item => new PWResponseAttachment
                {
                    FileId = item.Id, FileInstanceId = item.File.Id, FileName = item.File.Name, TransmittalDocUri = new Uri(item.File.Url), FileType = item.File.GetFileType(), State = PWAttachmentState.Existing, PWAttachmentGuid = PWHelper.GetPWDocId(item.File.Bindings), PwSequenceNo = PWHelper.GetPWDocSequence(item.File.Bindings), BindingId = PWHelper.GetPWBindingId(item.File.Bindings), Size = item.File.Size
                })
                                   .ToArray(),
                Status              = ConvertStatus(answer.Status, hasRequesterAnswered),
                Text                = answer.Text,
                IsDeleted           = answer.IsDeleted,
                CustomAttributes    = CollectCustomAttributes(logScope, attributeTemplates, answer.TemplatableProperties, ebStorageSettings, true),
                RespondTo           = respondTo,
                IsAddedByMe         = respondTo.Email.Equals(currentUserEmail, StringComparison.InvariantCultureIgnoreCase)
            });

            return advisoryAnswers;
        }

        /// <summary>
        /// Converts one answered-history item of the main RFI recipient into a response, with the
        /// advisory tree rooted at the given person for the item's iteration.
        /// </summary>
        static PWRFIResponse CreateRFIResponse( ILogContext                                 logScope,
                                                BTSTypes.IncomingRFIQuestionAnswer          qa,
                                                OutgoingPackageItemAttributeTemplate[]      attributeTemplates,
                                                Dictionary<Tuple<Guid, int>, BTSTypes.IncomingRfiQuestionRecipientAnswer> advisoryAnswersByIteration,
                                                IEnumerable<PWRFIRecipient>                 packageRecipients,
                                                PWTrExternalPerson                          mainRFIRecipient,
                                                Guid                                        mainRecipientId,
                                                ICollection<EBStorageSettings>              ebStorageSettings,
                                                string                                      currentUserEmail)
        {
            var attrs = new List<PWRFIAttribute>();
            var item = new PWRFIResponse
            {
                AdvisoryResponses = CollectAdvisoryAnswers(logScope, mainRFIRecipient, advisoryAnswersByIteration, packageRecipients, attributeTemplates, ebStorageSettings, qa.Iteration, currentUserEmail, qa.AnsweredDate.HasValue, new HashSet<Guid>()),
                Id          = qa.Id, RecipientId = mainRecipientId,
                Text        = qa.Text,
                Type        = qa.Type,
                Attachments = qa.Files != null
                                  ? qa.Files.Select(qaf => new PWResponseAttachment
                                  {
                                      FileId             = qaf.Id,
                                      FileInstanceId     = qaf.File.Id,
                                      FileName           = qaf.File.Name,
                                      TransmittalDocUri  = new Uri(qaf.File.Url),
                                      FileType           = qaf.File.GetFileType(),
                                      State              = PWAttachmentState.Existing,
                                      PWAttachmentGuid   = PWHelper.GetPWDocId(qaf.File.Bindings),
                                      PwSequenceNo       = PWHelper.GetPWDocSequence(qaf.File.Bindings),
                                      BindingId          = PWHelper.GetPWBindingId(qaf.File.Bindings),
                                      Size               = qaf.File.Size
                                  })
                                  .ToArray()
                                  : new PWResponseAttachment[0],
                Iteration        = qa.Iteration,
                AnsweredDate     = qa.AnsweredDate,
                ReactionText     = qa.ReactionText,
                ReactedDate      = qa.ReactedDate,
                ReactionType     = qa.ReactionType,
                ReactionDueDate  = qa.ReactionDueDate,
                ReactedBy        = PWTrExternalPerson.Create(qa.ReactedBy, true)
            };

            // Template id to value map from the answer's properties; unlike
            // CollectAnswerCustomAttributes there is no package-level fallback here.
            var dict = new Dictionary<Guid, string>();
            if (qa.TemplatableProperties != null && qa.TemplatableProperties.Length > 0)
            {
                foreach (var custAttr in qa.TemplatableProperties)
                    dict[custAttr.Template.Id] = custAttr.Value;
            }

            if (attributeTemplates != null)
            {
                var tasks = new List<Task>();
                foreach (var pit in attributeTemplates)
                {
                    string v = null;
                    if (dict.ContainsKey(pit.Id))
                        v = dict[pit.Id];
                    // Every template yields an attribute, with a null value when the answer has
                    // none for it.
                    CreatePWRFIAttribute(logScope, attrs, v, pit, ebStorageSettings, tasks);
                }
                if (tasks.Any())
                {
                    // Same bounded wait as elsewhere: a timeout does not stop the method.
                    Task.WaitAll(tasks.ToArray(), EbLabelTimeout);
                    logScope.Log("Finished pending tasks");
                }
            }
            // Custom attributes are set after building the item so they can be ordered by Id
            // first.
            item.CustomAttributes = attrs.OrderBy(a => a.Id).ToArray();

            return item;
        }

        public override DraftTemplateType TemplateType => DraftTemplateType.NoTemplate;

        public override Guid? TemplateGuid => null;
    }
}
