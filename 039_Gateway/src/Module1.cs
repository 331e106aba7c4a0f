/*
 * Converts native transmittal structures into managed gateway types and back by reading and
 * writing fixed byte offsets, and maps native enum values to managed ones, throwing on values it
 * does not recognise. String fields are read through GetWideStringChars, whose pointer is passed
 * to new string. The rest of the class manages native containers laid out as a word for the first
 * element, a word for the current end and a third word at byte 8. Clear methods walk from the
 * first word to the end word, release each element, then set the end back to the first. Push
 * methods compare the end word with the word at byte 8 to pick one of two paths.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using TransmittalTypes = Bentley.Deliverables.Gateway.TransmittalTypes;

internal unsafe partial class Module1
{
	/// <summary>
	/// Returns the characters of a native wide string, held inline for short values and on the heap otherwise.
	/// </summary>
	private static char* GetWideStringChars(std.fe* text)
	{
		// When the 32-bit value at byte 20 is below 8, the characters are taken from the start of
		// the structure itself; otherwise the first field is read as a pointer to them. Callers
		// pass the result to new string(char*), which reads up to the first zero character.
		return 8u > *(uint*)((byte*)text + 20) ? (char*)text : *(char**)text;
	}

	internal static Bentley.Deliverables.Gateway.PackageId ToPackageId(TransmittalUri* transmittalUri)
	{
		// The folder Guid comes from byte 24 and the root string from byte 0 of the same
		// structure, so the two reads can be done in either order.
		Guid folderId = FromGUID((_GUID*)((byte*)transmittalUri + 24));
		char* pProjectRootDir = GetWideStringChars((std.fe*)transmittalUri);
		return Bentley.Deliverables.Gateway.PackageId.Create(new string(pProjectRootDir), folderId);
	}

	internal static Bentley.Deliverables.Gateway.TransmittalLibrary.PweNavigateToPdfMarkupFrom FromNativeToManaged(PweNavigateToPdfMarkupFrom native)
	{
		// Only three native values are mapped; any other value, including a zero or out-of-range
		// one, reaches the throw below.
		switch (native)
		{
			case PweNavigateToPdfMarkupFrom.ePweNavigateToPdfMarkupFrom_RFI:
				return Bentley.Deliverables.Gateway.TransmittalLibrary.PweNavigateToPdfMarkupFrom.FromRFI;
			case PweNavigateToPdfMarkupFrom.ePweNavigateToPdfMarkupFrom_Transmittal:
				return Bentley.Deliverables.Gateway.TransmittalLibrary.PweNavigateToPdfMarkupFrom.FromTransmittal;
			case PweNavigateToPdfMarkupFrom.ePweNavigateToPdfMarkupFrom_RFIResponse:
				return Bentley.Deliverables.Gateway.TransmittalLibrary.PweNavigateToPdfMarkupFrom.FromRFIResponse;
		}
		throw new Exception("Unknown navigation type");
	}

	internal static TransmittalTypes.PWScheduleEntry ToScheduleEntry(DataCommunication* a, PersistedDateInfo* info)
	{
		// The structure is read as 32-bit ints: date at byte 0, interval at byte 8, user at byte
		// 12, and due-date type at byte 16.
		int dateValue = *(int*)info;
		int intervalInDays = *(int*)((byte*)info + 8);
		int userId = *(int*)((byte*)info + 12);
		// A zero date together with a negative interval and a negative user is handled as one
		// case. It becomes NeitherPackage with no date, no interval and user -1, and the due-date
		// type at byte 16 is ignored.
		if (0 == dateValue && intervalInDays < 0 && userId < 0)
		{
			return new TransmittalTypes.PWScheduleEntry(BRIRIBEX.Model.Enum.ActiveDueDateType.NeitherPackage, null,
														null, -1);
		}

		// Otherwise a zero date alone gives a null date, while the interval and user are kept. For
		// example, date 0, interval 5 and user -1 gives a null date, interval 5 and user -1. The
		// type at byte 16 may map to null or throw, as ToManagedActiveDueDateType decides.
		DateTime? date = 0 != dateValue ? cdc(dateValue) : (DateTime?)null;
		return new TransmittalTypes.PWScheduleEntry(ToManagedActiveDueDateType((ActiveDueDateType)(*(int*)((byte*)info + 16))), date,
													new int?(intervalInDays), userId);
	}

	#region PWProjectSchedulingSettings to native
	internal static void ToNativeSchedulingSettings(DataCommunication* a, TransmittalTypes.PWProjectSchedulingSettings PWProjectSchedulingSettings, ProjectSchedulingSettings* schedulingSettings)
	{
		// A null settings object leaves the native structure as it was. Otherwise four ints are
		// written at bytes 0 to 12, followed by one bool at byte 16.
		if (null != PWProjectSchedulingSettings)
		{
			*(int*)schedulingSettings = PWProjectSchedulingSettings.DefaultTransmittalAcknowledgementDueDaysAfterIssue;
			*(int*)((byte*)schedulingSettings + 4) = PWProjectSchedulingSettings.DefaultTransmittalResponseDueDaysAfterIssue;
			*(int*)((byte*)schedulingSettings + 8) = PWProjectSchedulingSettings.DefaultRfiAcknowledgementDueDaysAfterIssue;
			*(int*)((byte*)schedulingSettings + 12) = PWProjectSchedulingSettings.DefaultRfiResponseDueDaysAfterIssue;
			*(bool*)((byte*)schedulingSettings + 16) = PWProjectSchedulingSettings.IsRfiResponseDueDateResetRequired;
		}
	}
	#endregion

	#region ColumnValue copy
	internal static ColumnValue* CopyColumnValue(ColumnValue* a, ColumnValue* source)
	{
		// bnb handles the string part at the start. The byte at 24 and the int at 28 are then
		// copied as plain values, and a is returned so calls can be chained.
		bnb((std.fe*)a, (std.fe*)source);
		*((byte*)a + 24) = *((byte*)source + 24);
		*(int*)((byte*)a + 28) = *(int*)((byte*)source + 28);
		return a;
	}
	#endregion

	#region CopiedResponse from native
	internal static BTSTypes.Operations.CopiedResponse ToManagedCopiedResponse(DataCommunication* a, CopiedResponse* native)
	{
		var response = new BTSTypes.Operations.CopiedResponse();

		// The int at byte 4 goes through cdc to become the copy date; the Guid at byte 12 is the
		// response id.
		response.CopyDate = cdc(*(int*)((byte*)native + 4));
		response.Id = FromGUID((_GUID*)((byte*)native + 12));

		return response;
	}
	#endregion

	#region ForwardedResponseCommitment from native
	internal static BTSTypes.Operations.ForwardedResponseCommitment ToManagedForwardedResponseCommitment(DataCommunication* a, ForwardedResponseCommitment* native)
	{
		CopiedResponse* i;
		var managed_ = new BTSTypes.Operations.ForwardedResponseCommitment();

		// The list is always created, so a native range whose begin equals its end gives an empty
		// list rather than null.
		managed_.CopiedResponses = new List<BTSTypes.Operations.CopiedResponse>();
		CopiedResponse* end = *(CopiedResponse**)((byte*)native + 4);
		// Elements are 28 bytes apart, running from the pointer at byte 0 up to but not including
		// the pointer at byte 4.
		for (i = *(CopiedResponse**)native; i != end; i = (CopiedResponse*)((byte*)i + 28))
			managed_.CopiedResponses.Add(ToManagedCopiedResponse(a, i));

		managed_.ForwardedPackageId = FromGUID((_GUID*)((byte*)native + 12));

		return managed_;
	}
	#endregion

	#region ActiveDueDateType from native
	internal static BRIRIBEX.Model.Enum.ActiveDueDateType? ToManagedActiveDueDateType(ActiveDueDateType native)
	{
		// None maps to null rather than to a managed member; any value other than the three listed
		// throws ArgumentException.
		switch (native)
		{
			case ActiveDueDateType.ActiveDueDateType_None:
				return null;
			case ActiveDueDateType.ActiveDueDateType_OriginatingPackage:
				return BRIRIBEX.Model.Enum.ActiveDueDateType.OriginatingPackage;
			case ActiveDueDateType.ActiveDueDateType_NeitherPackage:
				return BRIRIBEX.Model.Enum.ActiveDueDateType.NeitherPackage;
		}
		throw new ArgumentException("unexpected member in ::ActiveDueDateType");
	}
	#endregion

	#region FileBindingInfo from native
	internal static TransmittalTypes.FileBindingInfo ToManagedFileBindingInfo(DataCommunication* a, FileBindingsInfo* @managed)
	{
		var fileBindingView = new TransmittalTypes.FileBindingInfo();

		// The string at the start of the native structure is stored as RepositoryId.
		char* pDocumentPath = GetWideStringChars((std.fe*)@managed);
		fileBindingView.RepositoryId = new string(pDocumentPath);

		// The version is the int at byte 72. The three Guids sit 16 bytes apart at bytes 24, 40
		// and 56.
		fileBindingView.VersionNo = *(int*)((byte*)@managed + 72);
		fileBindingView.FileId = Marshal.PtrToStructure<Guid>((IntPtr)((byte*)@managed + 24));

		fileBindingView.ProjectWiseId = Marshal.PtrToStructure<Guid>((IntPtr)((byte*)@managed + 40));
		fileBindingView.BindId = Marshal.PtrToStructure<Guid>((IntPtr)((byte*)@managed + 56));
		return fileBindingView;
	}
	#endregion

	internal static void DestroyContainer(std.nn* a) {
		// The same pointer is passed to cyu under two types. The other DestroyContainer overloads
		// follow the same pattern with their own helpers.
		cyu((std.vq*)a, (std.vr*)a);
	}

	internal static bool MatchesRecipient(al.__l50.jv* b, TrRecipient* a)
	{
		// The recipient's string sits at byte 84. The other string is reached through the pointer
		// stored in b's first word.
		char* recipientFolder = GetWideStringChars((std.fe*)((byte*)a + 84));
		char* folder = GetWideStringChars(*(std.fe**)b);
		// StrCmpIW ignores case and returns 0 on a match, so "Folder" and "FOLDER" count as the
		// same recipient.
		return 0 == StrCmpIW(folder, recipientFolder);
	}

	internal static void DestroyContainer(std.my* a) {
		cyw((std.uf*)a, (std.vs*)a);
	}

	#region EBStorageSettings: Native to Managed conversion
	internal static TransmittalTypes.EBStorageSettings ToManagedEBStorageSettings(DataCommunication* a, EBStorageInfo* settings)
	{
		// Field order is the Guid at byte 0, three strings 24 bytes apart at bytes 16, 40 and 64,
		// and a flag byte at 88 where any nonzero value means true.
		var managed_ = new TransmittalTypes.EBStorageSettings(
			Marshal.PtrToStructure<Guid>((IntPtr)settings),
			new string(GetWideStringChars((std.fe*)((byte*)settings + 16))),
			new string(GetWideStringChars((std.fe*)((byte*)settings + 40))),
			new string(GetWideStringChars((std.fe*)((byte*)settings + 64))),
			*((byte*)settings + 88) != 0);
		return managed_;
	}
	#endregion

	#region TransmittalStatus to native
	internal static TransmittalStatus ToNativeTransmittalStatus(DataCommunication* a, TransmittalTypes.TransmittalStatuses transmittalStatus)
	{
		TransmittalStatus transmittalStatus_;
		// Each managed status maps to the native member of the same name; values outside these
		// seven throw ArgumentException.
		switch (transmittalStatus)
		{
			case TransmittalTypes.TransmittalStatuses.TransmittalStatus_Unread:
				transmittalStatus_ = TransmittalStatus.TransmittalStatus_Unread;
				break;
			case TransmittalTypes.TransmittalStatuses.TransmittalStatus_Read:
				transmittalStatus_ = TransmittalStatus.TransmittalStatus_Read;
				break;
			case TransmittalTypes.TransmittalStatuses.TransmittalStatus_ConditionalCommentAnswerGiven:
				transmittalStatus_ = TransmittalStatus.TransmittalStatus_ConditionalCommentAnswerGiven;
				break;
			case TransmittalTypes.TransmittalStatuses.TransmittalStatus_CommentAnswerGiven:
				transmittalStatus_ = TransmittalStatus.TransmittalStatus_CommentAnswerGiven;
				break;
			case TransmittalTypes.TransmittalStatuses.TransmittalStatus_FinalApprovalGiven:
				transmittalStatus_ = TransmittalStatus.TransmittalStatus_FinalApprovalGiven;
				break;
			case TransmittalTypes.TransmittalStatuses.TransmittalStatus_Notice:
				transmittalStatus_ = TransmittalStatus.TransmittalStatus_Notice;
				break;
			case TransmittalTypes.TransmittalStatuses.TransmittalStatus_Revised:
				transmittalStatus_ = TransmittalStatus.TransmittalStatus_Revised;
				break;
			default:
				throw new ArgumentException("unexpected member in TransmittalTypes::TransmittalStatuses");
		}

		return transmittalStatus_;
	}
	#endregion

	#region PackageStateFilterType to native
	internal static BRIRIBEX.Model.Enum.PackageStateFilterType ToNativePackageStateFilter(DataCommunication* a, IDataCommunication.PackageStateFilter stateFilter)
	{
		BRIRIBEX.Model.Enum.PackageStateFilterType nativeFilter;
		switch (stateFilter)
		{
			// Draft and scheduled both map to the draft filter, so the native filter cannot tell
			// them apart afterwards.
			case IDataCommunication.PackageStateFilter.FILTER_BAS_Package_DRAFT:
			case IDataCommunication.PackageStateFilter.FilterBaseState_SCHEDULED:
				nativeFilter = BRIRIBEX.Model.Enum.PackageStateFilterType.FilterBaseState_DRAFT;
				break;
			case IDataCommunication.PackageStateFilter.FilterBaseState_DELETED:
				nativeFilter = BRIRIBEX.Model.Enum.PackageStateFilterType.FilterBaseState_DELETED;
				break;
			case IDataCommunication.PackageStateFilter.FilterBaseState_ACTIVE:
				nativeFilter = BRIRIBEX.Model.Enum.PackageStateFilterType.FilterBaseState_ACTIVE;
				break;
			default:
				throw new ArgumentException("Unexpected member in PackageStateFilter");
		}
		return nativeFilter;
	}
	#endregion

	internal static void FillTransmittalPersistedInfo(DataCommunication* a, TransmittalPersistedInfo* outPersistedInfo, TransmittalTypes.PWTransmittalInfo projectInfo)
	{
		// cfg receives the int at byte 4 of the output before ccf runs on the output.
		cfg(a, projectInfo, *(int*)((byte*)outPersistedInfo + 4));
		ccf(outPersistedInfo);

		TransmittalTypes.PWTransmittal[] projectTransmittalArray = projectInfo.Transmittals;
		// Only the first transmittal is passed to cdd. A null or empty array skips that step, and
		// any later elements are not used.
		if ((null != projectTransmittalArray) && (0 != projectTransmittalArray.Length))
		{
			cdd(a, projectTransmittalArray[0], outPersistedInfo);
		}
	}

	/// <summary>
	/// Only bytes 4 to 8 are written. Byte 6 holds ReceiveSubmittal and byte 7 holds
	/// PublishTransmittal, the same offsets that ToManagedUserPermissions reads, so a round trip
	/// keeps each flag in place.
	/// </summary>
	internal static void ToNativeUserPermissions(TransmittalTypes.InternalUserPermissions @managed, InternalUserPermissions* native)
	{
		*(bool*)((byte*)native + 4) = @managed.IsAdmin;
		*(bool*)((byte*)native + 5) = @managed.IsRightViewPackage;
		*(bool*)((byte*)native + 7) = @managed.IsRightPublishTransmittal;
		*(bool*)((byte*)native + 6) = @managed.IsRightReceiveSubmittal;
		*(bool*)((byte*)native + 8) = @managed.IsRightReviewAnswer;
	}

	internal static void ToManagedUserPermissions(InternalUserPermissions* native, TransmittalTypes.InternalUserPermissions @managed)
	{
		// Any nonzero byte reads as true, so a native value of 2 becomes true and is written back
		// as the bool true.
		@managed.IsAdmin = *((byte*)native + 4) != 0;
		@managed.IsRightViewPackage = *((byte*)native + 5) != 0;
		@managed.IsRightPublishTransmittal = *((byte*)native + 7) != 0;
		@managed.IsRightReceiveSubmittal = *((byte*)native + 6) != 0;
		@managed.IsRightReviewAnswer = *((byte*)native + 8) != 0;
	}

	/// <summary>
	/// Copies only the five flag bytes at 4 to 8; bytes 0 to 3 of the destination are left as they
	/// were.
	/// </summary>
	internal static InternalUserPermissions* CopyUserPermissions(InternalUserPermissions* a, InternalUserPermissions* source)
	{
		*((byte*)a + 4) = *((byte*)source + 4);
		*((byte*)a + 5) = *((byte*)source + 5);
		*((byte*)a + 6) = *((byte*)source + 6);
		*((byte*)a + 7) = *((byte*)source + 7);
		*((byte*)a + 8) = *((byte*)source + 8);
		return a;
	}

	internal static void DestroyContainer(std.ow* a) {
		cyt((std.ud*)a, (std.vo*)a);
	}

	#region ProjectInviteStatus to native
	internal static ProjectInviteStatus ToNativeInviteStatus(TransmittalTypes.PWTrExternalPerson person)
	{
		// A set InviteStatus takes precedence. A status not listed below falls through to
		// NOT_INVITED at the end.
		if (person.InviteStatus.HasValue)
		{
			switch (person.InviteStatus.Value)
			{
				case TransmittalTypes.ProjectLinkStatus.PROJECT_LINK_STATUS_NOT_INVITED:
					return ProjectInviteStatus.PROJECT_INVITE_STATUS_NOT_INVITED;
				case TransmittalTypes.ProjectLinkStatus.PROJECT_LINK_STATUS_INVITED_SEND_PENDING:
				case TransmittalTypes.ProjectLinkStatus.PROJECT_LINK_STATUS_NOTIFICATION_SEND_PENDING:
					return ProjectInviteStatus.PROJECT_INVITE_STATUS_UNDELIVERED;
				// A delivered invite maps to NOTSENT, and both pending-send states map to
				// UNDELIVERED.
				case TransmittalTypes.ProjectLinkStatus.PROJECT_LINK_STATUS_INVITE_DELIVERED:
					return ProjectInviteStatus.PROJECT_INVITE_STATUS_NOTSENT;
				case TransmittalTypes.ProjectLinkStatus.PROJECT_LINK_STATUS_SUBMITTED_FOR_APPROVAL:
					return ProjectInviteStatus.PROJECT_INVITE_STATUS_APPROVAL_PENDING;
				case TransmittalTypes.ProjectLinkStatus.PROJECT_LINK_STATUS_JOINED:
					return ProjectInviteStatus.PROJECT_INVITE_STATUS_ACTIVE;
			}
		}
		else if (person.LinkInviteId.HasValue)
		{
			return ProjectInviteStatus.PROJECT_INVITE_STATUS_UNDELIVERED;
		}
		return ProjectInviteStatus.PROJECT_INVITE_STATUS_NOT_INVITED;
	}
	#endregion

	internal static CorrespondenceStorageSettings* CopyStorageSettings(CorrespondenceStorageSettings* a, CorrespondenceStorageSettings* storageSettings_)
	{
		*(int*)a = *(int*)storageSettings_;

		// The ints at bytes 0 and 28 are copied directly. The strings at bytes 4 and 32 are each
		// handed to ema with the matching source field.
		ema((std.fe*)((byte*)a + 4), (std.fe*)((byte*)storageSettings_ + 4));
		*(int*)((byte*)a + 28) = *(int*)((byte*)storageSettings_ + 28);
		ema((std.fe*)((byte*)a + 32), (std.fe*)((byte*)storageSettings_ + 32));

		return a;
	}

	#region ProjectTransmittalListType to managed
	internal static TransmittalTypes.ProjectTransmittalListType ToManagedTransmittalListType(DataCommunication* a, TransmittalListType listType)
	{
		// Only unread, sent-by and received-by are mapped; any other list type throws.
		switch (listType)
		{
			case TransmittalListType.TransmittalListType_Unread:
				return TransmittalTypes.ProjectTransmittalListType.PROJECT_TRANSMITTAL_LIST_TYPE_UNREAD;
			case TransmittalListType.TransmittalListType_SentBy:
				return TransmittalTypes.ProjectTransmittalListType.PROJECT_TRANSMITTAL_LIST_TYPE_SENT;
			case TransmittalListType.TransmittalListType_ReceivedBy:
				return TransmittalTypes.ProjectTransmittalListType.PROJECT_TRANSMITTAL_LIST_TYPE_RECEIVED;
		}
		throw new Exception("~Unknown transmittal list type.");
	}
	#endregion

	#region PWProjectInfo to managed
	internal static TransmittalTypes.PWProjectInfo ToManagedProjectInfo(DataCommunication* a, PortalProjectInfo* info)
	{
		// cdc builds the project info from the settings block at byte 116. PortalInfo is then
		// replaced with a new object, so any portal data cdc set is discarded.
		TransmittalTypes.PWProjectInfo projectInfo = cdc(a, (ProjectSettingsPersistedInfo*)((byte*)info + 116));

		projectInfo.PortalInfo = new TransmittalTypes.PWPortalProjectInfo();
		// Name, manager and document controller strings are 24 bytes apart, at bytes 20, 44 and
		// 68.
		projectInfo.PortalInfo.Name = new string(GetWideStringChars((std.fe*)((byte*)info + 20)));
		projectInfo.PortalInfo.Manager = new string(GetWideStringChars((std.fe*)((byte*)info + 44)));
		projectInfo.PortalInfo.DocumentController = new string(GetWideStringChars((std.fe*)((byte*)info + 68)));

		return projectInfo;
	}
	#endregion

	internal static void DestroyContainer(std.py* a) {
		cyq((std.vg*)a, (std.vh*)a);
	}

	internal static void DestroyContainer(std.qa* a) {
		cyp((std.vd*)a, (std.ve*)a);
	}

	internal static void DestroyContainer(ResponsesByDocUri* a) {
		czw((std.ul*)a, (std.xa*)a);
	}

	/// <summary>
	///Frees the staging sub folder of an issue task.
	///</summary>
	internal static void FreeIssueTask(IssueTask* a) {
		// Only the field at byte 28 is passed to ctc; the rest of the task is not touched.
		ctc((std.fp*)((byte*)a + 28));
	}

	#region PWEBValueListEntry copy
	internal static PWEBValueListEntry* CopyEBValueListEntry(PWEBValueListEntry* a, PWEBValueListEntry* entry_)
	{
		// The first part of the entry is copied by CopyValueListEntry. The two extra strings at
		// bytes 72 and 96 are then passed to ema.
		CopyValueListEntry((PWValueListEntry*)a, (PWValueListEntry*)entry_);
		ema((std.fe*)((byte*)a + 72), (std.fe*)((byte*)entry_ + 72));
		ema((std.fe*)((byte*)a + 96), (std.fe*)((byte*)entry_ + 96));

		return a;
	}
	#endregion

	#region PWValueListEntry copy
	internal static PWValueListEntry* CopyValueListEntry(PWValueListEntry* a, PWValueListEntry* entry_)
	{
		// Three strings 24 bytes apart, at bytes 0, 24 and 48, are each passed to ema.
		ema((std.fe*)a, (std.fe*)entry_);
		ema((std.fe*)((byte*)a + 24), (std.fe*)((byte*)entry_ + 24));
		ema((std.fe*)((byte*)a + 48), (std.fe*)((byte*)entry_ + 48));

		return a;
	}
	#endregion

	#region Free ForwardedResponseCommitment
	internal static void FreeForwardedResponseCommitment(ForwardedResponseCommitment* a) {
		crs((std.si*)a);
	}
	#endregion

	/// <summary>
	/// Does nothing with either argument.
	/// </summary>
	internal static void IgnoreAction(DataCommunication* a, _GUID* action) {}

	internal static void ClearIssueTasks(std.qi* a) {
		IssueTask* end = *(IssueTask**)((byte*)a + 4);
		// Tasks are 40 bytes apart, and each one has its byte-28 field passed to ctc, as
		// FreeIssueTask does for a single task.
		for (IssueTask* i = *(IssueTask**)a; i != end; i = (IssueTask*)((byte*)i + 40))
		{
			ctc((std.fp*)((byte*)i + 28));
		}
		*(int*)((byte*)a + 4) = *(int*)a;
	}

	internal static void PushIssueTask(std.qi* a, IssueTask* b) {
		uint mylast = *(uint*)((byte*)a + 4);
		// When the end word differs from the word at byte 8, b goes to cmk. When they are equal,
		// cyo receives the container, the current end and b.
		if ((int)mylast != *(int*)((byte*)a + 8))
		{
			cmk(a, b);
		}
		else
		{
			cyo(a, mylast, b);
		}
	}

	internal static void FreeBuffer(std.pc* a) {
		// A zero word at byte 4 means there is nothing to release, so calling this twice on a
		// buffer that has been zeroed does nothing.
		uint buffer = *(uint*)((byte*)a + 4);
		if (buffer != 0u)
			dzu(buffer);
	}

	internal static void ClearBuffers(std.oz* a) {
		// Elements are 8 bytes each, and only nonzero words at their byte 4 are passed to dzu.
		std.pc* mylast = *(std.pc**)((byte*)a + 4);
		std.pc* myfirst = *(std.pc**)a;
		while (myfirst != mylast)
		{
			uint buffer = *(uint*)((byte*)myfirst + 4);
			if (buffer != 0u)
				dzu(buffer);
			myfirst = (std.pc*)((byte*)myfirst + 8);
		}
		*(int*)((byte*)a + 4) = *(int*)a;
	}

	internal static void PushBuffer(std.oz* a, std.pc* b) {
		uint mylast = *(uint*)((byte*)a + 4);
		if ((int)mylast != *(int*)((byte*)a + 8))
		{
			cmp(a, b);
		}
		else
		{
			cyr(a, mylast, b);
		}
	}

	internal static std.ow* InitContainer(std.ow* a) {
		*(int*)a = 0;
		*(int*)((byte*)a + 4) = 0;
		*(int*)a = dbe((std.vo*)a);
		return a;
	}

	internal static void FreeBuffer(std.nz* a) {
		uint buffer = *(uint*)((byte*)a + 4);
		if (buffer != 0u)
			dzu(buffer);
	}

	internal static void FreeBuffer(std.nw* a) {
		uint buffer = *(uint*)((byte*)a + 4);
		if (buffer != 0u)
			dzu(buffer);
	}

	internal static void FreeBuffer(std.nv* a) {
		uint buffer = *(uint*)((byte*)a + 4);
		if (buffer != 0u)
			dzu(buffer);
	}

	internal static std.my* InitContainer(std.my* a) {
		*(int*)a = 0;
		*(int*)((byte*)a + 4) = 0;
		*(int*)a = dbg((std.vs*)a);
		return a;
	}

	internal static void FreeBuffer(std.nt* a) {
		uint buffer = *(uint*)((byte*)a + 4);
		if (buffer != 0u)
			dzu(buffer);
	}

	internal static void ClearBuffers(std.sa* a) {
		std.nq* mylast = *(std.nq**)((byte*)a + 4);
		std.nq* myfirst = *(std.nq**)a;
		while (myfirst != mylast)
		{
			uint buffer = *(uint*)((byte*)myfirst + 4);
			if (buffer != 0u)
				dzu(buffer);
			myfirst = (std.nq*)((byte*)myfirst + 8);
		}
		*(int*)((byte*)a + 4) = *(int*)a;
	}

	internal static void PushBuffer(std.sa* a, std.nq* b) {
		uint mylast = *(uint*)((byte*)a + 4);
		if ((int)mylast != *(int*)((byte*)a + 8))
		{
			cnd(a, b);
		}
		else
		{
			cyx(a, mylast, b);
		}
	}

	internal static void ClearTree(std.sb* a) {
		std.vw* head = *(std.vw**)a;
		std.vw* node = *(std.vw**)((byte*)head + 4);
		// The walk follows first-field links from the node at byte 4 of the head and stops at a
		// node whose byte 13 is nonzero.
		while (0 == *((sbyte*)node + 13))
		{
			// The word at byte 8 of each visited node goes to cyz first. The node is handed to dmf
			// only after its first field has been read, since that field gives the next node.
			cyz((std.vv*)a, (std.vx*)a, *(int*)((byte*)node + 8));
			std.vw* erased = node;
			node = *(std.vw**)node;
			dmf((std.vx*)a, erased);
		}
		*(std.vw**)((byte*)head + 4) = head;
		*(std.vw**)head = head;
		*(std.vw**)((byte*)head + 8) = head;
		*(int*)((byte*)a + 4) = 0;
	}

	internal static void MoveBufferBack(std.sc* a, std.nw* b) {
		// Expects writable room for one 8-byte element at the current end, because the word at
		// byte 8 is not checked here.
		std.nw* mylast = *(std.nw**)((byte*)a + 4);
		*(int*)mylast = 0;
		*(int*)((byte*)mylast + 4) = 0;
		*(int*)mylast = *(int*)b;
		*(int*)((byte*)mylast + 4) = *(int*)((byte*)b + 4);
		*(int*)b = 0;
		*(int*)((byte*)b + 4) = 0;
		*(int*)((byte*)a + 4) += 8;
	}

	internal static void MoveBufferBack(std.sd* a, std.nv* b) {
		std.nv* mylast = *(std.nv**)((byte*)a + 4);
		*(int*)mylast = 0;
		*(int*)((byte*)mylast + 4) = 0;
		*(int*)mylast = *(int*)b;
		*(int*)((byte*)mylast + 4) = *(int*)((byte*)b + 4);
		*(int*)b = 0;
		*(int*)((byte*)b + 4) = 0;
		*(int*)((byte*)a + 4) += 8;
	}

	internal static void ClearRfiResponses(std.sf* a) {
		RFIResponse* mylast = *(RFIResponse**)((byte*)a + 4);
		RFIResponse* myfirst = *(RFIResponse**)a;
		while (myfirst != mylast)
		{
			ccw(myfirst);
			// RFI responses are 664 bytes apart, and each one is passed to ccw before the end is
			// reset.
			myfirst = (RFIResponse*)((byte*)myfirst + 664);
		}
		*(int*)((byte*)a + 4) = *(int*)a;
	}

	internal static void ClearConsolidationInfos(std.sh* a) {
		ForwardedResponsesConsolidationInfo* mylast = *(ForwardedResponsesConsolidationInfo**)((byte*)a + 4);
		ForwardedResponsesConsolidationInfo* myfirst = *(ForwardedResponsesConsolidationInfo**)a;
		while (myfirst != mylast)
		{
			// Each 32-byte element goes to crs, the same routine FreeForwardedResponseCommitment
			// and FreeCopiedResponses use.
			crs((std.si*)myfirst);
			myfirst = (ForwardedResponsesConsolidationInfo*)((byte*)myfirst + 32);
		}
		*(int*)((byte*)a + 4) = *(int*)a;
	}

	internal static void FreeCopiedResponses(std.si* a) {
		crs(a);
	}

	/// <summary>
	///Free each RelatedVersion content
	///</summary>
	/// <param name="a">
	///RelatedVersion buffer
	///</param>
	internal static void ClearRelatedVersions(std.no* a) {
		RelatedVersion* mylast = *(RelatedVersion**)((byte*)a + 4);
		RelatedVersion* myfirst = *(RelatedVersion**)a;
		while (myfirst != mylast)
		{
			cfi(myfirst);
			// Related versions are 104 bytes apart, and each one is passed to cfi.
			myfirst = (RelatedVersion*)((byte*)myfirst + 104);
		}
		*(int*)((byte*)a + 4) = *(int*)a;
	}

	internal static void PushRelatedVersion(std.no* a, RelatedVersion* b) {
		RelatedVersion** last = (RelatedVersion**)((byte*)a + 4);
		uint mylast = *(uint*)last;
		// On the first path, cce writes b into the slot at the current end, and the end then moves
		// forward by one 104-byte element. On the other path, czd receives the container, the end
		// and b.
		if ((int)mylast != *(int*)((byte*)a + 8))
		{
			cce(*last, b);
			*last = (RelatedVersion*)((byte*)*last + 104);
		}
		else
		{
			czd(a, mylast, b);
		}
	}

	internal static void FreeBuffer(std.np* a) {
		uint buffer = *(uint*)((byte*)a + 4);
		if (buffer != 0u)
			dzu(buffer);
	}

	internal static void ClearTree(std.kj* a) {
		std.wg* head = *(std.wg**)a;
		std.wg* node = *(std.wg**)((byte*)head + 4);
		while (0 == *((sbyte*)node + 13))
		{
			// This uses the same walk as the earlier ClearTree, with cze and dml in place of cyz
			// and dmf.
			cze((std.wf*)a, (std.wh*)a, *(int*)((byte*)node + 8));
			std.wg* erased = node;
			node = *(std.wg**)node;
			dml((std.wh*)a, erased);
		}
		*(std.wg**)((byte*)head + 4) = head;
		*(std.wg**)head = head;
		*(std.wg**)((byte*)head + 8) = head;
		*(int*)((byte*)a + 4) = 0;
	}

	internal static void PushAuditRecord(std.sj* a, TrAuditRecord* b) {
		TrAuditRecord** last = (TrAuditRecord**)((byte*)a + 4);
		uint mylast = *(uint*)last;
		if ((int)mylast != *(int*)((byte*)a + 8))
		{
			// Audit records are 80 bytes. ccc fills the slot at the end before the end moves
			// forward; otherwise czf handles the push.
			ccc(*last, b);
			*last = (TrAuditRecord*)((byte*)*last + 80);
		}
		else
		{
			czf(a, mylast, b);
		}
	}

	internal static std.mg* InitContainer(std.mg* a) {
		*(int*)a = 0;
		*(int*)((byte*)a + 4) = 0;
		*(int*)a = dbh((std.wl*)a);
		return a;
	}

	internal static void ClearTree(std.kk* a) {
		std.wk* head = *(std.wk**)a;
		std.wk* node = *(std.wk**)((byte*)head + 4);
		while (0 == *((sbyte*)node + 13))
		{
			czh((std.wj*)a, (std.wl*)a, *(int*)((byte*)node + 8));
			std.wk* erased = node;
			node = *(std.wk**)node;
			dmo((std.wl*)a, erased);
		}
		*(std.wk**)((byte*)head + 4) = head;
		*(std.wk**)head = head;
		*(std.wk**)((byte*)head + 8) = head;
		*(int*)((byte*)a + 4) = 0;
	}

	internal static void ClearViewColumnTemplates(std.mw* a) {
		ViewColumnTemplate* mylast = *(ViewColumnTemplate**)((byte*)a + 4);
		ViewColumnTemplate* myfirst = *(ViewColumnTemplate**)a;
		while (myfirst != mylast)
		{
			// Each 100-byte template is passed to dps with a second argument of 0.
			dps(myfirst, 0u);
			myfirst = (ViewColumnTemplate*)((byte*)myfirst + 100);
		}
		*(int*)((byte*)a + 4) = *(int*)a;
	}

	internal static void PushViewColumnTemplate(std.mw* a, ViewColumnTemplate* b) {
		ViewColumnTemplate** last = (ViewColumnTemplate**)((byte*)a + 4);
		uint mylast = *(uint*)last;
		if ((int)mylast != *(int*)((byte*)a + 8))
		{
			// cac writes b into the end slot, then the end moves forward 100 bytes; when the end
			// equals the word at byte 8, czj takes the push.
			cac(*last, b);
			*last = (ViewColumnTemplate*)((byte*)*last + 100);
		}
		else
		{
			czj(a, mylast, b);
		}
	}

	internal static void ClearBuffers(std.sk* a) {
		std.np* mylast = *(std.np**)((byte*)a + 4);
		std.np* myfirst = *(std.np**)a;
		while (myfirst != mylast)
		{
			uint buffer = *(uint*)((byte*)myfirst + 4);
			if (buffer != 0u)
				dzu(buffer);
			myfirst = (std.np*)((byte*)myfirst + 8);
		}
		*(int*)((byte*)a + 4) = *(int*)a;
	}

	internal static void PushDxmAttr(std.sl* a, DxmAttr* b) {
		DxmAttr** last = (DxmAttr**)((byte*)a + 4);
		uint mylast = *(uint*)last;
		if ((int)mylast != *(int*)((byte*)a + 8))
		{
			// DxmAttr elements are 52 bytes. dbr fills the end slot on the first path, and czl
			// receives the container, the end and b on the other.
			dbr(*last, b);
			*last = (DxmAttr*)((byte*)*last + 52);
		}
		else
		{
			czl(a, mylast, b);
		}
	}

	internal static void ClearTree(std.km* a) {
		std.wt* head = *(std.wt**)a;
		std.wt* node = *(std.wt**)((byte*)head + 4);
		while (0 == *((sbyte*)node + 13))
		{
			// This uses the same walk as the other ClearTree overloads, here with czp and dmv, and
			// ends by relinking the head to itself and zeroing the count.
			czp((std.ws*)a, (std.wu*)a, *(int*)((byte*)node + 8));
			std.wt* erased = node;
			node = *(std.wt**)node;
			dmv((std.wu*)a, erased);
		}
		*(std.wt**)((byte*)head + 4) = head;
		*(std.wt**)head = head;
		*(std.wt**)((byte*)head + 8) = head;
		*(int*)((byte*)a + 4) = 0;
	}
}
