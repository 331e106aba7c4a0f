/*
 * Turns outgoing and incoming package records into PWTransmittal objects. Each of the two From
 * factories copies the package header, purpose and due-date schedules, recipients, folders,
 * documents, responses and view columns, and records the earliest rejection. Folder GUIDs are
 * replaced by small integers: the Root folder gets 0, the Shared folder gets 1, and the rest count
 * up from 2. Documents, parent links and responses all resolve through that same map. The
 * attribute templates are sorted by SequenceNumber once, and that sequence feeds both the
 * per-document display values and the view columns, so values and columns line up by position. For
 * incoming packages, additional reviews are grouped by item and reviewer email, and the response
 * converters read that lookup.
 */
using BRIRIBEX.Model.Enum;
using BTSTypes;
using Newtonsoft.Json;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using TransmittalLib.Helpers;

namespace TransmittalTypes
{
  /// <summary>
  /// Holds the transmittal-specific state on top of PWPackageBase; the static From overloads fill
  /// almost all of these public fields.
  /// </summary>
  public class PWTransmittal : PWPackageBase
  {
    /// <summary>
    /// From finds the package attribute by a literal string with this same value, so changing only
    /// this constant does not change that lookup.
    /// </summary>
    public const string IgnoredItemsAttributeName = "IgnoredItems";
    public const int ReferenceRootId = 1;
    public TransmittalStatuses TransmittalStatus;
    public TransmittalPurpose Purpose;
    /// <summary>
    /// Each entry's Id is the small integer assigned in From, and ParentId uses the same numbering
    /// or -1 for a folder with no parent.
    /// </summary>
    public PWTrFolder[] Folders;
    /// <summary>
    /// For an outgoing package that is not yet issued, this array also ends with entries typed
    /// Ignored, which are rebuilt from the IgnoredItems attribute.
    /// </summary>
    public PWTrDocument[] Documents;
    /// <summary>
    /// For incoming packages, this includes advisory recipients only when they hold at least one
    /// non-deleted additional review.
    /// </summary>
    public PWTrRecipient[] Recipients;
    public ProjectCoverLetterTemplate CoverLetterTemplate;
    public File CoverLetter;
    public File PackageFile;
    public PWTrExternalPerson CreatedBy;
    public DateTime CreatedDate;
    public PWTrExternalPerson LastModifiedBy;
    public DateTime LastModifiedDate;
    public PWScheduleEntry IssueDueDate;
    /// <summary>
    /// Holds the responses of every listed recipient, flattened into one array; for an outgoing
    /// package it stays null when the package has no recipient list.
    /// </summary>
    public PWDocResponse[] Responses;
    public PWResponseAttachmentsStatuses ResponseAttachmentsStatus;
    public PWTransmittalViewData ViewData;
    /// <summary>
    /// Set by the outgoing From from the package's matrix row file name, or set to an empty string
    /// when there is no row or the name is null.
    /// </summary>
    public string DxmFileName;
    /// <summary>
    /// Guid.Empty means the outgoing package has no matrix row.
    /// </summary>
    public Guid DxmRowId;
    public string NotValidDxMatrixRowName;
    public bool IsDxMatrixChanged;
    public bool IsNewDxMatrixRowIdentical;

    /// <summary>
    /// The base constructor receives the key, subject and acknowledgement and response schedules;
    /// this constructor adds only the purpose and the issue schedule.
    /// </summary>
    public PWTransmittal(string bentleyConnectKey, string subject, TransmittalPurpose purpose, PWScheduleEntry issueDueDate, PWScheduleEntry acknowledgementDueDate, PWScheduleEntry responseDueDate)
      : base(bentleyConnectKey, subject, acknowledgementDueDate, responseDueDate)
    {
      // A null issue schedule is accepted, which the incoming From relies on; any non-null
      // schedule whose NumDays is not -1 throws an ArgumentException naming the field.
      if (issueDueDate != null && issueDueDate.NumDays != -1)
        throw new ArgumentException("issueDueDate.NumDays");
      this.Purpose = purpose;
      this.IssueDueDate = issueDueDate;
    }

