/*
 * Wraps an OutgoingPackage so it can be read through the PWTransmittal interface. Most properties
 * read the package directly, turning people, due dates, folders and items into PW types. Rejection
 * data is looked up once, from the earliest rejected recipient, and then cached. Before a package
 * is issued, the document list also includes ignored items stored as a JSON attribute, and it
 * flags forwarded items. The DX matrix row id starts from the package's row and is then changed
 * through ClearDxmRow and SetDxmRowId, which the DX matrix properties report back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Operation.GetIncomingPackage;
using Newtonsoft.Json;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
using File = BTSTypes.File;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWOutgoingTransmittal : PWTransmittal
    {
        /// <summary>
        /// Most members read this field without a null check. With the two-argument constructor it
        /// is null, and only members that don't touch it work: DxmRowId, the DX matrix flags and
        /// the constant-valued properties.
        /// </summary>
        private readonly OutgoingPackage m_package;
        /// <summary>
        /// Cached result of EnsureRejectedBy. Null is a valid cached value, meaning no recipient
        /// has rejected the package.
        /// </summary>
        private OutgoingPackageRecipient m_rejectedBy;
        /// <summary>
        /// A separate flag is needed because m_rejectedBy may legitimately stay null; testing that
        /// field alone would re-run the query on every call.
        /// </summary>
        private bool m_isRejectedByInitialized;

        /// <summary>
        /// The constructor sets this to Guid.Empty, never null, when there is no package or no DX
        /// matrix row. DxmRowId still maps null to Guid.Empty in case a subclass assigns null.
        /// </summary>
        protected Guid? m_dxmRowId;
        /// <summary>
        /// Only ClearDxmRow sets this; SetDxmRowId leaves it as it is.
        /// </summary>
        private bool m_isDxMatrixChanged;

        private string m_notValidDxMatrixRowName;

        /// <summary>
        /// Built the first time Purpose is read, then reused.
        /// </summary>
        private TransmittalPurpose m_purpose;

        public PWOutgoingTransmittal(string bcKey, OutgoingPackage package, string currentUserEmail)
            : base(bcKey, currentUserEmail)
        {
            m_package = package;
            // Seeds the row id from the package. Both a missing package and a missing row give
            // Guid.Empty rather than null.
            m_dxmRowId = m_package == null || m_package.DxMatrixRow == null ? Guid.Empty : m_package.DxMatrixRow.Id;
        }

        /// <summary>
        /// Passes a null package, so only the members that don't read m_package can be used.
        /// </summary>
        public PWOutgoingTransmittal(string bcKey, string currentUserEmail)
            : this(bcKey, null, currentUserEmail)
        {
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
            get { return m_package.ClassificationLabel; }
        }

        public override DraftIssuingStates DraftIssuingState
        {
            get { return GetDraftIssueState(m_package); }
        }

        public override PWTrExternalPerson IssuedBy
        {
            get { return PWTrExternalPerson.Create(m_package.IssuedBy, true); }
        }

        public override DateTime? IssuedDate
        {
            get { return m_package.IssuedDate; }
        }

        public override PWScheduleEntry AcknowledgementDueDate
        {
            get
            {
                return ScheduleFrom(m_package.AcknowledgeDueActiveType, m_package.AcknowledgeDueDate,
                    m_package.AcknowledgeDueReminderDaysCount, m_package.AcknowledgeDueDaysAfterIssue);
            }
        }

        public override PWScheduleEntry ResponseDueDate
        {
            get
            {
                return ScheduleFrom(m_package.ResponseDueActiveType, m_package.ResponseDueDate,
                    m_package.ResponseDueReminderDaysCount, m_package.ResponseDueDaysAfterIssue);
            }
        }

        public override Guid? Reviewer
        {
            get
            {
                return m_package.SentForReviewTo == null
                           ? (Guid?) null
                           : m_package.SentForReviewTo.Id;
            }
        }

        public override Guid? SenderForReview
        {
            get
            {
                return m_package.SentForReviewBy == null
                           ? (Guid?) null
                           : m_package.SentForReviewBy.Id;
            }
        }

        public override string ReviewComment
        {
            get { return m_package.ReviewComment; }
        }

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
            get { return PWTrExternalPerson.Create(m_package.RecalledBy, true); }
        }

        /// <summary>
        /// Finds the recipient with the earliest RejectedDate. For example, if one recipient
        /// rejected on the 5th and another on the 3rd, the one from the 3rd is chosen. OrderBy is
        /// stable, so a tie goes to the first in list order. No recipient rejected gives null.
        /// </summary>
        private OutgoingPackageRecipient EnsureRejectedBy()
        {
            if (m_isRejectedByInitialized)
                return m_rejectedBy;

            // Evaluated once per instance, so recipients changed later on the package are not seen
            // here. Unlike TransmittalStatus, this does not guard against a null
            // PackageRecipients.
            m_rejectedBy =
                m_package.PackageRecipients.Where(r => r.RejectedDate.HasValue)
                         .OrderBy(r => r.RejectedDate.Value)
                         .FirstOrDefault();

            m_isRejectedByInitialized = true;
            return m_rejectedBy;
        }

        public override string RejectReason
        {
            get
            {
                // RejectReason, RejectedDate and RejectedBy all read the same cached recipient, so
                // the three values always describe one rejection.
                OutgoingPackageRecipient recipient = EnsureRejectedBy();
                return recipient == null ? null : recipient.RejectReason;
            }
        }

        public override DateTime? RejectedDate
        {
            get
            {
                OutgoingPackageRecipient recipient = EnsureRejectedBy();
                return recipient == null ? (DateTime?) null : recipient.RejectedDate;
            }
        }

        public override PWTrExternalPerson RejectedBy
        {
            get
            {
                OutgoingPackageRecipient recipient = EnsureRejectedBy();
                return recipient == null ? null : new PWTrExternalPerson(recipient);
            }
        }

        /// <summary>
        /// Outgoing transmittals expose no related versions.
        /// </summary>
        public override IEnumerable<PWRelatedVersion> RelatedVersions
        {
            get { return null; }
        }

        public override TransmittalStatuses TransmittalStatus
        {
            get
            {
                // The rejected check is passed as a delegate, not a bool. It returns true when any
                // recipient has a RejectedDate, and it tolerates a null recipient list.
                return GetTrStatus(
                    m_package.IssuedDate,
                    m_package.IssueStatus,
                    m_package.RecalledDate,
                    () => m_package.PackageRecipients != null && m_package.PackageRecipients.Any(x => x.RejectedDate.HasValue));
            }
        }

        public override TransmittalPurpose Purpose
        {
            // Creates the purpose on first access and stores it, so later reads return the same
            // instance.
            get { return m_purpose ?? (m_purpose = new TransmittalPurpose(m_package)); }
        }

        /// <summary>
        /// Projects the package folders into FolderInfo records, with a null ParentFolderId for a
        /// root folder. It passes them to the base overload, which returns a map from folder Guid
        /// to an integer id.
        /// </summary>
        private Dictionary<Guid, int> GetFolderHierarchy()
        {
            var folderInfos = m_package.Folders.Select(
                f => new FolderInfo
                    {
                        Id = f.Id,
                        Name = f.Name,
                        Type = f.Type,
                        ParentFolderId = (f.ParentFolder == null) ? (Guid?) null : f.ParentFolder.Id
                    });

            return GetFolderHierarchy(folderInfos);
        }

        /// <summary>
        /// Throws ArgumentException when the package has no folders. Otherwise it maps each folder
        /// to an integer id, using -1 as the parent of a root folder. The folder Guid is kept as a
        /// string in Uri.
        /// </summary>
        public override PWTrFolder[] GetPackageFolders()
        {
            if (!m_package.Folders.Any())
                throw new ArgumentException("folders");

            Dictionary<Guid, int> folderGuidToId = GetFolderHierarchy();

            return m_package.Folders.Select(x => new PWTrFolder
                {
                    Name = x.Name,
                    Id = folderGuidToId[x.Id],
                    ParentId = (x.ParentFolder == null) ? -1 : folderGuidToId[x.ParentFolder.Id],
                    Uri = x.Id.ToString()
                }).ToArray();
        }

        public override PWTrDocument[] GetPackageDocuments()
        {
            // Sorted lazily, so each enumeration inside CollectItemAttributes re-applies the
            // SequenceNumber order.
            IOrderedEnumerable<OutgoingPackageItemAttributeTemplate> attributeTemplates =
                   m_package.PackageItemAttributeTemplates.OrderBy(c => c.SequenceNumber);

            Dictionary<Guid, int> folderGuidToId = GetFolderHierarchy();

            // Shared conversion for regular and ignored items. It is lazy, so documents are built
            // only when the result is enumerated.
            Func<OutgoingPackageItem[], IEnumerable<PWTrDocument>> convert = items => items
                .Select(
                    item => new PWTrDocument
                                  {
                                      PwItemId = item.ExternalId.GetPWDocId(item.File.Bindings),
                                      PwSequenceNo =
                                          (item.OriginFile != null) && (-1 != item.OriginFile.Revision.GetPWDocSequence()) ?
                                          item.OriginFile.Revision.GetPWDocSequence() : item.File.Bindings.GetPWDocSequence(),
                                      Id = item.Id,
                                      Name = item.Name,
                                      FileId = item.File.Id,
                                      FileName = item.File.Name,
                                      FileUri = item.File.Url,
                                      FolderId = folderGuidToId[item.Folder.Id],
                                      DocumentType = item.Type == PackageItemType.PackageDocument
                                                        ? PWTrDocType.Standard
                                                        : PWTrDocType.PackageAttachment,
                                      DisplayValues =
                                          PWTrDocumentAttribute.CollectItemAttributes(attributeTemplates,
                                                                                      item.Attributes)
                                  });


            var documents = new List<PWTrDocument>();
            // AddRange enumerates the lazy conversion here, so the package items come first in the
            // result.
            documents.AddRange(convert(m_package.Items));

            // Ignored and forwarded items are read only while IssuedDate is unset. Issued packages
            // return just their items.
            if (!m_package.IssuedDate.HasValue) // check for ignored items not-yet-issued transmittals
            {
                OutgoingPackageAttribute ignoredItemsAttr =
                    m_package.Attributes.FirstOrDefault(
                        x => x.Name == IGNORED_ITEMS_ATTRIBUTE_NAME && x.DataType == AttributeDataType.Json);

                if (ignoredItemsAttr != null)
                {
                    // Deserialized items arrive without a Name or OriginFile. The loop fills both
                    // from File so that the conversion above gets a name and takes its sequence
                    // number from the file's revision.
                    var ignoredItems = JsonConvert.DeserializeObject<OutgoingPackageItem[]>(ignoredItemsAttr.Value);

                    // these should be initialized to display correct PW item url
                    foreach (var ignoredItem in ignoredItems)
                    {
                        ignoredItem.Name = ignoredItem.File.Name;
                        ignoredItem.OriginFile = new File {Url = ignoredItem.File.Url, SourceType = FileSourceType.ProjectWiseExternal, Revision = ignoredItem.File.Revision};
                    }

                    // Materialized first so that setting DocumentType changes the very objects
                    // added to documents. Re-enumerating the lazy query would build new documents
                    // still typed Standard or PackageAttachment.
                    PWTrDocument[] ignored = convert(ignoredItems).ToArray();
                    foreach (PWTrDocument item in ignored)
                    {
                        item.DocumentType = PWTrDocType.Ignored;
                    }

                    documents.AddRange(ignored);
                }

                // Runs after ignored items are added, so regular and ignored documents can both be
                // flagged.
                var forwardedPackageItemsAttr = m_package.Attributes.FirstOrDefault(
                        x =>
                        x.Name == FORWARDED_ITEM_IDS_ATTRIBUTE_NAME &&
                        x.DataType == AttributeDataType.Json);

                if (forwardedPackageItemsAttr != null)
                {
                    var forwardedPackageItems = JsonConvert.DeserializeObject<HashSet<Guid>>(forwardedPackageItemsAttr.Value);

                    foreach (PWTrDocument document in documents)
                    {
                        // Matching is by PwItemId against the set of forwarded ids held in the
                        // JSON attribute. Documents whose id is not in the set keep their default
                        // IsForwarded value.
                        if (forwardedPackageItems.Contains(document.PwItemId))
                        {
                            document.IsForwarded = true;
                        }
                    }
                }
            }

            return documents.ToArray();
        }

        /// <summary>
        /// Null when the package has no recipient list. Otherwise it is a lazy projection that
        /// creates new PWTrRecipient objects on every enumeration.
        /// </summary>
        public override IEnumerable<PWTrRecipient> Recipients
        {
            get
            {
                return m_package.PackageRecipients == null
                           ? null
                           : m_package.PackageRecipients.Select(x => new PWTrRecipient(x));
            }
        }

        public override Guid? CoverLetterTemplateId
        {
            get
            {
                return m_package.CoverLetterTemplate == null
                           ? (Guid?) null
                           : m_package.CoverLetterTemplate.Id;
            }
        }

        public override File CoverLetter
        {
            get { return m_package.CoverLetterFile; }
        }

        public override File PackageFile
        {
            get { return m_package.DocumentsFile; }
        }

        public override PWTrExternalPerson CreatedBy
        {
            get { return PWTrExternalPerson.Create(m_package.CreatedBy, true); }
        }

        public override DateTime CreatedDate
        {
            get { return m_package.CreatedDate; }
        }

        public override PWTrExternalPerson LastModifiedBy
        {
            get { return PWTrExternalPerson.Create(m_package.LastModifiedBy, true); }
        }

        public override DateTime LastModifiedDate
        {
            get { return m_package.LastModifiedDate; }
        }

        public override PWScheduleEntry IssueDueDate
        {
            get
            {
                // The issue due date is always a fixed date, with no days-after-issue value.
                return ScheduleFrom(ActiveDueDateType.FixedDate, m_package.IssueDueDate,
                                    m_package.IssueDueReminderDaysCount, null);
            }
        }

        /// <summary>
        /// Flattens every recipient's responses into one sequence, built again on each enumeration.
        /// </summary>
        public override IEnumerable<PWDocResponse> Responses
        {
            get
            {
                return m_package.PackageRecipients == null
                           ? null
                           : m_package.PackageRecipients.SelectMany(PWDocResponse.ConvertOutgoingResponses);
            }
        }

        /// <summary>
        /// Reports true until SetDxmRowId supplies a value.
        /// </summary>
        private bool m_isNewDxMatrixRowIdentical = true;

        public override PWTransmittalViewData ViewData
        {
            get
            {
                IOrderedEnumerable<OutgoingPackageItemAttributeTemplate> attributeTemplates =
                    m_package.PackageItemAttributeTemplates.OrderBy(c => c.SequenceNumber);

                return PWTransmittalViewData.CollectViewDataColumns(attributeTemplates);
            }
        }

        public override string DxmFileName
        {
            get
            {
                // Returns an empty string when there is no DX matrix row or its file has no name.
                // When a row exists, its Matrix and File are read without checks.
                return m_package.DxMatrixRow == null || m_package.DxMatrixRow.Matrix.File.Name == null
                           ? string.Empty
                           : m_package.DxMatrixRow.Matrix.File.Name;
            }
        }

        public override Guid DxmRowId
        {
            get
            {
                // Maps a null row id to Guid.Empty, so callers never see null.
                return m_dxmRowId == null ? Guid.Empty : m_dxmRowId.Value;
            }
        }

        public override string NotValidDxMatrixRowName { get { return m_notValidDxMatrixRowName; } }
        public override bool IsDxMatrixChanged { get { return m_isDxMatrixChanged; } }
        public override bool IsNewDxMatrixRowIdentical { get { return m_isNewDxMatrixRowIdentical; } }

        /// <summary>
        /// Outgoing transmittals always report zero forwarded packages.
        /// </summary>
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
                return m_package.RelatedPackageId;
            }
        }

        public override bool IsConfidential
        {
            get { return m_package.IsConfidential; }
        }

        /// <summary>
        /// An outgoing transmittal is never internal.
        /// </summary>
        public override bool IsInternal
        {
            get { return false; }
        }

        public override Guid? LastImportLocation 
        {
            get
            {
                // Looks for the attribute by exact, case-sensitive name. Returns null when the
                // attribute is missing or its value is not a valid Guid.
                var locationAttr = m_package.Attributes.FirstOrDefault(x => x.Name.Equals("PW_IMPORT_LOCATION"));
                Guid result;

                if (locationAttr != null && Guid.TryParse(locationAttr.Value, out result))
                        return result;

                return null;
            }
        }

        /// <summary>
        /// Constant values: this type tracks no package version or version code.
        /// </summary>
        public override int PackageVersion { get { return 0;} }
        public override string VersionCode { get { return null;} }

        /// <summary>
        /// Clears the row by setting it to Guid.Empty rather than null, and marks the matrix as
        /// changed so IsDxMatrixChanged reports true.
        /// </summary>
        public virtual void ClearDxmRow()
        {
            m_dxmRowId = Guid.Empty;
            m_isDxMatrixChanged = true;
        }

        /// <summary>
        /// Does not touch m_isDxMatrixChanged. Omitting notValidDxMatrixRowName resets any earlier
        /// name to null, because the value is always overwritten.
        /// </summary>
        public virtual void SetDxmRowId(Guid dxmRowId, bool isNewDxMatrixRowIdentical, string notValidDxMatrixRowName = null)
        {
            m_dxmRowId = dxmRowId;
            m_isNewDxMatrixRowIdentical = isNewDxMatrixRowIdentical;
            m_notValidDxMatrixRowName = notValidDxMatrixRowName;
        }
    }
}
