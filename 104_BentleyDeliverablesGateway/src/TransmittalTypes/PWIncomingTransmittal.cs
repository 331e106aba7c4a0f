/*
 * Adapts one incoming package record into the transmittal shape that the base class defines. Most
 * properties read the package directly. Properties with no incoming meaning return null,
 * DateTime.MinValue, Guid.Empty or fixed flags. Rejection details come from one cached lookup of
 * the earliest rejecting recipient, and Purpose is also cached after its first read. Folder and
 * document lists use the same map from GetFolderHierarchy, so documents point at the numeric
 * folder ids that GetPackageFolders reports. GetPackageDocuments reads the flag that
 * MarkAsTemplate sets when it runs, so documents only come out with IsForwarded true if
 * MarkAsTemplate ran first.
 */
namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Bentley.Deliverables.Gateway.Helpers;
    using BRIRIBEX.Model.Enum;
    using BTSTypes.Objects;
    using BTSTypes.Operation.GetIncomingPackage;
    using IncomingRecipientInfo = BTSTypes.Operation.GetIncomingPackage.IncomingRecipientInfo;

    public class PWIncomingTransmittal : PWTransmittal
    {
        private readonly IncomingPackageInfo m_package;
        private IncomingRecipientInfo m_rejectedBy;

        /// <summary>
        /// A separate flag is needed because null is a valid cached result (no recipient rejected).
        /// Without it, the search would run again on every read.
        /// </summary>
        private bool m_isRejectedByInitialized;

        private string m_classification;

        /// <summary>
        /// Set only by MarkAsTemplate and copied into each document's IsForwarded by
        /// GetPackageDocuments.
        /// </summary>
        private bool m_isTemplate;

        /// <summary>
        /// Lazily built by Purpose and reused on later reads.
        /// </summary>
        private TransmittalPurpose m_purpose;

        public PWIncomingTransmittal(string bcKey, IncomingPackageInfo package, string currentUserEmail) :
            base(bcKey, currentUserEmail)
        {
            m_package = package;
            m_classification = package.ClassificationLabel;
        }

        public override Guid? Id => m_package.Id;

        public override string Code => m_package.Code;

        public override string Subject => m_package.Name;

        public override string Comment => m_package.Comment;

        public override string Classification => m_classification;

        public override DraftIssuingStates DraftIssuingState => DraftIssuingStates.None;

        public override PWTrExternalPerson IssuedBy => PWTrExternalPerson.Create(m_package.IssuedBy);

        public override DateTime? IssuedDate => m_package.IssuedDate;

        /// <summary>
        /// Both due-date entries are built as concrete dates from the package's date and its
        /// reminder-day count.
        /// </summary>
        public override PWScheduleEntry AcknowledgementDueDate => ScheduleFrom(ActiveDueDateType.ConcreteDate, m_package.AcknowledgeDueDate, m_package.AcknowledgeDueReminderDaysCount, 0);

        public override PWScheduleEntry ResponseDueDate => ScheduleFrom(ActiveDueDateType.ConcreteDate, m_package.ResponseDueDate, m_package.ResponseDueReminderDaysCount, 0);

        public override Guid? Reviewer => null;

        public override Guid? SenderForReview => null;

        public override string ReviewComment => null;

        public override string RecallReason => m_package.RecallReason;

        public override DateTime? RecalledDate => m_package.RecalledDate;

        public override PWTrExternalPerson RecalledBy => PWTrExternalPerson.Create(m_package.RecalledBy);

        /// <summary>
        /// Returns the recipient with the earliest RejectedDate. For example, if recipients
        /// rejected on the 3rd and the 1st, the one from the 1st wins. OrderBy is stable, so on a
        /// tie the first in list order wins. Returns null when nobody rejected. The result, null
        /// included, is cached, so later changes to the recipients are not seen.
        /// </summary>
        private IncomingRecipientInfo EnsureRejectedBy()
        {
            if (m_isRejectedByInitialized)
            {
                return m_rejectedBy;
            }

            m_rejectedBy = m_package.Recipients
                .Where(r => r.RejectedDate.HasValue)
                .OrderBy(r => r.RejectedDate.Value)
                .FirstOrDefault();

            // The flag is set only after the search completes, so if the query throws, the next
            // call retries.
            m_isRejectedByInitialized = true;
            return m_rejectedBy;
        }

        public override string RejectReason => EnsureRejectedBy()?.RejectReason;

        public override DateTime? RejectedDate => EnsureRejectedBy()?.RejectedDate;

        public override PWTrExternalPerson RejectedBy
        {
            get
            {
                var rejectedRecipient = EnsureRejectedBy();
                if (rejectedRecipient != null)
                {
                    return new PWTrExternalPerson(rejectedRecipient);
                }

                return null;
            }
        }

        /// <summary>
        /// Yields null rather than an empty sequence when the package carries no related versions.
        /// </summary>
        public override IEnumerable<PWRelatedVersion> RelatedVersions =>
            m_package.RelatedVersionedPackages == null ? null : ConvertRelatedVersionInfo(m_package.RelatedVersionedPackages);

        public override TransmittalStatuses TransmittalStatus => GetTrStatus(m_package);

        /// <summary>
        /// Builds the purpose from the package on first read and returns the same instance
        /// afterwards.
        /// </summary>
        public override TransmittalPurpose Purpose => m_purpose ?? (m_purpose = new TransmittalPurpose(m_package));

        /// <summary>
        /// Rejects a package with no folders. Each folder's Guid is mapped to a numeric id, and
        /// top-level folders get ParentId -1. A parent Guid that is missing from the map throws
        /// KeyNotFoundException. The folder Guid itself is kept as text in Uri.
        /// </summary>
        public override PWTrFolder[] GetPackageFolders()
        {
            if (!m_package.Folders.Any())
            {
                throw new ArgumentException("folders");
            }

            var folderGuidToId = GetFolderHierarchy(m_package.Folders);

            return m_package.Folders
                .Select(x => new PWTrFolder
                {
                    Name = x.Name,
                    Id = folderGuidToId[x.Id],
                    ParentId = x.ParentFolderId == null ? -1 : folderGuidToId[x.ParentFolderId.Value],
                    Uri = x.Id.ToString()
                })
                .ToArray();
        }

        /// <summary>
        /// Skips deleted items. Each document's attribute display values follow the templates in
        /// SequenceNumber order. The item's folder Guid must be in the folder map or the lookup
        /// throws. Unlike GetPackageFolders, this method does not reject an empty folder list.
        /// </summary>
        public override PWTrDocument[] GetPackageDocuments()
        {
            var attributeTemplates = m_package.PackageItemAttributeTemplates
                .OrderBy(c => c.SequenceNumber);
            var folderGuidToId = GetFolderHierarchy(m_package.Folders);

            return m_package.Items
                .Where(i => !i.IsDeleted)
                .Select(item => new PWTrDocument
                {
                    PwItemId = Helpers.PWHelper.GetPWDocId(item.File.Bindings),
                    PwSequenceNo = Helpers.PWHelper.GetPWDocSequence(item.File.Bindings),
                    BindingId = Helpers.PWHelper.GetPWBindingId(item.File.Bindings),
                    Id = item.Id,
                    Name = item.Name,
                    FileId = item.File.Id,
                    FileName = item.File.Name,
                    FileUri = item.File.Url,
                    FileSize = item.File.Size,
                    FolderId = folderGuidToId[item.FolderId],
                    DocumentType = (PWTrDocType)(item.Type == PackageItemType.Reference ? 1 : 0),
                    DisplayValues = PWTrDocumentAttribute.CollectItemAttributes(attributeTemplates, item.Attributes),
                    IsForwarded = m_isTemplate
                })
                .ToArray();
        }

        public override IEnumerable<PWTrRecipient> Recipients
        {
            get
            {
                // Flattens additional reviews from every response of every item, treating a null
                // review list as empty.
                IEnumerable<AdditionalReviewsInfo> additionalReviews = m_package.Items.SelectMany(i => i.Responses.SelectMany(r => r.AdditionalReviews ?? Array.Empty<AdditionalReviewsInfo>()));

                // Ids of AdditionalReviews, which are still requested
                IEnumerable<Guid> activeAdditionalReviewers = additionalReviews.Where(r => !r.IsDeleted).Select(r => r.RecipientId).Distinct();

                // Keeps standard recipients, delegates and recipients with a still-active
                // additional review. The result is deferred, so filtering and conversion rerun
                // each time it is enumerated.
                return m_package.Recipients
                    .Where(r => r.IsStandartRecipient || r.IsDelegate || activeAdditionalReviewers.Contains(r.Id))
                    .Select(x => CreatePackageRecipient(x, activeAdditionalReviewers, m_package.CurrentUserAcknowledgeStatus));
            }
        }

        /// <summary>
        /// For the current user's own, non-delegated entry, the acknowledgement date and
        /// requirement come from the package-level status instead of the recipient record. Emails
        /// are compared ignoring case. A rejection date wins over acknowledgement: a recipient with
        /// both gets Rejected. Otherwise the status is Acknowledged only when a date is present.
        /// </summary>
        private PWTrRecipient CreatePackageRecipient(IncomingRecipientInfo recipientInfo, IEnumerable<Guid> activeAdditionalReviewers, IncomingFeedbackStatus currentUserAcknowledgeStatus)
        {
            var acknowledgedOn = recipientInfo.AcknowledgedDate;
            var needsToAcknowledge = recipientInfo.IsAcknowledgeRequired;
            var ackStatus = PWAckStatus.None;

            if (recipientInfo.PersonEmail.Equals(CurrentUserEmail, StringComparison.InvariantCultureIgnoreCase))
            {
                if (recipientInfo.DelegatedToId == null)
                {
                    // The recipient is current user (not delegate)
                    acknowledgedOn = currentUserAcknowledgeStatus.CompletedDate;
                    needsToAcknowledge = currentUserAcknowledgeStatus.IsRequired;
                }
            }

            if (recipientInfo.RejectedDate != null)
            {
                ackStatus = PWAckStatus.Rejected;
            }
            else
            {
                ackStatus = acknowledgedOn != null ? PWAckStatus.Acknowledged : PWAckStatus.None;
            }

            // IsAdvisory is true only if the recipient is flagged advisory and also has an active
            // additional review. Uri is always null for incoming recipients.
            return new PWTrRecipient
            {
                Id = recipientInfo.Id,
                Uri = null,
                NeedsToAcknowledge = needsToAcknowledge,
                NeedsToRespond = recipientInfo.IsResponseRequired,
                IsAdvisory = recipientInfo.IsAdvisoryRecipient && activeAdditionalReviewers.Contains(recipientInfo.Id),
                IsDelegate = recipientInfo.IsDelegate,
                IsStandardRecipient = recipientInfo.IsStandartRecipient,
                Comment = recipientInfo.Comment,
                AckStatus = ackStatus,
                AcknowledgedOn = acknowledgedOn,
                HasResponded = recipientInfo.RespondedDate != null,
                Person = new PWTrExternalPerson(recipientInfo),
                DelegatedToId = recipientInfo.DelegatedToId
            };
        }

        public override Guid? CoverLetterTemplateId => null;

        public override BTSTypes.File CoverLetter => FileFromFileInfo(m_package.CoverLetterFile);

        public override BTSTypes.File PackageFile => null;

        public override PWTrExternalPerson CreatedBy => null;

        public override DateTime CreatedDate => DateTime.MinValue;

        public override PWTrExternalPerson LastModifiedBy => null;

        public override DateTime LastModifiedDate => DateTime.MinValue;

        public override PWScheduleEntry IssueDueDate => null;

        public override IEnumerable<PWDocResponse> Responses
        {
            get
            {
                // ToDictionary throws if two possible responses or two recipients share an id.
                // Both maps are rebuilt on every read.
                Dictionary<Guid, string> possibleResponseNames = m_package.PossibleResponses
                    .ToDictionary(r => r.Id, r => r.Name);

                Dictionary<Guid, IncomingRecipientInfo> recipients = m_package.Recipients
                    .ToDictionary(h => h.Id, h => h);

                return m_package.Items
                    .SelectMany(i => PWDocResponse.ConvertIncomingResponses(i, recipients, possibleResponseNames));
            }
        }

        public override PWTransmittalViewData ViewData =>
            PWTransmittalViewData.CollectViewDataColumns(m_package.PackageItemAttributeTemplates.OrderBy(c => c.SequenceNumber));

        public override string DxmFileName => null;

        public override Guid DxmRowId => Guid.Empty;

        public override string NotValidDxMatrixRowName => null;

        public override bool IsDxMatrixChanged => false;

        public override bool IsNewDxMatrixRowIdentical => true;

        /// <summary>
        /// Counts only the forwarded packages whose issue status HasBeenIssued accepts.
        /// </summary>
        public override int ForwardedPackagesCount =>
            m_package.ForwardedPackages.Count(fp => ProjectInfoTranslator.HasBeenIssued(fp.IssueStatus));

        public override Guid? RelatedPackageId => null;

        public override bool IsConfidential => m_package.IsConfidential;

        public override bool IsInternal => m_package.IsInternal;

        /// <summary>
        /// Looks for an attribute whose name matches exactly, case included. Returns null when the
        /// attribute is absent or its value does not parse as a Guid.
        /// </summary>
        public override Guid? LastImportLocation
        {
            get
            {
                const string PWImportLocation = "PW_IMPORT_LOCATION";
                var locationAttribute = m_package.Attributes.FirstOrDefault(x => x.Name.Equals(PWImportLocation, StringComparison.Ordinal));
                if (locationAttribute != null && Guid.TryParse(locationAttribute.Value, out var result))
                {
                    return result;
                }

                return null;
            }
        }

        public override int PackageVersion => m_package.PackageVersion;

        public override string VersionCode => m_package.VersionCode;

        /// <summary>
        /// Always sets the template flag. Only when the package has item attribute templates does
        /// it replace the caller's array with those templates in SequenceNumber order and call the
        /// base MarkAsTemplate with the package id. Otherwise the caller's array is left unchanged.
        /// </summary>
        public void MarkAsTemplate(ref TransmittalPWAttribute[] projectAttributeSet)
        {
            m_isTemplate = true;
            if (m_package.PackageItemAttributeTemplates != null)
            {
                projectAttributeSet = m_package.PackageItemAttributeTemplates.OrderBy(x => x.SequenceNumber)
                    .Select(TransmittalPWAttribute.CreateAttribute).ToArray();

                MarkAsTemplate(m_package.Id);
            }
        }
    }
}