    /// <summary>
    /// Builds a transmittal from an outgoing package, in this order: header and purpose,
    /// recipients, review and recall data, rejection, people, folders, documents, ignored items,
    /// responses and view columns. The folder map must exist before documents are built, because
    /// each document's FolderId is looked up in it.
    /// </summary>
    public static PWTransmittal From(string bcKey, OutgoingPackage package)
    {
      // Issued-ness is decided only by whether IssuedDate has a value; it selects the response
      // source, the schedule mode, the status and whether ignored items are added.
      bool isIssued = package.IssuedDate.HasValue;
      // A draft that has a purpose template lists the template's responses; an issued package, or
      // one without a template, uses its stored PossibleResponses. The identity Selects only view
      // both sources as PurposeResponse.
      IEnumerable<PurposeResponse> purposeResponses = (IEnumerable<PurposeResponse>) (!isIssued && package.PurposeTemplate != null ? package.PurposeTemplate.Responses.Select<ProjectPurposeResponse, PurposeResponse>((Func<ProjectPurposeResponse, PurposeResponse>) (x => x)) : (IEnumerable<PurposeResponse>) package.PossibleResponses.Select<OutgoingPackagePossibleItemResponse, OutgoingPackagePossibleItemResponse>((Func<OutgoingPackagePossibleItemResponse, OutgoingPackagePossibleItemResponse>) (x => x)));
      // The purpose Id is Guid.Empty without a template, and its name prefers a non-empty template
      // name over PurposeName. Responses are sorted by SequenceNumber, so sequence numbers 3, 1, 2
      // come out in the order 1, 2, 3.
      PWTransmittal transmittal1 = new PWTransmittal(bcKey, package.Name, new TransmittalPurpose()
      {
        Id = package.PurposeTemplate != null ? package.PurposeTemplate.Id : Guid.Empty,
        eBUri = (Uri) null,
        Name = package.PurposeTemplate != null && !string.IsNullOrEmpty((package.PurposeTemplate).Name) ? (package.PurposeTemplate).Name : package.PurposeName,
        isAckRequired = package.IsAcknowledgeRequired,
        isResponseRequired = package.IsResponseRequired,
        Responses = purposeResponses.OrderBy<PurposeResponse, int>((Func<PurposeResponse, int>) (r => r.SequenceNumber)).Select<PurposeResponse, TransmittalResponse>((Func<PurposeResponse, TransmittalResponse>) (r => new TransmittalResponse()
        {
          Id = r.Id,
          eBUri = (Uri) null,
          Name = r.Name,
          Type = r.Type.ToPWResponseType()
        })).ToArray<TransmittalResponse>()
      }, PWPackageBase.ScheduleFrom(new ActiveDueDateType?(ActiveDueDateType.ActiveForOutgoingPackages), package.IssueDueDate, package.IssueDueReminderDaysCount, new int?(), isIssued), PWPackageBase.ScheduleFrom(package.AcknowledgeDueActiveType, package.AcknowledgeDueDate, package.AcknowledgeDueReminderDaysCount, package.AcknowledgeDueDaysAfterIssue, isIssued), PWPackageBase.ScheduleFrom(package.ResponseDueActiveType, package.ResponseDueDate, package.ResponseDueReminderDaysCount, package.ResponseDueDaysAfterIssue, isIssued))
      {
        // The object initializer runs after the constructor, so these values are set on top of
        // whatever the constructor set.
        Id = new Guid?(package.Id),
        Comment = package.Comment,
        Classification = package.ClassificationLabel,
        Code = package.Code,
        IssuedDate = package.IssuedDate,
        TransmittalStatus = PWTransmittal.GetTrStatus(package),
        DraftIssuingState = PWTransmittal.GetDraftIssueState(package),
        Recipients = package.PackageRecipients == null ? (PWTrRecipient[]) null : package.PackageRecipients.Select<OutgoingPackageRecipient, PWTrRecipient>((Func<OutgoingPackageRecipient, PWTrRecipient>) (x =>
        {
          // Recipients stays null when PackageRecipients is null; otherwise there is one
          // PWTrRecipient per package recipient, in the package's order.
          PWTrRecipient pwTrRecipient = new PWTrRecipient();
          pwTrRecipient.Uri = x.Id.ToString();
          pwTrRecipient.NeedsToAcknowledge = x.IsAcknowledgeRequired;
          pwTrRecipient.NeedsToRespond = x.IsResponseRequired;
          // Outgoing recipients are never marked advisory here, unlike the incoming mapping, which
          // copies IsAdvisoryRecipient.
          pwTrRecipient.IsAdvisory = false;
          pwTrRecipient.Comment = x.Comment;
          // Rejection takes precedence: a recipient with both a rejected date and an acknowledged
          // date is reported as Rejected, not Acknowledged.
          pwTrRecipient.AckStatus = x.RejectedDate.HasValue ? PWAckStatus.Rejected : (x.AcknowledgedDate.HasValue ? PWAckStatus.Acknowledged : PWAckStatus.NotAcknowledged);
          pwTrRecipient.AcknowledgedOn = x.AcknowledgedDate;
          pwTrRecipient.IsFromDxM = x.FromDxM;
          PWTrRecipient pwTrRecipient1 = pwTrRecipient;
          PWTrExternalPerson trExternalPerson1 = new PWTrExternalPerson();
          trExternalPerson1.Email = x.PersonEmail;
          trExternalPerson1.FirstName = x.PersonName;
          // The person is always flagged as having portal access, and the email doubles as the
          // portal login name.
          trExternalPerson1.HasPortalAccess = true;
          trExternalPerson1.LastName = x.PersonSurname;
          trExternalPerson1.PortalLoginName = x.PersonEmail;
          ProjectLinkParticipant projectLink1 = x.ProjectLink;
          Guid? nullable1 = projectLink1 != null ? new Guid?(projectLink1.Id) : new Guid?();
          trExternalPerson1.ProjectLinkId = nullable1;
          ProjectLinkInvite projectLinkInvite1 = x.ProjectLinkInvite;
          Guid? nullable2 = projectLinkInvite1 != null ? new Guid?(projectLinkInvite1.Id) : new Guid?();
          trExternalPerson1.LinkInviteId = nullable2;
          trExternalPerson1.RecipientId = new Guid?(x.Id);
          // A recipient without a project link gets the Pending_User resource text as its project
          // name here and as its company name in the membership below.
          trExternalPerson1.ProjectLinkName = x.ProjectLink == null ? Resources.Pending_User_Project : x.ProjectLink.LinkedProjectName;
          PWTrExternalPerson trExternalPerson2 = trExternalPerson1;
          ProjectLinkInvite projectLinkInvite2 = x.ProjectLinkInvite;
          // InviteStatus comes from the invite's resolution through the base class converter, and
          // is null when there is no invite.
          ProjectLinkStatus? nullable3 = projectLinkInvite2 != null ? PWPackageBase.ConvertResolutionToStatus(projectLinkInvite2.Resolution) : new ProjectLinkStatus?();
          trExternalPerson2.InviteStatus = nullable3;
          trExternalPerson1.Role = x.PersonRole;
          // Always exactly one membership entry, carrying the recipient's role title and either
          // the linked company or the pending placeholder.
          trExternalPerson1.Membership = new PWTrOrgMember[1]
          {
            new PWTrOrgMember()
            {
              JobTitle = x.PersonRoleTitle,
              OrgName = x.ProjectLink == null ? Resources.Pending_User_Company : x.ProjectLink.LinkedProjectCompanyName
            }
          };
          PWTrExternalPerson trExternalPerson3 = trExternalPerson1;
          pwTrRecipient1.Person = trExternalPerson3;
          return pwTrRecipient;
        })).ToArray<PWTrRecipient>(),
        CoverLetterTemplate = package.CoverLetterTemplate,
        CoverLetter = package.CoverLetterFile,
        PackageFile = package.DocumentsFile
      };
      // Both review participants reduce to their Ids, or to an empty Guid? when the package has no
      // such person.
      transmittal1.SenderForReview = package.SentForReviewBy == null ? new Guid?() : new Guid?(package.SentForReviewBy.Id);
      transmittal1.Reviewer = package.SentForReviewTo == null ? new Guid?() : new Guid?(package.SentForReviewTo.Id);
      transmittal1.ReviewComment = package.ReviewComment;
      transmittal1.RecallReason = package.RecallReason;
      transmittal1.RecalledDate = package.RecalledDate;
      // RecalledBy is null unless a recalling person exists, and it carries only the email and
      // names, with no PortalLoginName.
      transmittal1.RecalledBy = package.RecalledBy == null ? (PWTrExternalPerson) null : new PWTrExternalPerson()
      {
        Email = package.RecalledBy.Account.Email,
        FirstName = package.RecalledBy.Account.Name,
        LastName = package.RecalledBy.Account.Surname
      };
      // If a matrix row exists, its Matrix and File are read without null checks on those two.
      transmittal1.DxmRowId = package.DxMatrixRow == null ? Guid.Empty : package.DxMatrixRow.Id;
      // When the matrix row is present but the file name is null, the field is set to an empty
      // string rather than null.
      transmittal1.DxmFileName = package.DxMatrixRow == null || package.DxMatrixRow.Matrix.File.Name == null ? string.Empty : package.DxMatrixRow.Matrix.File.Name;
      PWTransmittal transmittal2 = transmittal1;
      if (package.PackageRecipients != null)
      {
        // Picks the earliest rejection: recipients with a RejectedDate are sorted ascending by
        // that date, and the first is taken. For example, rejections on day 5 and day 3 give the
        // day-3 recipient.
        OutgoingPackageRecipient packageRecipient = package.PackageRecipients.Where<OutgoingPackageRecipient>((Func<OutgoingPackageRecipient, bool>) (r => r.RejectedDate.HasValue)).OrderBy<OutgoingPackageRecipient, DateTime>((Func<OutgoingPackageRecipient, DateTime>) (r => r.RejectedDate.Value)).FirstOrDefault<OutgoingPackageRecipient>();
        if (packageRecipient != null)
        {
          transmittal2.RejectReason = packageRecipient.RejectReason;
          transmittal2.RejectedDate = packageRecipient.RejectedDate;
          transmittal2.RejectedBy = new PWTrExternalPerson()
          {
            Email = packageRecipient.PersonEmail,
            FirstName = packageRecipient.PersonName,
            LastName = packageRecipient.PersonSurname,
            PortalLoginName = packageRecipient.PersonEmail
          };
        }
      }
      // IssuedBy is set only when the package has an issuing person; otherwise it keeps whatever
      // value the base object already holds.
      if (package.IssuedBy != null)
      {
        transmittal2.IssuedBy = new PWTrExternalPerson()
        {
          Email = package.IssuedBy.Account.Email,
          FirstName = package.IssuedBy.Account.Name,
          LastName = package.IssuedBy.Account.Surname,
          PortalLoginName = package.IssuedBy.Account.Email
        };
      }
      // CreatedBy and LastModifiedBy are read without null checks, so the package must supply
      // both, each with an Account.
      transmittal2.CreatedBy = new PWTrExternalPerson()
      {
        Email = package.CreatedBy.Account.Email,
        FirstName = package.CreatedBy.Account.Name,
        LastName = package.CreatedBy.Account.Surname,
        PortalLoginName = package.CreatedBy.Account.Email
      };
      transmittal2.CreatedDate = package.CreatedDate;
      transmittal2.LastModifiedBy = new PWTrExternalPerson()
      {
        Email = package.LastModifiedBy.Account.Email,
        FirstName = package.LastModifiedBy.Account.Name,
        LastName = package.LastModifiedBy.Account.Surname,
        PortalLoginName = package.LastModifiedBy.Account.Email
      };
      transmittal2.LastModifiedDate = package.LastModifiedDate;
      // At least one folder is required; an empty Folders collection throws
      // ArgumentException("folders").
      if (!package.Folders.Any<OutgoingPackageFolder>())
        throw new ArgumentException("folders");
      // Numbering starts at 2 because 0 and 1 are reserved for the Root and Shared folders.
      int id1 = 2;
      Dictionary<Guid, int> folderGuidToId = package.Folders.Where<OutgoingPackageFolder>((Func<OutgoingPackageFolder, bool>) (folder =>
      {
        if (folder.Type != PackageFolderType.Root)
          return folder.Type != PackageFolderType.Shared;
        return false;
      })).ToDictionary<OutgoingPackageFolder, Guid, int>((Func<OutgoingPackageFolder, Guid>) (folder => folder.Id), (Func<OutgoingPackageFolder, int>) (folder => id1++));
      // First throws InvalidOperationException when the package has no Root folder.
      folderGuidToId[package.Folders.First<OutgoingPackageFolder>((Func<OutgoingPackageFolder, bool>) (x => x.Type == PackageFolderType.Root)).Id] = 0;
      // A Shared folder is optional; when it is absent, id 1 is simply not used.
      OutgoingPackageFolder packageFolder = package.Folders.FirstOrDefault<OutgoingPackageFolder>((Func<OutgoingPackageFolder, bool>) (x => x.Type == PackageFolderType.Shared));
      if (packageFolder != null)
        folderGuidToId[packageFolder.Id] = 1;
      // ParentId maps the parent's GUID through the same map, and -1 means no parent. Every parent
      // and every folder must appear in Folders, or the indexer throws KeyNotFoundException.
      transmittal2.Folders = package.Folders.Select<OutgoingPackageFolder, PWTrFolder>((Func<OutgoingPackageFolder, PWTrFolder>) (x => new PWTrFolder()
      {
        Name = x.Name,
        Id = folderGuidToId[x.Id],
        ParentId = x.ParentFolder != null ? folderGuidToId[x.ParentFolder.Id] : -1,
        Uri = x.Id.ToString()
      })).ToArray<PWTrFolder>();
      // This sorted query is reused for both the document display values and the view columns, so
      // column i and display value i refer to the same template.
      IOrderedEnumerable<OutgoingPackageItemAttributeTemplate> outgoingItemAttributes = package.PackageItemAttributeTemplates.OrderBy<OutgoingPackageItemAttributeTemplate, int>((Func<OutgoingPackageItemAttributeTemplate, int>) (c => c.SequenceNumber));
      // One item-to-document projection serves both the real items and the ignored items.
      // PwSequenceNo is -1 when an item has no OriginFile, and an item whose folder is not in the
      // map throws KeyNotFoundException.
      Func<OutgoingPackageItem[], IEnumerable<PWTrDocument>> func = (Func<OutgoingPackageItem[], IEnumerable<PWTrDocument>>) (items => ((IEnumerable<OutgoingPackageItem>) items).Select<OutgoingPackageItem, PWTrDocument>((Func<OutgoingPackageItem, PWTrDocument>) (item => new PWTrDocument()
      {
        PwItemId = item.ExternalId.GetPWDocId((string) null),
        PwSequenceNo = item.OriginFile == null ? -1 : item.OriginFile.Revision.GetPWDocSequence(),
        ItemId = item.Id,
        Name = item.Name,
        FileId = item.File.Id,
        FileName = item.File.Name,
        FileUri = item.File.Url,
        FolderId = folderGuidToId[item.Folder.Id],
        DocumentType = item.Type == PackageItemType.Exchange ? PWTrDocType.Native : PWTrDocType.NotExchangeFile,
        DisplayValues = PWTransmittal.CollectItemAttributes(outgoingItemAttributes, item.Attributes)
      })));
      // Real items come first in the list, and any ignored items are appended after them.
      List<PWTrDocument> list = new List<PWTrDocument>();
      List<PWTrDocument> l = list;
      IEnumerable<PWTrDocument> collection = func(package.Items);
      l.AddRange(collection);
      // Ignored items are only added for drafts; once the package is issued, the attribute is not
      // read.
      if (!isIssued)
      {
        // The ignored items are stored as a JSON array of OutgoingPackageItem in a string-typed
        // package attribute with this name.
        OutgoingPackageAttribute packageAttribute = package.Attributes.FirstOrDefault<OutgoingPackageAttribute>((Func<OutgoingPackageAttribute, bool>) (x => x.Name == "IgnoredItems" && x.DataType == AttributeDataType.String));
        if (packageAttribute != null)
        {
          OutgoingPackageItem[] array = JsonConvert.DeserializeObject<OutgoingPackageItem[]>(packageAttribute.Value);
          foreach (OutgoingPackageItem outgoingPackageItem in array)
          {
            // Each deserialized item's name is replaced with its file name, and an OriginFile is
            // built from File, so the shared projection reads a real revision sequence instead of
            // -1.
            outgoingPackageItem.Name = outgoingPackageItem.File.Name;
            outgoingPackageItem.OriginFile = new File()
            {
              Url = outgoingPackageItem.File.Url,
              SourceType = FileSourceType.Object,
              Revision = outgoingPackageItem.File.Revision
            };
          }
          // ToArray is needed so that the DocumentType changes stick: the projection is lazy, and
          // enumerating it again would create new objects still typed Native or NotExchangeFile.
          PWTrDocument[] pwTrDocumentArray = func(array).ToArray<PWTrDocument>();
          foreach (PWTrDocument pwTrDocument in pwTrDocumentArray)
            pwTrDocument.DocumentType = PWTrDocType.Ignored;
          list.AddRange((IEnumerable<PWTrDocument>) pwTrDocumentArray);
        }
      }
      transmittal2.Documents = list.ToArray();
      // Each outgoing recipient's responses are flattened into one array; when there is no
      // recipient list, Responses stays null.
      if (package.PackageRecipients != null)
        transmittal2.Responses = package.PackageRecipients.SelectMany<OutgoingPackageRecipient, PWDocResponse>(new Func<OutgoingPackageRecipient, IEnumerable<PWDocResponse>>(PWTransmittal.ConvertOutgoingResponses)).ToArray<PWDocResponse>();
      // The columns come from the same sorted templates used for DisplayValues, keeping the two
      // aligned by position.
      transmittal2.ViewData = PWTransmittal.CollectViewDataColumns((IEnumerable<OutgoingPackageItemAttributeTemplate>) outgoingItemAttributes);
      return transmittal2;
    }

