/*
 * Turns an outgoing RFI into a PWForwardedRFIInfo that the client can display. The status starts
 * as Issued. It becomes Recalled when the RFI was recalled. It becomes Rejected when the first
 * recipient who must respond has rejected it, and because that check runs later it overrides
 * Recalled. Recipients are mapped with an acknowledgement status, and only the first question is
 * read. From that question, the answer with the highest iteration becomes the Response. The last
 * answer by iteration supplies the custom attributes, so MainRecipient must be set before the
 * response is built.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWForwardedRFIInfo
    {
        public string BentleyConnectKey;
        public Guid? Id;
        public string Subject;
        /// <summary>
        /// Default for any RFI that From finds neither recalled nor rejected by its main recipient.
        /// </summary>
        public RFIStatuses RFIStatus = RFIStatuses.Issued;
        public PWTrRecipient MainRecipient;
        public PWRFIResponse Response;
        public PWRFIAttribute[] CustomAttributes;

        public PWForwardedRFIInfo(string bentleyConnectKey, string subject)
        {
            BentleyConnectKey = bentleyConnectKey;
            Subject = subject;
        }

        public static PWForwardedRFIInfo From(
            string bcKey,
            ILogContext logScope,
            OutgoingRFI package,
            ICollection<EBStorageSettings> ebStorageSettings)
        {
            PWForwardedRFIInfo trInfo = new PWForwardedRFIInfo(bcKey, package.Name)
            {
                Id = package.Id
            };

            // Recalled is set first so that a rejection found below can still replace it.
            if (package.IssueStatus == IssueStatus.Recalled)
            {
                trInfo.RFIStatus = RFIStatuses.Recalled;
            }

            if (package.Recipients != null)
            {
                // Rejection takes precedence over acknowledgement: a recipient with both dates set
                // gets Rejected, and one with neither gets NoAction. IsAdvisory is always false
                // for RFI recipients.
                var recipients = package.Recipients.Select(
                    x => new PWTrRecipient
                    {
                        Id = x.Id,
                        NeedsToAcknowledge = x.IsAcknowledgeRequired,
                        NeedsToRespond = x.IsResponseRequired,
                        IsAdvisory = false,
                        Comment = x.Comment,
                        AckStatus = x.RejectedDate != null
                                            ? PWAckStatus.Rejected
                                            : x.AcknowledgedDate != null
                                                  ? PWAckStatus.Acknowledged
                                                  : PWAckStatus.NoAction,
                        AcknowledgedOn = x.AcknowledgedDate,
                        Person = new PWTrExternalPerson(x)
                    })
                                              .ToArray();
                // The main recipient is the first one that must respond; with no such recipient it
                // stays null and the status is left unchanged.
                trInfo.MainRecipient = recipients.FirstOrDefault(x => x.NeedsToRespond);
                if (trInfo.MainRecipient != null)
                {
                    if (trInfo.MainRecipient.AckStatus == PWAckStatus.Rejected)
                    {
                        trInfo.RFIStatus = RFIStatuses.Rejected;
                    }
                }
            }

            // Only the first question is used; any later questions are ignored.
            OutgoingRFIQuestion question = package.Questions.FirstOrDefault();
            if (question != null)
            {
                // An empty answer list never runs the predicate, so Max is not called and response
                // stays null. With iterations 1, 3, 3, this picks the first answer with iteration
                // 3.
                OutgoingRFIQuestionAnswer response = question.Answers.FirstOrDefault(a =>
                    a.Iteration == question.Answers.Max(x => x.Iteration));

                if (response != null)
                {
                    trInfo.Response = new PWRFIResponse
                    {
                        Id = response.Id,
                        RecipientId = trInfo.MainRecipient != null ? trInfo.MainRecipient.Id : Guid.Empty,
                        Text = response.Text,
                        Type = response.Type,
                        Attachments = response.Files != null
                                              ? response.Files.Select(
                                                  qaf => new PWResponseAttachment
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
                                                  })
                                                      .ToArray()
                                              : new PWResponseAttachment[0],
                        Iteration = response.Iteration,
                        AnsweredDate = response.Date,
                        ReactionText = response.ReactionText,
                        ReactedDate = response.ReactedDate,
                        ReactionType = response.ReactionType,
                        ReactedBy = response.ReactedBy != null ? new PWTrExternalPerson(response.ReactedBy.UserInfo, true) : null
                    };
                }

                // Stable ordering means that, on tied iterations, this takes the last tied answer,
                // whereas the response above took the first. With two answers at iteration 3, the
                // attributes come from the second one.
                var answer = question.Answers.OrderBy(a => a.Iteration).LastOrDefault();

                if (answer != null)
                {
                    // Only attributes with a URI are collected; CustomAttributes stays null when
                    // the question has no answers.
                    trInfo.CustomAttributes = PWRFI.CollectCustomAttributes(logScope,
                                                                            question.RecipientAnswerPropertyTemplates,
                                                                            answer.TemplatableProperties,
                                                                            ebStorageSettings,
                                                                            withUriOnly: true);
                }
            }

            return trInfo;
        }
    }
}
