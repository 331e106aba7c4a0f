/*
 * Adapts an outgoing package to the transmittal model of its base class, reading almost every
 * property from the wrapped package on each access. Rejection details are computed once and
 * cached, and the purpose object is built on first use. Folders and documents are flattened into
 * arrays whose integer ids come from the folder hierarchy. Before issue, the document list also
 * carries ignored items and forwarded flags stored as JSON in package attributes. The matrix row
 * id starts from the package and can later be cleared or replaced through the two virtual methods
 * at the end.
 */
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.Gateway.Model;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Operation.GetIncomingPackage;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
	public class PWOutgoingTransmittal : PWTransmittal
	{
		/// <summary>
		/// Wrapped package; it is null when the object is built through the two-argument
		/// constructor.
		/// </summary>
		private readonly OutgoingPackage m_package;
		/// <summary>
		/// Cached earliest-rejecting recipient. The separate flag below is needed because null is a
		/// valid cached result meaning nobody rejected.
		/// </summary>
		private OutgoingPackageRecipient m_rejectedBy;
		private bool m_isRejectedByInitialized;
		protected Guid? m_dxmRowId;
		private bool m_isDxMatrixChanged;
		/// <summary>
		/// Stays true until SetDxmRowId supplies another value.
		/// </summary>
		private bool m_isNewDxMatrixRowIdentical = true;
		private string m_notValidDxMatrixRowName;
		private TransmittalPurpose m_purpose;

		public PWOutgoingTransmittal(string bcKey, OutgoingPackage package, string currentUserEmail)
			: base(bcKey, currentUserEmail)
		{
			m_package = package;
			// A null package or a package without a matrix row both give Guid.Empty, not null.
			m_dxmRowId = m_package?.DxMatrixRow?.Id ?? Guid.Empty;
		}
		public PWOutgoingTransmittal(string bcKey, string currentUserEmail)
			: this(bcKey, (OutgoingPackage)null, currentUserEmail)
		{
		}

		public override Guid? Id => m_package.Id;
		public override string Code => m_package.Code;
		public override string Subject => m_package.Name;
		public override string Comment => m_package.Comment;
		public override string Classification => m_package.ClassificationLabel;
		public override DraftIssuingStates DraftIssuingState => GetDraftIssueState(m_package);
		public override PWTrExternalPerson IssuedBy => PWTrExternalPerson.Create(m_package.IssuedBy, true);
		public override DateTime? IssuedDate => m_package.IssuedDate;

		public override PWScheduleEntry AcknowledgementDueDate => ScheduleFrom(m_package.AcknowledgeDueActiveType, m_package.AcknowledgeDueDate, m_package.AcknowledgeDueReminderDaysCount, m_package.AcknowledgeDueDaysAfterIssue);
		public override PWScheduleEntry ResponseDueDate => ScheduleFrom(m_package.ResponseDueActiveType, m_package.ResponseDueDate, m_package.ResponseDueReminderDaysCount, m_package.ResponseDueDaysAfterIssue);
		public override Guid? Reviewer => m_package.SentForReviewTo?.Id;
		public override Guid? SenderForReview => m_package.SentForReviewBy?.Id;
		public override string ReviewComment => m_package.ReviewComment;
		public override string RecallReason => m_package.RecallReason;
		public override DateTime? RecalledDate => m_package.RecalledDate;
		public override PWTrExternalPerson RecalledBy => PWTrExternalPerson.Create(m_package.RecalledBy, true);

		private OutgoingPackageRecipient EnsureRejectedBy()
		{
			if (m_isRejectedByInitialized)
				return m_rejectedBy;
			// Picks the earliest rejection. For example, recipients rejected on day 3 and day 1
			// give the day-1 recipient. With no rejections, null is cached and the query is not
			// repeated.
			m_rejectedBy = m_package.PackageRecipients.Where(r => r.RejectedDate.HasValue).OrderBy(r => r.RejectedDate.Value).FirstOrDefault();
			m_isRejectedByInitialized = true;
			return m_rejectedBy;
		}
		public override string RejectReason => EnsureRejectedBy()?.RejectReason;

		public override DateTime? RejectedDate => EnsureRejectedBy()?.RejectedDate;

		public override PWTrExternalPerson RejectedBy
		{
			get
			{
				OutgoingPackageRecipient r = EnsureRejectedBy();
				// Wraps the cached recipient fresh on every read, so callers get a new person
				// object each time.
				return (r != null) ? new PWTrExternalPerson(r) : null;
			}
		}
		public override IEnumerable<PWRelatedVersion> RelatedVersions => null;
		/// <summary>
		/// The rejection test is passed as a delegate and guards against a null recipient list
		/// itself.
		/// </summary>
		public override TransmittalStatuses TransmittalStatus => GetTrStatus(m_package.IssuedDate, m_package.IssueStatus, m_package.RecalledDate, () => m_package.PackageRecipients != null && m_package.PackageRecipients.Any(x => x.RejectedDate.HasValue));
		/// <summary>
		/// Built on first read and reused afterwards.
		/// </summary>
		public override TransmittalPurpose Purpose => m_purpose ?? (m_purpose = new TransmittalPurpose(m_package));

		private Dictionary<Guid, int> GetFolderHierarchy()
		{
			// Projects each folder with its parent's id, then lets the base overload turn the
			// GUIDs into integer ids.
			IEnumerable<FolderInfo> folders = m_package.Folders.Select(f => new FolderInfo
			{
				Id = f.Id,
				Name = f.Name,
				Type = f.Type,
				ParentFolderId = f.ParentFolder?.Id
			});
			return GetFolderHierarchy(folders);
		}
		public override PWTrFolder[] GetPackageFolders()
		{
			// An empty folder list is rejected rather than returning an empty array.
			if (!m_package.Folders.Any())
				throw new ArgumentException("folders list is empty");
			Dictionary<Guid, int> folderGuidToId = GetFolderHierarchy();
			// Root folders, those without a parent, get ParentId -1. Every other id comes from the
			// hierarchy map.
			return m_package.Folders.Select(x => new PWTrFolder
			{
				Name = x.Name,
				Id = folderGuidToId[x.Id],
				ParentId = (x.ParentFolder != null) ? folderGuidToId[x.ParentFolder.Id] : (-1),
				Uri = x.Id.ToString()
			}).ToArray();
		}
		public override PWTrDocument[] GetPackageDocuments()
		{
			// Ordering by sequence number fixes the order of each document's display values.
			IOrderedEnumerable<OutgoingPackageItemAttributeTemplate> attributeTemplates = m_package.PackageItemAttributeTemplates.OrderBy(c => c.SequenceNumber);
			Dictionary<Guid, int> folderGuidToId = GetFolderHierarchy();
			// Drops deleted items. The sequence number comes from the origin file's revision when
			// that yields something other than -1, and otherwise from the file bindings. Reference
			// items map to document type 1 and all others to 0. The folder lookup uses the
			// dictionary indexer, so an item whose folder is not in the package throws
			// KeyNotFoundException.
			Func<OutgoingPackageItem[], IEnumerable<PWTrDocument>> ConvertItems = (OutgoingPackageItem[] items) => items.Where(i => !i.IsDeleted).Select(item => new PWTrDocument
			{
				PwItemId = PWHelper.GetPWDocId(item.ExternalId, item.File.Bindings),
				PwSequenceNo = ((item.OriginFile != null && PWHelper.GetPWDocSequence(item.OriginFile.Revision) != -1) ? PWHelper.GetPWDocSequence(item.OriginFile.Revision) : PWHelper.GetPWDocSequence(item.File.Bindings)),
				Id = item.Id,
				Name = item.Name,
				FileId = item.File.Id,
				FileName = item.File.Name,
				FileUri = item.File.Url,
				FolderId = folderGuidToId[item.Folder.Id],
				DocumentType = (PWTrDocType)((item.Type == PackageItemType.Reference) ? 1 : 0),
				DisplayValues = PWTrDocumentAttribute.CollectItemAttributes(attributeTemplates, item.Attributes)
			});
			var docList = new List<PWTrDocument>();
			docList.AddRange(ConvertItems(m_package.Items));
			// Ignored and forwarded data are read only while the package is unissued.
			if (!m_package.IssuedDate.HasValue)
			{
				// Ignored items are kept as a JSON array of items in a BlobList attribute with the
				// reserved name.
				OutgoingPackageAttribute ignoredItemsAttribute = m_package.Attributes.FirstOrDefault(x => x.Name == IGNORED_ITEMS_ATTRIBUTE_NAME && x.DataType == AttributeDataType.BlobList);
				if (ignoredItemsAttribute != null)
				{
					OutgoingPackageItem[] ignoredItems = JsonConvert.DeserializeObject<OutgoingPackageItem[]>(ignoredItemsAttribute.Value);
					foreach (OutgoingPackageItem ignoredItem in ignoredItems)
					{
						// Fills the name and an internal origin file from the stored file, so
						// ConvertItems reads the sequence number from that file's revision.
						ignoredItem.Name = ignoredItem.File.Name;
						ignoredItem.OriginFile = new File
						{
							Url = ignoredItem.File.Url,
							SourceType = FileSourceType.Internal,
							Revision = ignoredItem.File.Revision
						};
					}
					PWTrDocument[] ignoredItemsDoc = ConvertItems(ignoredItems).ToArray();
					// The type is overwritten after conversion, replacing the 0 or 1 set by
					// ConvertItems.
					foreach (PWTrDocument pDoc in ignoredItemsDoc)
						pDoc.DocumentType = PWTrDocType.Ignored;
					docList.AddRange(ignoredItemsDoc);
				}
				OutgoingPackageAttribute forwardedItemIdsAttr = m_package.Attributes.FirstOrDefault(x => x.Name == FORWARDED_ITEM_IDS_ATTRIBUTE_NAME && x.DataType == AttributeDataType.BlobList);
				if (forwardedItemIdsAttr != null)
				{
					// Runs after ignored items are appended, so they can be flagged as forwarded
					// too. Matching is by PwItemId.
					var forwardedItemIds = JsonConvert.DeserializeObject<HashSet<Guid>>(forwardedItemIdsAttr.Value);
					foreach (var doc in docList)
					{
						if (forwardedItemIds.Contains(doc.PwItemId))
						{
							doc.IsForwarded = true;
						}
					}
				}
			}
			return docList.ToArray();
		}
		public override IEnumerable<PWTrRecipient> Recipients
		{
			get
			{
				// Returns null rather than an empty sequence when the package has no recipient
				// list. Recipients are re-projected on each enumeration.
				if (m_package.PackageRecipients != null)
					return m_package.PackageRecipients.Select(x => new PWTrRecipient(x));
				return null;
			}
		}
		public override Guid? CoverLetterTemplateId => m_package.CoverLetterTemplate?.Id;
		public override File CoverLetter => m_package.CoverLetterFile;
		public override File PackageFile => m_package.DocumentsFile;
		public override PWTrExternalPerson CreatedBy => PWTrExternalPerson.Create(m_package.CreatedBy, true);
		public override DateTime CreatedDate => m_package.CreatedDate;
		public override PWTrExternalPerson LastModifiedBy => PWTrExternalPerson.Create(m_package.LastModifiedBy, true);
		public override DateTime LastModifiedDate => m_package.LastModifiedDate;
		/// <summary>
		/// The issue due date is always a concrete date with no days-after-issue count.
		/// </summary>
		public override PWScheduleEntry IssueDueDate => ScheduleFrom(ActiveDueDateType.ConcreteDate, m_package.IssueDueDate, m_package.IssueDueReminderDaysCount, null);
		public override IEnumerable<PWDocResponse> Responses
		{
			get
			{
				if (m_package.PackageRecipients != null)
				{
					// Flattens the converted responses of every recipient into one sequence.
					return m_package.PackageRecipients.SelectMany(PWDocResponse.ConvertOutgoingResponses);
				}
				return null;
			}
		}

		public override PWTransmittalViewData ViewData => PWTransmittalViewData.CollectViewDataColumns(m_package.PackageItemAttributeTemplates.OrderBy(c => c.SequenceNumber));
		public override string DxmFileName => m_package.DxMatrixRow?.Matrix.File.Name ?? string.Empty;
		public override Guid DxmRowId => m_dxmRowId ?? Guid.Empty;
		public override string NotValidDxMatrixRowName => m_notValidDxMatrixRowName;
		public override bool IsDxMatrixChanged => m_isDxMatrixChanged;
		public override bool IsNewDxMatrixRowIdentical => m_isNewDxMatrixRowIdentical;
		public override int ForwardedPackagesCount => 0;
		public override Guid? RelatedPackageId => m_package.RelatedPackageId;
		public override bool IsConfidential => m_package.IsConfidential;
		public override bool IsInternal => false;
		public override Guid? LastImportLocation
		{
			get
			{
				var lastImportLocationAttribute = m_package.Attributes.FirstOrDefault(x => x.Name.Equals("PW_IMPORT_LOCATION", StringComparison.Ordinal));
				// A missing attribute or an unparsable value gives null. The name match is ordinal
				// and case-sensitive.
				return Guid.TryParse(lastImportLocationAttribute?.Value, out var guid) ? guid : default(Guid?);
			}
		}
		/// <summary>
		/// A package without a version reports 0.
		/// </summary>
		public override int PackageVersion => m_package.PackageVersion ?? 0;
		public override string VersionCode => null;

		/// <summary>
		/// Marks the matrix as changed but leaves the identical flag and the invalid-row name as
		/// they were.
		/// </summary>
		public virtual void ClearDxmRow()
		{
			m_dxmRowId = Guid.Empty;
			m_isDxMatrixChanged = true;
		}

		/// <summary>
		/// Replaces the row id and its validation state without setting IsDxMatrixChanged. Omitting
		/// the name resets it to null.
		/// </summary>
		public virtual void SetDxmRowId(Guid dxmRowId, bool isNewDxMatrixRowIdentical, string notValidDxMatrixRowName = null)
		{
			m_dxmRowId = dxmRowId;
			m_isNewDxMatrixRowIdentical = isNewDxMatrixRowIdentical;
			m_notValidDxMatrixRowName = notValidDxMatrixRowName;
		}

	}
}