    /// <summary>
    /// Outgoing status works as follows. Before issue, an Issuing state gives DispatchInProgress
    /// and anything else gives Draft. After issue, a recall gives Recalled, any rejection gives
    /// Rejected, and otherwise the status is DispatchCompleted. For example, an issued package that
    /// was both recalled and rejected is reported as Recalled.
    /// </summary>
    private static TransmittalStatuses GetTrStatus(OutgoingPackage tr)
    {
      if (!tr.IssuedDate.HasValue)
        return tr.IssueStatus != IssueStatus.Issuing ? TransmittalStatuses.Draft : TransmittalStatuses.DispatchInProgress;
      if (tr.RecalledDate.HasValue)
        return TransmittalStatuses.Recalled;
      return tr.PackageRecipients == null || !tr.PackageRecipients.Any<OutgoingPackageRecipient>((Func<OutgoingPackageRecipient, bool>) (x => x.RejectedDate.HasValue)) ? TransmittalStatuses.DispatchCompleted : TransmittalStatuses.Rejected;
    }

    /// <summary>
    /// Maps the issue status to the draft sub-state. A Draft whose review was rejected becomes
    /// RejectedByReviewer, and any status not listed maps to None.
    /// </summary>
    private static DraftIssuingStates GetDraftIssueState(OutgoingPackage tr)
    {
      switch (tr.IssueStatus)
      {
        case IssueStatus.Issuing:
          return DraftIssuingStates.PackingIssuingInProgress;
        case IssueStatus.ReceivedForReview:
          return DraftIssuingStates.ReceivedForReview;
        case IssueStatus.SentForReview:
          return DraftIssuingStates.SentForReview;
        case IssueStatus.Draft:
          return tr.ReviewState != ReviewState.Rejected ? DraftIssuingStates.None : DraftIssuingStates.RejectedByReviewer;
        default:
          return DraftIssuingStates.None;
      }
    }

    /// <summary>
    /// Does a two-level lookup in the map from CollectAdditionalReviewsByDoc, first by package item
    /// Id and then by email. It returns null when either level is missing. The inner map uses the
    /// default case-sensitive string comparer, so the email must match exactly.
    /// </summary>
    public static DateTime? GetResponseDueDate(
      IncomingPackageItemResponse response,
      IDictionary<Guid, IDictionary<string, IncomingPackageItemResponseAdditionalReview>> additionalReviewsByDocAndUser,
      string userEmail)
    {
      IDictionary<string, IncomingPackageItemResponseAdditionalReview> responseDictionary;
      if (!additionalReviewsByDocAndUser.TryGetValue(response.PackageItem.Id, out responseDictionary))
        return new DateTime?();
      IncomingPackageItemResponseAdditionalReview responseAdditionalReview;
      return !responseDictionary.TryGetValue(userEmail, out responseAdditionalReview) ? new DateTime?() : new DateTime?(responseAdditionalReview.ResponseDueDate);
    }

