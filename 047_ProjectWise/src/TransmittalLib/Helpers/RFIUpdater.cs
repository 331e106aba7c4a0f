/*
 * Turns an edited PWRFI into one SaveRfiDraftRequest, saves it through the repository client, then
 * reads the saved RFI package back and returns a fresh PWRFI. Create and Update both start from
 * RFIFrom, then UpdateQuestion (which runs UpdateAttachments) and UpdateRecipients add their
 * changes to the same request before a single SaveRfiDraft call. Update compares old and new
 * recipients to queue deletions, while Create passes null old values so only additions are made.
 * ProjectWise attachments are uploaded and bound while the request is being built, before the
 * draft is saved.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Operations;
using TransmittalTypes;
using System.IO;
using ProjectWise;

namespace TransmittalLib.Helpers
{
  class RFIUpdater
  {
    /// <summary>
    /// Shared repository client used for attachment upload, binding creation, draft saving and the
    /// package read-back.
    /// </summary>
    readonly Repository WsgClient;

    public RFIUpdater(Repository wsgClient)
    {
      WsgClient = wsgClient;
    }

    /// <summary>
    /// Main recipient: the old one is queued for deletion when it had a Uri and the new one is
    /// missing or has a different Uri; the new one is added as To when it has an email and its Uri
    /// differs. E.g. old Uri "A", new Uri "B": A is deleted and B added; same Uri on both: nothing
    /// changes.
    /// </summary>
    private void UpdateRecipients(PWTrRecipient oldMainRecipient, IEnumerable<PWTrRecipient> oldCCRecipients, PWTrRecipient newMainRecipient, IEnumerable<PWTrRecipient> newCCRecipients, SaveRfiDraftRequest saveRFIDraftRequest)
    {
      if (oldMainRecipient != null && !string.IsNullOrEmpty(oldMainRecipient.Uri))
      {
        if (newMainRecipient == null || oldMainRecipient.Uri != newMainRecipient.Uri)
        {
          saveRFIDraftRequest.AddRecipientToDelete(Guid.Parse(oldMainRecipient.Uri));
        }
      }

      if (newMainRecipient != null)
      {
        // Person.Membership must hold at least one entry, since First() is taken for the role
        // title.
        if (!String.IsNullOrEmpty(newMainRecipient.Person.Email))
        {
          if (oldMainRecipient == null || String.IsNullOrEmpty(oldMainRecipient.Uri) || oldMainRecipient.Uri != newMainRecipient.Uri)
          {
            saveRFIDraftRequest.Recipients.Add(new DraftRfiRecipient
            {
              RecipientType = RFIRecipientType.To,
              PersonEmail = newMainRecipient.Person.Email,
              PersonName = newMainRecipient.Person.FirstName,
              PersonRole = newMainRecipient.Person.Role,
              PersonRoleTitle = newMainRecipient.Person.Membership.First().JobTitle,
              PersonSurname = newMainRecipient.Person.LastName,
              ProjectLinkId = 
                (newMainRecipient.Person.ProjectLinkId != null && Guid.Empty != newMainRecipient.Person.ProjectLinkId) ? newMainRecipient.Person.ProjectLinkId.Value : (Guid?)null,
              LinkInviteId =
                (newMainRecipient.Person.LinkInviteId != null && Guid.Empty != newMainRecipient.Person.LinkInviteId) ? newMainRecipient.Person.LinkInviteId.Value : (Guid?)null
            });
          }
        }
      }


      // Old CC recipients with a Uri that no new CC recipient shares, by ObjectUriComparer, are
      // queued for deletion; each Uri must parse as a Guid.
      if (oldCCRecipients != null)
      {
        saveRFIDraftRequest.AddRecipientsToDelete(oldCCRecipients
          .Where(x => !string.IsNullOrEmpty(x.Uri))
          .Except(newCCRecipients, new ObjectUriComparer())
          .Select(x => Guid.Parse(x.Uri)));
      }

      // newCCRecipients is enumerated here and in Except above without a null check, so callers
      // must pass a list, even an empty one.
      foreach (var recipient in newCCRecipients)
      {
        DraftRfiRecipient draftRcp = new DraftRfiRecipient
        {
          RecipientType = RFIRecipientType.CC
        };


        // A CC recipient that already has a Uri is already on the draft and is left alone; only
        // ones without a Uri are added, with no email check here.
        if (string.IsNullOrEmpty(recipient.Uri))
        {
          draftRcp.PersonEmail = recipient.Person.Email;
          draftRcp.PersonName = recipient.Person.FirstName;
          draftRcp.PersonRole = recipient.Person.Role;
          draftRcp.PersonRoleTitle = recipient.Person.Membership.First().JobTitle;
          draftRcp.PersonSurname = recipient.Person.LastName;
          draftRcp.ProjectLinkId =
            (recipient.Person.ProjectLinkId != null && Guid.Empty != recipient.Person.ProjectLinkId) ? recipient.Person.ProjectLinkId.Value : (Guid?)null;
          draftRcp.LinkInviteId =
            (recipient.Person.LinkInviteId != null && Guid.Empty != recipient.Person.LinkInviteId) ? recipient.Person.LinkInviteId.Value : (Guid?)null;
          saveRFIDraftRequest.Recipients.Add(draftRcp);
        }
      }
    }

    /// <summary>
    /// A non-empty id edits the existing question; an empty id creates a new question with a fresh
    /// id so attachments added in the same request can point at it.
    /// </summary>
    private void UpdateQuestion(string repositoryId, Guid questionID, PWRFI rfi, SaveRfiDraftRequest saveRFIDraftRequest)
    {
      if (questionID != Guid.Empty)
      {
        saveRFIDraftRequest.QuestionsToEdit.Add(new DraftQuestionToEdit
        {
          Id = questionID,
          FoundDate = rfi.FoundDate,
          FoundBy = rfi.FoundBy,
          Priority = rfi.QuestionPriority,
          Text = rfi.Question
        });
      }
      else
      {
        questionID = Guid.NewGuid();
        saveRFIDraftRequest.Questions.Add(new DraftQuestion
        {
          Id = questionID,
          FoundDate = rfi.FoundDate,
          FoundBy = rfi.FoundBy,
          Priority = rfi.QuestionPriority,
          Text = rfi.Question
        });
      }

      UpdateAttachments(repositoryId, questionID, rfi.Attachments, saveRFIDraftRequest);
    }

    /// <summary>
    /// Removed attachments are queued for deletion by ItemId; each Added one is attached to the
    /// question, after first being uploaded and bound when it carries a ProjectWise guid.
    /// </summary>
    private void UpdateAttachments(string repositoryId, Guid questionID, PWRFIAttachment[] attachments, SaveRfiDraftRequest saveRFIDraftRequest)
    {
      ProjectWise.Datasource datasource = null;
      string datasourcePath = null;

      saveRFIDraftRequest.AddAttachmentsToDelete(attachments.Where(a => a.State == PWAttachmentState.Removed).Select(a => a.ItemId));

      foreach (var attachment in attachments.Where(a => a.State == PWAttachmentState.Added))
      {
        if (attachment.PWAttachmentGuid != Guid.Empty)
        {
          // The active datasource is created once, and only if some attachment actually needs
          // uploading.
          if (datasource == null)
          {
            datasource = Datasource.CreateFromActive();
          }

          // Upload sets ItemId, which the draft attachment below uses; datasourcePath is passed by
          // ref so the uploader can report the local folder it used.
          attachment.ItemId = FileUploader.UploadAttachment(WsgClient, repositoryId, datasource, attachment.PWAttachmentGuid, ref datasourcePath);
          // The ProjectWise document guid is stored as the binding URL with ProjectWiseExternal
          // type, which is the form PWHelper.GetPWDocId(bindings) parses back.
          WsgClient.FileBindings.Create(repositoryId, attachment.ItemId, attachment.PWAttachmentGuid.ToString(), FileSourceType.ProjectWiseExternal, true, attachment.PwSequenceNo);
        }

        DraftAttachmentToAdd att = new DraftAttachmentToAdd
        {
          Id = attachment.ItemId,
          QuestionId = questionID
        };

        saveRFIDraftRequest.Attachments.Add(att);
      }

      // Any error while deleting the working folder is caught and ignored, so the request built
      // above is still returned to the caller.
      try
      {
        if (!string.IsNullOrEmpty(datasourcePath))
        {
          Directory.Delete(datasourcePath, true);
        }
      }
      catch { }
    }

    /// <summary>
    /// Requires newRFI.Id; the request carries that id with a null project id, and the package is
    /// read back after saving so the result shows server state. CurrentUserEmail is not in the
    /// package, so it is set from the argument.
    /// </summary>
    public PWRFI Update(string repositoryId, PWRFI oldRFI, PWRFI newRFI, string currentUser)
    {
      if (!newRFI.Id.HasValue) { throw new ArgumentException("newRFI.Id"); }

      var rfi = RFIFrom(newRFI);
      var rfiSaveRequest = new SaveRfiDraftRequest(newRFI.Id.Value, rfi.Name, null, rfi.ForwardedFromIncomingRfiId, newRFI.Comment, newRFI.Classification, rfi.AcknowledgeDueActiveType, rfi.AcknowledgeDueDaysAfterIssue, rfi.ResponseDueActiveType, rfi.AcknowledgeDueDate, rfi.AcknowledgeDueReminderDaysCount, rfi.ResponseDueDaysAfterIssue, rfi.ResponseDueDate, rfi.ResponseDueReminderDaysCount);

      UpdateQuestion(repositoryId, newRFI.QuestionID, newRFI, rfiSaveRequest);
      UpdateRecipients(oldRFI.MainRecipient, oldRFI.CCRecipients, newRFI.MainRecipient, newRFI.CCRecipients, rfiSaveRequest);

      WsgClient.Operations.SaveRfiDraft(repositoryId, rfiSaveRequest);

      var getPackageReq = TransmittalLibrary.GetRFIPackage(WsgClient, PackageId.Create(repositoryId, newRFI.Id.Value));
      WsgClient.ExecuteMultipartRequest(new[] { getPackageReq });

      var newPWRFI = PWRFI.From(repositoryId, getPackageReq.Response);
      newPWRFI.CurrentUserEmail = currentUser;

      return newPWRFI;
    }

    /// <summary>
    /// Sends Guid.Empty as the RFI id together with projectId; SaveRfiDraft returns the new id,
    /// which is then used to fetch the package.
    /// </summary>
    public PWRFI Create(string repositoryId, Guid projectId, PWRFI newRFI, string currentUser)
    {
      var rfi = RFIFrom(newRFI);
      var rfiSaveRequest = new SaveRfiDraftRequest(Guid.Empty, rfi.Name, projectId, rfi.ForwardedFromIncomingRfiId, newRFI.Comment, newRFI.Classification,  rfi.AcknowledgeDueActiveType, rfi.AcknowledgeDueDaysAfterIssue, rfi.ResponseDueActiveType, rfi.AcknowledgeDueDate, rfi.AcknowledgeDueReminderDaysCount, rfi.ResponseDueDaysAfterIssue, rfi.ResponseDueDate, rfi.ResponseDueReminderDaysCount);

      UpdateQuestion(repositoryId, Guid.Empty, newRFI, rfiSaveRequest);
      UpdateRecipients(null, null, newRFI.MainRecipient, newRFI.CCRecipients, rfiSaveRequest);

      Guid newRFIID = WsgClient.Operations.SaveRfiDraft(repositoryId, rfiSaveRequest);
      var getPackageReq = TransmittalLibrary.GetRFIPackage(WsgClient, PackageId.Create(repositoryId, newRFIID));
      WsgClient.ExecuteMultipartRequest(new[] { getPackageReq });

      var pwRFI = PWRFI.From(repositoryId, getPackageReq.Response);
      pwRFI.CurrentUserEmail = currentUser;

      return pwRFI;
    }

    /// <summary>
    /// Each due date with a null Date maps to DaysAfterSend with NumDays, otherwise to ExactDate
    /// with no day count; ReminderNumDays of -1 maps to null. E.g. Date null, NumDays 5,
    /// ReminderNumDays -1 gives DaysAfterSend, 5 days, no reminder. An empty ForwardedFrom becomes
    /// null.
    /// </summary>
    OutgoingRFI RFIFrom(PWRFI pwRFI)
    {
      return new OutgoingRFI
      {
        ForwardedFromIncomingRfiId = pwRFI.ForwardedFrom == null || pwRFI.ForwardedFrom == Guid.Empty ? (Guid?)null : pwRFI.ForwardedFrom,
        Name = pwRFI.Subject,
        Comment = pwRFI.Comment,
        AcknowledgeDueReminderDaysCount = pwRFI.AcknowledgementDueDate.ReminderNumDays == -1 ? (int?)null : pwRFI.AcknowledgementDueDate.ReminderNumDays,
        ResponseDueReminderDaysCount = pwRFI.ResponseDueDate.ReminderNumDays == -1 ? (int?)null : pwRFI.ResponseDueDate.ReminderNumDays,
        AcknowledgeDueActiveType = pwRFI.AcknowledgementDueDate.Date == null ? BRIRIBEX.Model.Enum.ActiveDueDateType.DaysAfterSend : BRIRIBEX.Model.Enum.ActiveDueDateType.ExactDate,
        AcknowledgeDueDaysAfterIssue = pwRFI.AcknowledgementDueDate.Date == null ? (int?)pwRFI.AcknowledgementDueDate.NumDays : null,
        AcknowledgeDueDate = pwRFI.AcknowledgementDueDate.Date,
        ResponseDueActiveType = pwRFI.ResponseDueDate.Date == null ? BRIRIBEX.Model.Enum.ActiveDueDateType.DaysAfterSend : BRIRIBEX.Model.Enum.ActiveDueDateType.ExactDate,
        ResponseDueDaysAfterIssue = pwRFI.ResponseDueDate.Date == null ? (int?)pwRFI.ResponseDueDate.NumDays : null,
        ResponseDueDate = pwRFI.ResponseDueDate.Date

      };
    }
  }
}
