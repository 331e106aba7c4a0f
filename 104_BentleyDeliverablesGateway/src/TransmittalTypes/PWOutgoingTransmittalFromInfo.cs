/*
 * Wraps an already-issued outgoing package record and presents it through the
 * PWOutgoingTransmittal members. Most getters read the wrapped package again on every access,
 * while review, creation and modification members return fixed values. The three rejection members
 * share one lookup of the earliest-rejecting recipient, which is computed on first use and then
 * cached. Due dates are built by the base ScheduleFrom, with the isNewVersion flag choosing
 * between stored schedule settings and a plain concrete date. Folder and document export both
 * depend on a map from folder Guids to integer ids, built from the package's folder list.
 */
using OutgoingRecipientInfo = BTSTypes.Operation.GetDraft.OutgoingRecipientInfo;
using System;
using System.Collections.Generic;
using System.Linq;
using BRIRIBEX.Model.Enum;
using BTSTypes.Operation.GetIncomingPackage;
using BTSTypes.Operation.GetOutgoingPackage;
using Bentley.Deliverables.Gateway.Helpers;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    internal class PWOutgoingTransmittalFromInfo : PWOutgoingTransmittal
    {
        /// <summary>
        /// Source for almost every property below; getters read it on each call, so any change to
        /// the package object shows up in later reads.
        /// </summary>
        private readonly OutgoingPackageInfo m_package;

        /// <summary>
        /// Cached result of EnsureRejectedBy; it stays null when no recipient has rejected.
        /// </summary>
        private OutgoingRecipientInfo m_rejectedBy;

        /// <summary>
        /// Separate flag because null is a valid cached answer, so a null check on m_rejectedBy
        /// alone could not tell "not looked up" from "nobody rejected".
        /// </summary>
        private bool m_isRejectedByInitialized;

        /// <summary>
        /// Controls whether the acknowledgement and response due dates honour the package's stored
        /// active type and days-after-issue values.
        /// </summary>
        private readonly bool m_isNewVersion;

        public PWOutgoingTransmittalFromInfo(string bcKey, OutgoingPackageInfo package, string currentUserEmail, bool isNewVersion) : base(bcKey, currentUserEmail)
        {
            m_package = package;
            m_isNewVersion = isNewVersion;
            // Records the DX matrix row id in a base-class field, falling back to Guid.Empty
            // rather than null when either the package or its row is missing.
            m_dxmRowId = (m_package != null && m_package.DxMatrixRow != null) ? (Guid?)m_package.DxMatrixRow.Id : Guid.Empty;
        }

        public override Guid? Id
        {
            get
            {
                return m_package.Id;
            }
        }

        public override string Code
        {
            get
            {
                return m_package.Code;
            }
        }

        public override string Subject
        {
            get
            {
                return m_package.Name;
            }
        }

        public override string Comment
        {
            get
            {
                return m_package.Comment;
            }
        }

        public override string Classification
        {
            get
            {
                return m_package.ClassificationLabel;
            }
        }

        public override DraftIssuingStates DraftIssuingState
        {
            get
            {
                return DraftIssuingStates.None;
            }
        }

        public override PWTrExternalPerson IssuedBy
        {
            get
            {
                return PWTrExternalPerson.Create(m_package.IssuedBy);
            }
        }

        public override DateTime? IssuedDate
        {
            get
            {
                return m_package.IssuedDate;
            }
        }

        public override PWScheduleEntry AcknowledgementDueDate
        {
            get
            {
                // For a new version with a stored type, the stored type, date, reminder count and
                // days-after-issue pass through unchanged. Otherwise the stored date is treated as
                // a concrete date with 0 days after issue; for example, an old version with a
                // 5-day reminder gives (ConcreteDate, date, 5, 0). Passing ConcreteDate keeps
                // ScheduleFrom from returning null on this path.
                if (m_isNewVersion && m_package.AcknowledgeDueActiveType != null)
                {
                    return ScheduleFrom(m_package.AcknowledgeDueActiveType, m_package.AcknowledgeDueDate, m_package.AcknowledgeDueReminderDaysCount, m_package.AcknowledgeDueDaysAfterIssue);
                }

                return ScheduleFrom(ActiveDueDateType.ConcreteDate, m_package.AcknowledgeDueDate, m_package.AcknowledgeDueReminderDaysCount, 0);
            }
        }


        public override PWScheduleEntry ResponseDueDate
        {
            get
            {
                // Follows the same rule as AcknowledgementDueDate, using the response fields of
                // the package.
                if (m_isNewVersion && m_package.ResponseDueActiveType != null)
                {
                    return ScheduleFrom(m_package.ResponseDueActiveType, m_package.ResponseDueDate, m_package.ResponseDueReminderDaysCount, m_package.ResponseDueDaysAfterIssue);
                }

                return ScheduleFrom(ActiveDueDateType.ConcreteDate, m_package.ResponseDueDate, m_package.ResponseDueReminderDaysCount, 0);
            }
        }

        /// <summary>
        /// Review data is not taken from the package, so Reviewer, SenderForReview and
        /// ReviewComment all return null.
        /// </summary>
        public override Guid? Reviewer
        {
            get
            {
                return null;
            }
        }

        public override Guid? SenderForReview
        {
            get
            {
                return null;
            }
        }

        public override string ReviewComment
        {
            get
            {
                return null;
            }
        }

        public override string RecallReason
        {
            get
            {
                return m_package.RecallReason;
            }
        }

        public override DateTime? RecalledDate
        {
            get
            {
                return m_package.RecalledDate;
            }
        }

        public override PWTrExternalPerson RecalledBy
        {
            get
            {
                return PWTrExternalPerson.Create(m_package.RecalledBy);
            }
        }

        /// <summary>
        /// Picks the recipient with the lowest RejectedDate among those that have one. When dates
        /// tie, the first tied recipient in list order wins, because orderby is a stable sort. The
        /// query runs only on the first call, and every later call returns the cached recipient or
        /// the cached null.
        /// </summary>
        private OutgoingRecipientInfo EnsureRejectedBy()
        {
            if (m_isRejectedByInitialized) return m_rejectedBy;
            m_rejectedBy = (from r in m_package.Recipients
                            where r.RejectedDate != null
                            orderby r.RejectedDate.Value
                            select r).FirstOrDefault();
            m_isRejectedByInitialized = true;
            return m_rejectedBy;
        }

        public override string RejectReason
        {
            get
            {
                var rejectedBy = EnsureRejectedBy();
                // Gives null when nobody rejected, matching RejectedDate and RejectedBy, which use
                // the same cached recipient.
                return rejectedBy != null ? rejectedBy.RejectReason : null;
            }
        }

        public override DateTime? RejectedDate
        {
            get
            {
                var rejectedBy = EnsureRejectedBy();
                return rejectedBy != null ? rejectedBy.RejectedDate : null;
            }
        }

        public override PWTrExternalPerson RejectedBy
        {
            get
            {
                var rejectedBy = EnsureRejectedBy();
                // Builds the person through the constructor that takes a recipient, whereas
                // IssuedBy and RecalledBy go through PWTrExternalPerson.Create.
                return rejectedBy != null ? new PWTrExternalPerson(rejectedBy) : null;
            }
        }

        public override IEnumerable<PWRelatedVersion> RelatedVersions
        {
            get
            {
                // Gives null rather than an empty sequence when the package has no related-version
                // list.
                if (m_package.RelatedVersionedPackages != null)
                    return ConvertRelatedVersionInfo(m_package.RelatedVersionedPackages);
                return null;
            }
        }

        public override TransmittalStatuses TransmittalStatus
        {
            get
            {
                // The rejection test is passed as a lambda, so the scan over recipients happens
                // only if GetTrStatus invokes it.
                return GetTrStatus(
                    m_package.IssuedDate,
                    m_package.IssueStatus,
                    m_package.RecalledDate,
                    () => m_package.Recipients.Any(x => x.RejectedDate.HasValue));
            }
        }

        /// <summary>
        /// Lazily built purpose, created from the package on first access to Purpose and reused
        /// afterwards.
        /// </summary>
        private TransmittalPurpose m_purpose;

        public override TransmittalPurpose Purpose
        {
            get
            {
                if (m_purpose == null)
                {
                    m_purpose = new TransmittalPurpose(m_package);
                }               

                return m_purpose;
            }
        }

        /// <summary>
        /// Copies each outgoing folder into the incoming-package FolderInfo type so the
        /// GetFolderHierarchy overload taking that type can assign integer ids keyed by folder
        /// Guid. The Select is lazy and is enumerated by that overload.
        /// </summary>
        private Dictionary<Guid, int> GetFolderHierarchy()
        {
            IEnumerable<BTSTypes.Operation.GetIncomingPackage.FolderInfo> folders =
                m_package.Folders.Select(f => new BTSTypes.Operation.GetIncomingPackage.FolderInfo
                {
                    Id = f.Id,
                    Name = f.Name,
                    Type = f.Type,
                    ParentFolderId = f.ParentFolderId,
                });

            return GetFolderHierarchy(folders);
        }

        public override PWTrFolder[] GetPackageFolders()
        {
            // An empty folder list is rejected with ArgumentException before any id mapping is
            // attempted.
            if (!m_package.Folders.Any())
            {
                throw new ArgumentException("folders list is empty");
            }

            // Each folder's own Guid and any parent Guid must be keys in this map; a missing key
            // makes the dictionary indexer throw KeyNotFoundException.
            var folderGuidToId = GetFolderHierarchy();

            // Root folders, which have no ParentFolderId, get ParentId -1, and Uri carries the
            // folder Guid as a string.
            return m_package.Folders.Select(x => new PWTrFolder
            {
                Name = x.Name,
                Id = folderGuidToId[x.Id],
                ParentId = x.ParentFolderId.HasValue ? folderGuidToId[x.ParentFolderId.Value] : -1,
                Uri = x.Id.ToString()
            }).ToArray();
        }

        public override PWTrDocument[] GetPackageDocuments()
        {
            // Ordered by SequenceNumber so attribute values line up with the view columns from
            // ViewData. The OrderBy is lazy and sorts again each time it is enumerated.
            var attributeTemplates = m_package.PackageItemAttributeTemplates.OrderBy(c => c.SequenceNumber);

            var folderGuidToId = GetFolderHierarchy();

            Func<ICollection<BTSTypes.Operation.GetDraft.ItemInfo>, IEnumerable<PWTrDocument>> projectToPWTrDoc = delegate(ICollection<BTSTypes.Operation.GetDraft.ItemInfo> items)
            {
                // Items flagged IsDeleted are dropped. An OriginFileRevision of -1 means the
                // sequence is read from the file bindings; any other value is used directly, so
                // revision 3 gives PwSequenceNo 3. Document items become Regular and every other
                // item type becomes Reference. FolderId uses the same Guid-to-id map as
                // GetPackageFolders, so an item whose folder is not in the map throws.
                return items.Where(i => !i.IsDeleted).Select(item => new PWTrDocument
                {
                    PwItemId = PWHelper.GetPWDocId(item.ExternalId, item.File.Bindings),
                    PwSequenceNo = item.OriginFileRevision == -1 ? PWHelper.GetPWDocSequence(item.File.Bindings) : item.OriginFileRevision,
                    Id = item.Id,
                    Name = item.Name,
                    FileId = item.File.Id,
                    FileName = item.File.Name,
                    FileUri = item.File.Url,
                    FolderId = folderGuidToId[item.FolderId],
                    DocumentType = item.Type == PackageItemType.Document ? PWTrDocType.Regular : PWTrDocType.Reference,
                    DisplayValues = PWTrDocumentAttribute.CollectItemAttributes(attributeTemplates, item.Attributes),
                    ChangedState = ChangedDocumentState.Unknown,
                });
            };

            var resultList = new List<PWTrDocument>();
            resultList.AddRange(projectToPWTrDoc(m_package.Items));
            return resultList.ToArray();
        }

        public override IEnumerable<PWTrRecipient> Recipients
        {
            get
            {
                // Recipients are converted lazily on each enumeration; the property returns null
                // when the package has no recipient list.
                if (m_package.Recipients != null)
                    return m_package.Recipients.Select(x => new PWTrRecipient(x));
                return null;
            }
        }

        public override Guid? CoverLetterTemplateId
        {
            get
            {
                return m_package.CoverLetterTemplateId;
            }
        }

        public override BTSTypes.File CoverLetter
        {
            get
            {
                return PWTransmittal.FileFromFileInfo(m_package.CoverLetterFile);
            }
        }

        public override BTSTypes.File PackageFile
        {
            get
            {
                // PackageFile is taken from the package's responses file, not from a separate
                // package file.
                return PWTransmittal.FileFromFileInfo(m_package.ResponsesFile);
            }
        }

        public override PWTrExternalPerson CreatedBy
        {
            get
            {
                // Creation and modification details are not available from this source: the people
                // are null and the dates are DateTime.MinValue.
                return null;
            }
        }

        public override DateTime CreatedDate
        {
            get
            {
                return DateTime.MinValue;
            }
        }

        public override PWTrExternalPerson LastModifiedBy
        {
            get
            {
                return null;
            }
        }

        public override DateTime LastModifiedDate
        {
            get
            {
                return DateTime.MinValue;
            }
        }

        public override PWScheduleEntry IssueDueDate
        {
            get
            {
                // The issue due date is always a concrete date with no days-after-issue value; a
                // missing reminder count becomes -1 in ScheduleFrom.
                return ScheduleFrom(ActiveDueDateType.ConcreteDate, m_package.IssueDueDate, m_package.IssueDueReminderDaysCount, null);
            }
        }

        public override IEnumerable<PWDocResponse> Responses
        {
            get
            {
                // ToDictionary throws ArgumentException if two possible responses, or two
                // recipients below, share an Id.
                Dictionary<Guid, string> possibleResponseNames =
                    m_package.PossibleResponses.ToDictionary(r => r.Id, r => r.Name);
                IDictionary<Guid, OutgoingRecipientInfo> recipientMap =
                    m_package.Recipients != null
                        ? m_package.Recipients.ToDictionary(r => r.Id, r => r)
                        : new Dictionary<Guid, OutgoingRecipientInfo>();

                // The two lookup maps are built when this getter is read, but item responses are
                // converted only when the returned sequence is enumerated.
                return m_package.Items.SelectMany(item => PWDocResponse.ConvertItemResponses(recipientMap, possibleResponseNames, item));
            }
        }

        public override PWTransmittalViewData ViewData
        {
            get
            {
                // Uses the same SequenceNumber ordering as GetPackageDocuments, so columns and
                // document values stay aligned.
                var orderedAttributeTemplates = m_package.PackageItemAttributeTemplates.OrderBy(c => c.SequenceNumber);
                return PWTransmittalViewData.CollectViewDataColumns(orderedAttributeTemplates);
            }
        }

        public override string DxmFileName
        {
            get
            {
                // Returns an empty string when there is no DX matrix row or its file name is null;
                // when a row exists, its Matrix and File are dereferenced without checks.
                return (m_package.DxMatrixRow != null && m_package.DxMatrixRow.Matrix.File.Name != null)
                    ? m_package.DxMatrixRow.Matrix.File.Name 
                    : string.Empty;
            }
        }

        public override bool IsNewDxMatrixRowIdentical
        {
            get
            {
                // Fixed values for this source: the new DX row always counts as identical, there
                // are no forwarded packages, there is no related package, and the transmittal is
                // always internal.
                return true;
            }
        }

        public override int ForwardedPackagesCount
        {
            get
            {
                return 0;
            }
        }

        public override Guid? RelatedPackageId
        {
            get
            {
                return null;
            }
        }

        public override bool IsConfidential
        {
            get
            {
                return m_package.IsConfidential;
            }
        }

        public override bool IsInternal
        {
            get
            {
                return true;
            }
        }

        public override Guid? LastImportLocation
        {
            get
            {
                // Matches the attribute name exactly and case-sensitively. It returns null when
                // the attribute is missing or its value does not parse as a Guid.
                var importLocation = m_package.Attributes.FirstOrDefault(x => x.Name.Equals("PW_IMPORT_LOCATION", StringComparison.Ordinal));
                if (importLocation != null && Guid.TryParse(importLocation.Value, out var importLocationId))
                {
                    return importLocationId;
                }

                return null;
            }
        }

        public override int PackageVersion
        {
            get
            {
                return m_package.PackageVersion;
            }
        }

        public override string VersionCode
        {
            get
            {
                return m_package.VersionCode;
            }
        }
    }
}