    /// <summary>
    /// Builds, for each package item Id, a map from reviewer email to one additional review,
    /// scanning every recipient's responses. Deleted reviews are skipped, and when one email has
    /// several reviews on the same item, the one with the earliest ResponseDueDate is kept.
    /// </summary>
    public static IDictionary<Guid, IDictionary<string, IncomingPackageItemResponseAdditionalReview>> CollectAdditionalReviewsByDoc(
      IEnumerable<IncomingPackageRecipient> recipients)
    {
      Dictionary<Guid, IDictionary<string, IncomingPackageItemResponseAdditionalReview>> dictionary = new Dictionary<Guid, IDictionary<string, IncomingPackageItemResponseAdditionalReview>>();
      foreach (IncomingPackageRecipient recipient in recipients)
      {
        foreach (IncomingPackageItemResponse response in recipient.Responses)
        {
          Guid id = response.PackageItem.Id;
          IDictionary<string, IncomingPackageItemResponseAdditionalReview> responseDictionary;
          if (!dictionary.TryGetValue(id, out responseDictionary))
          {
            // An inner map is created the first time an item is seen, even if that item has no
            // live reviews, so an item-level hit can lead to an empty inner map.
            responseDictionary = (IDictionary<string, IncomingPackageItemResponseAdditionalReview>) new Dictionary<string, IncomingPackageItemResponseAdditionalReview>();
            dictionary.Add(id, responseDictionary);
          }
          foreach (IncomingPackageItemResponseAdditionalReview responseAdditionalReview in response.AdditionalReviews)
          {
            if (!responseAdditionalReview.IsDeleted)
            {
              // Keys are the reviewer account emails, compared case-sensitively by the default
              // dictionary comparer.
              string email = responseAdditionalReview.Recipient.ProjectParticipant.Account.Email;
              IncomingPackageItemResponseAdditionalReview responseAdditionalReview1;
              if (!responseDictionary.TryGetValue(email, out responseAdditionalReview1))
              {
                responseDictionary.Add(email, responseAdditionalReview);
              }
              else
              {
                DateTime responseDueDate = responseAdditionalReview1.ResponseDueDate;
                DateTime responseDueDate2 = responseAdditionalReview.ResponseDueDate;
                // A review replaces the stored one only when it is strictly earlier. For example,
                // a stored due day of 10 is replaced by day 8, while an equal due day keeps the
                // first one seen.
                if (responseDueDate > responseDueDate2)
                  responseDictionary[email] = responseAdditionalReview;
              }
            }
          }
        }
      }
      return (IDictionary<Guid, IDictionary<string, IncomingPackageItemResponseAdditionalReview>>) dictionary;
    }

    /// <summary>
    /// Incoming status: a recall gives Recalled; otherwise any rejected recipient gives Rejected,
    /// and all others give Submittal. Recipients must not be null.
    /// </summary>
    private static TransmittalStatuses GetTrStatus(IncomingPackage tr)
    {
      if (tr.RecalledDate.HasValue)
        return TransmittalStatuses.Recalled;
      return !tr.Recipients.Any<IncomingPackageRecipient>((Func<IncomingPackageRecipient, bool>) (x => x.RejectedDate.HasValue)) ? TransmittalStatuses.Submittal : TransmittalStatuses.Rejected;
    }

    /// <summary>
    /// Returns the responses visible to one user. The user's recipient is found by an invariant,
    /// case-insensitive email match; if none matches, an empty sequence is returned, and
    /// SingleOrDefault throws when two recipients match.
    /// </summary>
    public static IEnumerable<PWDocResponse> ConvertIncomingResponses(
      IEnumerable<IncomingPackageRecipient> recipients,
      string userEmail)
    {
      IncomingPackageRecipient incomingPackageRecipient = recipients.SingleOrDefault<IncomingPackageRecipient>((Func<IncomingPackageRecipient, bool>) (r => string.Equals(r.ProjectParticipant.Account.Email, userEmail, StringComparison.InvariantCultureIgnoreCase)));
      if (incomingPackageRecipient == null)
        return Enumerable.Empty<PWDocResponse>();
      // The review lookup is built across all recipients, not only the user's, because additional
      // reviews are recorded on other recipients' responses.
      IDictionary<Guid, IDictionary<string, IncomingPackageItemResponseAdditionalReview>> additionalReviewsByDocAndUser = PWTransmittal.CollectAdditionalReviewsByDoc(recipients);
      return PWTransmittal.ConvertIncomingResponses(incomingPackageRecipient, additionalReviewsByDocAndUser);
    }

    /// <summary>
    /// Maps RFI advisory answers eagerly, one PWRFIAdvisoryResponse per answer. Acknowledgement
    /// status uses the same rejected-before-acknowledged precedence as the recipient mappings, and
    /// each attachment's PW ids come from the file bindings. new Uri throws when a file URL is null
    /// or not a valid URI.
    /// </summary>
    public static IEnumerable<PWRFIAdvisoryResponse> ConvertAdvisoryAnswers(
      IEnumerable<IncomingRfiQuestionRecipientAnswerAdvisoryAnswer> answers)
    {
      return answers.Select<IncomingRfiQuestionRecipientAnswerAdvisoryAnswer, PWRFIAdvisoryResponse>((Func<IncomingRfiQuestionRecipientAnswerAdvisoryAnswer, PWRFIAdvisoryResponse>) (qaa => new PWRFIAdvisoryResponse()
      {
        Id = qaa.Id,
        AdvisorRecipient = new PWRFIRecipient()
        {
          Uri = qaa.AdvisorRecipient.Id.ToString(),
          NeedsToAcknowledge = qaa.AdvisorRecipient.IsAcknowledgeRequired,
          NeedsToRespond = qaa.AdvisorRecipient.IsResponseRequired,
          IsAdvisory = qaa.AdvisorRecipient.IsAdvisoryRecipient,
          Comment = qaa.AdvisorRecipient.Comment,
          AckStatus = qaa.AdvisorRecipient.RejectedDate.HasValue ? PWAckStatus.Rejected : (qaa.AdvisorRecipient.AcknowledgedDate.HasValue ? PWAckStatus.Acknowledged : PWAckStatus.NotAcknowledged),
          AcknowledgedOn = qaa.AdvisorRecipient.AcknowledgedDate,
          Person = new PWTrExternalPerson()
          {
            Email = qaa.AdvisorRecipient.ProjectParticipant.Account.Email,
            FirstName = qaa.AdvisorRecipient.ProjectParticipant.Account.Name,
            HasPortalAccess = true,
            LastName = qaa.AdvisorRecipient.ProjectParticipant.Account.Surname,
            PortalLoginName = qaa.AdvisorRecipient.ProjectParticipant.Account.Email
          }
        },
        AnswerDueDate = qaa.AnswerDueDate,
        AnsweredDate = qaa.AnsweredDate,
        Attachments = qaa.Files.Select<IncomingRfiQuestionRecipientAnswerFile, PWResponseAttachment>((Func<IncomingRfiQuestionRecipientAnswerFile, PWResponseAttachment>) (item => new PWResponseAttachment()
        {
          FileId = item.File.Id,
          FileName = item.File.Name,
          PWAttachmentGuid = item.File.Bindings.GetPWDocId(),
          PwSequenceNo = item.File.Bindings.GetPWDocSequence(),
          BindingId = item.File.Bindings.GetPWBindingId(),
          TransmittalDocUri = new Uri(item.File.Url),
          Size = item.File.Size
        })).ToArray<PWResponseAttachment>(),
        Status = qaa.Status,
        Text = qaa.Text,
        IsDeleted = qaa.IsDeleted
      })).ToArray<PWRFIAdvisoryResponse>();
    }

