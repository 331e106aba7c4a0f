/*
 * Serves as the abstract base of a transmittal package. Subclasses supply the package data through
 * abstract properties and the GetPackageFolders and GetPackageDocuments loaders. The base adds
 * shared helpers that map service objects into gateway types and derive statuses. Folders and
 * documents load lazily on the first GetFolders or GetDocuments call and stay cached. If
 * MergeDraftWithProjectWise has registered a processor, the next document load merges its items
 * into both arrays once.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using Bentley.Deliverables.Login;

namespace Bentley.Deliverables.Gateway.TransmittalTypes {
    public abstract class PWTransmittal : PWPackageBase {
        #region Abstract properties

        public abstract TransmittalStatuses TransmittalStatus { get; }
        public abstract TransmittalPurpose Purpose { get; }
        public abstract IEnumerable<PWTrRecipient> Recipients { get; }
        public abstract System.Guid? CoverLetterTemplateId { get; }
        public abstract BTSTypes.File CoverLetter { get; }
        public abstract BTSTypes.File PackageFile { get; }

        public abstract PWTrExternalPerson CreatedBy { get; }
        public abstract DateTime CreatedDate { get; }
        public abstract PWTrExternalPerson LastModifiedBy { get; }
        public abstract DateTime LastModifiedDate { get; }
        public abstract PWScheduleEntry IssueDueDate { get; }
        public abstract IEnumerable<PWDocResponse> Responses { get; }

        public abstract PWTransmittalViewData ViewData { get; }

        public abstract string DxmFileName { get; }
        /// <summary>
        /// Null until MarkAsTemplate stores a package id.
        /// </summary>
        public System.Guid? PackageTemplateId => mPackageTemplateId;

        [SuppressMessage("ReSharper", "InconsistentNaming")] public abstract Guid DxmRowId { get; }
        public abstract string NotValidDxMatrixRowName { get; }
        public abstract bool IsDxMatrixChanged { get; }
        public abstract bool IsNewDxMatrixRowIdentical { get; }
        public abstract int ForwardedPackagesCount { get; }
        public abstract System.Guid? RelatedPackageId { get; }
        public abstract bool IsConfidential { get; }
        public abstract bool IsInternal { get; }
        public abstract System.Guid? LastImportLocation { get; }
        public abstract int PackageVersion { get; }
        public abstract string VersionCode { get; }

        #endregion
        protected PWTransmittal(string bentleyConnectKey, string currentUserEmail)
            :base(bentleyConnectKey, currentUserEmail) {
        }

        /// <summary>
        /// Builds the folder map once and caches it, so later calls ignore their argument. Non-root
        /// folders get ids from 2 upward in input order, the root gets 0 and the references root 1.
        /// Example: [Root, A, ReferencesRoot, B] gives A=2, B=3, Root=0, ReferencesRoot=1.
        /// </summary>
        protected Dictionary<System.Guid, int> GetFolderHierarchy(
            IEnumerable<BTSTypes.Operation.GetIncomingPackage.FolderInfo> folders) {
            if (mFolderGuidToId != null)
                return mFolderGuidToId;
            var freeId = 2;
            var foldersArray = folders.ToArray();
            // The freeId++ lambda runs once per kept folder in sequence order; ToDictionary throws
            // on a duplicate folder id.
            mFolderGuidToId = foldersArray
                .Where(folder =>
                    folder.Type != BRIRIBEX.Model.Enum.PackageFolderType.Root &&
                    folder.Type != BRIRIBEX.Model.Enum.PackageFolderType.ReferencesRoot)
                .ToDictionary(
                    folder => folder.Id,
                    folder => freeId++);

            // First throws when no Root folder exists, so a root is a precondition; the references
            // root is optional.
            mFolderGuidToId[foldersArray.First(x => x.Type == BRIRIBEX.Model.Enum.PackageFolderType.Root).Id] = 0;
            var refFolder = foldersArray.FirstOrDefault(x => x.Type == BRIRIBEX.Model.Enum.PackageFolderType.ReferencesRoot);
            if (refFolder != null)
                mFolderGuidToId[refFolder.Id] = 1;

            return mFolderGuidToId;
        }
        /// <summary>
        /// Newest package version comes first; the result is a deferred query that runs on each
        /// enumeration.
        /// </summary>
        protected static IEnumerable<PWRelatedVersion> ConvertRelatedVersionInfo(ICollection<BTSTypes.Operation.GetDraft.RelatedVersionedPackageInfo> relatedVersionedPackages)
            => relatedVersionedPackages.Select(v => new PWRelatedVersion(v)).OrderByDescending(v => v.PackageVersion);
        protected static IEnumerable<PWRelatedVersion> ConvertRelatedVersionInfo(ICollection<BTSTypes.Operation.GetIncomingPackage.RelatedVersionedPackageInfo> relatedVersionedPackages) 
            => relatedVersionedPackages.Select(v => new PWRelatedVersion(v)).OrderByDescending(v => v.PackageVersion);
        /// <summary>
        /// A null file info yields null; the Id is not copied and is always Guid.Empty.
        /// </summary>
        protected static BTSTypes.File FileFromFileInfo(BTSTypes.Operation.GetDraft.FileInfo file) {
            return file == null
                ? null
                : new BTSTypes.File {
                    Id = System.Guid.Empty,
                    Name = file.Name,
                    Url = file.Url,
                    ThumbnailUrl = file.ThumbnailUrl,
                    Size = file.Size,
                    Type = file.Type
                };
        }
        protected static BTSTypes.File FileFromFileInfo(BTSTypes.Operation.GetIncomingPackage.FileInfo file) {
            return file == null
                ? null
                : new BTSTypes.File {
                    Id = System.Guid.Empty,
                    Name = file.Name,
                    Url = file.Url,
                    ThumbnailUrl = file.ThumbnailUrl,
                    Size = file.Size,
                    Type = file.Type
                };
        }
        /// <summary>
        /// Checks in order. Not issued gives DispatchInProgress while BeingIssued, otherwise Draft.
        /// Issued and recalled gives Recalled. Otherwise the callback picks Rejected or
        /// DispatchCompleted. Example: issued, not recalled, callback false gives
        /// DispatchCompleted. The callback runs only in that last case.
        /// </summary>
        internal static TransmittalStatuses GetTrStatus(System.DateTime? issuedDate, BRIRIBEX.Model.Enum.IssueStatus issueStatus, System.DateTime? recalledDate, Func<bool> hasRejectedRecipientsFn) {
            if (!issuedDate.HasValue)
                return issueStatus == BRIRIBEX.Model.Enum.IssueStatus.BeingIssued
                    ? TransmittalStatuses.DispatchInProgress
                    : TransmittalStatuses.Draft;
            if (recalledDate.HasValue)
                return TransmittalStatuses.Recalled;
            return hasRejectedRecipientsFn.Invoke() ? TransmittalStatuses.Rejected : TransmittalStatuses.DispatchCompleted;
        }
        /// <summary>
        /// For incoming packages a recall outranks rejection, and a package with neither is
        /// Submittal.
        /// </summary>
        internal static TransmittalStatuses GetTrStatus(BTSTypes.Operation.GetIncomingPackage.IncomingPackageInfo tr) {
            if (tr.RecalledDate.HasValue)
                return TransmittalStatuses.Recalled;

            return tr.Recipients.Any(x => x.RejectedDate.HasValue) ? TransmittalStatuses.Rejected : TransmittalStatuses.Submittal;
        }

        #region IsTemplate functionality
        public virtual void MarkAsTemplate(System.Guid packageId) {
            mPackageTemplateId = packageId;
        }
        #endregion

        protected static DraftIssuingStates GetDraftIssueState(BTSTypes.OutgoingPackage tr) => GetDraftIssueState(tr.IssueStatus, tr.ReviewState);
        /// <summary>
        /// Only NotIssued consults the review state; any status not listed maps to None.
        /// </summary>
        private static DraftIssuingStates GetDraftIssueState(BRIRIBEX.Model.Enum.IssueStatus status, BRIRIBEX.Model.Enum.ReviewState reviewState) {
            switch (status) {
                case BRIRIBEX.Model.Enum.IssueStatus.BeingIssued:
                    return DraftIssuingStates.PackingIssuingInProgress;
                case BRIRIBEX.Model.Enum.IssueStatus.ReceivedForReview:
                    return DraftIssuingStates.ReceivedForReview;
                case BRIRIBEX.Model.Enum.IssueStatus.SentForReview:
                    return DraftIssuingStates.SentForReview;
                case BRIRIBEX.Model.Enum.IssueStatus.NotIssued:
                    return reviewState == BRIRIBEX.Model.Enum.ReviewState.Rejected
                        ? DraftIssuingStates.RejectedByReviewer
                        : DraftIssuingStates.None;
                default:
                    return DraftIssuingStates.None;
            }
        }
        /// <summary>
        /// Rejection outranks acknowledgement in AckStatus. An advisory recipient has responded
        /// only when every response is committed, which is true when it has none. Others use
        /// RespondedDate. DelegatedToId is Guid.Empty without a delegate, and ToArray makes the
        /// result eager.
        /// </summary>
        public static IEnumerable<PWTrRecipient> ConvertIncomingPackageRecipients(IEnumerable<BTSTypes.IncomingPackageRecipient> recipients) =>
            recipients.Select(x => new PWTrRecipient {
                    Id = x.Id,
                    Uri = null,
                    NeedsToAcknowledge = x.IsAcknowledgeRequired,
                    NeedsToRespond = x.IsResponseRequired,
                    IsAdvisory = x.IsAdvisoryRecipient,
                    IsDelegate = x.IsDelegate,
                    IsStandardRecipient = x.IsStandartRecipient,
                    Comment = x.Comment,
                    AckStatus = x.RejectedDate.HasValue
                        ? PWAckStatus.Rejected
                        : x.AcknowledgedDate.HasValue
                            ? PWAckStatus.Acknowledged
                            : PWAckStatus.None,
                    AcknowledgedOn = x.AcknowledgedDate,
                    HasResponded = x.IsAdvisoryRecipient
                        ? x.Responses.All(r => r.CommitedDate.HasValue)
                        : x.RespondedDate.HasValue,
                    Person = new PWTrExternalPerson(x.ProjectParticipant) { RecipientId = x.Id },
                    DelegatedToId = x.DelegatedTo != null ? x.DelegatedTo.Id : Guid.Empty
                })
                .ToArray();

        #region GetPackageItems - Lazy evaluation
        /// <summary>
        /// Loading folders also forces documents, so both arrays exist together and any pending
        /// merge runs.
        /// </summary>
        private PWTrFolder[] EnsureFolders() {
            if (mFolders == null) {
                mFolders = GetPackageFolders();
                EnsureDocuments();
            }
            return mFolders;
        }

        /// <summary>
        /// Documents load only once, but the processor check runs on every call. A processor
        /// registered after loading merges on the next GetDocuments; GetFolders alone does not
        /// trigger it.
        /// </summary>
        private PWTrDocument[] EnsureDocuments() {
            if (mDocuments == null)
                mDocuments = GetPackageDocuments();
            if (mRelatedDocumentsProcessor != null) {
                var processor = mRelatedDocumentsProcessor;
                // Clearing the field before EnsureFolders stops the nested EnsureDocuments call it
                // may make from merging a second time.
                mRelatedDocumentsProcessor = null;
                EnsureFolders();
                // Merge may replace both cached arrays through the ref parameters.
                processor.Merge(ref mFolders, ref mDocuments);
            }

            return mDocuments;
        }

        public abstract PWTrFolder[] GetPackageFolders();
        public abstract PWTrDocument[] GetPackageDocuments();

        public PWTrFolder[] GetFolders() {
            return EnsureFolders();
        }

        public PWTrDocument[] GetDocuments() {
            return EnsureDocuments();
        }
        
        #endregion

        #region Related PW Items
        /// <summary>
        /// Only registers the processor; the merge happens lazily in EnsureDocuments.
        /// </summary>
        public void MergeDraftWithProjectWise(PWRelatedDocumentsProcessor processor) {
            mRelatedDocumentsProcessor = processor;
        }
        #endregion

        internal const string IGNORED_ITEMS_ATTRIBUTE_NAME = "IgnoredItems";
        internal const string FORWARDED_ITEM_IDS_ATTRIBUTE_NAME = "ForwardedItems";
        private Guid? mPackageTemplateId;

        /// <summary>
        /// Cache filled by the first GetFolderHierarchy call.
        /// </summary>
        private Dictionary<System.Guid, int> mFolderGuidToId;
        /// <summary>
        /// Matches the id 1 that GetFolderHierarchy assigns to the references root.
        /// </summary>
        internal const int REFERENCE_ROOT_ID = 1;
        private PWTrFolder[] mFolders;
        private PWTrDocument[] mDocuments;
        /// <summary>
        /// Pending merge, reset to null by EnsureDocuments once it is consumed.
        /// </summary>
        private PWRelatedDocumentsProcessor mRelatedDocumentsProcessor;
    }
}
