/*
 * Copies managed transmittal data into native arrays and manages the native memory behind them.
 * ToNative sizes the target through a per-type helper, then hands each managed item to daz with
 * the address of its slot: the array's start address plus index times the element stride. Allocate
 * and AllocateBuffer check that count times element size fits in 32 bits before calling @new, and
 * CalculateGrowth picks the next capacity. DestroyRange, DestroyPayload, DestroyNode and
 * TidyVector tear elements and storage down. Addresses are read and written as 32-bit ints at
 * fixed byte offsets, so each stride must match the size used by the matching growth, allocate and
 * destroy routines.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;
using std;

internal partial class Module1
{
	internal static unsafe zz* Allocate(aab* _Alnod, uint _Count)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 34636833u)
			{
				result = @new(_Count * 124u);
			}
			if (result == null)
			{
				// Reached both when the size check failed and when @new returned null; if fjm
				// returns, null is handed back.
				fjm();
				return null;
			}
		}
		return (zz*)result;
	}

	/// <summary>
	/// Same scheme with 32-byte elements: 134217727 × 32 = 4294967264 is the last product that fits
	/// in a uint.
	/// </summary>
	internal static unsafe aaw* Allocate(ada* _Alnod, uint _Count)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 134217727u)
			{
				result = @new(_Count * 32u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (aaw*)result;
	}

	/// <summary>
	/// 48-byte elements: 89478485 × 48 = 4294967280.
	/// </summary>
	internal static unsafe acm* Allocate(acl* _Alnod, uint _Count)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 89478485u)
			{
				result = @new(_Count * 48u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (acm*)result;
	}

	/// <summary>
	/// 20-byte elements: 214748364 × 20 = 4294967280.
	/// </summary>
	internal static unsafe abf* Allocate(adb* _Alnod, uint _Count)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 214748364u)
			{
				result = @new(_Count * 20u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (abf*)result;
	}

	/// <summary>
	/// 124-byte elements, with the same limit as the aab overload.
	/// </summary>
	internal static unsafe acp* Allocate(aco* _Alnod, uint _Count)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 34636833u)
			{
				result = @new(_Count * 124u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (acp*)result;
	}

	/// <summary>
	/// 48-byte elements, with the same limit as the acm overload.
	/// </summary>
	internal static unsafe acs* Allocate(acr* _Alnod, uint _Count)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 89478485u)
			{
				result = @new(_Count * 48u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (acs*)result;
	}

	/// <summary>
	/// Any non-zero Compare result, negative or positive, counts as different.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool NotEqual(eg* _Left, eg* _Right)
	{
		return Compare(_Left, _Right) != 0;
	}

	/// <summary>
	/// A null or empty array goes to dpl instead of being sized. Otherwise efv is called with the
	/// length, and native's first word is read inside the loop, after efv, so any start address efv
	/// stores there is used. For three items, daz writes to base, base+192 and base+384.
	/// </summary>
	internal static unsafe void ToNative(DataCommunication* communication, ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes.PWTrExternalPerson[] managed, tx* native)
	{
		if (managed != null && managed.GetLength(0) > 0)
		{
			efv(native, (uint)managed.GetLength(0));
			int index = 0;
			if (index < managed.GetLength(0))
			{
				int offset = 0;
				do
				{
					daz(communication, managed[index], offset + *(int*)native);
					index++;
					// The 192-byte stride must match the 192 that CalculateGrowth(tx*) divides by.
					offset += 192;
				}
				while (index < managed.GetLength(0));
			}
		}
		else
		{
			dpl(native);
		}
	}

	/// <summary>
	/// True when the first 32-bit word of _Right is non-zero; only that word is examined.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool NotNull(void* _Left, tv* _Right)
	{
		bool result = ((*(int*)_Right == 0) ? false : true);
		return result != false;
	}

	/// <summary>
	/// Same pattern with a 556-byte stride, which DestroyRange(AdvisoryResponse*) also steps by;
	/// dng sizes and dsh takes the null or empty case.
	/// </summary>
	internal static unsafe void ToNative(DataCommunication* communication, ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes.PWRFIAdvisoryResponse[] managed, vl* native)
	{
		if (managed != null && managed.GetLength(0) > 0)
		{
			dng(native, (uint)managed.GetLength(0));
			int index = 0;
			if (index < managed.GetLength(0))
			{
				int offset = 0;
				do
				{
					daz(communication, managed[index], offset + *(int*)native);
					index++;
					offset += 556;
				}
				while (index < managed.GetLength(0));
			}
		}
		else
		{
			dsh(native);
		}
	}

	/// <summary>
	/// 616-byte stride, shared with CalculateGrowth(vm*) and DestroyRange(RFIResponse*); the
	/// address sum is written in the other order but gives the same value.
	/// </summary>
	internal static unsafe void ToNative(DataCommunication* communication, ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes.PWRFIResponse[] managed, vm* native)
	{
		if (managed != null && managed.GetLength(0) > 0)
		{
			egb(native, (uint)managed.GetLength(0));
			int index = 0;
			if (index < managed.GetLength(0))
			{
				int offset = 0;
				do
				{
					daz(communication, managed[index], *(int*)native + offset);
					index++;
					offset += 616;
				}
				while (index < managed.GetLength(0));
			}
		}
		else
		{
			dnh(native);
		}
	}

	/// <summary>
	/// Sizing uses Count, while the writes follow the enumerator. Count must therefore equal the
	/// number of items enumerated, or slots are left unwritten or written past the sized storage.
	/// The 28-byte stride matches CalculateGrowth(vj*).
	/// </summary>
	internal static unsafe void ToNative(DataCommunication* communication, ICollection<ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes.PWCopiedResponse> managed, vj* native)
	{
		if (managed != null && managed.Count > 0)
		{
			efx(native, (uint)managed.Count);
			IEnumerator<ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes.PWCopiedResponse> enumerator = managed.GetEnumerator();
			if (enumerator.MoveNext())
			{
				int offset = 0;
				do
				{
					int address = offset + *(int*)native;
					daz(communication, enumerator.Current, address);
					offset += 28;
				}
				while (enumerator.MoveNext());
			}
		}
		else
		{
			dnc(native);
		}
	}

	/// <summary>
	/// Same as the PWCopiedResponse overload with a 32-byte stride, matching CalculateGrowth(vk*)
	/// and DestroyRange(ForwardedResponsesConsolidationInfo*).
	/// </summary>
	internal static unsafe void ToNative(DataCommunication* communication, ICollection<ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes.PWForwardedResponsesConsolidationInfo> managed, vk* native)
	{
		if (managed != null && managed.Count > 0)
		{
			efy(native, (uint)managed.Count);
			IEnumerator<ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes.PWForwardedResponsesConsolidationInfo> enumerator = managed.GetEnumerator();
			if (enumerator.MoveNext())
			{
				int offset = 0;
				do
				{
					int address = offset + *(int*)native;
					daz(communication, enumerator.Current, address);
					offset += 32;
				}
				while (enumerator.MoveNext());
			}
		}
		else
		{
			dne(native);
		}
	}

	/// <summary>
	/// Takes the ResponseAttachment pointer held in _Right's first word and zeroes that word so
	/// _Right no longer refers to it. The pointer then goes to ejy; _This's two words are zeroed
	/// first so ejy starts from an empty target.
	/// </summary>
	internal static unsafe qf* MoveConstruct(qf* _This, qb* _Right)
	{
		*(int*)_This = 0;
		*(int*)((byte*)_This + 4) = 0;
		ResponseAttachment* responseAttachment = (ResponseAttachment*)*(int*)_Right;
		*(int*)_Right = 0;
		ejy(_This, responseAttachment, *(ni*)_Right);
		return _This;
	}

	/// <summary>
	/// 972-byte stride, matching Allocate(aer*), CalculateGrowth(adq*) and
	/// DestroyRange(ForwardedRFIInfo*).
	/// </summary>
	internal static unsafe void ToNative(DataCommunication* communication, ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes.PWForwardedRFIInfo[] managed, adq* native)
	{
		if (managed != null && managed.GetLength(0) > 0)
		{
			egc(native, (uint)managed.GetLength(0));
			int index = 0;
			if (index < managed.GetLength(0))
			{
				int offset = 0;
				do
				{
					daz(communication, managed[index], offset + *(int*)native);
					index++;
					offset += 972;
				}
				while (index < managed.GetLength(0));
			}
		}
		else
		{
			egd(native);
		}
	}

	/// <summary>
	/// 384-byte stride, matching Allocate(aeq*), CalculateGrowth(adr*) and
	/// DestroyRange(ForwardedTrInfo*).
	/// </summary>
	internal static unsafe void ToNative(DataCommunication* communication, ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes.PWForwardedTrInfo[] managed, adr* native)
	{
		if (managed != null && managed.GetLength(0) > 0)
		{
			efz(native, (uint)managed.GetLength(0));
			int index = 0;
			if (index < managed.GetLength(0))
			{
				int offset = 0;
				do
				{
					daz(communication, managed[index], offset + *(int*)native);
					index++;
					offset += 384;
				}
				while (index < managed.GetLength(0));
			}
		}
		else
		{
			ega(native);
		}
	}

	/// <summary>
	/// 128-byte stride, matching the shift by 7 in CalculateGrowth(vb*).
	/// </summary>
	internal static unsafe void ToNative(DataCommunication* communication, ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes.NotificationSetting[] managed, vb* native)
	{
		if (managed != null && managed.GetLength(0) > 0)
		{
			efw(native, (uint)managed.GetLength(0));
			int index = 0;
			if (index < managed.GetLength(0))
			{
				int offset = 0;
				do
				{
					daz(communication, managed[index], *(int*)native + offset);
					index++;
					offset += 128;
				}
				while (index < managed.GetLength(0));
			}
		}
		else
		{
			drf(native);
		}
	}

	/// <summary>
	/// 276-byte stride, matching DestroyRange(TrRecipient*).
	/// </summary>
	internal static unsafe void ToNative(DataCommunication* communication, ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes.PWTrRecipient[] managed, ty* native)
	{
		if (managed != null && managed.GetLength(0) > 0)
		{
			dkq(native, (uint)managed.GetLength(0));
			int index = 0;
			if (index < managed.GetLength(0))
			{
				int offset = 0;
				do
				{
					daz(communication, managed[index], offset + *(int*)native);
					index++;
					offset += 276;
				}
				while (index < managed.GetLength(0));
			}
		}
		else
		{
			dks(native);
		}
	}

	/// <summary>
	/// Assigns the two members of each 48-byte element, at offsets 0 and 24, from the source range
	/// into already-constructed destination elements. It returns the address just past the last one
	/// written, and an empty range returns _Dest unchanged. The destination must hold at least as
	/// many elements as [_First, _Last).
	/// </summary>
	internal static unsafe OrganizationMember_t* CopyRange(OrganizationMember_t* _First, OrganizationMember_t* _Last, OrganizationMember_t* _Dest)
	{
		OrganizationMember_t* dest = _Dest;
		OrganizationMember_t* source = _First;
		if (_First != _Last)
		{
			// delta is the fixed byte distance from destination to source, so dest + delta points
			// at the current source element. With _First at 1000 and _Dest at 400, delta is 600
			// and dest 448 maps to source 1048.
			int delta = (int)((byte*)_First - (byte*)_Dest);
			do
			{
				fmm((eg*)dest, (eg*)source);
				// dest + delta + 24 is source + 24, the source's second member.
				fmm((eg*)((byte*)dest + 24), (eg*)((byte*)dest + delta + 24));
				dest = (OrganizationMember_t*)((byte*)dest + 48);
				source = (OrganizationMember_t*)((byte*)source + 48);
			}
			while (source != _Last);
		}
		return dest;
	}

	/// <summary>
	/// Runs cya on each 48-byte element without freeing the memory; an empty range does nothing.
	/// _Last must be reachable from _First in whole 48-byte steps, because the loop stops only on
	/// exact equality.
	/// </summary>
	internal static unsafe void DestroyRange(OrganizationMember_t* _First, OrganizationMember_t* _Last, yd* _Al)
	{
		OrganizationMember_t* current = _First;
		if (_First != _Last)
		{
			do
			{
				cya(current);
				current = (OrganizationMember_t*)((byte*)current + 48);
			}
			while (current != _Last);
		}
	}

	/// <summary>
	/// Same walk over 24-byte elements, calling chy with true and 0 on each.
	/// </summary>
	internal static unsafe void DestroyRange(eg* _First, eg* _Last, xz* _Al)
	{
		eg* current = _First;
		if (_First != _Last)
		{
			do
			{
				chy(current, true, 0u);
				current = (eg*)((byte*)current + 24);
			}
			while (current != _Last);
		}
	}

	/// <summary>
	/// 192-byte elements, the same stride ToNative uses for PWTrExternalPerson.
	/// </summary>
	internal static unsafe void DestroyRange(ExternalUser* _First, ExternalUser* _Last, ye* _Al)
	{
		ExternalUser* current = _First;
		if (_First != _Last)
		{
			do
			{
				cyd(current);
				current = (ExternalUser*)((byte*)current + 192);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(TrRecipient* _First, TrRecipient* _Last, yg* _Al)
	{
		TrRecipient* current = _First;
		if (_First != _Last)
		{
			do
			{
				daq(current);
				current = (TrRecipient*)((byte*)current + 276);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(ViewColumnTemplate* _First, ViewColumnTemplate* _Last, yl* _Al)
	{
		ViewColumnTemplate* current = _First;
		if (_First != _Last)
		{
			do
			{
				dbt(current);
				current = (ViewColumnTemplate*)((byte*)current + 100);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(RFICustomAttributeTemplate* _First, RFICustomAttributeTemplate* _Last, ym* _Al)
	{
		RFICustomAttributeTemplate* current = _First;
		if (_First != _Last)
		{
			do
			{
				cyq(current);
				current = (RFICustomAttributeTemplate*)((byte*)current + 160);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(TrFolder* _First, TrFolder* _Last, ys* _Al)
	{
		TrFolder* current = _First;
		if (_First != _Last)
		{
			do
			{
				dby(current);
				current = (TrFolder*)((byte*)current + 56);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(ResponseType* _First, ResponseType* _Last, yv* _Al)
	{
		ResponseType* current = _First;
		if (_First != _Last)
		{
			do
			{
				czj(current);
				current = (ResponseType*)((byte*)current + 72);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(ResponseAdditionalReview* _First, ResponseAdditionalReview* _Last, yw* _Al)
	{
		ResponseAdditionalReview* current = _First;
		if (_First != _Last)
		{
			do
			{
				ddg(current);
				current = (ResponseAdditionalReview*)((byte*)current + 196);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(NotificationTemplate* _First, NotificationTemplate* _Last, zt* _Al)
	{
		NotificationTemplate* current = _First;
		if (_First != _Last)
		{
			do
			{
				eyf(current);
				current = (NotificationTemplate*)((byte*)current + 128);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(Purpose* _First, Purpose* _Last, zu* _Al)
	{
		Purpose* current = _First;
		if (_First != _Last)
		{
			do
			{
				dad(current);
				current = (Purpose*)((byte*)current + 88);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(RelatedVersion* _First, RelatedVersion* _Last, aai* _Al)
	{
		RelatedVersion* current = _First;
		if (_First != _Last)
		{
			do
			{
				dcx(current);
				current = (RelatedVersion*)((byte*)current + 104);
			}
			while (current != _Last);
		}
	}

	/// <summary>
	/// Each 32-byte element is passed to dsd as a vj*, so its layout must begin with that of vj.
	/// </summary>
	internal static unsafe void DestroyRange(ForwardedResponsesConsolidationInfo* _First, ForwardedResponsesConsolidationInfo* _Last, aan* _Al)
	{
		ForwardedResponsesConsolidationInfo* current = _First;
		if (_First != _Last)
		{
			do
			{
				dsd((vj*)current);
				current = (ForwardedResponsesConsolidationInfo*)((byte*)current + 32);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(AdvisoryResponse* _First, AdvisoryResponse* _Last, aao* _Al)
	{
		AdvisoryResponse* current = _First;
		if (_First != _Last)
		{
			do
			{
				eye(current);
				current = (AdvisoryResponse*)((byte*)current + 556);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(RFIResponse* _First, RFIResponse* _Last, aap* _Al)
	{
		RFIResponse* current = _First;
		if (_First != _Last)
		{
			do
			{
				das(current);
				current = (RFIResponse*)((byte*)current + 616);
			}
			while (current != _Last);
		}
	}

	/// <summary>
	/// Only the member at byte 28 of each 40-byte element is destroyed, through dpk; the bytes
	/// before offset 28 get no per-element call.
	/// </summary>
	internal static unsafe void DestroyRange(IssueTask* _First, IssueTask* _Last, abp* _Al)
	{
		IssueTask* current = _First;
		if (_First != _Last)
		{
			do
			{
				dpk((oo*)((byte*)current + 28));
				current = (IssueTask*)((byte*)current + 40);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(PWValueListEntry* _First, PWValueListEntry* _Last, yj* _Al)
	{
		PWValueListEntry* current = _First;
		if (_First != _Last)
		{
			do
			{
				cyk(current);
				current = (PWValueListEntry*)((byte*)current + 72);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(DxmAttr* _First, DxmAttr* _Last, zv* _Al)
	{
		DxmAttr* current = _First;
		if (_First != _Last)
		{
			do
			{
				dez(current);
				current = (DxmAttr*)((byte*)current + 52);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(PWEBValueListEntry* _First, PWEBValueListEntry* _Last, yk* _Al)
	{
		PWEBValueListEntry* current = _First;
		if (_First != _Last)
		{
			do
			{
				dhj(current);
				current = (PWEBValueListEntry*)((byte*)current + 120);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(TrAuditRecord* _First, TrAuditRecord* _Last, aaf* _Al)
	{
		TrAuditRecord* current = _First;
		if (_First != _Last)
		{
			do
			{
				ddy(current);
				current = (TrAuditRecord*)((byte*)current + 80);
			}
			while (current != _Last);
		}
	}

	/// <summary>
	/// The limit 107374182 keeps count × 40 within a uint (4294967280); a count of 0 returns null
	/// without calling fjm.
	/// </summary>
	internal static unsafe xx* AllocateBuffer(uint _Count, xx* _Result_space)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 107374182u)
			{
				result = @new(_Count * 40u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (xx*)result;
	}

	/// <summary>
	/// 64-byte elements: 67108863 × 64 = 4294967232.
	/// </summary>
	internal static unsafe yy* AllocateBuffer(uint _Count, yy* _Result_space)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 67108863u)
			{
				result = @new(_Count * 64u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (yy*)result;
	}

	/// <summary>
	/// Same 40-byte limit as the xx overload.
	/// </summary>
	internal static unsafe ze* AllocateBuffer(uint _Count, ze* _Result_space)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 107374182u)
			{
				result = @new(_Count * 40u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (ze*)result;
	}

	/// <summary>
	/// Same size and limit as Allocate(aab*, uint).
	/// </summary>
	internal static unsafe zz* AllocateBuffer(uint _Count, zz* _Result_space)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 34636833u)
			{
				result = @new(_Count * 124u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (zz*)result;
	}

	internal static unsafe aaw* AllocateBuffer(uint _Count, aaw* _Result_space)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 134217727u)
			{
				result = @new(_Count * 32u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (aaw*)result;
	}

	internal static unsafe acm* AllocateBuffer(uint _Count, acm* _Result_space)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 89478485u)
			{
				result = @new(_Count * 48u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (acm*)result;
	}

	internal static unsafe abf* AllocateBuffer(uint _Count, abf* _Result_space)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 214748364u)
			{
				result = @new(_Count * 20u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (abf*)result;
	}

	internal static unsafe acp* AllocateBuffer(uint _Count, acp* _Result_space)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 34636833u)
			{
				result = @new(_Count * 124u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (acp*)result;
	}

	internal static unsafe acs* AllocateBuffer(uint _Count, acs* _Result_space)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 89478485u)
			{
				result = @new(_Count * 48u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (acs*)result;
	}

	/// <summary>
	/// Changes the capacity at offset 20 to _Newcap while keeping the length at offset 16. Nothing
	/// happens when _Newcap is below the length, already equals the capacity, or cin returns false.
	/// Otherwise the length is written back and a 16-bit zero is stored just past the last
	/// character. For length 5 and new capacity 20, the zero lands at byte 10 of the pointed-to
	/// buffer.
	/// </summary>
	internal static unsafe void Reserve(eg* _This, uint _Newcap)
	{
		uint size = (uint)*(int*)((byte*)_This + 16);
		if (size <= _Newcap && *(int*)((byte*)_This + 20) != (int)_Newcap && cin(_This, _Newcap, true))
		{
			*(int*)((byte*)_This + 16) = (int)size;
			// The buffer location is chosen after cin, from the capacity it left. Characters sit
			// inline while capacity is below 8 and behind the pointer at offset 0 from 8 up, and
			// cin may have moved them between the two.
			char* buffer = ((8u <= (uint)(*(int*)((byte*)_This + 20))) ? (char*)(*(int*)_This) : (char*)_This);
			*(short*)((byte*)buffer + size * 2u) = 0;
		}
	}

	/// <summary>
	/// Compares all of _This, from position 0 over its length at offset 16, with _Right's
	/// characters and length. _Right's buffer is located by the same inline-below-8 rule as in
	/// Reserve, and eft produces the result.
	/// </summary>
	internal static unsafe int Compare(eg* _This, eg* _Right)
	{
		char* buffer = ((8u <= (uint)(*(int*)((byte*)_Right + 20))) ? (char*)(*(int*)_Right) : (char*)_Right);
		uint length = (uint)*(int*)((byte*)_Right + 16);
		return eft(_This, 0u, (uint)*(int*)((byte*)_This + 16), buffer, length);
	}

	internal static unsafe void DestroyPayload(aed* _This)
	{
	}

	/// <summary>
	/// The payload starts 16 bytes in here but 12 bytes in the other overloads, so each offset must
	/// follow its own type's layout.
	/// </summary>
	internal static unsafe void DestroyPayload(aee* _This)
	{
		czc((TrDocument*)((byte*)_This + 16));
	}

	internal static unsafe void DestroyPayload(aeg* _This)
	{
		ehh((TransmittalResponse*)((byte*)_This + 12));
	}

	internal static unsafe void DestroyPayload(aej* _This)
	{
		ehi((DxMatrixRow*)((byte*)_This + 12));
	}

	internal static unsafe void DestroyPayload(ael* _This)
	{
		ehg((ResponseChange*)((byte*)_This + 12), 0u);
	}

	/// <summary>
	/// Only the member at byte 16 of the ForwardedPackageChange, byte 28 of _This, is destroyed.
	/// </summary>
	internal static unsafe void DestroyPayload(aem* _This)
	{
		ForwardedPackageChange* change = (ForwardedPackageChange*)((byte*)_This + 12);
		dsn((vn*)((byte*)change + 16));
	}

	internal static unsafe void DestroyPayload(aen* _This)
	{
		ehj((TransmittalHead*)((byte*)_This + 12));
	}

	/// <summary>
	/// Treats aep as aes and frees its storage through TidyVector, as DestroyVector does.
	/// </summary>
	internal static unsafe void DestroyPayload(aep* _This)
	{
		TidyVector((aes*)_This);
	}

	/// <summary>
	/// Zeroing both words before Swap makes _This take _Right's pointer and count block and leaves
	/// _Right holding two zeros, so only _This owns them afterwards.
	/// </summary>
	internal static unsafe yu* MoveConstruct(yu* _This, yu* _Right)
	{
		*(int*)_This = 0;
		*(int*)((byte*)_This + 4) = 0;
		Swap(_This, _Right);
		return _This;
	}

	internal static unsafe void DestroyVector(aes* _This)
	{
		TidyVector(_This);
	}

	/// <summary>
	/// Capacity is (end of storage at offset 8 − start at offset 0) / 192, and growth is capacity ×
	/// 1.5. If that would pass 22369621 elements (22369621 × 192 = 4294967232), growth becomes 0
	/// and _Count is used as is. The result is at least _Count: capacity 4 with _Count 5 gives 6,
	/// with _Count 10 gives 10.
	/// </summary>
	internal static unsafe uint CalculateGrowth(tx* _This, uint _Count)
	{
		uint capacity = (uint)((*(int*)((byte*)_This + 8) - *(int*)_This) / 192);
		uint half = capacity >> 1;
		// Written as max − half ≥ capacity rather than capacity + half ≤ max, so the check itself
		// cannot overflow.
		uint growth = (22369621u - half >= capacity) ? (capacity + half) : 0u;
		uint result = growth;
		if (growth < _Count)
		{
			result = _Count;
		}
		return result;
	}

	/// <summary>
	/// Exchanges the _Ref_count_base pointer at offset 4 and the TrDocument pointer at offset 0
	/// word by word. No count changes, since both objects keep the same number of owners. Swapping
	/// an object with itself is skipped.
	/// </summary>
	internal static unsafe void Swap(yr* _This, yr* _Right)
	{
		if (_This != _Right)
		{
			_Ref_count_base* counter = (_Ref_count_base*)*(int*)((byte*)_This + 4);
			*(int*)((byte*)_This + 4) = *(int*)((byte*)_Right + 4);
			*(int*)((byte*)_Right + 4) = (int)counter;
			TrDocument* pointer = (TrDocument*)*(int*)_This;
			*(int*)_This = *(int*)_Right;
			*(int*)_Right = (int)pointer;
		}
	}

	/// <summary>
	/// Same exchange for ResponseAttachment pairs; MoveConstruct(yu*, yu*) relies on it.
	/// </summary>
	internal static unsafe void Swap(yu* _This, yu* _Right)
	{
		if (_This != _Right)
		{
			_Ref_count_base* counter = (_Ref_count_base*)*(int*)((byte*)_This + 4);
			*(int*)((byte*)_This + 4) = *(int*)((byte*)_Right + 4);
			*(int*)((byte*)_Right + 4) = (int)counter;
			ResponseAttachment* pointer = (ResponseAttachment*)*(int*)_This;
			*(int*)_This = *(int*)_Right;
			*(int*)_Right = (int)pointer;
		}
	}

	/// <summary>
	/// The shift by 7 divides by 128, and 33554431 × 128 = 4294967168 is the largest fitting count;
	/// otherwise it works like the tx overload.
	/// </summary>
	internal static unsafe uint CalculateGrowth(vb* _This, uint _Count)
	{
		uint capacity = (uint)(*(int*)((byte*)_This + 8) - *(int*)_This >> 7);
		uint half = capacity >> 1;
		uint growth = (33554431u - half >= capacity) ? (capacity + half) : 0u;
		uint result = growth;
		if (growth < _Count)
		{
			result = _Count;
		}
		return result;
	}

	/// <summary>
	/// 28-byte elements: 153391689 × 28 = 4294967292.
	/// </summary>
	internal static unsafe uint CalculateGrowth(vj* _This, uint _Count)
	{
		uint capacity = (uint)((*(int*)((byte*)_This + 8) - *(int*)_This) / 28);
		uint half = capacity >> 1;
		uint growth = (153391689u - half >= capacity) ? (capacity + half) : 0u;
		uint result = growth;
		if (growth < _Count)
		{
			result = _Count;
		}
		return result;
	}

	/// <summary>
	/// The shift by 5 divides by 32: 134217727 × 32 = 4294967264.
	/// </summary>
	internal static unsafe uint CalculateGrowth(vk* _This, uint _Count)
	{
		uint capacity = (uint)(*(int*)((byte*)_This + 8) - *(int*)_This >> 5);
		uint half = capacity >> 1;
		uint growth = (134217727u - half >= capacity) ? (capacity + half) : 0u;
		uint result = growth;
		if (growth < _Count)
		{
			result = _Count;
		}
		return result;
	}

	/// <summary>
	/// 384-byte elements: 11184810 × 384 = 4294967040, the same bound Allocate(aeq*) checks.
	/// </summary>
	internal static unsafe uint CalculateGrowth(adr* _This, uint _Count)
	{
		uint capacity = (uint)((*(int*)((byte*)_This + 8) - *(int*)_This) / 384);
		uint half = capacity >> 1;
		uint growth = (11184810u - half >= capacity) ? (capacity + half) : 0u;
		uint result = growth;
		if (growth < _Count)
		{
			result = _Count;
		}
		return result;
	}

	/// <summary>
	/// 616-byte elements: 6972349 × 616 = 4294966984.
	/// </summary>
	internal static unsafe uint CalculateGrowth(vm* _This, uint _Count)
	{
		uint capacity = (uint)((*(int*)((byte*)_This + 8) - *(int*)_This) / 616);
		uint half = capacity >> 1;
		uint growth = (6972349u - half >= capacity) ? (capacity + half) : 0u;
		uint result = growth;
		if (growth < _Count)
		{
			result = _Count;
		}
		return result;
	}

	/// <summary>
	/// 972-byte elements: 4418690 × 972 = 4294966680, the bound Allocate(aer*) also checks.
	/// </summary>
	internal static unsafe uint CalculateGrowth(adq* _This, uint _Count)
	{
		uint capacity = (uint)((*(int*)((byte*)_This + 8) - *(int*)_This) / 972);
		uint half = capacity >> 1;
		uint growth = (4418690u - half >= capacity) ? (capacity + half) : 0u;
		uint result = growth;
		if (growth < _Count)
		{
			result = _Count;
		}
		return result;
	}

	/// <summary>
	/// A zero start word means no storage, and the call does nothing. Otherwise fkk runs on the
	/// container base and the storage is deleted. The words at offsets 0, 4 and 8 are then zeroed,
	/// so a second call finds nothing to free.
	/// </summary>
	internal static unsafe void TidyVector(aes* _This)
	{
		if (*(int*)_This != 0)
		{
			fkk((_Container_base0*)_This);
			delete((void*)(*(int*)_This));
			*(int*)_This = 0;
			*(int*)((byte*)_This + 4) = 0;
			*(int*)((byte*)_This + 8) = 0;
		}
	}

	/// <summary>
	/// Counts above 11184810 would make count × 384 wrap, so they go to fjm.
	/// </summary>
	internal static unsafe ForwardedTrInfo* Allocate(aeq* _Alnod, uint _Count)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 11184810u)
			{
				result = @new(_Count * 384u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (ForwardedTrInfo*)result;
	}

	/// <summary>
	/// Counts above 4418690 would make count × 972 wrap.
	/// </summary>
	internal static unsafe ForwardedRFIInfo* Allocate(aer* _Alnod, uint _Count)
	{
		void* result = null;
		if (_Count != 0)
		{
			if (_Count <= 4418690u)
			{
				result = @new(_Count * 972u);
			}
			if (result == null)
			{
				fjm();
				return null;
			}
		}
		return (ForwardedRFIInfo*)result;
	}

	/// <summary>
	/// Zeroes _This's two words so eqf starts from an empty object, then eqf fills it from _Other
	/// viewed as xo.
	/// </summary>
	internal static unsafe of* Construct(of* _This, tp* _Other)
	{
		*(int*)_This = 0;
		*(int*)((byte*)_This + 4) = 0;
		eqf((xh*)_This, (xo*)_Other);
		return _This;
	}

	internal static unsafe void DestroyRange(ForwardedTrInfo* _First, ForwardedTrInfo* _Last, aeq* _Al)
	{
		ForwardedTrInfo* current = _First;
		if (_First != _Last)
		{
			do
			{
				faa(current);
				current = (ForwardedTrInfo*)((byte*)current + 384);
			}
			while (current != _Last);
		}
	}

	internal static unsafe void DestroyRange(ForwardedRFIInfo* _First, ForwardedRFIInfo* _Last, aer* _Al)
	{
		ForwardedRFIInfo* current = _First;
		if (_First != _Last)
		{
			do
			{
				fab(current);
				current = (ForwardedRFIInfo*)((byte*)current + 972);
			}
			while (current != _Last);
		}
	}

	/// <summary>
	/// Assigns the same pair of members, at offsets 0 and 24, that CopyRange copies, and returns
	/// _This so calls can chain.
	/// </summary>
	internal static unsafe OrganizationMember_t* Assign(OrganizationMember_t* _This, OrganizationMember_t* _Right)
	{
		fmm((eg*)_This, (eg*)_Right);
		fmm((eg*)((byte*)_This + 24), (eg*)((byte*)_Right + 24));
		return _This;
	}

	internal static unsafe void Release(aez* _This)
	{
		epa(_This);
	}

	/// <summary>
	/// Destroys the value 16 bytes into the node through esc, then frees the node. The FreeNode
	/// overloads skip the value, so using them on a node with a live value leaves that value's
	/// resources unreleased.
	/// </summary>
	internal static unsafe void DestroyNode(tj* _This, xm* _Newnode)
	{
		esc((tr*)((byte*)_Newnode + 16));
		delete((void*)_Newnode);
	}

	/// <summary>
	/// Frees the node's memory only; nothing inside it is destroyed.
	/// </summary>
	internal static unsafe void FreeNode(wp* _This, xm* _Pnode)
	{
		delete((void*)_Pnode);
	}

	internal static unsafe void DestroyNode(tq* _This, xq* _Newnode)
	{
		esd((ts*)((byte*)_Newnode + 16));
		delete((void*)_Newnode);
	}

	internal static unsafe void FreeNode(wr* _This, xq* _Pnode)
	{
		delete((void*)_Pnode);
	}

	internal static unsafe void DestroyNode(uq* _This, yy* _Newnode)
	{
		ese((ur*)((byte*)_Newnode + 16));
		delete((void*)_Newnode);
	}

	internal static unsafe void FreeNode(wt* _This, yy* _Pnode)
	{
		delete((void*)_Pnode);
	}

	internal static unsafe void FreeNode(wu* _This, ze* _Pnode)
	{
		delete((void*)_Pnode);
	}

	internal static unsafe void DestroyNode(uv* _This, zj* _Newnode)
	{
		esf((uw*)((byte*)_Newnode + 16));
		delete((void*)_Newnode);
	}

	internal static unsafe void FreeNode(wv* _This, zj* _Pnode)
	{
		delete((void*)_Pnode);
	}

	internal static unsafe void FreeNode(ww* _This, zn* _Pnode)
	{
		delete((void*)_Pnode);
	}

	/// <summary>
	/// The value at node offset 16 is torn down with chy(…, true, 0), the same call
	/// DestroyRange(eg*) makes per element.
	/// </summary>
	internal static unsafe void DestroyNode(va* _This, zr* _Newnode)
	{
		abt* entry = (abt*)((byte*)_Newnode + 16);
		chy((eg*)entry, true, 0u);
		delete((void*)_Newnode);
	}

	internal static unsafe void FreeNode(wx* _This, zr* _Pnode)
	{
		delete((void*)_Pnode);
	}

	/// <summary>
	/// Only the member 16 bytes into the value, byte 32 of the node, is destroyed through ddc
	/// before the node is freed.
	/// </summary>
	internal static unsafe void DestroyNode(vf* _This, zz* _Newnode)
	{
		vv* entry = (vv*)((byte*)_Newnode + 16);
		ddc((EBStorageInfo*)((byte*)entry + 16));
		delete((void*)_Newnode);
	}

	internal static unsafe void FreeNode(wy* _This, zz* _Pnode)
	{
		delete((void*)_Pnode);
	}

	internal static unsafe void FreeNode(aeu* _This, aat* _Pnode)
	{
		delete((void*)_Pnode);
	}

	internal static unsafe void FreeNode(xa* _This, acm* _Pnode)
	{
		delete((void*)_Pnode);
	}

	internal static unsafe void FreeNode(xc* _This, acp* _Pnode)
	{
		delete((void*)_Pnode);
	}

	internal static unsafe void DestroyNode(wa* _This, acs* _Newnode)
	{
		esg((adh*)((byte*)_Newnode + 16));
		delete((void*)_Newnode);
	}

	internal static unsafe void FreeNode(xd* _This, acs* _Pnode)
	{
		delete((void*)_Pnode);
	}

	/// <summary>
	/// The value at offset 16 goes through eyg, then the node is deleted; the node pointer is
	/// invalid afterwards.
	/// </summary>
	internal static unsafe void DestroyNode(abq* _This, abs* _Newnode)
	{
		eyg((abx*)((byte*)_Newnode + 16));
		delete((void*)_Newnode);
	}

	internal static unsafe void FreeNode(aev* _This, abs* _Pnode)
	{
		delete((void*)_Pnode);
	}
}