    /// <summary>
    /// Converts one incoming recipient's responses into a deferred sequence. An advisory recipient
    /// keeps only the responses on items where that recipient's email holds a live additional
    /// review, and only advisory responses get a DueDate, taken from that review; all others get
    /// null.
    /// </summary>
    public static IEnumerable<PWDocResponse> ConvertIncomingResponses(
      IncomingPackageRecipient recipient,
      IDictionary<Guid, IDictionary<string, IncomingPackageItemResponseAdditionalReview>> additionalReviewsByDocAndUser)
    {
      string userEmail = recipient.ProjectParticipant.Account.Email;
      IEnumerable<IncomingPackageItemResponse> source = recipient.Responses;
      if (recipient.IsAdvisoryRecipient)
        source = source.Where<IncomingPackageItemResponse>((Func<IncomingPackageItemResponse, bool>) (r => additionalReviewsByDocAndUser.ContainsKey(r.PackageItem.Id) && additionalReviewsByDocAndUser[r.PackageItem.Id].ContainsKey(recipient.ProjectParticipant.Account.Email)));
      // The Select is lazy, so the lookup and the recipient are read when the caller enumerates
      // it; From forces this with ToArray.
      return source.Select<IncomingPackageItemResponse, PWDocResponse>((Func<IncomingPackageItemResponse, PWDocResponse>) (resp => new PWDocResponse()
      {
        Comment = resp.Comment,
        PersonEmail = userEmail,
        DueDate = recipient.IsAdvisoryRecipient ? PWTransmittal.GetResponseDueDate(resp, additionalReviewsByDocAndUser, userEmail) : new DateTime?(),
        PackageItemId = resp.PackageItem.Id,
        ResponseId = resp.Id,
        RecipientId = recipient.Id,
        ProjectName = recipient.ProjectParticipant.Project == null ? (string) null : recipient.ProjectParticipant.Project.Name,
        Response = new TransmittalResponse()
        {
          Id = resp.ResponseType.Id,
          Name = resp.ResponseType.Name,
          Type = resp.ResponseType.Type.ToPWResponseType()
        },
        ResponseDate = resp.CommitedDate,
        AdditionalReviews = PWTransmittal.CreateAdditionalReviewInstances(resp, additionalReviewsByDocAndUser),
        Attachments = resp.Files == null ? (PWResponseAttachment[]) null : resp.Files.Select<IncomingPackageItemResponseFile, PWResponseAttachment>((Func<IncomingPackageItemResponseFile, PWResponseAttachment>) (f => new PWResponseAttachment()
        {
          PWAttachmentGuid = PWHelper.GetPWDocId(f.ExternalId, (string) null),
          PwSequenceNo = f.File.Revision.GetPWDocSequence(),
          FileId = f.Id,
          FileInstanceId = f.File.Id,
          FileName = f.File.Name,
          TransmittalDocUri = new Uri(f.File.Url),
          FileType = f.File.GetFileType(),
          Size = f.File.Size
        })).ToArray<PWResponseAttachment>()
      }));
    }

    /// <summary>
    /// Converts an outgoing recipient's responses into a deferred sequence. DueDate is always null,
    /// and ProjectName falls back to the pending-project resource text when the recipient has no
    /// project link.
    /// </summary>
    public static IEnumerable<PWDocResponse> ConvertOutgoingResponses(OutgoingPackageRecipient recipient)
    {
      string userEmail = recipient.PersonEmail;
      return recipient.Responses.Select<OutgoingPackageItemResponse, PWDocResponse>((Func<OutgoingPackageItemResponse, PWDocResponse>) (resp => new PWDocResponse()
      {
        Comment = resp.Comment,
        ProjectName = recipient.ProjectLink == null ? Resources.Pending_User_Project : recipient.ProjectLink.LinkedProjectName,
        PersonEmail = userEmail,
        DueDate = new DateTime?(),
        PackageItemId = resp.PackageItem.Id,
        ResponseId = resp.Id,
        RecipientId = recipient.Id,
        Response = new TransmittalResponse()
        {
          Id = resp.ResponseType.Id,
          Name = resp.ResponseType.Name,
          Type = resp.ResponseType.Type.ToPWResponseType()
        },
        ResponseDate = resp.CommitedDate,
        Attachments = resp.Files == null ? (PWResponseAttachment[]) null : resp.Files.Select<OutgoingPackageItemResponseFile, PWResponseAttachment>((Func<OutgoingPackageItemResponseFile, PWResponseAttachment>) (f => new PWResponseAttachment()
        {
          PWAttachmentGuid = (f.File.Bindings.GetPWDocId()),
          PwSequenceNo = f.File.Bindings.GetPWDocSequence(),
          BindingId = f.File.Bindings.GetPWBindingId(),
          FileId = f.Id,
          FileInstanceId = f.File.Id,
          FileName = f.File.Name,
          TransmittalDocUri = new Uri(f.File.Url),
          FileType = f.File.GetFileType(),
          Size = f.File.Size
        })).ToArray<PWResponseAttachment>()
      }));
    }

    /// <summary>
    /// Lists the additional reviews for one response. First come the response's own non-deleted
    /// reviews, marked IsAddedByMe true. Then, for each email in the item's lookup that is not
    /// already listed, the lookup's earliest review is added, marked false. For example, own
    /// reviews by a and a lookup holding a and b give a (true) and then b (false).
    /// </summary>
    private static IEnumerable<PWDocResponseAdditionalReview> CreateAdditionalReviewInstances(
      IncomingPackageItemResponse resp,
      IDictionary<Guid, IDictionary<string, IncomingPackageItemResponseAdditionalReview>> additionalReviewsByDocAndUser)
    {
      List<PWDocResponseAdditionalReview> responseAdditionalReviewList = new List<PWDocResponseAdditionalReview>(resp.AdditionalReviews.Where<IncomingPackageItemResponseAdditionalReview>((Func<IncomingPackageItemResponseAdditionalReview, bool>) (a => !a.IsDeleted)).Select<IncomingPackageItemResponseAdditionalReview, PWDocResponseAdditionalReview>((Func<IncomingPackageItemResponseAdditionalReview, PWDocResponseAdditionalReview>) (a => PWTransmittal.CreateAdditionalReviewInstance(a, true))));
      IDictionary<string, IncomingPackageItemResponseAdditionalReview> responseDictionary1;
      if (!additionalReviewsByDocAndUser.TryGetValue(resp.PackageItem.Id, out responseDictionary1))
        return (IEnumerable<PWDocResponseAdditionalReview>) responseAdditionalReviewList;
      // This reads the same inner map that TryGetValue just returned.
      IDictionary<string, IncomingPackageItemResponseAdditionalReview> responseDictionary2 = additionalReviewsByDocAndUser[resp.PackageItem.Id];
      foreach (KeyValuePair<string, IncomingPackageItemResponseAdditionalReview> keyValuePair in (IEnumerable<KeyValuePair<string, IncomingPackageItemResponseAdditionalReview>>) responseDictionary2)
      {
        string email = keyValuePair.Key;
        // The email check uses ordinal ==, so emails that differ only in letter case count as
        // different reviewers and both get listed.
        if (responseAdditionalReviewList.Count<PWDocResponseAdditionalReview>((Func<PWDocResponseAdditionalReview, bool>) (r => r.PersonEmail == email)) <= 0)
          responseAdditionalReviewList.Add(PWTransmittal.CreateAdditionalReviewInstance(keyValuePair.Value, false));
      }
      return (IEnumerable<PWDocResponseAdditionalReview>) responseAdditionalReviewList;
    }

    /// <summary>
    /// Builds one review entry. Its Files must be non-null. A missing ResponseType yields
    /// Guid.Empty, an empty name and PWResponseType.None instead of throwing.
    /// </summary>
    private static PWDocResponseAdditionalReview CreateAdditionalReviewInstance(
      IncomingPackageItemResponseAdditionalReview a,
      bool addedByMe)
    {
      return new PWDocResponseAdditionalReview()
      {
        Id = a.Id,
        Comment = a.Comment,
        PersonEmail = a.Recipient.ProjectParticipant.Account.Email,
        IsChangedAfterIncludeInResponse = a.IsChangedAfterIncludeInResponse,
        IsAddedByMe = new bool?(addedByMe),
        CommitedDate = a.CommitedDate,
        DueDate = a.ResponseDueDate,
        Attachments = a.Files.Select<IncomingPackageItemResponseAdditionalReviewFile, PWResponseAttachment>((Func<IncomingPackageItemResponseAdditionalReviewFile, PWResponseAttachment>) (f => new PWResponseAttachment()
        {
          FileId = f.Id,
          FileInstanceId = f.File.Id,
          FileName = f.File.Name,
          TransmittalDocUri = new Uri(f.File.Url),
          FileType = f.File.GetFileType(),
          Size = f.File.Size
        })).ToArray<PWResponseAttachment>(),
        Response = new TransmittalResponse()
        {
          Id = a.ResponseType != null ? a.ResponseType.Id : Guid.Empty,
          Name = a.ResponseType != null ? a.ResponseType.Name : "",
          Type = a.ResponseType != null ? a.ResponseType.Type.ToPWResponseType() : PWResponseType.None
        }
      };
    }

