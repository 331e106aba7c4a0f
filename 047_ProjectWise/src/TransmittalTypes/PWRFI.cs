/*
 * Converts outgoing and incoming RFI packages from the source model into PWRFI objects, which
 * extend PWPackageBase with the question, its attachments, recipients split into main, CC and
 * advisory lists, and responses ordered by iteration. Each From overload builds the base from the
 * name and two due-date schedules, copies the header fields, and derives a status. It then maps
 * the recipients and reads the first question. The incoming overload also links advisory answers
 * to their parent answers, drops deleted advisors, and adds pending answers that the current user,
 * matched by email, still has to give. Private helpers work out the status, the draft issuing
 * state and the advisory responses.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using Microsoft.WindowsAzure.Storage.Table;
using ProjectWise.Deliverables.Management.Client.Managed;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using TransmittalLib.Helpers;
using ActiveDueDateType = BRIRIBEX.Model.Enum.ActiveDueDateType;
using IssueStatus = BRIRIBEX.Model.Enum.IssueStatus;
using RFIRecipientType = BRIRIBEX.Model.Enum.RFIRecipientType;

namespace TransmittalTypes
{
    /// <summary>
    /// RFI transfer object filled only through the two static From factories, which set the
    /// RFI-specific fields below after the base constructor has run.
    /// </summary>
    public class PWRFI : PWPackageBase
    {
        public RFIStatuses RFIStatus;
        public string Question;
        /// <summary>
        /// The outgoing mapping copies the source incoming RFI id here; the incoming mapping stores
        /// the package's own Id.
        /// </summary>
        public Guid? ForwardedFrom;
        /// <summary>
        /// Stays Guid.Empty when the package has no question, because it is only assigned inside
        /// the question branch.
        /// </summary>
        public Guid QuestionID;
        public PackageQuestionPriority QuestionPriority;
        public string FoundBy;
        public DateTime? FoundDate;
        /// <summary>
        /// Outgoing mapping: the first recipient that must respond, or null if there is none.
        /// Incoming mapping: the RFI recipient of type Main, with the acknowledge and respond flags
        /// forced on.
        /// </summary>
        public PWTrRecipient MainRecipient;
        public PWTrRecipient[] CCRecipients;
        public PWTrRecipient[] AdvisoryRecipients;
        public PWRFIAttachment[] Attachments;
        /// <summary>
        /// Both factories sort these by Iteration ascending, and the incoming factory keeps at most
        /// one per iteration.
        /// </summary>
        public PWRFIResponse[] Responses;

        /// <summary>
        /// Only passes its arguments to the base; the factories set every other field through
        /// object initializers.
        /// </summary>
        public PWRFI(string bentleyConnectKey, string subject, PWScheduleEntry acknowledgementDueDate,
            PWScheduleEntry responseDueDate) : base(bentleyConnectKey, subject, acknowledgementDueDate, responseDueDate)
        {
        }

        /// <summary>
        /// Maps an outgoing RFI. Recipients may be null, and then the recipient lists and reject
        /// fields stay unset. Questions is enumerated directly, and only its first entry is read.
        /// </summary>
        public static PWRFI From(string bcKey, OutgoingRFI package)
        {
            // Issue state comes only from whether IssuedDate has a value, and it is passed to both
            // schedule conversions.
            var isIssued = package.IssuedDate.HasValue;
            var rfi = new PWRFI(
                bcKey,
                package.Name,
                ScheduleFrom(package.AcknowledgeDueActiveType,
                    package.AcknowledgeDueDate, package.AcknowledgeDueReminderDaysCount,
                    package.AcknowledgeDueDaysAfterIssue, isIssued),
                ScheduleFrom(package.ResponseDueActiveType,
                    package.ResponseDueDate, package.ResponseDueReminderDaysCount,
                    package.ResponseDueDaysAfterIssue, isIssued))
            {
                Id = package.Id,
                ForwardedFrom = package.ForwardedFromIncomingRfiId,

                Comment = package.Comment,
                Classification = package.ClassificationLabel,
                Code = package.Code,

                IssuedDate = package.IssuedDate,

                RFIStatus = GetRFIStatus(package),
                DraftIssuingState = GetDraftIssueState(package),

                SenderForReview = package.SentForReviewBy?.Id,
                Reviewer = package.SentForReviewTo?.Id,

                ReviewComment = package.ReviewComment,

                RecallReason = package.RecallReason,

                RecalledDate = package.RecalledDate,

                RecalledBy = package.RecalledBy == null
                    ? null
                    : new PWTrExternalPerson
                    {
                        Email = package.RecalledBy.Account.Email,
                        FirstName = package.RecalledBy.Account.Name,
                        LastName = package.RecalledBy.Account.Surname
                    }
            };

            if (package.Recipients != null)
            {
                // Acknowledgement status gives rejection priority, so a recipient with both
                // RejectedDate and AcknowledgedDate set maps to Rejected. A recipient with neither
                // maps to Pending.
                var recipients = package.Recipients.Select(x => new PWTrRecipient()
                {
                    Uri = x.Id.ToString(),

                    NeedsToAcknowledge = x.IsAcknowledgeRequired,
                    NeedsToRespond = x.IsResponseRequired,

                    IsAdvisory = false,

                    Comment = x.Comment,

                    AckStatus = x.RejectedDate != null
                        ? PWAckStatus.Rejected
                        : x.AcknowledgedDate != null
                            ? PWAckStatus.Acknowledged
                            : PWAckStatus.Pending,

                    AcknowledgedOn = x.AcknowledgedDate,

                    Person = new PWTrExternalPerson
                    {
                        Email = x.PersonEmail,
                        FirstName = x.PersonName,
                        HasPortalAccess = true,
                        LastName = x.PersonSurname,
                        PortalLoginName = x.PersonEmail,
                        ProjectLinkId = x.ProjectLink?.Id,
                        LinkInviteId = x.ProjectLinkInvite?.Id,
                        RecipientId = x.Id,
                        ProjectLinkName =
                            x.ProjectLink == null ? Resources.Pending_User_Project : x.ProjectLink.LinkedProjectName,
                        InviteStatus = x.ProjectLinkInvite != null
                            ? ConvertResolutionToStatus(x.ProjectLinkInvite.Resolution)
                            : null,
                        Role = x.PersonRole,
                        Membership = new[]
                        {
                            new PWTrOrgMember
                            {
                                // Without a project link, the person gets the pending company and
                                // project placeholders from Resources instead of names from the
                                // linked project. InviteStatus is only set when an invite exists.
                                JobTitle = x.PersonRoleTitle,
                                OrgName = x.ProjectLink == null
                                    ? Resources.Pending_User_Company
                                    : x.ProjectLink.LinkedProjectCompanyName
                            }
                        }
                    }
                });

                // Materializing here matters because the Select is deferred. Without it, each
                // filter below would build new PWTrRecipient objects, and MainRecipient would not
                // be the same instance as the entries in the arrays.
                var pwTrRecipients = recipients.ToArray();

                // FirstOrDefault keeps the source order, so the earliest response-required
                // recipient becomes main. The Responses built below take their RecipientId from
                // this object's Uri.
                rfi.MainRecipient = pwTrRecipients.FirstOrDefault(x => x.NeedsToRespond);
                // CC means every recipient that does not need to respond. With three recipients of
                // which one must respond, this gives one main and two CC.
                rfi.CCRecipients = pwTrRecipients.Where(x => !x.NeedsToRespond).ToArray();
                rfi.AdvisoryRecipients = pwTrRecipients.Where(x => x.IsAdvisory).ToArray();

                // This is the same source recipient chosen as MainRecipient, because both pick the
                // first one with a required response.
                var rejectedRecipient = package.Recipients.FirstOrDefault(x => x.IsResponseRequired);

                if (rejectedRecipient != null)
                {
                    rfi.RejectReason = rejectedRecipient.RejectReason;
                    rfi.RejectedDate = rejectedRecipient.RejectedDate;

                    // RejectedBy is filled whenever that recipient exists, even if RejectedDate is
                    // null. So RejectedDate, not RejectedBy, shows whether a rejection happened.
                    rfi.RejectedBy = new PWTrExternalPerson
                    {
                        Email = rejectedRecipient.PersonEmail,
                        FirstName = rejectedRecipient.PersonName,
                        LastName = rejectedRecipient.PersonSurname,
                        PortalLoginName = rejectedRecipient.PersonEmail
                    };
                }
            }

            // Only the first question counts; any later questions in the package are ignored.
            var question = package.Questions.FirstOrDefault();

            if (question != null)
            {
                rfi.Question = question.Text;
                rfi.QuestionID = question.Id;
                rfi.QuestionPriority = question.Priority;
                rfi.FoundBy = question.FoundBy;
                rfi.FoundDate = question.FoundDate;

                // The ProjectWise document id, sequence and binding id are each read from the file
                // bindings through PWHelper.
                rfi.Attachments = question.Files.Select(item => new PWRFIAttachment
                {
                    ItemId = item.Id,
                    FileId = item.File.Id,
                    FileName = item.File.Name,
                    FileUri = item.File.Url,
                    FileType = PWHelper.GetFileType(item.File),
                    State = PWAttachmentState.Existing,
                    PWAttachmentGuid = PWHelper.GetPWDocId(item.File.Bindings),
                    PwSequenceNo = PWHelper.GetPWDocSequence(item.File.Bindings),
                    BindingId = PWHelper.GetPWBindingId(item.File.Bindings)
                }).ToArray();

                // A response with no files gets an empty attachment array instead of null. The
                // final OrderBy puts the answers in iteration order whatever the source order was.
                rfi.Responses = question.Answers.Select(qa => new PWRFIResponse()
                {
                    Id = qa.Id,
                    RecipientId = rfi.MainRecipient.Uri,
                    Text = qa.Text,
                    Type = qa.Type,
                    Attachments = qa.Files != null
                        ? qa.Files.Select(qaf => new PWResponseAttachment
                        {
                            FileInstanceId = qaf.File.Id,
                            FileName = qaf.File.Name,
                            TransmittalDocUri = new Uri(qaf.File.Url),
                            PWAttachmentGuid = PWHelper.GetPWDocId(qaf.File.Bindings),
                            BindingId = PWHelper.GetPWBindingId(qaf.File.Bindings),
                            PwSequenceNo = PWHelper.GetPWDocSequence(qaf.File.Bindings),
                            Size = qaf.File.Size
                        })
                            .ToArray()
                        : new PWResponseAttachment[0],
                    Iteration = qa.Iteration,

                    AnsweredDate = qa.Date,
                    ReactionText = qa.ReactionText,
                    ReactedDate = qa.ReactedDate,
                    ReactionType = qa.ReactionType,
                    ReactionDueDate = qa.ReactionDueDate,
                    ReactedBy = qa.ReactedBy != null
                        ? new PWTrExternalPerson
                        {
                            Email = qa.ReactedBy.Account.Email,
                            FirstName = qa.ReactedBy.Account.Name,
                            LastName = qa.ReactedBy.Account.Surname,
                            PortalLoginName = qa.ReactedBy.Account.Email
                        }
                        : null
                })
                    .OrderBy(x => x.Iteration).ToArray();
            }

            // IssuedBy stays unset for an outgoing RFI that has no issuer, such as one that has
            // not been issued.
            if (package.IssuedBy != null)
            {
                rfi.IssuedBy = new PWTrExternalPerson
                {
                    Email = package.IssuedBy.Account.Email,
                    FirstName = package.IssuedBy.Account.Name,
                    LastName = package.IssuedBy.Account.Surname,
                    PortalLoginName = package.IssuedBy.Account.Email
                };
            }

            return rfi;
        }

        /// <summary>
        /// Maps an incoming RFI as seen by the user whose email is currentUserEmail. Both schedules
        /// are built as Absolute with zero days after issue and the issued flag set to true. The
        /// email picks which pending answers are added, and it is also stored on the result.
        /// </summary>
        public static PWRFI From(string bcKey, IncomingRFI package, string currentUserEmail)
        {
            var rfi = new PWRFI(
                bcKey,
                package.Name,
                ScheduleFrom(ActiveDueDateType.Absolute,
                    package.AcknowledgeDueDate,
                    package.AcknowledgeDueReminderDaysCount, 0, true),
                ScheduleFrom(ActiveDueDateType.Absolute,
                    package.ResponseDueDate,
                    package.ResponseDueReminderDaysCount, 0, true))
            {
                Id = package.Id,
                ForwardedFrom = package.Id,

                IssuedBy = new PWTrExternalPerson
                {
                    Email = package.IssuedBy.Email,
                    FirstName = package.IssuedBy.Name,
                    LastName = package.IssuedBy.Surname,
                    PortalLoginName = package.IssuedBy.Email,
                    Membership = new[]
                    {
                        new PWTrOrgMember
                        {
                            // The issuer's company is the only organisation membership recorded
                            // for the incoming issuer.
                            OrgName = package.IssuedBy.Company
                        }
                    }
                },

                IssuedDate = package.IssuedDate,

                RFIStatus = GetRFIStatus(package),

                Comment = package.Comment,
                Classification = package.ClassificationLabel,
                Code = package.Code,

                RecallReason = package.RecallReason,

                RecalledDate = package.RecalledDate,

                RecalledBy = package.RecalledBy == null
                    ? null
                    : new PWTrExternalPerson
                    {
                        Email = package.RecalledBy.Email,
                        FirstName = package.RecalledBy.Name,
                        LastName = package.RecalledBy.Surname
                    }
            };

            // Recipients, reject fields and Responses are only filled when both recipient
            // collections are present. Otherwise only the header and question fields are set.
            if (package.PackageRecipients != null && package.RfiRecipients != null)
            {
                // RFI-level recipients carry the Main/Cc type and reject details but no
                // acknowledge or respond flags; those are set for the main recipient below.
                PWRFIRecipient[] recipients = package.RfiRecipients.Select(x => new PWRFIRecipient
                {
                    Uri = x.Id.ToString(),

                    Type = x.Type,

                    AckStatus = x.RejectedDate != null
                        ? PWAckStatus.Rejected
                        : x.AcknowledgedDate != null
                            ? PWAckStatus.Acknowledged
                            : PWAckStatus.Pending,

                    AcknowledgedOn = x.AcknowledgedDate,
                    RejectedDate = x.RejectedDate,
                    RejectReason = x.RejectReason,

                    Person = new PWTrExternalPerson
                    {
                        Email = x.Recipient.Email,
                        FirstName = x.Recipient.Name,
                        HasPortalAccess = true,
                        LastName = x.Recipient.Surname,
                        PortalLoginName = x.Recipient.Email
                    }
                }).ToArray();

                // Package-level recipients carry the flags, the advisory marker and RecipientId.
                // They are used for advisory lookups by Uri, the advisory list and the
                // acknowledgement fallback.
                PWRFIRecipient[] packageRecipients = package.PackageRecipients.Select(x => new PWRFIRecipient
                {
                    Uri = x.Id.ToString(),

                    NeedsToAcknowledge = x.IsAcknowledgeRequired,
                    NeedsToRespond = x.IsResponseRequired,

                    IsAdvisory = x.IsAdvisoryRecipient,

                    Comment = x.Comment,

                    AckStatus = x.RejectedDate != null
                        ? PWAckStatus.Rejected
                        : x.AcknowledgedDate != null
                            ? PWAckStatus.Acknowledged
                            : PWAckStatus.Pending,

                    AcknowledgedOn = x.AcknowledgedDate,

                    Person = new PWTrExternalPerson
                    {
                        Email = x.ProjectParticipant.Account.Email,
                        FirstName = x.ProjectParticipant.Account.Name,
                        HasPortalAccess = true,
                        LastName = x.ProjectParticipant.Account.Surname,
                        PortalLoginName = x.ProjectParticipant.Account.Email,
                        RecipientId = x.Id
                    }
                }).ToArray();

                // First throws InvalidOperationException when no RFI recipient has type Main, so
                // an incoming RFI must have one.
                rfi.MainRecipient = recipients.First(x => x.Type == RFIRecipientType.Main);

                // These flags are set by hand because the RFI-level mapping above never fills
                // them.
                rfi.MainRecipient.NeedsToAcknowledge = true;
                rfi.MainRecipient.NeedsToRespond = true;

                //При переназначении конкретного ответственного в адресатах не будет повышенной ответственности, 
                //поэтому приходиться заимствовать ее с получателей пакета
                if (rfi.MainRecipient.AcknowledgedOn == null)
                {
                    // The package recipient is matched by exact email. For example, an
                    // unacknowledged main recipient whose package entry was acknowledged takes
                    // that entry's date and Acknowledged status.
                    var recipient = packageRecipients.FirstOrDefault(x => x.Person.Email == rfi.MainRecipient.Person.Email);

                    if (recipient != null)
                    {
                        rfi.MainRecipient.AcknowledgedOn = recipient.AcknowledgedOn;
                        rfi.MainRecipient.AckStatus = recipient.AckStatus;
                    }
                }

                // CC comes only from RFI-level recipients of type Cc; package recipients never
                // land in this list.
                rfi.CCRecipients = recipients.Where(x => x.Type == RFIRecipientType.Cc).ToArray();

                //Этот лукап нужен для проверки удаленных советов. Ведь невозможно удалить конкретную запись от совета
                foreach (IncomingPackageRecipient recipient in package.PackageRecipients)
                {
                    // Sets the back-reference from each advisory answer to its parent answer. This
                    // must run before the lookup and the grouping below, because both read
                    // Answer.Iteration.
                    foreach (IncomingRfiQuestionRecipientAnswer qrAnswer in recipient.Answers)
                    {
                        foreach (IncomingRfiQuestionRecipientAnswerAdvisoryAnswer qrAdvisoryAnswer in qrAnswer
                            .AdvisoryAnswers)
                        {
                            qrAdvisoryAnswer.Answer = qrAnswer;
                        }
                    }
                }

                // Deferred sequence that is enumerated again by each of the queries below.
                var advAnswers = package.PackageRecipients
                    .SelectMany(x => x.Answers)
                    .SelectMany(x => x.AdvisoryAnswers);

                // Keys are (advisor recipient id, iteration) pairs of deleted advisory answers.
                // They are used later to hide the current user's pending answers for iterations
                // where their advice was deleted.
                ILookup<Tuple<Guid, int>, IncomingRfiQuestionRecipientAnswerAdvisoryAnswer> deletedAdvisors = advAnswers
                    .Where(r => r.IsDeleted).ToLookup(r => new Tuple<Guid, int>(r.AdvisorRecipient.Id, r.Answer.Iteration));

                // Only non-deleted advisory answers feed the active-advisor set and the
                // per-iteration grouping.
                IEnumerable<IncomingRfiQuestionRecipientAnswerAdvisoryAnswer> advisorAnswers = advAnswers.Where(a => !a.IsDeleted);

                // Ids of advisors with at least one non-deleted answer, used to decide which
                // advisory recipients are still listed.
                IEnumerable<Guid> activeAdvisors = advisorAnswers.Select(a => a.AdvisorRecipient.Id).Distinct();

                // Разбираем советы по итерациям, затем в пределах каждой итерации группируем по идентификатору советника
                Dictionary<int, IEnumerable<IncomingRfiQuestionRecipientAnswerAdvisoryAnswer>> advisoryAnswersByIteration = advisorAnswers.GroupBy(x => x.Answer.Iteration)
                                                                                                                                           .ToDictionary(x => x.Key, answers => answers.GroupBy(x => x.AdvisorRecipient.Id)
                                                                                                                                                                                       .Select(x => x.First()));

                // An advisory package recipient is kept when it has no RecipientId or when that id
                // is among the active advisors.
                rfi.AdvisoryRecipients = packageRecipients.Where(x =>
                                                                            x.IsAdvisory &&
                                                                            //Признак неопределенности, что пользователь не удален в случае переназначения неответственного получателя
                                                                            (x.Person.RecipientId == null || activeAdvisors.Contains(x.Person.RecipientId.Value)))
                                                          .ToArray();

                // Reject data comes from the main RFI recipient. RejectedBy is always filled with
                // its identity, so RejectedDate shows whether a rejection happened.
                IncomingRfiRecipient mainRFIRecipient = package.RfiRecipients.First(r => r.Type == RFIRecipientType.Main);
                rfi.RejectReason = mainRFIRecipient.RejectReason;
                rfi.RejectedDate = mainRFIRecipient.RejectedDate;
                rfi.RejectedBy = new PWTrExternalPerson
                {
                    Email = mainRFIRecipient.Recipient.Email,
                    FirstName = mainRFIRecipient.Recipient.Name,
                    LastName = mainRFIRecipient.Recipient.Surname,
                    PortalLoginName = mainRFIRecipient.Recipient.Email
                };

                // Each main-recipient answer gets the advisory responses of the same iteration,
                // one per advisor. For example, if two advisors answered iteration 2, that
                // response holds two advisory entries. If no advice exists for the iteration, the
                // field is null.
                List<PWRFIResponse> answers = mainRFIRecipient.Answers
                    .Select(qa => new PWRFIResponse()
                    {
                        AdvisoryResponses = CollectAdvisoryAnswers(advisoryAnswersByIteration, packageRecipients, qa.Iteration),
                        Id = qa.Id,
                        RecipientId = mainRFIRecipient.Id.ToString(),
                        Text = qa.Text,
                        Type = qa.Type,
                        Attachments = qa.Files != null
                            ? qa.Files.Select(qaf => new PWResponseAttachment
                            {
                                FileId = qaf.Id,
                                FileInstanceId = qaf.File.Id,
                                FileName = qaf.File.Name,
                                TransmittalDocUri = new Uri(qaf.File.Url),
                                FileType = PWHelper.GetFileType(qaf.File),
                                State = PWAttachmentState.Existing,
                                PWAttachmentGuid = PWHelper.GetPWDocId(qaf.File.Bindings),
                                PwSequenceNo = PWHelper.GetPWDocSequence(qaf.File.Bindings),
                                BindingId = PWHelper.GetPWBindingId(qaf.File.Bindings),
                                Size = qaf.File.Size
                            }).ToArray()
                            : new PWResponseAttachment[0],
                        Iteration = qa.Iteration,

                        AnsweredDate = qa.AnsweredDate,
                        ReactionText = qa.ReactionText,
                        ReactedDate = qa.ReactedDate,
                        ReactionType = qa.ReactionType,
                        ReactionDueDate = qa.ReactionDueDate,
                        ReactedBy = qa.ReactedBy != null
                            ? new PWTrExternalPerson
                            {
                                Email = qa.ReactedBy.Email,
                                FirstName = qa.ReactedBy.Name,
                                LastName = qa.ReactedBy.Surname
                            }
                            : null
                    })
                    .ToList();

                // String == is an ordinal, case-sensitive comparison, so the current user is only
                // found when the email matches exactly.
                IncomingPackageRecipient myRecipient =
                    package.PackageRecipients.FirstOrDefault(r => r.ProjectParticipant.Account.Email == currentUserEmail);

                // When the user is not a package recipient, this is null and the whole
                // pending-answer step is skipped.
                IncomingRfiQuestionRecipientAnswer[] questionRecipientAnswers = myRecipient?.Answers;

                if (questionRecipientAnswers != null)
                {
                    // The count from before the additions shows whether the user's own pending
                    // answers added anything, which decides the fallback below.
                    var prevCnt = answers.Count;

                    // Adds the user's unanswered entries, except for iterations where their
                    // advisory answer was deleted. RecipientId points at the main RFI recipient
                    // when the user is that person, and otherwise at the user's own package
                    // recipient. The advisory responses here are not filtered for deletion; each
                    // one carries its IsDeleted flag.
                    answers.AddRange(questionRecipientAnswers
                        .Where(r => r.AnsweredDate == null
                                    && !deletedAdvisors.Contains(new Tuple<Guid, int>(myRecipient.Id, r.Iteration)))
                        .Select(r => new PWRFIResponse
                        {
                            AdvisoryResponses = r.AdvisoryAnswers != null
                                ? CollectAdvisoryAnswers(r.AdvisoryAnswers, packageRecipients)
                                : null,
                            Id = r.Id,
                            RecipientId = mainRFIRecipient.Recipient.Email == currentUserEmail
                                ? mainRFIRecipient.Id.ToString()
                                : myRecipient.Id.ToString(),
                            Text = r.Text,
                            Type = r.Type,
                            Attachments = r.Files != null
                                ? r.Files.Select(qaf => new PWResponseAttachment
                                {
                                    FileId = qaf.Id,
                                    FileInstanceId = qaf.File.Id,
                                    FileName = qaf.File.Name,
                                    PWAttachmentGuid = PWHelper.GetPWDocId(qaf.File.Bindings),
                                    PwSequenceNo = PWHelper.GetPWDocSequence(qaf.File.Bindings),
                                    BindingId = PWHelper.GetPWBindingId(qaf.File.Bindings),
                                    TransmittalDocUri = new Uri(qaf.File.Url),
                                    FileType = PWHelper.GetFileType(qaf.File),
                                    State = PWAttachmentState.Existing,
                                    Size = qaf.File.Size
                                }).ToArray()
                                : new PWResponseAttachment[0],
                            Iteration = r.Iteration,
                            AnswerDueDate = r.AnswerDueDate,
                            AnsweredDate = r.AnsweredDate
                        }));

                    // The first package recipient that must respond, whose open answers can serve
                    // as placeholders for an advisor.
                    IncomingPackageRecipient mainRecipient =
                        package.PackageRecipients.FirstOrDefault(r => r.IsResponseRequired);

                    // The fallback source is only used when the current user is an advisory
                    // recipient.
                    IncomingRfiQuestionRecipientAnswer[] mainRecipientAnswers =
                        mainRecipient != null && myRecipient.IsAdvisoryRecipient
                            ? mainRecipient.Answers
                            : null;

                    // Runs only when the user's own step added nothing. It then makes placeholder
                    // responses for each unanswered main-recipient iteration, with empty text, the
                    // AcceptedWithComment type and no attachments, so an advisor still sees the
                    // open iteration.
                    if (mainRecipientAnswers != null && answers.Count == prevCnt)
                    {
                        answers.AddRange(mainRecipientAnswers
                            .Where(r => r.AnsweredDate == null)
                            .Select(r => new PWRFIResponse
                            {
                                AdvisoryResponses = CollectAdvisoryAnswers(advisoryAnswersByIteration,
                                    packageRecipients, r.Iteration),
                                Id = r.Id,
                                RecipientId = mainRecipient.Id.ToString(),
                                Text = string.Empty,
                                Type = PackageQuestionAnswerType.AcceptedWithComment,
                                Attachments = new PWResponseAttachment[0],
                                Iteration = r.Iteration,
                                AnswerDueDate = r.AnswerDueDate,
                                AnsweredDate = r.AnsweredDate
                            }));
                    }
                }

                // Keeps the first response per iteration in list order, so main-recipient answers
                // win over pending or placeholder ones. For example, if iteration 3 appears in
                // both the main list and the user's list, the main answer is kept.
                rfi.Responses = answers
                    .GroupBy(x => x.Iteration, (i, gr) => gr.First())
                    .OrderBy(x => x.Iteration)
                    .ToArray();
            }

            // For incoming RFIs only the question fields and attachments come from the question;
            // the responses were built from the recipients above.
            var question = package.Questions.FirstOrDefault();

            if (question != null)
            {
                rfi.Question = question.Text;
                rfi.QuestionID = question.Id;
                rfi.QuestionPriority = question.Priority;
                rfi.FoundBy = question.FoundBy;
                rfi.FoundDate = question.FoundDate;

                rfi.Attachments = question.Files.Select(item => new PWRFIAttachment
                {
                    ItemId = item.Id,
                    FileId = item.File.Id,
                    FileName = item.File.Name,
                    FileUri = item.File.Url,
                    FileType = PWHelper.GetFileType(item.File),
                    State = PWAttachmentState.Existing,
                    PWAttachmentGuid = PWHelper.GetPWDocId(item.File.Bindings),
                    PwSequenceNo = PWHelper.GetPWDocSequence(item.File.Bindings),
                    BindingId = PWHelper.GetPWBindingId(item.File.Bindings)
                }).ToArray();
            }

            // Set last, after all mapping, so the result records which user view it was built for.
            rfi.CurrentUserEmail = currentUserEmail;

            return rfi;
        }

        /// <summary>
        /// Returns null, not an empty array, when the iteration has no non-deleted advisory
        /// answers.
        /// </summary>
        private static PWRFIAdvisoryResponse[] CollectAdvisoryAnswers(Dictionary<int, IEnumerable<IncomingRfiQuestionRecipientAnswerAdvisoryAnswer>> advisoryAnswersByIteration, IEnumerable<PWRFIRecipient> packageRecipients, int iteration)
        {
            return advisoryAnswersByIteration.ContainsKey(iteration)
                ? CollectAdvisoryAnswers(advisoryAnswersByIteration[iteration], packageRecipients)
                : null;
        }

        /// <summary>
        /// Each advisor is resolved to the package recipient whose Uri equals its id as a string;
        /// First throws if none matches. The files of each advisory answer are enumerated directly.
        /// </summary>
        private static PWRFIAdvisoryResponse[] CollectAdvisoryAnswers(IEnumerable<IncomingRfiQuestionRecipientAnswerAdvisoryAnswer> advisoryAnswers, IEnumerable<PWRFIRecipient> packageRecipients)
        {
            return advisoryAnswers.Select(qaa => new PWRFIAdvisoryResponse
            {
                Id = qaa.Id,
                AdvisorRecipient = packageRecipients.First(x => x.Uri == qaa.AdvisorRecipient.Id.ToString()),
                AnswerDueDate = qaa.AnswerDueDate,
                AnsweredDate = qaa.AnsweredDate,
                Attachments = qaa.Files.Select(item => new PWResponseAttachment
                {
                    FileId = item.File.Id,
                    FileName = item.File.Name,
                    TransmittalDocUri = new Uri(item.File.Url),
                    FileType = PWHelper.GetFileType(item.File),
                    State = PWAttachmentState.Existing,
                    PWAttachmentGuid = PWHelper.GetPWDocId(item.File.Bindings),
                    PwSequenceNo = PWHelper.GetPWDocSequence(item.File.Bindings),
                    BindingId = PWHelper.GetPWBindingId(item.File.Bindings),
                    Size = item.File.Size
                }).ToArray(),
                Status = qaa.Status,
                Text = qaa.Text,
                IsDeleted = qaa.IsDeleted
            }).ToArray();
        }

        /// <summary>
        /// Outgoing status order: unissued drafts first, then Recalled, then Rejected, then Issued.
        /// For example, an issued RFI that was both recalled and rejected reports Recalled.
        /// </summary>
        private static RFIStatuses GetRFIStatus(OutgoingRFI rfi)
        {
            if (rfi.IssuedDate == null)
            {
                // An unissued RFI counts as in progress only while its IssueStatus is
                // AddedToDraft; any other IssueStatus gives Draft.
                return rfi.IssueStatus != IssueStatus.AddedToDraft
                    ? RFIStatuses.Draft
                    : RFIStatuses.IssueInProgress;
            }

            if (rfi.RecalledDate != null)
            {
                return RFIStatuses.Recalled;
            }

            // A rejection by any recipient, not only the responding one, marks the RFI Rejected.
            var rejected = rfi.Recipients.Any(x => x.RejectedDate != null);

            if (rejected)
            {
                return RFIStatuses.Rejected;
            }

            return RFIStatuses.Issued;
        }

        /// <summary>
        /// Maps IssueStatus to the draft issuing state. Only the None status looks at ReviewState,
        /// to report a reviewer rejection.
        /// </summary>
        private static DraftIssuingStates GetDraftIssueState(OutgoingRFI rfi)
        {
            switch (rfi.IssueStatus)
            {
                case IssueStatus.AddedToDraft:
                    return DraftIssuingStates.PackingIssuingInProgress;
                case IssueStatus.ReceivedForReview:
                    return DraftIssuingStates.ReceivedForReview;
                case IssueStatus.SentForReview:
                    return DraftIssuingStates.SentForReview;
                case IssueStatus.None:
                    switch (rfi.ReviewState)
                    {
                        case BRIRIBEX.Model.Enum.ReviewState.Rejected:
                            return DraftIssuingStates.RejectedByReviewer;
                        default:
                            return DraftIssuingStates.None;
                    }
            }

            // Reached for any IssueStatus not handled in the switch, which then maps to None.
            return DraftIssuingStates.None;
        }

        /// <summary>
        /// Incoming status has no draft stage: Recalled comes before a rejection by any RFI
        /// recipient, and everything else reports Submittal.
        /// </summary>
        private static RFIStatuses GetRFIStatus(IncomingRFI rfi)
        {
            if (rfi.RecalledDate != null)
            {
                return RFIStatuses.Recalled;
            }

            var rejected = rfi.RfiRecipients.Any(x => x.RejectedDate != null);

            if (rejected)
            {
                return RFIStatuses.Rejected;
            }

            return RFIStatuses.Submittal;
        }
    }
}
