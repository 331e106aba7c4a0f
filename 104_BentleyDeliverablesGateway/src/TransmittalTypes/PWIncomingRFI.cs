/*
 * Presents one incoming RFI package (an IncomingRFI) through the read-only PWRFI property set,
 * mostly by copying fields from the package or returning fixed defaults. Rejection data, both
 * converted recipient lists and three advisory-answer indexes are built on first access and then
 * kept in private fields. Responses first turns every answer of the responder into a history
 * entry. It then adds either the current user's own pending answers or, for advisors and answer
 * reviewers, the responder's unanswered answers. Advisory replies are gathered as a tree keyed by
 * (package recipient id, iteration). Attribute builders may queue tasks and wait for them with a
 * timeout before sorting by Id.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.Gateway.Properties;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Objects;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
	/// <summary>
	/// Every value is read from the wrapped package each time it is asked for, except the cached
	/// parts. Nothing in this class clears those caches, so they reflect the package as it was on
	/// their first read.
	/// </summary>
	public class PWIncomingRFI : PWRFI
	{
		/// <summary>
		/// Every property reads this without a null check, so a null package fails on the first
		/// property access rather than in the constructor.
		/// </summary>
		private readonly IncomingRFI m_package;
        /// <summary>
        /// Holds the responder recipient that rejected the RFI, which may legitimately be null.
        /// </summary>
        private IncomingRfiRecipient m_rejectedBy;
        /// <summary>
        /// A separate flag is needed because null is a valid cached result for m_rejectedBy and so
        /// cannot mean "not looked up yet".
        /// </summary>
        private bool m_isRejectedByInitialized;
		/// <summary>
		/// Only Attributes reads these two fields, to build the value list and the IsRequired flag
		/// of the classification attribute.
		/// </summary>
		private readonly string[] m_availableClassifications;
		private readonly bool m_isClassificationRequired;

        /// <summary>
        /// Passed to every attribute builder, and used for the "Finished pending tasks" message
        /// after queued attribute tasks are awaited.
        /// </summary>
        private readonly ILogContext m_context;

        /// <summary>
        /// Ctor.
        /// </summary>
        /// <param name="bentleyConnectKey">Represents BentleyConnect key created from Subscriber (a Deliverables BTS customer),
        /// Project instance id and iModel(UUID)</param>
        /// <param name="package">Deliverables RFI entity <see cref="IncomingRFI"/></param>
        /// <param name="currentUser">Current logged in user (the one performing any action like sending an RFI)</param>
        /// <param name="availableClassifications">Deliverables classification labels that will be converted into text that
        /// would be added to RFI attributes object</param>
        /// <param name="isClassificationRequired">States whether classification label is required for a sent RFI</param>
        public PWIncomingRFI(string bentleyConnectKey, ILogContext logScope, IncomingRFI package,
            string currentUser, string[] availableClassifications, bool isClassificationRequired)
            : base(bentleyConnectKey, currentUser)
        {
            // Only stores references and does no work, so an invalid package shows up later, when
            // a property is read.
            m_package = package;
            m_availableClassifications = availableClassifications;
            m_isClassificationRequired = isClassificationRequired;
            m_context = logScope;
        }

        /// <summary>
        /// Gets the id.
        /// </summary>
        public override Guid? Id => m_package.Id;

        /// <summary>
        /// Gets the code.
        /// </summary>
        public override string Code => m_package.Code;

        /// <summary>
        /// Gets the subject.
        /// </summary>
        public override string Subject => m_package.Name;

        /// <summary>
        /// Gets the comment.
        /// </summary>
        public override string Comment => m_package.Comment;

        /// <summary>
        /// Gets the classification.
        /// </summary>
        public override string Classification => m_package.ClassificationLabel;

        /// <summary>
        /// Gets the draft issuing state.
        /// </summary>
        public override DraftIssuingStates DraftIssuingState => DraftIssuingStates.None;

        /// <summary>
        /// Gets the issued by.
        /// </summary>
        public override PWTrExternalPerson IssuedBy
        {
            get
            {
                // A new person object is built on each read, with one membership entry taken from
                // IssuedBy.Company. IssuedBy must therefore be non-null.
                var tr = new PWTrExternalPerson(m_package.IssuedBy, true);
                tr.Membership = new[] {new PWTrOrgMember() {OrgName = m_package.IssuedBy.Company}};

                return tr;
            }
        }

        /// <summary>
        /// Gets the issued date.
        /// </summary>
        public override DateTime? IssuedDate => m_package.IssuedDate;

        /// <summary>
        /// Gets the acknowledgement due date.
        /// </summary>
        public override PWScheduleEntry AcknowledgementDueDate => ScheduleFrom(ActiveDueDateType.ConcreteDate,
            m_package.AcknowledgeDueDate, m_package.AcknowledgeDueReminderDaysCount, 0);

        /// <summary>
        /// Gets the response due date.
        /// </summary>
        public override PWScheduleEntry ResponseDueDate => ScheduleFrom(ActiveDueDateType.ConcreteDate,
            m_package.ResponseDueDate, m_package.ResponseDueReminderDaysCount, 0);

        /// <summary>
        /// Gets the reviewer.
        /// </summary>
        public override Guid? Reviewer => null;

        /// <summary>
        /// Gets the sender for review.
        /// </summary>
        public override Guid? SenderForReview => null;

        /// <summary>
        /// Gets the review comment.
        /// </summary>
        public override string ReviewComment => null;

        /// <summary>
        /// Gets the recall reason.
        /// </summary>
        public override string RecallReason => m_package.RecallReason;

        /// <summary>
        /// Gets the recalled date.
        /// </summary>
        public override DateTime? RecalledDate => m_package.RecalledDate;

        /// <summary>
        /// Gets the recalled P by.
        /// </summary>
        public override PWTrExternalPerson RecalledBy => PWTrExternalPerson.Create(m_package.RecalledBy, true);

        /// <summary>
        /// Finds the rejecting recipient once, and RejectReason, RejectedDate and RejectedBy all
        /// share the result. Only Responder recipients count. For recipients [Observer with
        /// RejectedDate, Responder without], the result is null, so all three properties return
        /// null. GetRFIStatus counts any recipient type, so in that same case it still reports
        /// Rejected.
        /// </summary>
        private IncomingRfiRecipient EnsureRejectedBy()
        {
            if (m_isRejectedByInitialized)
                return m_rejectedBy;
            // When several responders have a RejectedDate, the first in RfiRecipients order wins.
            m_rejectedBy = m_package.RfiRecipients.FirstOrDefault(r => r.Type == RFIRecipientType.Responder && r.RejectedDate.HasValue);
            m_isRejectedByInitialized = true;

            return m_rejectedBy;
        }

        /// <summary>
        /// Gets the reject reason.
        /// </summary>
        public override string RejectReason
        {
            get
            {
                // A null cached result makes this property return null.
                var rejectedBy = EnsureRejectedBy();
                return rejectedBy?.RejectReason;
            }
        }

        /// <summary>
        /// Gets the rejected date.
        /// </summary>
        public override DateTime? RejectedDate
        {
            get
            {
                // Returns null when no responder has rejected.
                var rejectedBy = EnsureRejectedBy();
                return rejectedBy?.RejectedDate;
            }
        }

        /// <summary>
        /// Gets the rejected by.
        /// </summary>
        public override PWTrExternalPerson RejectedBy
        {
            get
            {
                var rejectedBy = EnsureRejectedBy();
                // Builds a fresh person object on each read, or returns null when no responder has
                // rejected.
                return rejectedBy != null ? new PWTrExternalPerson(rejectedBy.Recipient, true) : null;
            }
        }

        /// <summary>
        /// Gets the related versions.
        /// </summary>
        public override IEnumerable<PWRelatedVersion> RelatedVersions => null;

        /// <summary>
        /// Gets the RFI status.
        /// </summary>
        public override RFIStatuses RFIStatus => GetRFIStatus(m_package);

        /// <summary>
        /// Gets the question.
        /// </summary>
        public override string Question
        {
            get
            {
                // Only the first question is used here and in the other question-based properties,
                // so any further questions in the package are ignored.
                var question = m_package.Questions.FirstOrDefault();
                return question?.Text;
            }
        }

        /// <summary>
        /// Gets the forwarded from.
        /// </summary>
        public override Guid? ForwardedFrom => null;

        /// <summary>
        /// Gets the question ID.
        /// </summary>
        public override Guid QuestionID
        {
            get
            {
                var question = m_package.Questions.FirstOrDefault();
                // Returns Guid.Empty rather than null when the package has no question, because
                // the property type is not nullable.
                return question?.Id ?? Guid.Empty;
            }
        }

        /// <summary>
        /// Gets the question priority.
        /// </summary>
        public override PackageQuestionPriority QuestionPriority
        {
            get
            {
                var question = m_package.Questions.FirstOrDefault();
                // Falls back to Medium priority when there is no question.
                return question?.Priority ?? PackageQuestionPriority.Medium;
            }
        }

        /// <summary>
        /// Gets the found by.
        /// </summary>
        public override string FoundBy
        {
            get
            {
                var question = m_package.Questions.FirstOrDefault();
                // Returns null when there is no question.
                return question?.FoundBy;
            }
        }

        /// <summary>
        /// Gets the found date.
        /// </summary>
        public override DateTime? FoundDate
        {
            get
            {
                var question = m_package.Questions.FirstOrDefault();
                // Returns null when there is no question.
                return question?.FoundDate;
            }
        }

        /// <summary>
        /// This caches the deferred Select query, not a materialized list. Each enumeration runs
        /// ConvertRfiRecipient again and yields new PWRFIRecipient objects.
        /// </summary>
        private IEnumerable<PWRFIRecipient> m_packageRecipients;
        private IEnumerable<PWRFIRecipient> PackageRecipients
        {
            get
            {
                // Stays null while the package has no PackageRecipients, and is tried again on the
                // next access.
                if (m_packageRecipients == null && m_package.PackageRecipients != null)
                {
                    m_packageRecipients = m_package.PackageRecipients.Select(ConvertRfiRecipient);
                }

                return m_packageRecipients;
            }
        }

        /// <summary>
        /// Caches a deferred Select in the same way as m_packageRecipients, but through the
        /// IncomingRfiRecipient overload of ConvertRfiRecipient.
        /// </summary>
        private IEnumerable<PWRFIRecipient> m_rfiRecipients;
        private IEnumerable<PWRFIRecipient> RfiRecipients
        {
            get
            {
                // Stays null while the package has no RfiRecipients.
                if (m_rfiRecipients == null && m_package.RfiRecipients != null)
                {
                    m_rfiRecipients = m_package.RfiRecipients.Select(ConvertRfiRecipient);
                }

                return m_rfiRecipients;
            }
        }

        /// <summary>
        /// Changes sentTo in place and returns that same object. It forces both needs flags to
        /// true, then enriches the object from the package recipient with the same email, compared
        /// case-insensitively. Example: sentTo has no AcknowledgedOn and the matching package
        /// recipient acknowledged on date D. The result takes date D and the package recipient's
        /// AckStatus. If sentTo already has an acknowledgement, its own date and status are kept.
        /// </summary>
        private static PWRFIRecipient MergeMainRecipientData(
            PWRFIRecipient sentTo,
            IEnumerable<PWRFIRecipient> packageRecipients)
        {
            var res = sentTo;
            res.NeedsToAcknowledge = true;
            res.NeedsToRespond = true;
            // Every package recipient's Person.Email is dereferenced in this comparison, so each
            // must be non-null.
            var found = packageRecipients.FirstOrDefault(
                x => x.Person.Email.Equals(sentTo.Person.Email, StringComparison.InvariantCultureIgnoreCase));
            if (found != null)
            {
                // Links the RFI-level recipient to its package-level id and delegation target.
                res.Person.RecipientId = found.Id;
                res.DelegatedToId = found.DelegatedToId;

                if (!res.AcknowledgedOn.HasValue)
                {
                    res.AcknowledgedOn = found.AcknowledgedOn;
                    res.AckStatus = found.AckStatus;
                }
            }

            return res;
        }

        /// <summary>
        /// Gets the main recipient.
        /// </summary>
        public override PWRFIRecipient MainRecipient
        {
            get
            {
                var packageRecipients = PackageRecipients;
                var rfiRecipients = RfiRecipients;
                // Returns null unless both recipient lists exist.
                if (packageRecipients == null || rfiRecipients == null) return null;
                // First throws InvalidOperationException when no recipient has the Responder type,
                // so a package without a responder fails here.
                var sentTo = rfiRecipients.First(x => x.Type == RFIRecipientType.Responder);
                return MergeMainRecipientData(sentTo, packageRecipients);
            }
        }

        /// <summary>
        /// Gets the CC recipients.
        /// </summary>
        public override IEnumerable<PWRFIRecipient> CCRecipients
        {
            get
            {
                var rfiRecipients = RfiRecipients;
                // Observer recipients form the CC list. The result is null, not empty, when
                // RfiRecipients is missing.
                return rfiRecipients?.Where(x => x.Type == RFIRecipientType.Observer);
            }
        }

        /// <summary>
        /// Ids of advisors that have at least one non-deleted advisory answer. It also serves as
        /// the "already built" flag for the three advisory indexes.
        /// </summary>
        private IEnumerable<Guid> m_activeAdvisors;
        /// <summary>
        /// Key is (advisor recipient id, iteration of the answer that the advisory belongs to). It
        /// lets code ask whether a given advisor gave a live advisory answer in a given iteration.
        /// </summary>
        private ILookup<Tuple<Guid, int>, IncomingRfiQuestionRecipientAnswerAdvisoryAnswer> m_activeAdvisorsByIteration;
        /// <summary>
        /// Key is (package recipient id, answer Iteration) and the value is that recipient's
        /// answer. Every advisory tree lookup goes through this map.
        /// </summary>
        private Dictionary<Tuple<Guid, int>, IncomingRfiQuestionRecipientAnswer> m_answersByIteration;
        /// <summary>
        /// Builds all three advisory indexes once, in this order, because the second and third are
        /// derived from the first. Code that reads m_answersByIteration or
        /// m_activeAdvisorsByIteration must call this first. Responses does so before it uses
        /// either index.
        /// </summary>
        private void EnsureActiveAdvisorList()
        {
            if (m_activeAdvisors != null)
                return;

            // Example: recipient A with answers for iterations 0 and 1 produces keys (A,0) and
            // (A,1). ToDictionary throws ArgumentException if one recipient has two answers with
            // the same Iteration, and PackageRecipients must be non-null here.
            m_answersByIteration = m_package.PackageRecipients.SelectMany(x => x.Answers.Select(a => new Tuple<Guid, IncomingRfiQuestionRecipientAnswer>(x.Id, a)))
                .ToDictionary(p => new Tuple<Guid, int>(p.Item1, p.Item2.Iteration), p => p.Item2);

            // The key combines the advisor's id with r.Answer.Iteration, not with the id of the
            // recipient who asked. This is why IsPendingAnswerVisible can look up the current user
            // as the advisor.
            m_activeAdvisorsByIteration = m_answersByIteration.SelectMany(r => r.Value.AdvisoryAnswers)
                    .Where(a => !a.IsDeleted)
                    .ToLookup(r => new Tuple<Guid, int>(r.AdvisorRecipient.Id, r.Answer.Iteration));

            // Kept as a deferred Distinct over the built dictionary, so each Contains call walks
            // it again. The results stay the same because the dictionary is not rebuilt.
            m_activeAdvisors = m_answersByIteration.SelectMany(r => r.Value.AdvisoryAnswers)
                .Where(a => !a.IsDeleted)
                .Select(a => a.AdvisorRecipient.Id).Distinct();
        }

        /// <summary>
        /// Gets the advisory recipients.
        /// </summary>
        public override IEnumerable<PWRFIRecipient> AdvisoryRecipients
        {
            get
            {
                // The index must exist before m_activeAdvisors is read in the filter below.
                EnsureActiveAdvisorList();
                // && binds tighter than ||, so every delegate is included whatever its advisory
                // flag. Advisory recipients are included when they have no RecipientId or have a
                // live advisory answer. Example: an advisory recipient whose id has no non-deleted
                // advisory answer, and which is not a delegate, is left out. The spread
                // materializes the filter once per read.
                return [.. PackageRecipients.Where(x => x.IsAdvisory
                                                          && (!x.Person.RecipientId.HasValue ||
                                                              m_activeAdvisors.Contains(x.Person.RecipientId.Value))
                                                          || x.IsDelegate)];
            }
        }

        /// <summary>
        /// Gets the attachments.
        /// </summary>
        public override IEnumerable<PWRFIAttachment> Attachments
        {
            get
            {
                var question = m_package.Questions.FirstOrDefault();
                // Attachments come from the first question's files only, and are null when there
                // is no question.
                return question?.Files.Select(ConvertRfiAttachment).ToArray();
            }
        }

        /// <summary>
        /// Adapts a question file to the base ConvertRfiAttachment(id, file) overload.
        /// </summary>
        private static PWRFIAttachment ConvertRfiAttachment(IncomingRFIQuestionFile item)
        {
            return ConvertRfiAttachment(item.Id, item.File);
        }

        /// <summary>
        /// Gets the responses.
        /// </summary>
        public override IEnumerable<PWRFIResponse> Responses
        {
            get
            {
                // Both converted lists are needed later, for recipient lookups inside the advisory
                // tree and for pending answers.
                var packageRecipients = PackageRecipients;
                var rfiRecipients = RfiRecipients;
                var question = m_package.Questions.FirstOrDefault();
                // Returns null, not an empty set, when either recipient list is missing.
                if (packageRecipients == null || rfiRecipients == null)
                    return null;

                // Must run before m_answersByIteration is passed to the response builders below,
                // or they would receive a null dictionary.
                EnsureActiveAdvisorList();
                // Throws when the RFI has no Responder recipient.
                var mainRFIRecipient = m_package.RfiRecipients.First(r => r.Type == RFIRecipientType.Responder);

                // Takes the first package recipient that has not delegated onward (DelegatedTo is
                // null) and must respond. It may be null, in which case the reviewer and advisor
                // branches below add nothing.
                var mainRecipient = m_package.PackageRecipients.FirstOrDefault(r =>
                    r.DelegatedTo == null && r.IsResponseRequired);

                // Root of every advisory tree. Its RecipientId is the dictionary key used to find
                // the responder's answer for each iteration. With no mainRecipient it is
                // Guid.Empty, so advisory lookups from the root normally find nothing.
                var rootAdvisoryResponseConsolidator =
                    new PWTrExternalPerson(mainRFIRecipient.Recipient, true)
                    {
                        RecipientId = (mainRecipient is not null ? mainRecipient.Id : Guid.Empty),
                    };

                // When the responding package recipient is a delegate, the displayed name and
                // email switch to the delegate's user info. RecipientId stays the package
                // recipient's id, so lookups are unchanged.
                if (mainRecipient is not null
                    && mainRecipient.IsDelegate
                    && mainRecipient.ProjectParticipant is not null
                    && mainRecipient.ProjectParticipant.UserInfo is not null)
                {
                    rootAdvisoryResponseConsolidator.Email = mainRecipient.ProjectParticipant.UserInfo.Email;
                    rootAdvisoryResponseConsolidator.FirstName = mainRecipient.ProjectParticipant.UserInfo.FirstName;
                    rootAdvisoryResponseConsolidator.LastName = mainRecipient.ProjectParticipant.UserInfo.LastName;
                }

                // Templates for per-answer custom attributes. The array is empty rather than null
                // when there is no question, so the attribute loops simply produce nothing.
                OutgoingPackageItemAttributeTemplate[] attributeTemplates =
                    question == null ? [] : question.RecipientAnswerPropertyTemplates;

                // Builds one history entry per answer of the responder. ToList is used so the
                // pending entries below can be appended.
                var responses = mainRFIRecipient.Answers.Select(qa => CreateRFIResponse(m_context,
                    qa,
                    attributeTemplates,
                    m_answersByIteration,
                    packageRecipients,
                    rootAdvisoryResponseConsolidator,
                    mainRFIRecipient.Id,
                    EbSettings,
                    CurrentUserEmail)).ToList();

                // Used as a set of iterations that already have an answered history entry.
                // Example: history with iteration 0 answered and iteration 1 open gives a set
                // containing only 0.
                var completedIterations = responses.Where(r => r.AnsweredDate.HasValue)
                    .Select(r => r.Iteration).ToLookup(r => r);

                IList<IncomingRfiQuestionRecipientAnswer> pending = null;

                // Finds the current user's own, non-delegated package recipient by
                // case-insensitive email. Every recipient checked must have
                // ProjectParticipant.UserInfo with a non-null Email.
                var myRecipient = m_package.PackageRecipients.FirstOrDefault(r => r.DelegatedTo == null &&
                                                                                  r.ProjectParticipant.UserInfo.Email
                                                                                      .Equals(CurrentUserEmail,
                                                                                          StringComparison
                                                                                              .InvariantCultureIgnoreCase));

                // Set when the current user is the reviewer of a pending main answer. It decides
                // whether text, attachments and attributes are shown in the advisor branch.
                var isAnswerReviewer = false;
                // Allows the advisor branch below when the user has visible pending answers, is an
                // advisory recipient, or is an answer reviewer.
                var isAdvisoryResponseBlessed = false;
                if (myRecipient != null)
                {
                    // Keeps only the unanswered answers of the user that are not already shown in
                    // history. IsPendingAnswerVisible has the rules.
                    pending = myRecipient.Answers.Where(r => IsPendingAnswerVisible(r, myRecipient, responses, completedIterations))
                        .ToList();
                    isAdvisoryResponseBlessed = pending.Any() || myRecipient.IsAdvisoryRecipient;
                }

                // Main-recipient answers that are unanswered, pending review, and assigned to the
                // current user as reviewer. Reviewer.UserInfo.Email must be non-null when a
                // reviewer is set.
                var mainRecipientAnswers =
                    mainRecipient?.Answers.Where(r =>
                            !r.AnsweredDate.HasValue && r.ReviewStatus == ReviewState.Pending &&
                            r.Reviewer != null && r.Reviewer.UserInfo.Email.Equals(CurrentUserEmail, StringComparison.InvariantCultureIgnoreCase))
                        .ToList();
                // A reviewer sees the reviewer branch below instead of their own pending answers,
                // so pending is cleared and both flags are set.
                if (mainRecipientAnswers != null && mainRecipientAnswers.Any())
                {
                    pending = null;
                    isAnswerReviewer = isAdvisoryResponseBlessed = true;
                }

                // Exposes the main recipient's answers to users who are not package recipients,
                // are advisory recipients, or are answer reviewers. A standard recipient who is
                // neither gets null here, so the second branch adds nothing for them.
                var revroAnswers = mainRecipient != null && (myRecipient == null || myRecipient.IsAdvisoryRecipient || isAnswerReviewer)
                    ? mainRecipient.Answers
                    : null;

                // The two branches exclude each other. The user's own pending answers take
                // precedence over the advisor or reviewer view.
                if (pending != null && pending.Any())
                {
                    // Uses the responder's RFI recipient id when the current user is the responder
                    // by email, and otherwise the user's own package recipient id.
                    responses.AddRange(pending.Select(r => CreateMyRFIResponse(
                        m_context,
                        r,
                        packageRecipients,
                        mainRFIRecipient.Recipient.Email.Equals(CurrentUserEmail,
                                StringComparison.InvariantCultureIgnoreCase)
                            ? mainRFIRecipient.Id
                            : myRecipient.Id,
                        rootAdvisoryResponseConsolidator,
                        m_package.Questions.FirstOrDefault(),
                        EbSettings,
                        m_package.TemplatableProperties,
                        m_answersByIteration,
                        CurrentUserEmail)));
                }
                else if (isAdvisoryResponseBlessed && revroAnswers != null)
                {
                    // Only unanswered main answers are added, because answered ones already appear
                    // in history.
                    responses.AddRange(revroAnswers.Where(r => !r.AnsweredDate.HasValue)
                        .Select(r =>
                        {
                            var response = new PWRFIResponse();
                            // The advisory tree starts at the root consolidator for this answer's
                            // iteration. The answered flag passed in is always false here because
                            // of the AnsweredDate filter above.
                            response.AdvisoryResponses = CollectAdvisoryAnswers(
                                m_context,
                                rootAdvisoryResponseConsolidator,
                                m_answersByIteration,
                                packageRecipients,
                                attributeTemplates,
                                EbSettings,
                                r.Iteration,
                                CurrentUserEmail,
                                r.AnsweredDate.HasValue,
                                []);

                            response.Id = r.Id;
                            // Points at the responding package recipient rather than at the
                            // viewer.
                            response.RecipientId = mainRecipient.Id;
                            // Non-reviewers see a blank draft: empty text, DirectComment type, no
                            // attachments and no custom attributes. They still see the advisory
                            // responses.
                            response.Text = isAnswerReviewer ? r.Text : "";
                            response.Type = isAnswerReviewer ? r.Type : PackageQuestionAnswerType.DirectComment;
                            response.Attachments = isAnswerReviewer && r.Files != null
                                ? [.. r.Files.Select(qaf => new PWResponseAttachment()
                                {
                                    FileId = qaf.Id,
                                    FileInstanceId = qaf.File.Id,
                                    FileName = qaf.File.Name,
                                    TransmittalDocUri = new Uri(qaf.File.Url),
                                    FileType = Helpers.PWHelper.GetFileType(qaf.File),
                                    State = PWAttachmentState.Existing,
                                    PWAttachmentGuid = Helpers.PWHelper.GetPWDocId(qaf.File.Bindings),
                                    PwSequenceNo = Helpers.PWHelper.GetPWDocSequence(qaf.File.Bindings),
                                    BindingId = Helpers.PWHelper.GetPWBindingId(qaf.File.Bindings),
                                    Size = qaf.File.Size
                                })]
                                : [];

                            response.Iteration = r.Iteration;
                            response.AnswerDueDate = r.AnswerDueDate;
                            response.AnsweredDate = r.AnsweredDate;
                            response.ReviewRequestComment = r.ReviewRequestComment;
                            response.ReviewRequestDate = r.ReviewRequestDate;
                            response.ReviewStatus = r.ReviewStatus;
                            response.ReviewComment = r.ReviewComment;
                            response.ReviewDate = r.ReviewDate;
                            response.Reviewer = PWTrExternalPerson.Create(r.Reviewer, true);
                            // Custom attributes are built only for the reviewer, which avoids the
                            // attribute work and its task waits for other viewers.
                            response.CustomAttributes = !isAnswerReviewer
                                ? null
                                : CollectAnswerCustomAttributes(m_context, r.TemplatableProperties,
                                    question?.RecipientAnswerPropertyTemplates,
                                    r.Iteration,
                                    m_package.TemplatableProperties,
                                    EbSettings);

                            return response;
                        }));
                }

                // Copies the list to an array so the caller gets a fixed snapshot.
                return responses.ToArray();
            }
        }

        /// <summary>
        /// Decides whether one of the current user's unanswered answers should be added as an open
        /// entry. Standard non-advisory recipients and delegates see it only when the history has
        /// no answered entry for that iteration. Advisors see it only when they gave a live
        /// advisory answer in that iteration and the history has no entry for it at all. Relies on
        /// m_activeAdvisorsByIteration, which Responses builds first.
        /// </summary>
        private bool IsPendingAnswerVisible(IncomingRfiQuestionRecipientAnswer r,
            IncomingPackageRecipient myRecipient,
            List<PWRFIResponse> sentResponses,
            ILookup<int, int> completedIterations)
        {
            // An answered answer is never pending.
            if (r.AnsweredDate.HasValue)
                return false;

            // Example: a standard recipient with an open answer for iteration 2, where
            // completedIterations contains 2, gets false, so the answer is hidden.
            if ((myRecipient.IsStandartRecipient && !myRecipient.IsAdvisoryRecipient) || myRecipient.IsDelegate)
            {
                // next iteration was requested and no answer was provided yet on the previous iteration
                // in both cases that means pending  answer is not a part of the history
                return !completedIterations.Contains(r.Iteration);
            }

            // advisor requested clarification without answering itself, so the pending answer is not a part of the history
            if (!m_activeAdvisorsByIteration.Contains(new Tuple<Guid, int>(myRecipient.Id, r.Iteration)))
                return false;

            // advisor answers requested -> meaning pending answer is already a part of the history
            return sentResponses.Find(response => response.Iteration == r.Iteration) == null;
        }

        /// <summary>
        /// Merges one answer's stored values into the ordered template list. A template with no
        /// stored value gets null, except for one fallback. Link templates at iteration 0 or below
        /// take the value of the first Link attribute of the package. Example: Link template T, no
        /// value, iteration 0, package Link value V gives T the value V; at iteration 1 it gets
        /// null.
        /// </summary>
        private static PWRFIAttribute[] CollectAnswerCustomAttributes(
            ILogContext logScope,
            OutgoingPackageTemplatableProperty[] customAttributes,
            OutgoingPackageItemAttributeTemplate[] outgoingPackageItemAttributeTemplate,
            int iteration,
            TemplatableProperty[] packageAttributes,
            ICollection<EBStorageSettings> ebStorageSettings)
        {
            var attributes = new List<PWRFIAttribute>();

            var tempAttributes = new Dictionary<Guid, string>();
            if (customAttributes != null && customAttributes.Length > 0)
            {
                foreach (var a in customAttributes)
                {
                    // Later entries with the same template id overwrite earlier ones.
                    tempAttributes[a.Template.Id] = a.Value;
                }
            }

            if (outgoingPackageItemAttributeTemplate != null)
            {
                var tasks = new List<Task>();

                foreach (var a in outgoingPackageItemAttributeTemplate)
                {
                    string value = null;
                    // Stored values take precedence over the Link fallback below.
                    if (tempAttributes.ContainsKey(a.Id))
                    {
                        value = tempAttributes[a.Id];
                    }
                    else if (packageAttributes != null && iteration <= 0 &&
                             a.DataType == AttributeDataType.Link)
                    {
                        // Fill in response attachment label based on the attachment defined for parent RFI
                        var found =
                            packageAttributes.FirstOrDefault(at => at.Template.DataType == AttributeDataType.Link);
                        if (found != null)
                        {
                            value = found.Value;
                        }
                    }

                    // CreatePWRFIAttribute receives the shared task list and may add tasks to it.
                    // They are awaited together once the loop ends.
                    CreatePWRFIAttribute(logScope, attributes, value, a, ebStorageSettings, tasks);
                }

                if (tasks.Any())
                {
                    // WaitAll with a timeout returns rather than throwing when the time runs out,
                    // and the code sorts and returns the attributes either way.
                    Task.WaitAll(tasks.ToArray(), EbLabelTimeout);
                    logScope.Log("Finished pending tasks");
                }
            }

            // Sorted by Id to give callers a fixed order, independent of template order and of the
            // order in which tasks complete.
            return attributes.OrderBy(a => a.Id).ToArray();
        }

        /// <summary>
        /// Gets the created by.
        /// </summary>
        public override PWTrExternalPerson CreatedBy => null;

        /// <summary>
        /// Gets the created date.
        /// </summary>
        public override DateTime CreatedDate => DateTime.MinValue;

        /// <summary>
        /// Gets the last modified by.
        /// </summary>
        public override PWTrExternalPerson LastModifiedBy => null;

        /// <summary>
        /// Gets the last modified date.
        /// </summary>
        public override DateTime LastModifiedDate => DateTime.MinValue;

        /// <summary>
        /// Gets the attributes.
        /// </summary>
        public override IEnumerable<PWRFIAttribute> Attributes
        {
            get
            {
                var attributes = new List<PWRFIAttribute>();

                var question = m_package.Questions.FirstOrDefault();
                // The standard attributes are built only when a question exists. Without one, only
                // templatable package properties appear.
                if (question is not null)
                {
                    // The classification attribute is always built, including its value list, but
                    // it is added only when the package has a label.
                    var a = new PWRFIAttribute(
                        CreateRfiAttributeId((int)PWOutgoingRFIStandardProperties.Classification, AttributeDataType.String, 0),
                        Properties.Resources.Label_RFI_Classification,
                        m_package.ClassificationLabel)
                    {
                        ValueList = CreateClassificationAttributeValueList(
                            m_availableClassifications, m_package.ClassificationLabel),
                        IsRequired = m_isClassificationRequired
                    };

                    if (!string.IsNullOrEmpty(m_package.ClassificationLabel))
                    {
                        attributes.Add(a);
                    }

                    // The priority value is produced by ToLabel, and the value list by
                    // CreatePriorityAttributeValueList.
                    attributes.Add(new PWRFIAttribute(
                        CreateRfiAttributeId((int)PWOutgoingRFIStandardProperties.Priority, AttributeDataType.String, 0),
                        Properties.Resources.Label_RFI_Priority, ToLabel(question.Priority))
                    {
                        Role = PWRFIAttributeRole.Priority,
                        ValueList = CreatePriorityAttributeValueList()
                    });

                    attributes.Add(new PWRFIAttribute(
                        CreateRfiAttributeId((int)PWOutgoingRFIStandardProperties.FoundBy, AttributeDataType.String, 0),
                        Properties.Resources.Label_RFI_Found_By, question.FoundBy));

                    // The found date is converted to local time and formatted with the current
                    // culture, or is null when there is no date.
                    attributes.Add(new PWRFIAttribute(
                        CreateRfiAttributeId((int)PWOutgoingRFIStandardProperties.FoundDate, AttributeDataType.String, 0),
                        Properties.Resources.Label_RFI_Date_Found, question.FoundDate?.ToLocalTime().ToString()));
                }

                // Each templatable property of the package becomes an attribute, and tasks are
                // awaited as in CollectAnswerCustomAttributes.
                if (m_package.TemplatableProperties != null)
                {
                    var tasks = new List<Task>();
                    foreach (var attr in m_package.TemplatableProperties)
                    {
                        CreatePWRFIAttribute(m_context, attributes, attr, attr.Template, EbSettings, tasks);
                    }

                    if (tasks.Any())
                    {
                        // The wait is bounded by EbLabelTimeout, so this getter can block for up
                        // to that long on each read.
                        Task.WaitAll(tasks.ToArray(), EbLabelTimeout);
                        m_context.Log("Finished pending tasks");
                    }
                }

                // Returns a deferred OrderBy, so the list is sorted again each time the result is
                // enumerated.
                return attributes.OrderBy(a => a.Id);
            }
        }

        /// <summary>
        /// Converts an RFI-level recipient. Rejected takes precedence over Acknowledged. Example:
        /// both RejectedDate and AcknowledgedDate are set, so AckStatus is Rejected.
        /// </summary>
        protected static PWRFIRecipient ConvertRfiRecipient(IncomingRfiRecipient recipient)
        {
            var participant = new PWRFIRecipient
            {
                Id = recipient.Id,
                Type = recipient.Type,
                AckStatus = recipient.RejectedDate != null ? PWAckStatus.Rejected :
                    recipient.AcknowledgedDate != null ? PWAckStatus.Acknowledged : PWAckStatus.None,
                HasResponded = recipient.RespondedDate != null,
                AcknowledgedOn = recipient.AcknowledgedDate,
                RejectedDate = recipient.RejectedDate,
                RejectReason = recipient.RejectReason,
                Person = new PWTrExternalPerson(recipient.Recipient, true)
            };

            return participant;
        }

        /// <summary>
        /// Converts a package-level recipient, whose person comes from ProjectParticipant.UserInfo,
        /// which must therefore be non-null. Person.RecipientId is set to the recipient id.
        /// DelegatedToId is Guid.Empty when there is no delegation.
        /// </summary>
        protected static PWRFIRecipient ConvertRfiRecipient(IncomingPackageRecipient recipient)
        {
            var participant = new PWRFIRecipient
            {
                Id = recipient.Id,
                Uri = null,
                NeedsToAcknowledge = recipient.IsAcknowledgeRequired,
                NeedsToRespond = recipient.IsResponseRequired,
                IsAdvisory = recipient.IsAdvisoryRecipient,
                IsDelegate = recipient.IsDelegate,
                Comment = recipient.Comment,
                AckStatus = recipient.RejectedDate != null ? PWAckStatus.Rejected :
                    recipient.AcknowledgedDate != null ? PWAckStatus.Acknowledged : PWAckStatus.None,
                AcknowledgedOn = recipient.AcknowledgedDate,
                HasResponded = recipient.RespondedDate != null,
                Person = new PWTrExternalPerson(recipient.ProjectParticipant.UserInfo, true)
                { RecipientId = recipient.Id },
                DelegatedToId = recipient.DelegatedTo != null ? recipient.DelegatedTo.Id : Guid.Empty
            };

            return participant;
        }

        /// <summary>
        /// Checks in a fixed order: recalled, then any recipient rejected, whatever its type, and
        /// otherwise Submittal.
        /// </summary>
        protected static RFIStatuses GetRFIStatus(IncomingRFI rfi)
        {
            if (rfi.RecalledDate.HasValue)
                return RFIStatuses.Recalled;

            if (rfi.RfiRecipients.Any(x => x.RejectedDate.HasValue))
                return RFIStatuses.Rejected;

            return RFIStatuses.Submittal;
        }

        /// <summary>
        /// Builds an open entry for one of the current user's pending answers. Unlike the
        /// non-reviewer branch, it shows the full text, attachments and custom attributes. The
        /// advisory key uses the root consolidator's RecipientId, not the user's own id.
        /// </summary>
        private static PWRFIResponse CreateMyRFIResponse(ILogContext logScope,
            IncomingRfiQuestionRecipientAnswer r,
            IEnumerable<PWRFIRecipient> packageRecipients,
            Guid recipientId,
            PWTrExternalPerson recipient,
            IncomingRFIQuestion question,
            ICollection<EBStorageSettings> ebStorageSettings,
            TemplatableProperty[] packageAttributes,
            Dictionary<Tuple<Guid, int>, IncomingRfiQuestionRecipientAnswer> advisoryAnswersByIteration,
            string currentUserEmail)
        {
            var key = new Tuple<Guid, int>(
                recipient.RecipientId ?? Guid.Empty,
                r.Iteration);

            // A missing key gives null, which the called overload turns into an empty sequence.
            var advisoryAnswers = advisoryAnswersByIteration.ContainsKey(key)
                    ? advisoryAnswersByIteration[key].AdvisoryAnswers
                    : null;

            var response = new PWRFIResponse
            {
                AdvisoryResponses = r.AdvisoryAnswers != null ? CollectAdvisoryAnswers(
                    logScope,
                    recipient,
                    advisoryAnswers,
                    advisoryAnswersByIteration,
                    packageRecipients,
                    question?.RecipientAnswerPropertyTemplates,
                    ebStorageSettings,
                    currentUserEmail,
                    r.AnsweredDate.HasValue,
                    []).ToArray() : null,
                Id = r.Id,
                RecipientId = recipientId,
                Text = r.Text,
                Type = r.Type,
                Attachments = r.Files != null
                    ? [.. r.Files.Select(qaf => new PWResponseAttachment()
                    {
                        FileId = qaf.Id,
                        FileInstanceId = qaf.File.Id,
                        FileName = qaf.File.Name,
                        PWAttachmentGuid = Helpers.PWHelper.GetPWDocId(qaf.File.Bindings),
                        PwSequenceNo = Helpers.PWHelper.GetPWDocSequence(qaf.File.Bindings),
                        BindingId = Helpers.PWHelper.GetPWBindingId(qaf.File.Bindings),
                        TransmittalDocUri = new Uri(qaf.File.Url),
                        FileType = Helpers.PWHelper.GetFileType(qaf.File),
                        State = PWAttachmentState.Existing,
                        Size = qaf.File.Size
                    })]
                    : [],
                Iteration = r.Iteration,
                AnswerDueDate = r.AnswerDueDate,
                AnsweredDate = r.AnsweredDate,
                ReviewRequestComment = r.ReviewRequestComment,
                ReviewRequestDate = r.ReviewRequestDate,
                ReviewStatus = r.ReviewStatus,
                ReviewComment = r.ReviewComment,
                ReviewDate = r.ReviewDate,
                Reviewer = PWTrExternalPerson.Create(r.Reviewer, true),
                CustomAttributes = CollectAnswerCustomAttributes(logScope, r.TemplatableProperties,
                    question?.RecipientAnswerPropertyTemplates,
                    r.Iteration,
                    packageAttributes,
                    ebStorageSettings)
            };

            return response;
        }

        /// <summary>
        /// Finds the recipient's answer for the iteration and collects the advisory replies under
        /// it. Returns null when the recipient has no RecipientId or no answer exists for that key.
        /// The caller at 915 turns null into an empty list.
        /// </summary>
        private static PWRFIAdvisoryResponse[] CollectAdvisoryAnswers(ILogContext logScope,
            PWTrExternalPerson recipient,
            Dictionary<Tuple<Guid, int>, IncomingRfiQuestionRecipientAnswer> advisoryAnswersByIteration,
            IEnumerable<PWRFIRecipient> packageRecipients,
            OutgoingPackageItemAttributeTemplate[] attributeTemplates,
            ICollection<EBStorageSettings> ebStorageSettings,
            int iteration,
            string currentUserEmail,
            bool hasRequesterAnswered,
            HashSet<Guid> parents)
        {
            if (!recipient.RecipientId.HasValue)
                return null;

            var key = new Tuple<Guid, int>(
                recipient.RecipientId.Value,
                iteration);

            if (!advisoryAnswersByIteration.ContainsKey(key))
                return null;

            return CollectAdvisoryAnswers(logScope,
                    recipient,
                    advisoryAnswersByIteration[key].AdvisoryAnswers,
                    advisoryAnswersByIteration,
                    packageRecipients,
                    attributeTemplates,
                    ebStorageSettings,
                    currentUserEmail,
                    hasRequesterAnswered,
                    parents)
                .ToArray();
        }

        /// <summary>
        /// Walks the advisory answers of one answer, skipping advisors already on the current path,
        /// which stops cycles. The results are grouped by (advisor id, respondTo email) and the
        /// first of each group is kept. Example: if advisor A is reached through two paths and
        /// answers the same person, A appears only once.
        /// </summary>
        private static IEnumerable<PWRFIAdvisoryResponse> CollectAdvisoryAnswers(ILogContext logScope,
            PWTrExternalPerson recipient,
            IEnumerable<IncomingRfiQuestionRecipientAnswerAdvisoryAnswer> advisoryAnswers,
            Dictionary<Tuple<Guid, int>, IncomingRfiQuestionRecipientAnswer> advisoryAnswersByIteration,
            IEnumerable<PWRFIRecipient> packageRecipients,
            OutgoingPackageItemAttributeTemplate[] attributeTemplates,
            ICollection<EBStorageSettings> ebStorageSettings,
            string currentUserEmail,
            bool hasRequesterAnswered,
            HashSet<Guid> parents)
        {
            if (advisoryAnswers == null)
                return [];

            return advisoryAnswers.Where(a => !parents.Contains(a.AdvisorRecipient.Id)).SelectMany(qaa => CollectSingleAdvisorAnswers(
                    logScope,
                    recipient,
                    qaa,
                    advisoryAnswersByIteration,
                    packageRecipients,
                    attributeTemplates,
                    ebStorageSettings,
                    currentUserEmail,
                    hasRequesterAnswered,
                    parents))
                .GroupBy(a => new Tuple<Guid, string>(a.AdvisorRecipient.Id, a.RespondTo.Email))
                .Select(a => a.FirstOrDefault());
        }

        /// <summary>
        /// Returns the advisor's own entry after the entries nested below it. Example: M asks A in
        /// iteration 1 and A asks B. For A, the result is [B answering A, A answering M]. A deleted
        /// advisory answer still passes on its nested entries but adds no entry of its own.
        /// </summary>
        private static IEnumerable<PWRFIAdvisoryResponse> CollectSingleAdvisorAnswers(
            ILogContext logScope,
            PWTrExternalPerson respondTo,
            IncomingRfiQuestionRecipientAnswerAdvisoryAnswer answer,
            Dictionary<Tuple<Guid, int>, IncomingRfiQuestionRecipientAnswer> advisoryAnswersByIteration,
            IEnumerable<PWRFIRecipient> packageRecipients,
            OutgoingPackageItemAttributeTemplate[] attributeTemplates,
            ICollection<EBStorageSettings> ebStorageSettings,
            string currentUserEmail,
            bool hasRequesterAnswered,
            HashSet<Guid> hierarchy)
            {
            // Converting to an array once lets the recursion reuse it instead of running the
            // deferred recipient conversion again. First throws when the advisor is not among the
            // package recipients.
            var arr = packageRecipients.ToArray();
            var recipient = arr.First(x => x.Id == answer.AdvisorRecipient.Id);
            // The path set is copied, not changed, so sibling branches do not see each other's
            // advisors.
            var newHierarchy = new HashSet<Guid>(hierarchy)
            {
                answer.AdvisorRecipient.Id
            };

            // Recurses from the advisor's own answer in the same iteration. The requester counts
            // as answered once anyone higher on the path, or this advisor, has answered.
            var responses = (CollectAdvisoryAnswers(logScope,
                recipient.Person,
                advisoryAnswersByIteration,
                arr,
                attributeTemplates,
                ebStorageSettings,
                answer.Answer.Iteration,
                currentUserEmail,
                hasRequesterAnswered || answer.AnsweredDate.HasValue,
                newHierarchy) ?? []).ToList();

            if (answer.IsDeleted)
                return responses;

            responses.Add(new PWRFIAdvisoryResponse
            {
                Id = answer.Id,
                AdvisorRecipient = recipient,
                AnswerDueDate = answer.AnswerDueDate,
                AnsweredDate = answer.AnsweredDate,
                Attachments = answer.Files.Select(item => new PWResponseAttachment()
                {
                    FileId = item.Id,
                    FileInstanceId = item.File.Id,
                    FileName = item.File.Name,
                    TransmittalDocUri = new Uri(item.File.Url),
                    FileType = Helpers.PWHelper.GetFileType(item.File),
                    State = PWAttachmentState.Existing,
                    PWAttachmentGuid = Helpers.PWHelper.GetPWDocId(item.File.Bindings),
                    PwSequenceNo = Helpers.PWHelper.GetPWDocSequence(item.File.Bindings),
                    BindingId = Helpers.PWHelper.GetPWBindingId(item.File.Bindings),
                    Size = item.File.Size
                }).ToArray(),
                Status = ConvertStatus(answer.Status, hasRequesterAnswered),
                Text = answer.Text,
                IsDeleted = answer.IsDeleted,
                CustomAttributes = CollectCustomAttributes(logScope, attributeTemplates, answer.TemplatableProperties, ebStorageSettings, true),
                RespondTo = respondTo,
                IsAddedByMe = respondTo.Email.Equals(currentUserEmail, StringComparison.InvariantCultureIgnoreCase)
            });

            return responses;
        }

        /// <summary>
        /// Builds one history entry for an answer of the responder, with its advisory tree rooted
        /// at the consolidator for the answer's iteration. Custom attributes are matched to
        /// templates like CollectAnswerCustomAttributes, but without the Link fallback.
        /// </summary>
        private static PWRFIResponse CreateRFIResponse(ILogContext logScope,
            IncomingRFIQuestionAnswer qa,
            OutgoingPackageItemAttributeTemplate[] attributeTemplates,
            Dictionary<Tuple<Guid, int>, IncomingRfiQuestionRecipientAnswer> advisoryAnswersByIteration,
            IEnumerable<PWRFIRecipient> packageRecipients,
            PWTrExternalPerson mainRFIRecipient,
            Guid mainRecipientId,
            ICollection<EBStorageSettings> ebStorageSettings,
            string currentUserEmail)
        {
            // Filled by the template loop below and set on the response at the end.
            var attributes = new List<PWRFIAttribute>();

            var response = new PWRFIResponse
            {
                AdvisoryResponses = CollectAdvisoryAnswers(logScope,
                    mainRFIRecipient,
                    advisoryAnswersByIteration,
                    packageRecipients,
                    attributeTemplates,
                    ebStorageSettings,
                    qa.Iteration,
                    currentUserEmail,
                    qa.AnsweredDate.HasValue,
                    []),
                Id = qa.Id,
                RecipientId = mainRecipientId,
                Text = qa.Text,
                Type = qa.Type,
                Attachments = qa.Files != null
                    ? [.. qa.Files.Select(qaf => new PWResponseAttachment()
                    {
                        FileId = qaf.Id,
                        FileInstanceId = qaf.File.Id,
                        FileName = qaf.File.Name,
                        TransmittalDocUri = new Uri(qaf.File.Url),
                        FileType = Helpers.PWHelper.GetFileType(qaf.File),
                        State = PWAttachmentState.Existing,
                        PWAttachmentGuid = Helpers.PWHelper.GetPWDocId(qaf.File.Bindings),
                        PwSequenceNo = Helpers.PWHelper.GetPWDocSequence(qaf.File.Bindings),
                        BindingId = Helpers.PWHelper.GetPWBindingId(qaf.File.Bindings),
                        Size = qaf.File.Size
                    })]
                    : [],
                Iteration = qa.Iteration,
                AnsweredDate = qa.AnsweredDate,
                ReactionText = qa.ReactionText,
                ReactedDate = qa.ReactedDate,
                ReactionType = qa.ReactionType,
                ReactionDueDate = qa.ReactionDueDate,
                ReactedBy = PWTrExternalPerson.Create(qa.ReactedBy, true)
            };
            var tempAttributes = new Dictionary<Guid, string>();
            if (qa.TemplatableProperties != null && qa.TemplatableProperties.Length > 0)
            {
                foreach (var a in qa.TemplatableProperties)
                {
                    // Later values with the same template id overwrite earlier ones.
                    tempAttributes[a.Template.Id] = a.Value;
                }
            }

            // No templates means an empty attribute array, not null.
            if (attributeTemplates != null)
            {
                var tasks = new List<Task>();
                foreach (var a in attributeTemplates)
                {
                    string value = null;
                    if (tempAttributes.ContainsKey(a.Id))
                    {
                        value = tempAttributes[a.Id];
                    }

                    CreatePWRFIAttribute(logScope, attributes, value, a, ebStorageSettings, tasks);
                }

                if (tasks.Any())
                {
                    // Waits for all queued attribute tasks together, bounded by EbLabelTimeout.
                    Task.WaitAll(tasks.ToArray(), EbLabelTimeout);
                    logScope.Log("Finished pending tasks");
                }
            }

            response.CustomAttributes = attributes.OrderBy(a => a.Id).ToArray();

            return response;
        }

        /// <summary>
        /// Gets the template type.
        /// </summary>
        public override DraftTemplateType TemplateType => DraftTemplateType.NoTemplate;

        /// <summary>
        /// Gets the template guid.
        /// </summary>
        public override Guid? TemplateGuid => null;
    }
}