    /// <summary>
    /// Builds a transmittal from an incoming package. There is no issue schedule, so null passes
    /// the constructor check. Acknowledgement and response schedules are always built as issued,
    /// with a days-after-issue value of 0. The purpose requires acknowledgement or a response when
    /// any recipient does.
    /// </summary>
    public static PWTransmittal From(string bcKey, IncomingPackage package)
    {
      // Collects the account Ids of everyone who holds a live additional review; advisory
      // recipients outside this set are left out of both Recipients and Responses. The result is a
      // deferred Distinct query, so each Contains call walks the responses again.
      IEnumerable<Guid> availableAdditionalResponders = PWTransmittal.CollectAvailableAdditionalResponders(package.Recipients);
      PWTransmittal pwTransmittal = new PWTransmittal(bcKey, package.Name, new TransmittalPurpose()
      {
        Id = Guid.Empty,
        eBUri = (Uri) null,
        Name = package.PurposeName,
        isAckRequired = package.Recipients.Any<IncomingPackageRecipient>((Func<IncomingPackageRecipient, bool>) (r => r.IsAcknowledgeRequired)),
        isResponseRequired = package.Recipients.Any<IncomingPackageRecipient>((Func<IncomingPackageRecipient, bool>) (r => r.IsResponseRequired)),
        Responses = package.PossibleResponses.OrderBy<IncomingPackagePossibleItemResponse, int>((Func<IncomingPackagePossibleItemResponse, int>) (r => r.SequenceNumber)).Select<IncomingPackagePossibleItemResponse, TransmittalResponse>((Func<IncomingPackagePossibleItemResponse, TransmittalResponse>) (r => new TransmittalResponse()
        {
          Id = r.Id,
          eBUri = (Uri) null,
          Name = r.Name,
          Type = r.Type.ToPWResponseType()
        })).ToArray<TransmittalResponse>()
      }, (PWScheduleEntry) null, PWPackageBase.ScheduleFrom(new ActiveDueDateType?(ActiveDueDateType.ActiveForOutgoingPackages), new DateTime?(package.AcknowledgeDueDate), package.AcknowledgeDueReminderDaysCount, new int?(0), true), PWPackageBase.ScheduleFrom(new ActiveDueDateType?(ActiveDueDateType.ActiveForOutgoingPackages), new DateTime?(package.ResponseDueDate), package.ResponseDueReminderDaysCount, new int?(0), true))
      {
        // IssuedBy is always set here, and the issuer's company becomes the single membership's
        // organisation name.
        Id = new Guid?(package.Id),
        IssuedBy = new PWTrExternalPerson()
        {
          Email = package.IssuedBy.Email,
          FirstName = package.IssuedBy.Name,
          LastName = package.IssuedBy.Surname,
          PortalLoginName = package.IssuedBy.Email,
          Membership = new PWTrOrgMember[1]
          {
            new PWTrOrgMember()
            {
              OrgName = package.IssuedBy.Company
            }
          }
        },
        IssuedDate = new DateTime?(package.IssuedDate),
        TransmittalStatus = PWTransmittal.GetTrStatus(package),
        Comment = package.Comment,
        Classification = package.ClassificationLabel,
        Code = package.Code,
        Recipients = package.Recipients.Where<IncomingPackageRecipient>((Func<IncomingPackageRecipient, bool>) (r => !r.IsAdvisoryRecipient || availableAdditionalResponders.Contains<Guid>(r.ProjectParticipant.Account.Id))).Select<IncomingPackageRecipient, PWTrRecipient>((Func<IncomingPackageRecipient, PWTrRecipient>) (x =>
        {
          // Each kept recipient is mapped with its advisory flag and a HasResponded value whose
          // rule depends on that flag.
          PWTrRecipient pwTrRecipient1 = new PWTrRecipient();
          Guid id = x.Id;
          pwTrRecipient1.Uri = id.ToString();
          pwTrRecipient1.NeedsToAcknowledge = x.IsAcknowledgeRequired;
          pwTrRecipient1.NeedsToRespond = x.IsResponseRequired;
          pwTrRecipient1.IsAdvisory = x.IsAdvisoryRecipient;
          pwTrRecipient1.Comment = x.Comment;
          PWTrRecipient pwTrRecipient2 = pwTrRecipient1;
          pwTrRecipient2.AckStatus = x.RejectedDate.HasValue ? PWAckStatus.Rejected : (x.AcknowledgedDate.HasValue ? PWAckStatus.Acknowledged : PWAckStatus.NotAcknowledged);
          pwTrRecipient1.AcknowledgedOn = x.AcknowledgedDate;
          PWTrRecipient pwTrRecipient3 = pwTrRecipient1;
          bool hasResponded;
          // A non-advisory recipient has responded once RespondedDate is set. An advisory
          // recipient has responded when every one of its responses is committed, which is also
          // true when it has no responses at all.
          if (!x.IsAdvisoryRecipient)
            hasResponded = x.RespondedDate.HasValue;
          else
            hasResponded = x.Responses.All<IncomingPackageItemResponse>((Func<IncomingPackageItemResponse, bool>) (r => r.CommitedDate.HasValue));
          pwTrRecipient3.HasResponded = hasResponded;
          PWTrExternalPerson trExternalPerson1 = new PWTrExternalPerson();
          trExternalPerson1.Email = x.ProjectParticipant.Account.Email;
          trExternalPerson1.FirstName = x.ProjectParticipant.Account.Name;
          trExternalPerson1.HasPortalAccess = true;
          trExternalPerson1.LastName = x.ProjectParticipant.Account.Surname;
          trExternalPerson1.PortalLoginName = x.ProjectParticipant.Account.Email;
          trExternalPerson1.RecipientId = new Guid?(x.Id);
          trExternalPerson1.Role = new ProjectParticipantRole?(x.ProjectParticipant.Role);
          // A participant with no project gets the pending-project resource text, and its
          // organisation is the account owner's name.
          trExternalPerson1.ProjectLinkName = x.ProjectParticipant.Project == null ? Resources.Pending_User_Project : x.ProjectParticipant.Project.Name;
          trExternalPerson1.Membership = new PWTrOrgMember[1]
          {
            new PWTrOrgMember()
            {
              JobTitle = x.ProjectParticipant.RoleTitle,
              OrgName = x.ProjectParticipant.Account.Owner.Name
            }
          };
          PWTrExternalPerson trExternalPerson2 = trExternalPerson1;
          pwTrRecipient1.Person = trExternalPerson2;
          return pwTrRecipient1;
        })).ToArray<PWTrRecipient>(),
        CoverLetter = package.CoverLetterFile,
        PackageFile = package.File,
        RecallReason = package.RecallReason,
        RecalledDate = package.RecalledDate,
        RecalledBy = package.RecalledBy == null ? (PWTrExternalPerson) null : new PWTrExternalPerson()
        {
          Email = package.RecalledBy.Email,
          FirstName = package.RecalledBy.Name,
          LastName = package.RecalledBy.Surname
        }
      };
      // Folder ids follow the same rules as the outgoing factory: at least one folder, a mandatory
      // Root folder with id 0, an optional Shared folder with id 1, and the rest counting up from
      // 2.
      if (!package.Folders.Any<IncomingPackageFolder>())
        throw new ArgumentException("folders");
      int freeId = 2;
      Dictionary<Guid, int> folderGuidToId = package.Folders.Where<IncomingPackageFolder>((Func<IncomingPackageFolder, bool>) (folder =>
      {
        if (folder.Type != PackageFolderType.Root)
          return folder.Type != PackageFolderType.Shared;
        return false;
      })).ToDictionary<IncomingPackageFolder, Guid, int>((Func<IncomingPackageFolder, Guid>) (folder => folder.Id), (Func<IncomingPackageFolder, int>) (folder => freeId++));
      folderGuidToId[package.Folders.First<IncomingPackageFolder>((Func<IncomingPackageFolder, bool>) (x => x.Type == PackageFolderType.Root)).Id] = 0;
      IncomingPackageFolder packageFolder = package.Folders.FirstOrDefault<IncomingPackageFolder>((Func<IncomingPackageFolder, bool>) (x => x.Type == PackageFolderType.Shared));
      if (packageFolder != null)
        folderGuidToId[packageFolder.Id] = 1;
      pwTransmittal.Folders = package.Folders.Select<IncomingPackageFolder, PWTrFolder>((Func<IncomingPackageFolder, PWTrFolder>) (x => new PWTrFolder()
      {
        Name = x.Name,
        Id = folderGuidToId[x.Id],
        ParentId = x.ParentFolder != null ? folderGuidToId[x.ParentFolder.Id] : -1,
        Uri = x.Id.ToString()
      })).ToArray<PWTrFolder>();
      IOrderedEnumerable<IncomingPackageItemAttributeTemplate> orderedEnumerable = package.ItemAttributeTemplates.OrderBy<IncomingPackageItemAttributeTemplate, int>((Func<IncomingPackageItemAttributeTemplate, int>) (c => c.SequenceNumber));
      // Incoming documents take their PW ids and binding from the file bindings, and no ignored
      // items are added for incoming packages.
      pwTransmittal.Documents = package.Items.Select<IncomingPackageItem, PWTrDocument>((Func<IncomingPackageItem, PWTrDocument>) (item => new PWTrDocument()
      {
        PwItemId = item.File.Bindings.GetPWDocId(),
        PwSequenceNo = item.File.Bindings.GetPWDocSequence(),
        BindingId = item.File.Bindings.GetPWBindingId(),
        ItemId = item.Id,
        Name = item.Name,
        FileId = item.File.Id,
        FileName = item.File.Name,
        FileUri = item.File.Url,
        FolderId = folderGuidToId[item.Folder.Id],
        DocumentType = item.Type == PackageItemType.Exchange ? PWTrDocType.Native : PWTrDocType.NotExchangeFile,
        DisplayValues = PWTransmittal.CollectItemAttributes(orderedEnumerable, item.ItemAttributes)
      })).ToArray<PWTrDocument>();
      // The lookup covers all recipients, so every converted response sees additional reviews
      // recorded under other recipients.
      IDictionary<Guid, IDictionary<string, IncomingPackageItemResponseAdditionalReview>> byDocAndUser = PWTransmittal.CollectAdditionalReviewsByDoc((IEnumerable<IncomingPackageRecipient>) package.Recipients);
      // Uses the same recipient filter as Recipients, so responses appear only for recipients that
      // are listed.
      pwTransmittal.Responses = package.Recipients.Where<IncomingPackageRecipient>((Func<IncomingPackageRecipient, bool>) (r => !r.IsAdvisoryRecipient || availableAdditionalResponders.Contains<Guid>(r.ProjectParticipant.Account.Id))).SelectMany<IncomingPackageRecipient, PWDocResponse>((Func<IncomingPackageRecipient, IEnumerable<PWDocResponse>>) (r => PWTransmittal.ConvertIncomingResponses(r, byDocAndUser))).ToArray<PWDocResponse>();
      pwTransmittal.ViewData = PWTransmittal.CollectViewDataColumns((IEnumerable<IncomingPackageItemAttributeTemplate>) orderedEnumerable);
      // The earliest rejection wins, as in the outgoing factory, but the person's details come
      // from the participant's account.
      IncomingPackageRecipient packageRecipient = package.Recipients.Where<IncomingPackageRecipient>((Func<IncomingPackageRecipient, bool>) (r => r.RejectedDate.HasValue)).OrderBy<IncomingPackageRecipient, DateTime>((Func<IncomingPackageRecipient, DateTime>) (r => r.RejectedDate.Value)).FirstOrDefault<IncomingPackageRecipient>();
      if (packageRecipient != null)
      {
        pwTransmittal.RejectReason = packageRecipient.RejectReason;
        pwTransmittal.RejectedDate = packageRecipient.RejectedDate;
        pwTransmittal.RejectedBy = new PWTrExternalPerson()
        {
          Email = packageRecipient.ProjectParticipant.Account.Email,
          FirstName = packageRecipient.ProjectParticipant.Account.Name,
          LastName = packageRecipient.ProjectParticipant.Account.Surname,
          PortalLoginName = packageRecipient.ProjectParticipant.Account.Email
        };
      }
      return pwTransmittal;
    }

