/*
 * Abstract base for a transmittal package: subclasses supply the package data through the abstract
 * properties and through GetPackageFolders and GetPackageDocuments. This class caches the arrays
 * those two calls return and, when a related-documents processor has been set, merges it into both
 * arrays on a later access. Static helpers turn service package, file, recipient and
 * related-version types into the PW model types, and they derive transmittal and draft-issue
 * statuses. GetFolderHierarchy maps service folder Guids to integer ids and keeps that map for the
 * object's lifetime.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Operation.GetIncomingPackage;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public abstract class PWTransmittal
        : PWPackageBase
    {
        internal const string IGNORED_ITEMS_ATTRIBUTE_NAME = "IgnoredItems";
        internal const string FORWARDED_ITEM_IDS_ATTRIBUTE_NAME = "ForwardedItems";
        /// <summary>
        /// Integer id given to the reference folder by GetFolderHierarchy; the DX material index
        /// folder gets 0, and every other folder gets an id from 2 upward.
        /// </summary>
        internal const int REFERENCE_ROOT_ID = 1;

        public abstract TransmittalStatuses TransmittalStatus { get; }
        public abstract TransmittalPurpose Purpose { get; }
        public abstract IEnumerable<PWTrRecipient> Recipients { get; }
        public abstract Guid? CoverLetterTemplateId { get; }
        public abstract File CoverLetter { get; }
        public abstract File PackageFile { get; }
        public abstract PWTrExternalPerson CreatedBy { get; }
        public abstract DateTime CreatedDate { get; }
        public abstract PWTrExternalPerson LastModifiedBy { get; }
        public abstract DateTime LastModifiedDate { get; }
        public abstract PWScheduleEntry IssueDueDate { get; }
        public abstract IEnumerable<PWDocResponse> Responses { get; }
        public abstract PWTransmittalViewData ViewData { get; }
        public abstract string DxmFileName { get; }
        public abstract Guid DxmRowId { get; }
        public abstract string NotValidDxMatrixRowName { get; }

        public abstract bool IsDxMatrixChanged { get; }
        public abstract bool IsNewDxMatrixRowIdentical { get; }
        public abstract int ForwardedPackagesCount { get; }

        public abstract Guid? RelatedPackageId { get; }
        public abstract bool IsConfidential { get; }
        public abstract bool IsInternal { get; }
        public abstract Guid? LastImportLocation { get; }
        public abstract int PackageVersion { get; }
        public abstract string VersionCode { get; }

        public abstract PWTrFolder[] GetPackageFolders();

        public abstract PWTrDocument[] GetPackageDocuments();

        /// <summary>
        /// On the first call this loads the folders and then the documents, so a pending merge runs
        /// with both arrays present; later calls return the cached array.
        /// </summary>
        public PWTrFolder[] GetFolders()
        {
            return EnsureFolders();
        }

        public PWTrDocument[] GetDocuments()
        {
            return EnsureDocuments();
        }

        public Guid? PackageTemplateId
        {
            get { return m_packageTemplateId; }
        }

        /// <summary>
        /// Null unless MarkAsTemplate has been called.
        /// </summary>
        Guid? m_packageTemplateId;

        /// <summary>
        /// Built once by GetFolderHierarchy and then returned as is, whatever folders are passed
        /// later.
        /// </summary>
        Dictionary<Guid, int> m_folderGuidToId;
        PWTrFolder[] m_folders;
        PWTrDocument[] m_documents;

        protected PWTransmittal(string bentleyConnectKey, string currentUserEmail)
            : base(bentleyConnectKey, currentUserEmail)
        {
        }

        /// <summary>
        /// Builds&Returns Tr folder id dictionary: key == BTS Guid, value == Integer.
        /// </summary>
        protected Dictionary<Guid, int> GetFolderHierarchy(IEnumerable<FolderInfo> folders)
        {
            // Once the map exists, the folders argument is ignored.
            if (m_folderGuidToId != null)
                return m_folderGuidToId;

            // Ids are handed out in input order after the filter; for example [DXM, A, Ref, B]
            // gives A=2, B=3, DXM=0 and Ref=1. A duplicate folder Id makes ToDictionary throw
            // ArgumentException.
            var freeId = 2;
            // Materialised so the input is enumerated once, even though it is searched three times
            // below.
            var foldersArray = folders.ToArray();
            m_folderGuidToId = foldersArray
                .Where(folder => folder.Type != PackageFolderType.DxMaterialIndexFolder &&
                                 folder.Type != PackageFolderType.ReferenceFolder)
                .ToDictionary(folder => folder.Id, folder => freeId++);
            // First throws InvalidOperationException if no DX material index folder exists; the
            // reference folder is optional.
            var dxmFolder = foldersArray.First(x => x.Type == PackageFolderType.DxMaterialIndexFolder);
            m_folderGuidToId[dxmFolder.Id] = 0;
            var referenceFolder = foldersArray.FirstOrDefault(x => x.Type == PackageFolderType.ReferenceFolder);
            if (referenceFolder != null)
            {
                m_folderGuidToId[referenceFolder.Id] = REFERENCE_ROOT_ID;
            }
            return m_folderGuidToId;
        }

        protected static IEnumerable<PWRelatedVersion> ConvertRelatedVersionInfo(
            ICollection<BTSTypes.Operation.GetOutgoingPackage.RelatedVersionedPackageInfo> relatedVersionedPackages)
        {
            // Newest version first. The query is deferred, so new PWRelatedVersion objects are
            // created each time the result is enumerated.
            return relatedVersionedPackages.Select(v => new PWRelatedVersion(v))
                                               .OrderByDescending(v => v.PackageVersion);
        }

        protected static IEnumerable<PWRelatedVersion> ConvertRelatedVersionInfo(
            ICollection<BTSTypes.Operation.GetIncomingPackage.RelatedVersionedPackageInfo> relatedVersionedPackages)
        {
            return relatedVersionedPackages.Select(v => new PWRelatedVersion(v))
                                               .OrderByDescending(v => v.PackageVersion);
        }


        protected static File FileFromFileInfo(BTSTypes.Operation.GetOutgoingPackage.FileInfo file)
        {
            // Null input gives null; the resulting File always has Guid.Empty as its Id.
            return file == null
                ? null
                : new File
                {
                    Id = Guid.Empty,
                    Name = file.Name,
                    Url = file.Url,
                    ThumbnailUrl = file.ThumbnailUrl,
                    Size = file.Size,
                    Type = file.Type
                };
        }

        /// <summary>
        /// Same mapping as the outgoing overload, for the incoming FileInfo type.
        /// </summary>
        protected static File FileFromFileInfo(BTSTypes.Operation.GetIncomingPackage.FileInfo file)
        {
            return file == null
                ? null
                : new File
                {
                    Id = Guid.Empty,
                    Name = file.Name,
                    Url = file.Url,
                    ThumbnailUrl = file.ThumbnailUrl,
                    Size = file.Size,
                    Type = file.Type
                };
        }

        /// <summary>
        /// Checks run in order of precedence: an unissued package is Draft or DispatchInProgress,
        /// then recall beats rejection. For example, an issued, recalled package with rejected
        /// recipients is Recalled. The callback is invoked only for issued, unrecalled packages.
        /// </summary>
        internal static TransmittalStatuses GetTrStatus(DateTime? issuedDate, IssueStatus issueStatus,
            DateTime? recalledDate, Func<bool> hasRejectedRecipientsFn)
        {
            if (issuedDate == null)
            {
                if (issueStatus == IssueStatus.PreparingToIssue)
                {
                    return TransmittalStatuses.DispatchInProgress;
                }
                return TransmittalStatuses.Draft;
            }

            if (recalledDate != null)
            {
                return TransmittalStatuses.Recalled;
            }

            if (hasRejectedRecipientsFn.Invoke())
            {
                return TransmittalStatuses.Rejected;
            }
            return TransmittalStatuses.DispatchCompleted;
        }

        /// <summary>
        /// Incoming packages have no draft state: recall wins, then any recipient with a
        /// RejectedDate gives Rejected, and otherwise the result is Submittal.
        /// </summary>
        internal static TransmittalStatuses GetTrStatus(IncomingPackageInfo tr)
        {
            if (tr.RecalledDate != null)
            {
                return TransmittalStatuses.Recalled;
            }

            if (tr.Recipients.Any(x => x.RejectedDate != null))
            {
                return TransmittalStatuses.Rejected;
            }
            return TransmittalStatuses.Submittal;
        }

        public virtual void MarkAsTemplate(Guid packageId)
        {
            m_packageTemplateId = packageId;
        }

        protected static DraftIssuingStates GetDraftIssueState(OutgoingPackage tr)
        {
            return GetDraftIssueState(tr.IssueStatus, tr.ReviewState);
        }

        /// <summary>
        /// ReviewState is consulted only for Unsubmitted packages; any status not listed maps to
        /// None.
        /// </summary>
        static DraftIssuingStates GetDraftIssueState(IssueStatus status, ReviewState reviewState)
        {
            switch (status)
            {
                case IssueStatus.PreparingToIssue:
                    return DraftIssuingStates.PackingIssuingInProgress;
                case IssueStatus.SubmittedForReview:
                    return DraftIssuingStates.ReceivedForReview;
                case IssueStatus.SentForReview:
                    return DraftIssuingStates.SentForReview;
                case IssueStatus.Unsubmitted:
                    switch (reviewState)
                    {
                        case ReviewState.IssueRejected:
                            return DraftIssuingStates.RejectedByReviewer;
                        default:
                            return DraftIssuingStates.None;
                    }
                default:
                    return DraftIssuingStates.None;
            }
        }

        public static IEnumerable<PWTrRecipient> ConvertIncomingPackageRecipients(
            IEnumerable<IncomingPackageRecipient> recipients)
        {
            // ToArray runs the conversion once, so each recipient yields a single PWTrRecipient
            // instance.
            return recipients.Select(
                x => new PWTrRecipient
                {
                    Id = x.Id,
                    NeedsToAcknowledge = x.IsAcknowledgeRequired,
                    NeedsToRespond = x.IsResponseRequired,
                    IsAdvisory = x.IsAdvisoryRecipient,
                    IsDelegate = x.IsDelegate,
                    IsStandardRecipient = x.IsStandartRecipient,
                    Comment = x.Comment,
                    AckStatus = x.RejectedDate.HasValue
                        ? PWAckStatus.Rejected
                        : (x.AcknowledgedDate.HasValue
                            ? PWAckStatus.Acknowledged
                            : PWAckStatus.NotAcknowledged),
                    AcknowledgedOn = x.AcknowledgedDate,
                    HasResponded = x.IsAdvisoryRecipient
                        ? x.Responses.All(r => r.CommitedDate.HasValue)
                        : x.RespondedDate.HasValue,
                    Person = new PWTrExternalPerson(x.ProjectParticipant)
                    {
                        RecipientId = x.Id
                    },
                    DelegatedToId = x.DelegatedTo != null ? x.DelegatedTo.Id : Guid.Empty
                }).ToArray();
        }

        /// <summary>
        /// Loads documents right after folders so that a pending processor merge sees both arrays.
        /// If the folders are already cached, this returns them without any further step.
        /// </summary>
        private PWTrFolder[] EnsureFolders()
        {
            if (m_folders == null)
            {
                m_folders = GetPackageFolders();
                EnsureDocuments();
            }
            return m_folders;
        }

        /// <summary>
        /// Loads documents once, then applies a pending processor, which may replace both cached
        /// arrays through its ref parameters.
        /// </summary>
        private PWTrDocument[] EnsureDocuments()
        {
            if (m_documents == null)
            {
                m_documents = GetPackageDocuments();
            }
            if (m_relatedDocumentsProcessor != null)
            {
                // The field is cleared before EnsureFolders is called. Otherwise EnsureFolders
                // would call back into EnsureDocuments, find the processor again and recurse
                // without end; clearing it also makes each processor merge at most once.
                var processor = m_relatedDocumentsProcessor;
                m_relatedDocumentsProcessor = null;
                EnsureFolders();
                processor.Merge(ref m_folders, ref m_documents);
            }
            return m_documents;
        }

        PWRelatedDocumentsProcessor m_relatedDocumentsProcessor;

        /// <summary>
        /// Only stores the processor; the merge happens on the next GetDocuments call, or on the
        /// first GetFolders call.
        /// </summary>
        public void MergeDraftWithProjectWise(PWRelatedDocumentsProcessor processor)
        {
            m_relatedDocumentsProcessor = processor;
        }
    }
}
