/*
 * Moves data between raw native records and managed transmittal types by reading and writing
 * fields at fixed byte offsets through pointers. Destroy helpers pass the address of each embedded
 * string, container or buffer to the routine that releases it. Comparison helpers order native
 * keys for sorted containers. The ToNative and ToManaged overloads map enum members one to one and
 * throw on a value they do not list. Native wide strings are read with one repeated test: the word
 * at offset 20 decides whether the characters sit inline or behind a pointer. The offsets are
 * hardcoded, so any change to a native layout must be mirrored in every reader and writer here.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using TransmittalTypes = ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;


internal static partial class Module1
{
	/// <summary>
	/// Case-insensitive wide-string comparison from shlwapi; it returns 0 when both strings match
	/// ignoring case. Security suppression skips the runtime stack walk on each call, which matters
	/// because MatchesRecipientName can call it once per recipient.
	/// </summary>
	[DllImport("shlwapi.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
	internal extern unsafe static int StrCmpIW(char* p0, char* p1);

	/// <summary>
	/// Compares only the five permission flag bytes at offsets 4 through 8, the same bytes that
	/// CopyPermissions, CopyToNative and CopyToManaged touch. Bytes 0 to 3 are ignored, so two
	/// records that differ only there still count as equal.
	/// </summary>
	internal static unsafe bool PermissionsEqual(InternalUserPermissions* perm1, InternalUserPermissions* perm2)
	{
		byte* left = (byte*)perm1;
		byte* right = (byte*)perm2;
		return left[4] == right[4] && left[5] == right[5] && left[6] == right[6] && left[7] == right[7] && left[8] == right[8];
	}

	/// <summary>
	/// Fills a key in place and returns the same pointer, so a caller can construct and use the key
	/// in one expression.
	/// </summary>
	internal static unsafe PWParticipantKey* ConstructParticipantKey(PWParticipantKey* key, PWListMemberType type, uint id)
	{
		int* fields = (int*)key;
		fields[0] = (int)type;
		// Entries of type Everyone always store id 0, whatever id is passed. For example,
		// (Everyone, 42) stores 0, while any other type with id 42 stores 42, so all Everyone keys
		// match on this field.
		fields[1] = (int)(type != PWListMemberType.Everyone ? id : 0u);
		// The name string is embedded at offset 8. Its words at offsets 16 and 20 are zeroed
		// before WStringTidy runs with false, so the tidy call starts from cleared words rather
		// than leftover memory.
		std.WString* name = (std.WString*)((byte*)key + 8);
		((int*)name)[4] = 0;
		((int*)name)[5] = 0;
		WStringTidy(name, false, 0u);
		return key;
	}

	internal static unsafe void DestroyParticipantKey(PWParticipantKey* key)
	{
		// Releases only the embedded name at offset 8; the type and id words need no cleanup.
		// WStringTidy is called with true here, unlike the false used during construction.
		WStringTidy((std.WString*)((byte*)key + 8), true, 0u);
	}

	internal static unsafe bool IsParticipantValid(ProjectParticipant* participant)
	{
		return true;
	}

	internal static unsafe bool IsPersonValid(ProjectParticipantPerson* person)
	{
		// A person counts as valid when the 32-bit word at offset 220 is nonzero.
		return *(int*)((byte*)person + 220) != 0;
	}

	internal static unsafe void DestroyMap(std.Map* map)
	{
		// The map's tree is embedded at offset 8, so the map is destroyed by destroying that tree.
		DestroyTree((std.Tree*)((byte*)map + 8));
	}

	internal static unsafe void DestroyInternalUsers(PWInternalUsers* users)
	{
		byte* fields = (byte*)users;
		*(sbyte*)(fields + 32) = 0;
		DestroyUserList((std.UserList*)fields);
		DestroyIdSet((std.IdSet*)(fields + 8));
		DestroyIdSet((std.IdSet*)(fields + 16));
		DestroyUserMap((std.UserMap*)(fields + 24));
		DestroyWString((std.WString*)(fields + 36));
	}

	internal static unsafe bool LessThan(TransmittalUri* lhs, TransmittalUri* rhs)
	{
		// Orders primarily by the string at offset 0. Only when the two strings are equal does it
		// fall through to the 16 bytes at offset 24.
		if (WStringDiffers((std.WString*)lhs, (std.WString*)rhs))
		{
			return WStringCompare((std.WString*)lhs, (std.WString*)rhs) < 0;
		}
		byte* left = (byte*)lhs + 24;
		byte* right = (byte*)rhs + 24;
		// The tie-break compares the 16 bytes as unsigned values, first difference wins. For
		// example, a first byte of 0x01 against 0x02 gives true. Identical bytes give false, which
		// keeps the ordering strict.
		for (int i = 0; i < 16; i++)
		{
			if (left[i] != right[i])
			{
				return left[i] < right[i];
			}
		}
		return false;
	}

	internal static unsafe bool NotEqual(TransmittalUri* lhs, TransmittalUri* rhs)
	{
		// Derives inequality from the strict ordering: two URIs are unequal exactly when either
		// one sorts before the other. This means equality follows the same string-then-bytes rule
		// as LessThan.
		return LessThan(lhs, rhs) || LessThan(rhs, lhs);
	}

	internal static unsafe void DestroyTransmittalUri(TransmittalUri* uri)
	{
		// A transmittal URI starts with its string, so tidying that string releases the record's
		// owned memory. The same pattern is used for RecipientKey and ColumnValue below.
		WStringTidy((std.WString*)uri, true, 0u);
	}

	internal static unsafe void DestroyRecipientKey(RecipientKey* key)
	{
		WStringTidy((std.WString*)key, true, 0u);
	}

	internal static unsafe void DestroyColumnValue(ColumnValue* value)
	{
		WStringTidy((std.WString*)value, true, 0u);
	}

	internal static unsafe bool LessThan(PWEBId* lhs, PWEBId* rhs)
	{
		// The signed int at offset 0 decides the order first. The string at offset 4 only breaks
		// ties, so (1, "b") sorts before (2, "a").
		int left = *(int*)lhs;
		int right = *(int*)rhs;
		if (left != right)
		{
			return left < right;
		}
		return WStringCompare((std.WString*)((byte*)lhs + 4), (std.WString*)((byte*)rhs + 4)) < 0;
	}

	internal static unsafe void DestroyDisplayValues(DisplayValues* values)
	{
		DestroyDisplayValueMap((std.DisplayValueMap*)values);
	}

	internal static unsafe void DestroyResponseAttachments(ResponseAttachments* attachments)
	{
		DestroyAttachmentList((std.AttachmentList*)attachments);
	}

	internal static unsafe void DestroyBufferHolder(std.BufferHolder* holder)
	{
		// The 32-bit word at offset 20 holds the buffer. It is handed to NativeDelete only when
		// nonzero, so a holder that never allocated can be destroyed without error.
		uint buffer = *(uint*)((byte*)holder + 20);
		if (buffer != 0u)
		{
			NativeDelete(buffer);
		}
	}

	internal static unsafe void DestroyResponseTypes(ResponseTypes* types)
	{
		DestroyResponseTypeList((std.ResponseTypeList*)types);
	}

	internal static unsafe void DestroyDxmAttrs(DxmAttrs* attrs)
	{
		DestroyDxmAttrMap((std.DxmAttrMap*)attrs);
	}

	internal static unsafe void DestroyPackageRejectedBy(PackageRejectedBy* rejectedBy)
	{
		byte* fields = (byte*)rejectedBy;
		*(sbyte*)fields = 0;
		DestroyWString((std.WString*)(fields + 4));
		DestroyWString((std.WString*)(fields + 28));
		DestroyWString((std.WString*)(fields + 52));
		DestroyRejectionList((std.RejectionList*)(fields + 76));
	}

	internal static unsafe void DestroyPersistedDateInfo(PersistedDateInfo* info)
	{
		// Same guarded release as DestroyBufferHolder, except the buffer word sits at offset 4.
		uint buffer = *(uint*)((byte*)info + 4);
		if (buffer != 0u)
		{
			NativeDelete(buffer);
		}
	}

	internal static unsafe void DestroyCopiedResponses(CopiedResponses* responses)
	{
		DestroyCopiedResponseList((std.CopiedResponseList*)responses);
	}

	internal static unsafe void DestroyForwardedResponsesConsolidationInfos(ForwardedResponsesConsolidationInfos* infos)
	{
		DestroyConsolidationInfoList((std.ConsolidationInfoList*)infos);
	}

	internal static unsafe void DestroyAdvisoryResponses(AdvisoryResponses* responses)
	{
		DestroyAdvisoryResponseList((std.AdvisoryResponseList*)responses);
	}

	internal static unsafe void DestroyRfiCustomAttributes(RFICustomAttributes* attributes)
	{
		DestroyRfiAttributeMap((std.RfiAttributeMap*)attributes);
	}

	internal static unsafe bool LessThan(_GUID* lhs, _GUID* rhs)
	{
		byte* left = (byte*)lhs;
		byte* right = (byte*)rhs;
		// Orders GUIDs by raw memory bytes, not by their fields. With little-endian storage, a
		// first field of 256 (bytes 00 01 ...) sorts before a first field of 1 (bytes 01 00 ...).
		// The order is still consistent for use as a map key.
		for (int i = 0; i < 16; i++)
		{
			if (left[i] != right[i])
			{
				return left[i] < right[i];
			}
		}
		return false;
	}

	internal static unsafe TransmittalTypes.PWScheduleEntry ToScheduleEntry(DataCommunication* dataCommunication, PersistedDateInfo* info)
	{
		int* fields = (int*)info;
		// A record with no date at word 0 and negative values at words 2 and 3 becomes a Response
		// entry with no date, no day count and -1.
		if (fields[0] == 0 && fields[2] < 0 && fields[3] < 0)
		{
			return new TransmittalTypes.PWScheduleEntry(BRIRIBEX.Model.Enum.ActiveDueDateType.Response, default(DateTime?), default(int?), -1);
		}
		// Outside the empty case, the day count is always set, even when negative. For example,
		// {0, x, 5, -1, 2} skips the shortcut because word 2 is 5; it yields no date, 5 days and
		// -1, with the type taken from word 4.
		int? dueDays = fields[2];
		// A date word of 0 means no date, so only nonzero values are converted.
		DateTime? dueDate = fields[0] != 0 ? ToManaged(fields[0]) : default(DateTime?);
		// Word 4 goes through the enum mapping below, so a native None yields a null type here
		// rather than an exception.
		return new TransmittalTypes.PWScheduleEntry(ToManaged((ActiveDueDateType)fields[4]), dueDate, dueDays, fields[3]);
	}

	internal static unsafe ViewColumnDescription.TargetType ToNative(DataCommunication* dataCommunication, TransmittalTypes.PWViewColumnDataType dataType)
	{
		switch (dataType)
		{
			case TransmittalTypes.PWViewColumnDataType.String:
				return ViewColumnDescription.TargetType.String;
			case TransmittalTypes.PWViewColumnDataType.Integer:
				return ViewColumnDescription.TargetType.Integer;
			case TransmittalTypes.PWViewColumnDataType.Double:
				return ViewColumnDescription.TargetType.Double;
			case TransmittalTypes.PWViewColumnDataType.DateTime:
				return ViewColumnDescription.TargetType.DateTime;
			case TransmittalTypes.PWViewColumnDataType.Boolean:
				return ViewColumnDescription.TargetType.Boolean;
			case TransmittalTypes.PWViewColumnDataType.Char:
				return ViewColumnDescription.TargetType.Char;
			case TransmittalTypes.PWViewColumnDataType.Guid:
				return ViewColumnDescription.TargetType.Guid;
		}
		// Any data type outside the seven listed members stops the conversion with a general
		// exception, not an ArgumentException.
		throw new Exception("Invalid column type");
	}

	internal static unsafe void ToNative(DataCommunication* dataCommunication, TransmittalTypes.PWProjectSchedulingSettings PWProjectSchedulingSettings, ProjectSchedulingSettings* schedulingSettings)
	{
		// A null settings object leaves the native record untouched rather than zeroing it.
		if (PWProjectSchedulingSettings != null)
		{
			int* fields = (int*)schedulingSettings;
			fields[0] = PWProjectSchedulingSettings.DefaultTransmittalAcknowledgementDueDaysAfterIssue;
			fields[1] = PWProjectSchedulingSettings.DefaultTransmittalResponseDueDaysAfterIssue;
			fields[2] = PWProjectSchedulingSettings.DefaultRfiAcknowledgementDueDaysAfterIssue;
			fields[3] = PWProjectSchedulingSettings.DefaultRfiResponseDueDaysAfterIssue;
			*(bool*)((byte*)schedulingSettings + 16) = PWProjectSchedulingSettings.IsRfiResponseDueDateResetRequired;
		}
	}

	internal static unsafe void DestroyDocumentDisplayValue(DocumentDisplayValue* value)
	{
		// Only the string at offset 16 owns memory; the first 16 bytes need no release.
		WStringTidy((std.WString*)((byte*)value + 16), true, 0u);
	}

	internal static unsafe BTSTypes.Operations.CopiedResponse ToManaged(DataCommunication* dataCommunication, CopiedResponse* native)
	{
		BTSTypes.Operations.CopiedResponse response = new BTSTypes.Operations.CopiedResponse();
		// The copy date is the native int at offset 4, converted by ToManaged. The response id is
		// the GUID at offset 12.
		response.CopyDate = ToManaged(*(int*)((byte*)native + 4));
		response.Id = FromGUID((_GUID*)((byte*)native + 12));
		return response;
	}

	internal static BRIRIBEX.Model.Enum.ActiveDueDateType? ToManaged(ActiveDueDateType native)
	{
		switch (native)
		{
			case ActiveDueDateType.None:
				// None has no managed counterpart and maps to null. The result is therefore
				// nullable, and callers such as ToScheduleEntry pass that null through.
				return null;
			case ActiveDueDateType.Acknowledgement:
				return BRIRIBEX.Model.Enum.ActiveDueDateType.Acknowledgement;
			case ActiveDueDateType.Response:
				return BRIRIBEX.Model.Enum.ActiveDueDateType.Response;
		}
		throw new ArgumentException("unexpected member in ::ActiveDueDateType");
	}

	internal static unsafe TransmittalTypes.FileBindingInfo ToManaged(DataCommunication* dataCommunication, FileBindingsInfo* @managed)
	{
		TransmittalTypes.FileBindingInfo binding = new TransmittalTypes.FileBindingInfo();
		byte* info = (byte*)@managed;
		// The repository id string starts at offset 0. When the word at offset 20 is 8 or more,
		// the characters are behind the pointer stored at offset 0; otherwise they sit inline in
		// the first bytes.
		char* repositoryId = *(uint*)(info + 20) >= 8u ? *(char**)info : (char*)info;
		binding.RepositoryId = new string(repositoryId);
		binding.VersionNo = *(int*)(info + 72);
		// The three GUIDs are contiguous 16-byte blocks at 24, 40 and 56, each copied by value
		// with PtrToStructure. The version number follows them at offset 72.
		binding.FileId = (Guid)Marshal.PtrToStructure(new IntPtr(info + 24), typeof(Guid));
		binding.ProjectWiseId = (Guid)Marshal.PtrToStructure(new IntPtr(info + 40), typeof(Guid));
		binding.BindId = (Guid)Marshal.PtrToStructure(new IntPtr(info + 56), typeof(Guid));
		return binding;
	}

	internal static unsafe bool MatchesRecipientName(RecipientNameClosure* closure, TrRecipient* recipient)
	{
		byte* recipientName = (byte*)recipient + 84;
		// The recipient's name string is embedded at offset 84. The searched name is reached
		// through the pointer in the closure's first word, and both are resolved with the same
		// inline-or-pointer test.
		char* right = *(uint*)(recipientName + 20) >= 8u ? *(char**)recipientName : (char*)recipientName;
		byte* searchedName = *(byte**)closure;
		char* left = *(uint*)(searchedName + 20) >= 8u ? *(char**)searchedName : (char*)searchedName;
		// Names match regardless of case, so "abc" and "ABC" select the same recipient.
		return StrCmpIW(left, right) == 0;
	}

	internal static unsafe TransmittalTypes.EBStorageSettings ToStorageSettings(DataCommunication* dataCommunication, EBStorageInfo* settings)
	{
		byte* info = (byte*)settings;
		// The GUID is the first 16 bytes. Three strings follow at 16, 40 and 64, each 24 bytes
		// apart, and a flag byte sits at 88.
		Guid id = (Guid)Marshal.PtrToStructure(new IntPtr(settings), typeof(Guid));
		byte* third = info + 64;
		char* thirdText = *(uint*)(third + 20) >= 8u ? *(char**)third : (char*)third;
		byte* second = info + 40;
		char* secondText = *(uint*)(second + 20) >= 8u ? *(char**)second : (char*)second;
		byte* first = info + 16;
		char* firstText = *(uint*)(first + 20) >= 8u ? *(char**)first : (char*)first;
		// The strings are resolved from last to first, but they are passed in offset order: 16,
		// then 40, then 64.
		return new TransmittalTypes.EBStorageSettings(id, new string(firstText), new string(secondText), new string(thirdText), info[88] != 0);
	}

	internal static unsafe DraftIssuingState ToNative(DataCommunication* dataCommunication, TransmittalTypes.DraftIssuingStates draftIssuingState)
	{
		// None is handled before the switch, so only the six active states reach the lookup. Any
		// other value throws.
		if (draftIssuingState != TransmittalTypes.DraftIssuingStates.None)
		{
			switch (draftIssuingState)
			{
				case TransmittalTypes.DraftIssuingStates.Draft:
					return DraftIssuingState.Draft;
				case TransmittalTypes.DraftIssuingStates.Queued:
					return DraftIssuingState.Queued;
				case TransmittalTypes.DraftIssuingStates.Issuing:
					return DraftIssuingState.Issuing;
				case TransmittalTypes.DraftIssuingStates.Issued:
					return DraftIssuingState.Issued;
				case TransmittalTypes.DraftIssuingStates.Failed:
					return DraftIssuingState.Failed;
				case TransmittalTypes.DraftIssuingStates.Cancelled:
					return DraftIssuingState.Cancelled;
			}
			throw new ArgumentException("unexpected member in TransmittalTypes::DraftIssuingStates");
		}
		return DraftIssuingState.None;
	}

	internal static unsafe TransmittalStatus ToNative(DataCommunication* dataCommunication, TransmittalTypes.TransmittalStatuses transmittalStatus)
	{
		switch (transmittalStatus)
		{
			case TransmittalTypes.TransmittalStatuses.Draft:
				return TransmittalStatus.Draft;
			case TransmittalTypes.TransmittalStatuses.Issued:
				return TransmittalStatus.Issued;
			case TransmittalTypes.TransmittalStatuses.Acknowledged:
				return TransmittalStatus.Acknowledged;
			case TransmittalTypes.TransmittalStatuses.Responded:
				return TransmittalStatus.Responded;
			case TransmittalTypes.TransmittalStatuses.Closed:
				return TransmittalStatus.Closed;
			case TransmittalTypes.TransmittalStatuses.Cancelled:
				return TransmittalStatus.Cancelled;
			case TransmittalTypes.TransmittalStatuses.Superseded:
				return TransmittalStatus.Superseded;
		}
		// Each of the seven statuses has its own native member, so this mapping never merges two
		// statuses.
		throw new ArgumentException("unexpected member in TransmittalTypes::TransmittalStatuses");
	}

	internal static unsafe BRIRIBEX.Model.Enum.PackageStateFilterType ToManaged(DataCommunication* dataCommunication, IDataCommunication.PackageStateFilter stateFilter)
	{
		switch (stateFilter)
		{
			case IDataCommunication.PackageStateFilter.All:
				return BRIRIBEX.Model.Enum.PackageStateFilterType.All;
			case IDataCommunication.PackageStateFilter.Open:
				return BRIRIBEX.Model.Enum.PackageStateFilterType.Open;
			case IDataCommunication.PackageStateFilter.Closed:
				return BRIRIBEX.Model.Enum.PackageStateFilterType.Closed;
			case IDataCommunication.PackageStateFilter.Default:
				// Default collapses to All. As a result, a managed All cannot tell which of the
				// two native filters produced it.
				return BRIRIBEX.Model.Enum.PackageStateFilterType.All;
		}
		throw new ArgumentException("Unexpected member in PackageStateFilter");
	}

	internal static unsafe RFIPersistedInfo.RFIStatuses ToNative(DataCommunication* dataCommunication, TransmittalTypes.RFIStatuses rfiStatus)
	{
		switch (rfiStatus)
		{
			case TransmittalTypes.RFIStatuses.Draft:
				return RFIPersistedInfo.RFIStatuses.Draft;
			case TransmittalTypes.RFIStatuses.Open:
				return RFIPersistedInfo.RFIStatuses.Open;
			case TransmittalTypes.RFIStatuses.Responded:
				return RFIPersistedInfo.RFIStatuses.Responded;
			case TransmittalTypes.RFIStatuses.Closed:
				return RFIPersistedInfo.RFIStatuses.Closed;
			case TransmittalTypes.RFIStatuses.Cancelled:
				return RFIPersistedInfo.RFIStatuses.Cancelled;
			case TransmittalTypes.RFIStatuses.Overdue:
				return RFIPersistedInfo.RFIStatuses.Overdue;
		}
		// Overdue is mapped like the other statuses, so callers can pass a derived status as well
		// as a stored one.
		throw new ArgumentException("unexpected member in TransmittalTypes::RFIStatuses");
	}

	internal static unsafe ConfidentialPackageAccess ToNative(DataCommunication* dataCommunication, BRIRIBEX.Model.Enum.ConfidentialPackageAccess confidentialPackageAccess)
	{
		switch (confidentialPackageAccess)
		{
			case BRIRIBEX.Model.Enum.ConfidentialPackageAccess.NotConfidential:
				return ConfidentialPackageAccess.NotConfidential;
			case BRIRIBEX.Model.Enum.ConfidentialPackageAccess.Restricted:
				return ConfidentialPackageAccess.Restricted;
			case BRIRIBEX.Model.Enum.ConfidentialPackageAccess.Private:
				return ConfidentialPackageAccess.Private;
		}
		throw new ArgumentException("unexpected member in BTS::Model::Enum::ConfidentialPackageAccess");
	}

	internal static unsafe void FillTransmittalPersistedInfo(DataCommunication* dataCommunication, TransmittalPersistedInfo* outPersistedInfo, TransmittalTypes.PWTransmittalInfo projectInfo)
	{
		// The int at offset 4 of the persisted info is read before ResetTransmittalPersistedInfo
		// runs. Keeping this order means StoreProjectInfo sees the value as it was before the
		// reset.
		StoreProjectInfo(dataCommunication, projectInfo, *(int*)((byte*)outPersistedInfo + 4));
		ResetTransmittalPersistedInfo(outPersistedInfo);
		TransmittalTypes.PWTransmittal[] transmittals = projectInfo.Transmittals;
		// Only the first transmittal is converted. A null or empty array leaves the record exactly
		// as the reset left it.
		if (transmittals != null && transmittals.Length != 0)
		{
			ToNative(dataCommunication, transmittals[0], outPersistedInfo);
		}
	}

	internal static unsafe void CopyToNative(TransmittalTypes.InternalUserPermissions @managed, InternalUserPermissions* native)
	{
		byte* fields = (byte*)native;
		*(bool*)(fields + 4) = @managed.IsAdmin;
		*(bool*)(fields + 5) = @managed.IsRightViewPackage;
		*(bool*)(fields + 7) = @managed.IsRightPublishTransmittal;
		*(bool*)(fields + 6) = @managed.IsRightReceiveSubmittal;
		*(bool*)(fields + 8) = @managed.IsRightReviewAnswer;
	}

	internal static unsafe void CopyToManaged(InternalUserPermissions* native, TransmittalTypes.InternalUserPermissions @managed)
	{
		byte* fields = (byte*)native;
		// Any nonzero byte reads as true, so native values other than 0 and 1 still convert
		// cleanly.
		@managed.IsAdmin = fields[4] != 0;
		@managed.IsRightViewPackage = fields[5] != 0;
		@managed.IsRightPublishTransmittal = fields[7] != 0;
		@managed.IsRightReceiveSubmittal = fields[6] != 0;
		@managed.IsRightReviewAnswer = fields[8] != 0;
	}

	internal static unsafe InternalUserPermissions* CopyPermissions(InternalUserPermissions* target, InternalUserPermissions* source)
	{
		byte* to = (byte*)target;
		byte* from = (byte*)source;
		// Only the five flag bytes are copied; bytes 0 to 3 of the target keep their old contents.
		// The target is returned so the call can be chained.
		to[4] = from[4];
		to[5] = from[5];
		to[6] = from[6];
		to[7] = from[7];
		to[8] = from[8];
		return target;
	}

	internal static unsafe DataStorageSettings.StorageSubFolders ToNative(DataCommunication* dataCommunication, BTSTypes.SubfoldersPattern @managed)
	{
		switch (@managed)
		{
			case BTSTypes.SubfoldersPattern.None:
				return DataStorageSettings.StorageSubFolders.None;
			case BTSTypes.SubfoldersPattern.Year:
				return DataStorageSettings.StorageSubFolders.Year;
			case BTSTypes.SubfoldersPattern.YearMonth:
				return DataStorageSettings.StorageSubFolders.YearMonth;
			case BTSTypes.SubfoldersPattern.YearMonthDay:
				return DataStorageSettings.StorageSubFolders.YearMonthDay;
			case BTSTypes.SubfoldersPattern.Project:
				return DataStorageSettings.StorageSubFolders.Project;
			case BTSTypes.SubfoldersPattern.ProjectYear:
				return DataStorageSettings.StorageSubFolders.ProjectYear;
			case BTSTypes.SubfoldersPattern.ProjectYearMonth:
				return DataStorageSettings.StorageSubFolders.ProjectYearMonth;
		}
		// The seven patterns map one to one in both directions with the ToManaged overload below.
		// A value added to only one side throws here.
		throw new ArgumentException("unexpected member in TransmittalTypes::StorageSubFolders");
	}

	internal static unsafe BTSTypes.SubfoldersPattern ToManaged(DataCommunication* dataCommunication, DataStorageSettings.StorageSubFolders native)
	{
		switch (native)
		{
			case DataStorageSettings.StorageSubFolders.None:
				return BTSTypes.SubfoldersPattern.None;
			case DataStorageSettings.StorageSubFolders.Year:
				return BTSTypes.SubfoldersPattern.Year;
			case DataStorageSettings.StorageSubFolders.YearMonth:
				return BTSTypes.SubfoldersPattern.YearMonth;
			case DataStorageSettings.StorageSubFolders.YearMonthDay:
				return BTSTypes.SubfoldersPattern.YearMonthDay;
			case DataStorageSettings.StorageSubFolders.Project:
				return BTSTypes.SubfoldersPattern.Project;
			case DataStorageSettings.StorageSubFolders.ProjectYear:
				return BTSTypes.SubfoldersPattern.ProjectYear;
			case DataStorageSettings.StorageSubFolders.ProjectYearMonth:
				return BTSTypes.SubfoldersPattern.ProjectYearMonth;
		}
		throw new ArgumentException("unexpected member in ::DataStorageSettings::StorageSubFolders");
	}

	internal static unsafe TransmittalTypes.ProjectTransmittalListType ToManaged(DataCommunication* dataCommunication, TransmittalListType listType)
	{
		switch (listType)
		{
			case TransmittalListType.Incoming:
				return TransmittalTypes.ProjectTransmittalListType.Incoming;
			case TransmittalListType.Outgoing:
				return TransmittalTypes.ProjectTransmittalListType.Outgoing;
			case TransmittalListType.Drafts:
				return TransmittalTypes.ProjectTransmittalListType.Drafts;
		}
		// Only the three list types are mapped. Anything else throws a general exception.
		throw new Exception("~Unknown transmittal list type.");
	}

	internal static unsafe TransmittalTypes.PWResponseType ToManaged(DataCommunication* dataCommunication, _response_status nativeType)
	{
		switch (nativeType)
		{
			case _response_status.Approved:
				return TransmittalTypes.PWResponseType.Approved;
			case _response_status.ApprovedWithComments:
				return TransmittalTypes.PWResponseType.ApprovedWithComments;
			case _response_status.Rejected:
				return TransmittalTypes.PWResponseType.Rejected;
			case _response_status.ReviseAndResubmit:
				return TransmittalTypes.PWResponseType.ReviseAndResubmit;
			case _response_status.ForInformation:
				return TransmittalTypes.PWResponseType.ForInformation;
			case _response_status.NoResponse:
				return TransmittalTypes.PWResponseType.NoResponse;
			case _response_status.Other:
				return TransmittalTypes.PWResponseType.Other;
		}
		// All seven response statuses have managed counterparts. Any other native value throws a
		// general exception, not an ArgumentException.
		throw new Exception("~Unknown transmittal response type.");
	}
}