    /// <summary>
    /// Walks every recipient's responses and their non-deleted additional reviews, returning each
    /// reviewer account Id once. A null AdditionalReviews collection is treated as empty here.
    /// </summary>
    internal static IEnumerable<Guid> CollectAvailableAdditionalResponders(
      IEnumerable<IncomingPackageRecipient> recipients)
    {
      return ((IEnumerable<IncomingPackageItemResponseAdditionalReview>) recipients.SelectMany<IncomingPackageRecipient, IncomingPackageItemResponse>((Func<IncomingPackageRecipient, IEnumerable<IncomingPackageItemResponse>>) (r => r.Responses)).SelectMany<IncomingPackageItemResponse, IncomingPackageItemResponseAdditionalReview>((Func<IncomingPackageItemResponse, IEnumerable<IncomingPackageItemResponseAdditionalReview>>) (r => r.AdditionalReviews ?? new IncomingPackageItemResponseAdditionalReview[0])).Where<IncomingPackageItemResponseAdditionalReview>((Func<IncomingPackageItemResponseAdditionalReview, bool>) (r => !r.IsDeleted)).Select<IncomingPackageItemResponseAdditionalReview, Guid>((Func<IncomingPackageItemResponseAdditionalReview, Guid>) (r => r.Recipient.ProjectParticipant.Account.Id))).Distinct<Guid>();
    }

    /// <summary>
    /// Produces one view column per template, in the order given; From passes the
    /// SequenceNumber-sorted templates.
    /// </summary>
    public static PWTransmittalViewData CollectViewDataColumns(
      IEnumerable<IncomingPackageItemAttributeTemplate> attributeTemplates)
    {
      return new PWTransmittalViewData()
      {
        columns = attributeTemplates.Select<IncomingPackageItemAttributeTemplate, TransmittalPWAttribute>(new Func<IncomingPackageItemAttributeTemplate, TransmittalPWAttribute>(PWTransmittal.CreatePWAttribute)).ToArray<TransmittalPWAttribute>()
      };
    }

    /// <summary>
    /// Returns one display value per template, in template order, pairing template and item
    /// attribute by equal SequenceNumber. The first match wins, and a template with no match yields
    /// an empty attribute.
    /// </summary>
    private static PWTrDocumentAttribute[] CollectItemAttributes(
      IOrderedEnumerable<IncomingPackageItemAttributeTemplate> attributeTemplates,
      IEnumerable<IncomingPackageItemAttribute> itemAttributes)
    {
      List<PWTrDocumentAttribute> pwTrDocumentAttributeList = new List<PWTrDocumentAttribute>(attributeTemplates.Count<IncomingPackageItemAttributeTemplate>());
      foreach (IncomingPackageItemAttributeTemplate attributeTemplate in attributeTemplates)
      {
        PWTrDocumentAttribute trDocumentAttribute = new PWTrDocumentAttribute();
        if (itemAttributes != null)
        {
          foreach (IncomingPackageItemAttribute itemAttribute in itemAttributes)
          {
            if (itemAttribute.SequenceNumber == attributeTemplate.SequenceNumber)
            {
              byte[] b = new byte[16];
              BitConverter.GetBytes(itemAttribute.SequenceNumber).CopyTo((Array) b, 0);
              trDocumentAttribute.AttributeId = new Guid(b);
              trDocumentAttribute.Value = itemAttribute.Value;
              break;
            }
          }
        }
        pwTrDocumentAttributeList.Add(trDocumentAttribute);
      }
      return pwTrDocumentAttributeList.ToArray();
    }

    public static PWTransmittalViewData CollectViewDataColumns(
      IEnumerable<OutgoingPackageItemAttributeTemplate> attributeTemplates)
    {
      return new PWTransmittalViewData()
      {
        columns = attributeTemplates.Select<OutgoingPackageItemAttributeTemplate, TransmittalPWAttribute>(new Func<OutgoingPackageItemAttributeTemplate, TransmittalPWAttribute>(PWTransmittal.CreatePWAttribute)).ToArray<TransmittalPWAttribute>()
      };
    }

