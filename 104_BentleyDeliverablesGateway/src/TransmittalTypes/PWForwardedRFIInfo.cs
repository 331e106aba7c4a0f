/*
 * Builds a PWForwardedRFIInfo from an OutgoingRFI. It copies the id and name, and it derives a
 * status from the issue status and from the main responding recipient. From the package's first
 * question it takes the answer with the highest iteration as the response, and it collects custom
 * attributes from the last answer. The constructor on its own sets only the key and subject, so
 * the status stays Issued.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BRIRIBEX.Model.Enum;
using BTSTypes;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
  public class PWForwardedRFIInfo
  {
    public string BentleyConnectKey;
    public Guid? Id;
    public string Subject;

    /// <summary>
    ///   All possible RFI statuses.
    ///   <list type="bullet">
    ///     <item>
    ///       <description>Draft</description>
    ///     </item>
    ///     <item>
    ///       <description>Recalled</description>
    ///     </item>
    ///     <item>
    ///       <description>Issued</description>
    ///     </item>
    ///     <item>
    ///       <description>Rejected</description>
    ///     </item>
    ///     <item>
    ///       <description>Responded</description>
    ///     </item>
    ///   </list>
    /// </summary>
    public RFIStatuses RFIStatus = RFIStatuses.Issued;

    /// <summary>
    /// This is the first recipient who must respond. It is null when no recipient must respond or
    /// when there are no recipients.
    /// </summary>
    public PWTrRecipient MainRecipient;
    public PWRFIResponse Response;
    public PWRFIAttribute[] CustomAttributes;

    public PWForwardedRFIInfo(string bentleyConnectKey, string subject)
    {
      BentleyConnectKey = bentleyConnectKey;
      Subject = subject;
    }

    public static PWForwardedRFIInfo From(string bcKey, ILogContext logScope, OutgoingRFI package,
      ICollection<EBStorageSettings> ebStorageSettings)
    {
      var rfi = new PWForwardedRFIInfo(bcKey, package.Name)
      {
        Id = package.Id
      };

      // The status starts as Issued and Recalled overrides it here. A rejection by the main
      // recipient below overrides either one, so a recalled RFI whose main recipient rejected ends
      // up Rejected.
      if (package.IssueStatus == IssueStatus.Recalled)
      {
        rfi.RFIStatus = RFIStatuses.Recalled;
      }

      if (package.Recipients != null)
      {
        // Rejection wins over acknowledgement: a recipient with both dates set is mapped as
        // Rejected.
        var recipients = package.Recipients.Select(x => new PWTrRecipient
        {
          Id = x.Id,
          Uri = x.RecipientUri,
          AckStatus = x.RejectedDate != null
            ? PWAckStatus.Rejected
            : x.AcknowledgedDate != null
              ? PWAckStatus.Acknowledged
              : PWAckStatus.None,
          NeedsToAcknowledge = x.IsAcknowledgeRequired,
          NeedsToRespond = x.IsResponseRequired,
          AcknowledgedOn = x.AcknowledgedDate,
          IsAdvisory = false,
          Comment = x.Comment,
          Person = new PWTrExternalPerson(x)
        }).ToArray();

        // Only the first matching recipient in package order counts, and later required responders
        // are ignored.
        rfi.MainRecipient = recipients.FirstOrDefault(x => x.NeedsToRespond);

        if (rfi.MainRecipient != null)
        {
          if (rfi.MainRecipient.AckStatus == PWAckStatus.Rejected)
            rfi.RFIStatus = RFIStatuses.Rejected;
        }
      }

      var question = package.Questions.FirstOrDefault();
      
      if (question != null)
      {
        // Max runs inside the predicate, so when iterations tie the first answer with the top
        // value is picked; for example, iterations 1, 3, 3 give the first 3. When there are no
        // answers, the predicate never runs and the result is null.
        var answer = question.Answers.FirstOrDefault(a => a.Iteration == question.Answers.Max(x => x.Iteration));
        
        if (answer != null)
        {
          // RecipientId falls back to Guid.Empty when there is no main recipient. The attachments
          // become an empty array when the answer has no files.
          rfi.Response = new PWRFIResponse
          {
            Id = answer.Id,
            RecipientId = rfi.MainRecipient?.Id ?? Guid.Empty,
            Text = answer.Text,
            Type = answer.Type,
            Attachments = answer.Files != null ? answer.Files.Select(qaf => new PWResponseAttachment
            {
              FileId = qaf.Id,
              FileName = qaf.File.Name,
              FileType = global::Bentley.Deliverables.Gateway.Helpers.PWHelper.GetFileType(qaf.File),
              TransmittalDocUri = new Uri(qaf.File.Url),
              FileInstanceId = qaf.File.Id,
              State = PWAttachmentState.Existing,
              PWAttachmentGuid = global::Bentley.Deliverables.Gateway.Helpers.PWHelper.GetPWDocId(qaf.File.Bindings),
              PwSequenceNo = global::Bentley.Deliverables.Gateway.Helpers.PWHelper.GetPWDocSequence(qaf.File.Bindings),
              BindingId = global::Bentley.Deliverables.Gateway.Helpers.PWHelper.GetPWBindingId(qaf.File.Bindings),
              Size = qaf.File.Size
            }).ToArray() : Array.Empty<PWResponseAttachment>(),
            Iteration = answer.Iteration,
            AnsweredDate = answer.Date,
            ReactionText = answer.ReactionText,
            ReactedDate = answer.ReactedDate,
            ReactionType = answer.ReactionType,
            ReactedBy = answer.ReactedBy != null ? new PWTrExternalPerson(answer.ReactedBy.UserInfo, true) : null
          };
        }
        
        // OrderBy is stable, so this takes the last answer among those with the top iteration.
        // When iterations tie, that can be a different answer from the one used for Response.
        var lastAnswer = question.Answers.OrderBy(a => a.Iteration).LastOrDefault();
        
        if (lastAnswer != null)
        {
          rfi.CustomAttributes = PWRFI.CollectCustomAttributes(logScope, question.RecipientAnswerPropertyTemplates,
            lastAnswer.TemplatableProperties, ebStorageSettings, true);
        }
      }
      
      return rfi;
    }
  }
}
