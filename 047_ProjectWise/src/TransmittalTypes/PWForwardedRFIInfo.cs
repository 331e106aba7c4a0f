/*
 * Turns an outgoing RFI package into a forwarded-RFI view. From copies the package name and id and
 * maps every recipient to a PWTrRecipient with an external person record. It then picks the main
 * recipient and builds a PWRFIResponse from the latest answer to the package's first question. The
 * response points back at the main recipient through its Uri, so recipients must be mapped before
 * the answer is built.
 */
using System;
using System.Linq;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using TransmittalLib.Helpers;

namespace TransmittalTypes
{
    public class PWForwardedRFIInfo
    {
        public string BentleyConnectKey;
        public Guid? Id;
        public string Subject;
        public PWTrRecipient MainRecipient;
        public PWRFIResponse Response;

        public PWForwardedRFIInfo(string bentleyConnectKey, string subject)
        {
            BentleyConnectKey = bentleyConnectKey;
            Subject = subject;
        }

        /// <summary>
        /// Recipients are optional: null skips the mapping and leaves MainRecipient null. Questions
        /// is read without a null check, so callers must pass a package whose Questions collection
        /// exists.
        /// </summary>
        public static PWForwardedRFIInfo From(string bcKey, OutgoingRFI package)
        {
            var proposal = new PWForwardedRFIInfo(bcKey, package.Name) {Id = package.Id};

            if (package.Recipients != null)
            {
                // Rejection takes priority in the acknowledgement status: a recipient with both a
                // rejected and an acknowledged date maps to Rejected, and one with neither maps to
                // None. Each person is marked as having portal access, uses the email as login
                // name and gets a single membership built from its role title and the linked
                // project's company.
                var recipients = package.Recipients.Select(x => new PWTrRecipient
                {
                    Uri = x.Id.ToString(),
                    NeedsToAcknowledge = x.IsAcknowledgeRequired,
                    NeedsToRespond = x.IsResponseRequired,
                    IsAdvisory = false, // RFI Question recipients are never advisory
                    Comment = x.Comment,
                    AckStatus = x.RejectedDate != null
                        ? PWAckStatus.Rejected
                        : x.AcknowledgedDate != null
                            ? PWAckStatus.Acknowledged
                            : PWAckStatus.None,
                    AcknowledgedOn = x.AcknowledgedDate,
                    Person = new PWTrExternalPerson
                    {
                        Email = x.PersonEmail,
                        FirstName = x.PersonName,
                        HasPortalAccess = true,
                        LastName = x.PersonSurname,
                        PortalLoginName = x.PersonEmail,
                        ProjectLinkId = x.ProjectLink.Id,
                        RecipientId = x.Id,
                        ProjectLinkName = x.ProjectLink.LinkedProjectName,
                        Role = x.PersonRole,
                        Membership = new[] { new PWTrOrgMember()
                            {
                                JobTitle = x.PersonRoleTitle,
                                OrgName = x.ProjectLink.LinkedProjectCompanyName
                            }
                        }
                    }
                }).ToArray();

                // The main recipient is the first one, in package order, that needs to respond; if
                // none does, it stays null.
                proposal.MainRecipient = recipients.FirstOrDefault(x => x.NeedsToRespond);
            }

            // Only the first question is considered; any others are ignored here.
            var question = package.Questions.FirstOrDefault();

            if (question != null)
            {
                // Picks the answer with the highest iteration, taking the first on ties:
                // iterations 1, 2, 2 yield the first answer with 2. With no answers the predicate
                // never runs, so Max is not called and answer is null.
                var answer = question.Answers.FirstOrDefault(a => a.Iteration == question.Answers.Max(x => x.Iteration));

                if (answer != null)
                {
                    proposal.Response = new PWRFIResponse()
                    {
                        Id = answer.Id,
                        RecipientId = proposal.MainRecipient?.Uri,
                        Text = answer.Text,
                        Type = answer.Type,
                        Attachments = answer.Files?.Select(qaf => new PWResponseAttachment
                        {
                            FileId = qaf.Id,
                            FileName = qaf.File.Name,
                            FileType = PWHelper.GetFileType(qaf.File),
                            TransmittalDocUri = new Uri(qaf.File.Url),
                            FileInstanceId = qaf.File.Id,
                            State = PWAttachmentState.Existing,
                            PWAttachmentGuid = PWHelper.GetPWDocId(qaf.File.Bindings),
                            PwSequenceNo = PWHelper.GetPWDocSequence(qaf.File.Bindings),
                            BindingId = PWHelper.GetPWBindingId(qaf.File.Bindings),
                            Size = qaf.File.Size
                        }).ToArray() ?? new PWResponseAttachment[0],
                        Iteration = answer.Iteration,
                        AnsweredDate = answer.Date,
                        ReactionText = answer.ReactionText,
                        ReactedDate = answer.ReactedDate,
                        ReactionType = answer.ReactionType,
                        ReactedBy = answer.ReactedBy != null ? new PWTrExternalPerson()
                        {
                            Email = answer.ReactedBy.Account.Email,
                            FirstName = answer.ReactedBy.Account.Name,
                            LastName = answer.ReactedBy.Account.Surname,
                            PortalLoginName = answer.ReactedBy.Account.Email
                        } : null
                    };
                }
            }

            return proposal;
        }
    }
}
