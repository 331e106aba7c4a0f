/*
 * Adapts an incoming package record into the PWTransmittal shape, so received packages can be
 * shown and handled like other transmittals. Most members read straight through to the wrapped
 * package. Members that have no meaning for a received package return fixed values such as null,
 * DateTime.MinValue, Guid.Empty or constant flags. A few values are derived: the earliest
 * rejecting recipient is found once and cached, and the purpose object is created lazily. Folders,
 * documents, recipients and responses are built by projecting the package's collections.
 * MarkAsTemplate sets the IsForwarded flag on documents built afterwards by GetPackageDocuments,
 * so it must be called before those documents are built.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    using BRIRIBEX.Model.Enum;
    using BTSTypes;
    using BTSTypes.Objects;
    using BTSTypes.Operation;
    using BTSTypes.Operation.GetIncomingPackage;
    using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// Type <see cref="PWIncomingTransmittal"/> represents an incoming package.
    /// </summary>
    public class PWIncomingTransmittal : PWTransmittal
    {
        /// <summary>
        /// The wrapped package that nearly every getter reads; it is assigned only in the
        /// constructor.
        /// </summary>
        private readonly IncomingPackageInfo m_package;

        /// <summary>
        /// The cached value of rejection recipient.
        /// </summary>
        private IncomingRecipientInfo m_rejectedBy;
        /// <summary>
        /// Needed besides m_rejectedBy because null is a valid cached result (nobody rejected);
        /// without this flag the recipient query would run again on every read.
        /// </summary>
        private bool m_isRejectedByInitialized;

        /// <summary>
        /// Copied from the package so MarkAsTemplate can blank it without altering the package
        /// itself.
        /// </summary>
        private string m_classification;
        /// <summary>
        /// Set only by MarkAsTemplate and copied into IsForwarded of every document that
        /// GetPackageDocuments builds afterwards.
        /// </summary>
        private bool m_isTemplate;
        /// <summary>
        /// Stays null until Purpose is first read.
        /// </summary>
        private TransmittalPurpose m_purpose;

        /// <summary>
        /// The package is not null-checked, but reading ClassificationLabel makes a null package
        /// throw here rather than later.
        /// </summary>
        public PWIncomingTransmittal(string bcKey, IncomingPackageInfo package, String currentUserEmail)
            : base(bcKey, currentUserEmail)
        {
            m_package = package;
            m_classification = package.ClassificationLabel;
        }

        public override Guid? Id
        {
            get { return m_package.Id; }
        }

        public override string Code
        {
            get { return m_package.Code; }
        }

        public override string Subject
        {
            get { return m_package.Name; }
        }

        public override string Comment
        {
            get { return m_package.Comment; }
        }

        public override string Classification
        {
            get { return m_classification; }
        }

        public override DraftIssuingStates DraftIssuingState { get { return DraftIssuingStates.None; } }

        public override PWTrExternalPerson IssuedBy
        {
            get { return PWTrExternalPerson.Create(m_package.IssuedBy); }
        }

        public override DateTime? IssuedDate
        {
            get { return m_package.IssuedDate; }
        }

        public override PWScheduleEntry AcknowledgementDueDate
        {
            get
            {
                // Both due dates use the Fixed type with the package's own date and reminder day
                // count; the response due date below is built the same way.
                return ScheduleFrom(
                    ActiveDueDateType.Fixed,
                    m_package.AcknowledgeDueDate,
                    m_package.AcknowledgeDueReminderDaysCount,
                    0);
            }
        }

        public override PWScheduleEntry ResponseDueDate
        {
            get
            {
                return ScheduleFrom(
                    ActiveDueDateType.Fixed,
                    m_package.ResponseDueDate,
                    m_package.ResponseDueReminderDaysCount,
                    0);
            }
        }

        public override Guid? Reviewer { get { return null; } }
        public override Guid? SenderForReview { get { return null; } }
        public override string ReviewComment { get { return null; } }

        public override string RecallReason
        {
            get { return m_package.RecallReason; }
        }

        public override DateTime? RecalledDate
        {
            get { return m_package.RecalledDate; }
        }

        public override PWTrExternalPerson RecalledBy
        {
            get { return PWTrExternalPerson.Create(m_package.RecalledBy); }
        }

        /// <summary>
        /// Gets the earliest rejection recipient.
        /// </summary>
        private IncomingRecipientInfo EnsureRejectedBy()
        {
            // Returns the cached result after the first call, even when that result is null.
            if (m_isRejectedByInitialized)
            {
                return m_rejectedBy;
            }
            // Takes the recipient with the earliest RejectedDate. Example: recipients rejected on
            // day 3 and day 1, plus one with no date, leave two candidates, and the day-1
            // recipient is chosen. OrderBy is stable, so on equal dates the one listed first wins.
            m_rejectedBy = m_package.Recipients.Where(r => r.RejectedDate.HasValue)
                .OrderBy(r => r.RejectedDate.Value)
                .FirstOrDefault();
            m_isRejectedByInitialized = true;
            return m_rejectedBy;
        }

        public override string RejectReason
        {
            // EnsureRejectedBy is called twice, but the second call only returns the cached value;
            // the other rejection getters follow the same pattern.
            get { return EnsureRejectedBy() == null ? null : EnsureRejectedBy().RejectReason; }
        }

        public override DateTime? RejectedDate
        {
            get { return EnsureRejectedBy() == null ? null : EnsureRejectedBy().RejectedDate; }
        }

        public override PWTrExternalPerson RejectedBy
        {
            // A new person wrapper is built on every read.
            get { return EnsureRejectedBy() == null ? null : new PWTrExternalPerson(EnsureRejectedBy()); }
        }

        public override IEnumerable<PWRelatedVersion> RelatedVersions
        {
            get
            {
                // Returns null, not an empty sequence, when the package has no related-version
                // list.
                return m_package.RelatedVersionedPackages == null
                    ? null
                    : ConvertRelatedVersionInfo(m_package.RelatedVersionedPackages);
            }
        }

        public override TransmittalStatuses TransmittalStatus { get { return GetTrStatus(m_package); } }

        public override TransmittalPurpose Purpose
        {
            get
            {
                // Created on first read and reused after that.
                return m_purpose ?? (m_purpose = new TransmittalPurpose(m_package));
            }
        }

        public override PWTrFolder[] GetPackageFolders()
        {
            // A package without folders is refused, because documents must map into a folder.
            if (!m_package.Folders.Any())
            {
                throw new ArgumentException("folders");
            }
            // Folder Guids are mapped to integer ids. A ParentFolderId that is missing from this
            // lookup fails the indexer, root folders get ParentId -1, and Uri keeps the Guid as
            // text.
            var folderGuidToId = GetFolderHierarchy(m_package.Folders);
            var trFolderList = m_package.Folders
                .Select(x => new PWTrFolder
                {
                    Name = x.Name,
                    Id = folderGuidToId[x.Id],
                    ParentId = x.ParentFolderId.HasValue ? folderGuidToId[x.ParentFolderId.Value] : -1,
                    Uri = x.Id.ToString()
                })
                .ToArray();

            return trFolderList;
        }

        public override PWTrDocument[] GetPackageDocuments()
        {
            // Attribute templates are put in SequenceNumber order, so each document's display
            // values follow that order.
            var attributeTemplates = m_package.PackageItemAttributeTemplates.OrderBy(c => c.SequenceNumber);
            // Unlike GetPackageFolders there is no empty check here, but every item's FolderId
            // must still be present in the lookup.
            var folderGuidToId = GetFolderHierarchy(m_package.Folders);
            // Reference items become placeholders and every other item type becomes a document.
            PWTrDocument[] docList = m_package.Items
                .Select(item => new PWTrDocument
                {
                    PwItemId = PWHelper.GetPWDocId(item.File.Bindings),
                    PwSequenceNo = PWHelper.GetPWDocSequence(item.File.Bindings),
                    BindingId = PWHelper.GetPWBindingId(item.File.Bindings),
                    Id = item.Id,
                    Name = item.Name,
                    FileId = item.File.Id,
                    FileName = item.File.Name,
                    FileUri = item.File.Url,
                    FileSize = item.File.Size,
                    FolderId = folderGuidToId[item.FolderId],
                    DocumentType = item.Type == PackageItemType.Reference ? PWTrDocType.Placeholder : PWTrDocType.Document,
                    DisplayValues = PWTrDocumentAttribute.CollectItemAttributes(attributeTemplates, item.Attributes),
                    IsForwarded = m_isTemplate
                })
                .ToArray();
            return docList;
        }

        public override IEnumerable<PWTrRecipient> Recipients
        {
            get
            {
                // Flattens the additional reviews of every response on every item; a null
                // AdditionalReviews list counts as empty.
                var responses = from i in m_package.Items
                                from r in i.Responses
                                from c in r.AdditionalReviews ?? new AdditionalReviewsInfo[0]
                                select c;

                // Ids of recipients that have at least one additional review not marked deleted.
                var activeAdditionalReviewers = (from r in responses
                                                 where !r.IsDeleted
                                                 select r.RecipientId).Distinct();

                // A recipient is listed if it is standard, a delegate, or an active additional
                // reviewer. The query is deferred, so it runs only when the caller enumerates it.
                return
                    (from r in m_package.Recipients
                     where r.IsStandartRecipient || r.IsDelegate || activeAdditionalReviewers.Contains(r.Id)
                     select CreatePackageRecipient(r, activeAdditionalReviewers, m_package.CurrentUserAcknowledgeStatus)
                        );
            }
        }

        private PWTrRecipient CreatePackageRecipient(IncomingRecipientInfo recipientInfo,
            IEnumerable<Guid> activeAdditionalReviewers, IncomingFeedbackStatus currentUserAcknowledgeStatus)
        {
            var acknowledgedDate = recipientInfo.AcknowledgedDate;
            var requiresAcknowledgement = recipientInfo.IsAcknowledgeRequired;
            var ackStatus = PWAckStatus.None;

            // For the current user (email matched case-insensitively) who has not delegated, the
            // package-level acknowledge status replaces the recipient row. Example: a row with no
            // AcknowledgedDate still yields Acknowledged if the current user's status has a
            // CompletedDate.
            if (recipientInfo.PersonEmail.Equals(CurrentUserEmail, StringComparison.InvariantCultureIgnoreCase))
            {
                if (!recipientInfo.DelegatedToId.HasValue)
                {
                    acknowledgedDate = currentUserAcknowledgeStatus.CompletedDate;
                    requiresAcknowledgement = currentUserAcknowledgeStatus.IsRequired;
                }
            }
            // A rejection outranks any acknowledgement date.
            if (recipientInfo.RejectedDate != null)
            {
                ackStatus = PWAckStatus.Rejected;
            }
            else
            {
                ackStatus = acknowledgedDate == null ? PWAckStatus.None : PWAckStatus.Acknowledged;
            }

            // A recipient counts as advisory only if it is both flagged advisory and among the
            // active additional reviewers.
            return new PWTrRecipient
            {
                Id = recipientInfo.Id,
                NeedsToAcknowledge = requiresAcknowledgement,
                NeedsToRespond = recipientInfo.IsResponseRequired,
                IsAdvisory = recipientInfo.IsAdvisoryRecipient && activeAdditionalReviewers.Contains(recipientInfo.Id),
                IsDelegate = recipientInfo.IsDelegate,
                IsStandardRecipient = recipientInfo.IsStandartRecipient,
                Comment = recipientInfo.Comment,
                AckStatus = ackStatus,
                AcknowledgedOn = acknowledgedDate,
                HasResponded = recipientInfo.RespondedDate != null,
                Person = new PWTrExternalPerson(recipientInfo),
                DelegatedToId = recipientInfo.DelegatedToId
            };
        }

        /// <summary>
        /// Cover letter template, package file, creator and modifier apply only to outgoing
        /// packages. Here they are null, and the non-nullable dates use DateTime.MinValue.
        /// </summary>
        public override Guid? CoverLetterTemplateId { get { return null; } }
        public override File CoverLetter
        {
            get { return FileFromFileInfo(m_package.CoverLetterFile); }
        }
        public override File PackageFile { get { return null; } }

        public override PWTrExternalPerson CreatedBy { get { return null; } }
        public override DateTime CreatedDate { get { return DateTime.MinValue; } }
        public override PWTrExternalPerson LastModifiedBy { get { return null; } }
        public override DateTime LastModifiedDate { get { return DateTime.MinValue; } }

        /// <summary>
        /// Responses are rebuilt on each read.
        /// </summary>
        public override PWScheduleEntry IssueDueDate { get { return null; } }
        public override IEnumerable<PWDocResponse> Responses
        {
            get
            {
                // Both lookups are built eagerly; duplicate Ids would make ToDictionary throw.
                var possibleResponseNames = m_package.PossibleResponses.ToDictionary(r => r.Id, r => r.Name);
                var recipients = m_package.Recipients.ToDictionary(h => h.Id, h => h);

                // Each item's responses are converted with the shared lookups and joined into one
                // sequence.
                return from i in m_package.Items
                       from response in PWDocResponse.ConvertIncomingResponses(i, recipients, possibleResponseNames)
                       select response;
            }
        }

        /// <summary>
        /// Columns come from the same SequenceNumber-ordered templates that GetPackageDocuments
        /// uses.
        /// </summary>
        public override PWTransmittalViewData ViewData
        {
            get
            {
                var attributeTemplates = m_package.PackageItemAttributeTemplates.OrderBy(c => c.SequenceNumber);
                return PWTransmittalViewData.CollectViewDataColumns(attributeTemplates);
            }
        }

        /// <summary>
        /// DxMatrix members are fixed: no file, an empty row id, no change, and the new row is
        /// treated as identical.
        /// </summary>
        public override String DxmFileName { get { return null; } }
        public override Guid DxmRowId { get { return Guid.Empty; } }
        public override String NotValidDxMatrixRowName { get { return null; } }
        public override bool IsDxMatrixChanged { get { return false; } }
        public override bool IsNewDxMatrixRowIdentical { get { return true; } }
        public override int ForwardedPackagesCount
        {
            get
            {
                // Counts only forwarded packages whose issue status HasBeenIssued accepts.
                return m_package.ForwardedPackages.Count(fp =>
                                                         ProjectInfoTranslator.HasBeenIssued(fp.IssueStatus));
            }
        }

        public override Guid? RelatedPackageId { get { return null; } }

        public override bool IsConfidential { get { return m_package.IsConfidential; } }
        public override bool IsInternal { get { return m_package.IsInternal; } }
        public override Guid? LastImportLocation
        {
            get
            {
                // The attribute name is matched with an ordinal, case-sensitive comparison. A
                // missing attribute or a value that is not a Guid both yield null.
                var value = m_package.Attributes.FirstOrDefault(x => x.Name.Equals("PW_IMPORT_LOCATION"));
                if (value != null)
                {
                    Guid value2 = Guid.Empty;
                    if (Guid.TryParse(value.Value, out value2))
                    {
                        return value2;
                    }
                }
                return null;
            }
        }

        public override int PackageVersion { get { return m_package.PackageVersion; } }
        public override string VersionCode { get { return m_package.VersionCode; } }

        #region Templates

        /// <summary>
        /// Blanks a classification the project does not offer and hands back the package's
        /// attribute templates. Call it before GetPackageDocuments so documents are built with
        /// IsForwarded set.
        /// </summary>
        public void MarkAsTemplate(String[] availableClassifications,
            ref TransmittalPWAttribute[] projectAttributeSet)
        {
            m_isTemplate = true;

            // An empty classification is kept as it is. A non-empty one missing from the list
            // (exact, case-sensitive match) becomes "".
            if (!String.IsNullOrEmpty(m_classification) && !availableClassifications.Contains(m_classification))
            {
                m_classification = "";
            }

            // When the package has no templates, the caller's projectAttributeSet is left
            // unchanged and the package-id overload is not called.
            if (m_package.PackageItemAttributeTemplates != null)
            {
                projectAttributeSet =
                    m_package.PackageItemAttributeTemplates.OrderBy(x => x.SequenceNumber)
                        .Select(TransmittalPWAttribute.CreateAttribute)
                        .ToArray();
                // Only reached when templates exist; passes the package id to the Guid overload.
                MarkAsTemplate(m_package.Id);
            }
        }

        #endregion
    }
}