    /// <summary>
    /// Returns one display value per template, in template order, pairing them through the item
    /// attribute's PackageItemAttributeTemplate Id. Here AttributeId is the item attribute's own
    /// Id, and a template with no match yields an empty attribute.
    /// </summary>
    private static PWTrDocumentAttribute[] CollectItemAttributes(
      IOrderedEnumerable<OutgoingPackageItemAttributeTemplate> attributeTemplates,
      IEnumerable<OutgoingPackageItemAttribute> itemAttributes)
    {
      List<PWTrDocumentAttribute> pwTrDocumentAttributeList = new List<PWTrDocumentAttribute>(attributeTemplates.Count<OutgoingPackageItemAttributeTemplate>());
      foreach (OutgoingPackageItemAttributeTemplate attributeTemplate in attributeTemplates)
      {
        PWTrDocumentAttribute trDocumentAttribute = new PWTrDocumentAttribute();
        if (itemAttributes != null)
        {
          foreach (OutgoingPackageItemAttribute itemAttribute in itemAttributes)
          {
            if (itemAttribute.PackageItemAttributeTemplate != null && itemAttribute.PackageItemAttributeTemplate.Id == attributeTemplate.Id)
            {
              trDocumentAttribute.AttributeId = itemAttribute.Id;
              AttributeDataType dataType = attributeTemplate.DataType;
              // Date values are parsed with the invariant culture and rewritten as yyyy-MM-dd
              // HH:mm:ss. A value carrying an offset is shifted to UTC, so 14:00 at +02:00 becomes
              // 12:00. Text that does not parse is copied unchanged.
              if (dataType == AttributeDataType.Date)
              {
                DateTime result;
                if (DateTime.TryParse(itemAttribute.Value, (IFormatProvider) CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out result))
                {
                  trDocumentAttribute.Value = result.ToString("yyyy-MM-dd HH:mm:ss");
                  break;
                }
                trDocumentAttribute.Value = itemAttribute.Value;
                break;
              }
              trDocumentAttribute.Value = itemAttribute.Value;
              break;
            }
          }
        }
        pwTrDocumentAttributeList.Add(trDocumentAttribute);
      }
      return pwTrDocumentAttributeList.ToArray();
    }

    /// <summary>
    /// Forwards the outgoing template's type, Id, name and project attributes to the general
    /// overload.
    /// </summary>
    public static TransmittalPWAttribute CreatePWAttribute(
      OutgoingPackageItemAttributeTemplate existingAttribute)
    {
      return PWTransmittal.CreatePWAttribute(existingAttribute.DataType, existingAttribute.Id, existingAttribute.Name, (IEnumerable<BTSTypes.Attribute>) existingAttribute.Attributes);
    }

    /// <summary>
    /// Forwards the project-set template's type, Id, name and project attributes to the general
    /// overload.
    /// </summary>
    public static TransmittalPWAttribute CreatePWAttribute(
      ProjectSetItemAttributeTemplate existingAttribute)
    {
      return PWTransmittal.CreatePWAttribute(existingAttribute.DataType, existingAttribute.Id, existingAttribute.Name, (IEnumerable<BTSTypes.Attribute>) existingAttribute.Attributes);
    }

    /// <summary>
    /// Builds a view column from a template's pieces. A data type not listed in the switch leaves
    /// DataType at its default, and Picklist is shown as IntegerSizeInBytes.
    /// </summary>
    public static TransmittalPWAttribute CreatePWAttribute(
      AttributeDataType dataType,
      Guid id,
      string name,
      IEnumerable<BTSTypes.Attribute> attributes)
    {
      TransmittalPWAttribute transmittalPwAttribute = new TransmittalPWAttribute();
      switch (dataType)
      {
        case AttributeDataType.Boolean:
          transmittalPwAttribute.DataType = PWViewColumnDataType.Boolean;
          break;
        case AttributeDataType.Date:
          transmittalPwAttribute.DataType = PWViewColumnDataType.DateTime;
          break;
        case AttributeDataType.Decimal:
          transmittalPwAttribute.DataType = PWViewColumnDataType.Decimal;
          break;
        case AttributeDataType.Integer:
          transmittalPwAttribute.DataType = PWViewColumnDataType.Integer;
          break;
        case AttributeDataType.String:
          transmittalPwAttribute.DataType = PWViewColumnDataType.String;
          break;
        case AttributeDataType.Picklist:
          transmittalPwAttribute.DataType = PWViewColumnDataType.IntegerSizeInBytes;
          break;
      }
      transmittalPwAttribute.TemplateId = id;
      // FieldId and TableId default to -1 and FieldName to null when the project attributes lack
      // these keys.
      transmittalPwAttribute.FieldId = PWPackageBase.GetIntProjectAttribute(attributes, "TransmittalPWAttribute.FieldId", -1);
      transmittalPwAttribute.TableId = PWPackageBase.GetIntProjectAttribute(attributes, "TransmittalPWAttribute.TableId", -1);
      transmittalPwAttribute.FieldName = PWPackageBase.GetStringProjectAttribute(attributes, "TransmittalPWAttribute.FieldName", (string) null);
      transmittalPwAttribute.FileSystemAssociation = AttributeFileAsociation.None;
      transmittalPwAttribute.Name = name;
      // The file-system link is read from a project attribute keyed by the enum type's own name.
      // Text that does not parse leaves the association as None.
      string projectAttribute = PWPackageBase.GetStringProjectAttribute(attributes, typeof (FileSystemAttribute).Name, (string) null);
      FileSystemAttribute result;
      // Enum.TryParse also accepts numeric text, so a number that is not a listed member reaches
      // the default branch and throws.
      if (projectAttribute != null && Enum.TryParse<FileSystemAttribute>(projectAttribute, out result))
      {
        switch (result)
        {
          case FileSystemAttribute.Name:
            transmittalPwAttribute.FileSystemAssociation = AttributeFileAsociation.FileName;
            break;
          case FileSystemAttribute.Size:
            transmittalPwAttribute.FileSystemAssociation = AttributeFileAsociation.FileSize;
            // A file-size column is always shown as IntegerSizeInBytes, whatever type the switch
            // above chose.
            transmittalPwAttribute.DataType = PWViewColumnDataType.IntegerSizeInBytes;
            break;
          case FileSystemAttribute.UploadTime:
            transmittalPwAttribute.FileSystemAssociation = AttributeFileAsociation.UploadTime;
            break;
          default:
            throw new Exception(Resources.PWTransmittal_CreatePWAttribute_Unknown_file_system_attribute);
        }
      }
      return transmittalPwAttribute;
    }

    /// <summary>
    /// Builds a column for an incoming template. TemplateId is derived from the SequenceNumber,
    /// matching the AttributeId built in the incoming CollectItemAttributes. The file-system link
    /// is taken from the template's Name, and FieldId, TableId and FieldName are not set.
    /// </summary>
    public static TransmittalPWAttribute CreatePWAttribute(
      IncomingPackageItemAttributeTemplate existingAttribute)
    {
      TransmittalPWAttribute transmittalPwAttribute = new TransmittalPWAttribute();
      switch (existingAttribute.DataType)
      {
        case AttributeDataType.Boolean:
          transmittalPwAttribute.DataType = PWViewColumnDataType.Boolean;
          break;
        case AttributeDataType.Date:
          transmittalPwAttribute.DataType = PWViewColumnDataType.DateTime;
          break;
        case AttributeDataType.Decimal:
          transmittalPwAttribute.DataType = PWViewColumnDataType.Decimal;
          break;
        case AttributeDataType.Integer:
          transmittalPwAttribute.DataType = PWViewColumnDataType.Integer;
          break;
        case AttributeDataType.String:
          transmittalPwAttribute.DataType = PWViewColumnDataType.String;
          break;
        case AttributeDataType.Picklist:
          transmittalPwAttribute.DataType = PWViewColumnDataType.IntegerSizeInBytes;
          break;
      }
      byte[] b = new byte[16];
      BitConverter.GetBytes(existingAttribute.SequenceNumber).CopyTo((Array) b, 0);
      transmittalPwAttribute.TemplateId = new Guid(b);
      transmittalPwAttribute.Name = existingAttribute.Name;
      string name = existingAttribute.Name;
      FileSystemAttribute result;
      if (name != null && Enum.TryParse<FileSystemAttribute>(name, out result))
      {
        switch (result)
        {
          case FileSystemAttribute.Name:
            transmittalPwAttribute.FileSystemAssociation = AttributeFileAsociation.FileName;
            break;
          // Unlike the general overload, a Size column keeps the DataType chosen above, and a
          // parsed value outside these three cases leaves the association at its default instead
          // of throwing.
          case FileSystemAttribute.Size:
            transmittalPwAttribute.FileSystemAssociation = AttributeFileAsociation.FileSize;
            break;
          case FileSystemAttribute.UploadTime:
            transmittalPwAttribute.FileSystemAssociation = AttributeFileAsociation.UploadTime;
            break;
        }
      }
      return transmittalPwAttribute;
    }
  }
}
