/*
 * Presents an outgoing package returned by the service as a read-only outgoing transmittal, mostly
 * by reading each property straight from the wrapped OutgoingPackageInfo. Values the package does
 * not carry, such as reviewer, creator and modification data, come back as fixed null, zero or
 * DateTime.MinValue results, and the draft state is always None. Due dates are turned into
 * schedule entries, and relative schedules are kept only for new-version packages. The earliest
 * rejecting recipient is found once and cached for the three reject properties. Folders and
 * documents share a map that turns folder GUIDs into integer ids.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using BTSTypes.Operation.GetOutgoingPackage;
    using ProjectWise.Deliverables.Management.Client.Managed.Helpers;

    internal class PWOutgoingTransmittalFromInfo : PWOutgoingTransmittal
    {
        /// <summary>
        /// Nearly every member dereferences this package without a null check, so only the
        /// constructor tolerates a null package.
        /// </summary>
        private readonly OutgoingPackageInfo m_package;
        /// <summary>
        /// Cached earliest rejecting recipient; the separate flag is needed because null is also a
        /// valid cached result when nobody rejected.
        /// </summary>
        private OutgoingRecipientInfo m_rejectedBy;
        private bool m_isRejectedByInitialized;
        /// <summary>
        /// Decides whether acknowledgement and response dates may keep the package's own due-date
        /// type.
        /// </summary>
        private readonly bool m_isNewVersion;
        /// <summary>
        /// Built lazily on the first read of Purpose.
        /// </summary>
        private TransmittalPurpose m_purpose;

        public PWOutgoingTransmittalFromInfo(string bcKey, OutgoingPackageInfo package, string currentUserEmail, bool isNewVersion)
            : base(bcKey, currentUserEmail)
        {
            this.m_package = package;
            this.m_isNewVersion = isNewVersion;
            // m_dxmRowId is a base-class field; it falls back to Guid.Empty when there is no
            // package or no matrix row.
            this.m_dxmRowId = this.m_package != null && this.m_package.DxMatrixRow != null ? this.m_package.DxMatrixRow.Id : Guid.Empty;
        }

        public override Guid? Id { get { return this.m_package.Id; } }

        public override string Code { get { return this.m_package.Code; } }

        public override string Subject { get { return this.m_package.Name; } }

        public override string Comment { get { return this.m_package.Comment; } }

        public override string Classification { get { return this.m_package.ClassificationLabel; } }

        public override DraftIssuingStates DraftIssuingState { get { return DraftIssuingStates.None; } }

        public override PWTrExternalPerson IssuedBy { get { return PWTrExternalPerson.Create(this.m_package.IssuedBy); } }

        public override DateTime? IssuedDate { get { return this.m_package.IssuedDate; } }

        public override PWScheduleEntry AcknowledgementDueDate
        {
            get
            {
                // Only a new-version package with a stored due type keeps that type and its
                // days-after-issue value; otherwise the date is treated as a fixed specified date
                // with 0 days after issue, so an old-version package always gets SpecifiedDate
                // even if a type is stored.
                if (this.m_isNewVersion && this.m_package.AcknowledgeDueActiveType.HasValue)
                    return PWPackageBase.ScheduleFrom(this.m_package.AcknowledgeDueActiveType, this.m_package.AcknowledgeDueDate,
                        this.m_package.AcknowledgeDueReminderDaysCount, this.m_package.AcknowledgeDueDaysAfterIssue);
                return PWPackageBase.ScheduleFrom(BRIRIBEX.Model.Enum.ActiveDueDateType.SpecifiedDate, this.m_package.AcknowledgeDueDate, this.m_package.AcknowledgeDueReminderDaysCount, 0);
            }
        }

        public override PWScheduleEntry ResponseDueDate
        {
            get
            {
                // Same rule as AcknowledgementDueDate, applied to the response fields.
                if (this.m_isNewVersion && this.m_package.ResponseDueActiveType.HasValue)
                    return PWPackageBase.ScheduleFrom(this.m_package.ResponseDueActiveType, this.m_package.ResponseDueDate,
                        this.m_package.ResponseDueReminderDaysCount, this.m_package.ResponseDueDaysAfterIssue);
                return PWPackageBase.ScheduleFrom(BRIRIBEX.Model.Enum.ActiveDueDateType.SpecifiedDate, this.m_package.ResponseDueDate, this.m_package.ResponseDueReminderDaysCount, 0);
            }
        }

        /// <summary>
        /// Review data does not apply to this package, so these three properties are always null.
        /// </summary>
        public override Guid? Reviewer { get { return null; } }

        public override Guid? SenderForReview { get { return null; } }

        public override string ReviewComment { get { return null; } }

        public override string RecallReason { get { return this.m_package.RecallReason; } }

        public override DateTime? RecalledDate { get { return this.m_package.RecalledDate; } }

        public override PWTrExternalPerson RecalledBy { get { return PWTrExternalPerson.Create(this.m_package.RecalledBy); } }

        /// <summary>
        /// Picks the recipient with the earliest RejectedDate and skips those never rejected, e.g.
        /// rejections on the 5th and the 3rd give the recipient of the 3rd; on equal dates the one
        /// listed first wins because OrderBy keeps input order. The result is computed once and
        /// shared by RejectReason, RejectedDate and RejectedBy, so later changes to Recipients are
        /// not seen.
        /// </summary>
        private OutgoingRecipientInfo EnsureRejectedBy()
        {
            if (this.m_isRejectedByInitialized)
                return this.m_rejectedBy;
            this.m_rejectedBy =
                this.m_package.Recipients.Where(r => r.RejectedDate != null)
                              .OrderBy(r => r.RejectedDate.Value)
                              .FirstOrDefault();
            this.m_isRejectedByInitialized = true;
            return this.m_rejectedBy;
        }

        public override string RejectReason
        {
            get
            {
                var rejectedBy = this.EnsureRejectedBy();
                return rejectedBy != null ? rejectedBy.RejectReason : null;
            }
        }

        public override DateTime? RejectedDate
        {
            get
            {
                var rejectedBy = this.EnsureRejectedBy();
                return rejectedBy != null ? rejectedBy.RejectedDate : null;
            }
        }

        public override PWTrExternalPerson RejectedBy
        {
            get
            {
                var rejectedBy = this.EnsureRejectedBy();
                return rejectedBy != null ? new PWTrExternalPerson(rejectedBy) : null;
            }
        }

        /// <summary>
        /// Null, not an empty sequence, when the package has no related version list.
        /// </summary>
        public override IEnumerable<PWRelatedVersion> RelatedVersions { get { return this.m_package.RelatedVersionedPackages != null ? ConvertRelatedVersionInfo(this.m_package.RelatedVersionedPackages) : null; } }

        public override TransmittalStatuses TransmittalStatus
        {
            get
            {
                // The rejection check is passed as a delegate, so recipients are scanned only if
                // GetTrStatus invokes it.
                return GetTrStatus(
                    this.m_package.IssuedDate,
                    this.m_package.IssueStatus,
                    this.m_package.RecalledDate,
                    () => this.m_package.Recipients.Any(x => x.RejectedDate.HasValue));
            }
        }

        public override TransmittalPurpose Purpose
        {
            // The null-coalescing assignment creates the purpose on first access and returns that
            // same instance afterwards.
            get { return m_purpose ?? (m_purpose = new TransmittalPurpose(m_package)); }
        }

        /// <summary>
        /// Copies the outgoing folder records into the incoming FolderInfo shape so the overload
        /// taking FolderInfo items can build the GUID-to-integer-id map.
        /// </summary>
        private Dictionary<Guid, int> GetFolderHierarchy()
        {
            var folders = m_package.Folders.Select(f => new BTSTypes.Operation.GetIncomingPackage.FolderInfo { Id = f.Id, Name = f.Name, Type = f.Type, ParentFolderId = f.ParentFolderId });
            return GetFolderHierarchy(folders);
        }

        public override PWTrFolder[] GetPackageFolders()
        {
            // An empty folder list is rejected with ArgumentException before the map is built.
            if (!m_package.Folders.Any())
                throw new ArgumentException("folders");

            var folderGuidToId = GetFolderHierarchy();

            // A folder without a parent gets ParentId -1 to mark a root; every folder and parent
            // GUID must be in the map, or the indexer throws KeyNotFoundException.
            return
                (from x in m_package.Folders select
                     new PWTrFolder
                     {
                         Name = x.Name,
                         Id = folderGuidToId[x.Id],
                         ParentId = x.ParentFolderId.HasValue ? folderGuidToId[x.ParentFolderId.Value] : -1,
                         Uri = x.Id.ToString()
                     }).ToArray();
        }

        public override PWTrDocument[] GetPackageDocuments()
        {
            // Ordered by SequenceNumber so document display values follow the template sequence.
            var attributeTemplates = m_package.PackageItemAttributeTemplates.OrderBy(c => c.SequenceNumber);
            var folderGuidToId = GetFolderHierarchy();

            // An item's sequence number is its OriginFileRevision unless that is -1, in which case
            // it is read from the file bindings. Only engineering-file items become Edoc; every
            // other type is NonEdoc. Each item's FolderId must be in the folder map, or the lookup
            // throws.
            Func<ICollection<ItemInfo>, IEnumerable<PWTrDocument>> selectPwDocs =
                items => items.Select(item =>
                    new PWTrDocument
                    {
                        PwItemId = PWHelper.GetPWDocId(item.ExternalId, item.File.Bindings),
                        PwSequenceNo = item.OriginFileRevision == -1 ? PWHelper.GetPWDocSequence(item.File.Bindings) : item.OriginFileRevision,
                        Id = item.Id,
                        Name = item.Name,
                        FileId = item.File.Id,
                        FileName = item.File.Name,
                        FileUri = item.File.Url,
                        FolderId = folderGuidToId[item.FolderId],
                        DocumentType = (item.Type == BRIRIBEX.Model.Enum.PackageItemType.EngineeringFile) ? PWTrDocType.Edoc : PWTrDocType.NonEdoc,
                        DisplayValues = PWTrDocumentAttribute.CollectItemAttributes(attributeTemplates, item.Attributes),
                        ChangedState = ChangedDocumentState.Unknown
                    });

            var docs = new List<PWTrDocument>();
            docs.AddRange(selectPwDocs(m_package.Items));
            return docs.ToArray();
        }

        public override IEnumerable<PWTrRecipient> Recipients
        {
            get
            {
                // Null rather than empty when there is no recipient list; because Select is
                // deferred, new recipient objects are created on each enumeration.
                return this.m_package.Recipients != null
                    ? this.m_package.Recipients.Select(x => new PWTrRecipient(x))
                    : null;
            }
        }

        public override Guid? CoverLetterTemplateId { get { return this.m_package.CoverLetterTemplateId; } }

        public override BTSTypes.File CoverLetter { get { return FileFromFileInfo(this.m_package.CoverLetterFile); } }

        public override BTSTypes.File PackageFile { get { return FileFromFileInfo(this.m_package.ResponsesFile); } }

        /// <summary>
        /// Creation and modification data are not carried by the package, so these return null and
        /// DateTime.MinValue.
        /// </summary>
        public override PWTrExternalPerson CreatedBy { get { return null; } }

        public override DateTime CreatedDate { get { return DateTime.MinValue; } }

        public override PWTrExternalPerson LastModifiedBy { get { return null; } }

        public override DateTime LastModifiedDate { get { return DateTime.MinValue; } }

        public override PWScheduleEntry IssueDueDate
        {
            get
            {
                // The issue due date is always a specified date, with null passed for days after
                // issue.
                return PWPackageBase.ScheduleFrom(BRIRIBEX.Model.Enum.ActiveDueDateType.SpecifiedDate, this.m_package.IssueDueDate,
                        this.m_package.IssueDueReminderDaysCount, null);
            }
        }

        public override IEnumerable<PWDocResponse> Responses
        {
            get
            {
                // Maps response ids to names; duplicate ids here, or duplicate recipient ids
                // below, make ToDictionary throw ArgumentException.
                var possibleResponseNames = this.m_package.PossibleResponses.ToDictionary(r => r.Id, r => r.Name);
                // A missing recipient list becomes an empty map so item responses can still be
                // converted.
                var recipientMap = this.m_package.Recipients != null ? this.m_package.Recipients.ToDictionary(r => r.Id, r => r) : new Dictionary<Guid, OutgoingRecipientInfo>();

                // Both dictionaries are built eagerly, but the per-item conversion runs only when
                // the result is enumerated.
                return
                    from doc in
                        this.m_package.Items.SelectMany(item => PWDocResponse.ConvertItemResponses(recipientMap, possibleResponseNames, item))
                    select doc;
            }
        }

        public override PWTransmittalViewData ViewData
        {
            get
            {
                var attributeTemplates = m_package.PackageItemAttributeTemplates.OrderBy(c => c.SequenceNumber);
                return PWTransmittalViewData.CollectViewDataColumns(attributeTemplates);
            }
        }

        public override string DxmFileName
        {
            get
            {
                // Returns an empty string, never null, when there is no matrix row or its file has
                // no name.
                return (this.m_package.DxMatrixRow == null || this.m_package.DxMatrixRow.Matrix.File.Name == null) ?
                        string.Empty : this.m_package.DxMatrixRow.Matrix.File.Name;
            }
        }

        /// <summary>
        /// These three return fixed values: the row counts as identical, nothing is forwarded and
        /// there is no related package.
        /// </summary>
        public override bool IsNewDxMatrixRowIdentical { get { return true; } }

        public override int ForwardedPackagesCount { get { return 0; } }

        public override Guid? RelatedPackageId { get { return null; } }

        public override bool IsConfidential
        {
            get { return this.m_package.IsConfidential; }
        }

        /// <summary>
        /// Always reported as internal.
        /// </summary>
        public override bool IsInternal { get { return true; } }

        public override Guid? LastImportLocation
        {
            get
            {
                // The attribute name is matched case-sensitively; a missing attribute or a value
                // that is not a GUID gives null.
                var attr = this.m_package.Attributes.FirstOrDefault(x => x.Name.Equals("PW_IMPORT_LOCATION"));
                Guid guid;
                return attr != null && Guid.TryParse(attr.Value, out guid) ? guid : (Guid?)null;
            }
        }

        public override int PackageVersion { get { return this.m_package.PackageVersion; } }

        public override string VersionCode { get { return this.m_package.VersionCode; } }
    }
}
