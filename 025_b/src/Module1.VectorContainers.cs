/*
 * Supplies the low-level helpers behind several native growable arrays, along with iterator
 * helpers for node-based containers and thin wrappers over C runtime, Windows and drawing-database
 * calls. The arrays hold 4-byte values, 16-byte groups, 24-byte nodes, 8-byte values, 120-byte
 * reference elements and handler entries. Each array family follows one pattern: the container
 * pointer is reinterpreted as its allocator, element addresses are a base pointer plus index times
 * element size, and capacity grows by half its current size up to a cap. Allocation and release
 * must use the same element count so that the byte sizes match.
 */
using System.Runtime.InteropServices;

internal unsafe partial class Module1
{
	internal static unsafe std.NativeBlock24X* ForwardPointer(std.NativeBlock24X* _Val)
	{
		std.NativeBlock24X* result = _Val;
		return result;
	}

	internal static unsafe void MoveAllocatorState(std.sr* _Left, std.sr* _Right)
	{
	}

	internal static unsafe void ResetIteratorRange(uint** _First, uint** _Last)
	{
	}

	internal static unsafe uint* ForwardRawPointer(uint* _Ptr)
	{
		uint* result = _Ptr;
		return result;
	}

	/// <summary>
	/// The allocator argument is never read, so every caller gets the same fixed cap.
	/// </summary>
	internal static unsafe ulong MaxElementCountForInt(std.sr* allocator)
	{
		ulong result = 4611686018427387903uL;
		return result;
	}

	/// <summary>
	/// Reinterprets the same address as the allocator with no offset added, so the container and
	/// its allocator view start at the same byte.
	/// </summary>
	internal static unsafe std.sr* AsAllocator(std.ss* self)
	{
		std.sr* result = (std.sr*)self;
		return result;
	}

	/// <summary>
	/// Two casts in a row: container to the intermediate base type, then to the allocator type. The
	/// address is not changed at either step.
	/// </summary>
	internal static unsafe std.sr* AsContainerAllocator(std.NativeBlock24X* self)
	{
		std.sr* result = AsAllocator((std.ss*)self);
		return result;
	}

	/// <summary>
	/// Grows capacity by half, with kuq as the current figure and kuu as the cap. Testing kuq &gt;
	/// kuu - kuq/2 gives the same answer as kuq + kuq/2 &gt; kuu, but it never forms a sum that
	/// could pass the cap. Example: kuq = 10, kuu = 100 gives 10 &gt; 95, which is false, so num =
	/// 15. A request for 12 gets 15, and a request for 20 gets 20. With kuq = 80 the test is 80
	/// &gt; 60, so the result is the cap, 100.
	/// </summary>
	internal static unsafe ulong CalculateGrowth(std.NativeBlock24X* self, ulong _Newsize)
	{
		ulong result;
		if (kuq(self) > kuu(self) - kuq(self) / 2uL)
		{
			result = kuu(self);
		}
		else
		{
			ulong num = kuq(self) + kuq(self) / 2uL;
			result = ((num >= _Newsize) ? num : _Newsize);
		}
		return result;
	}

	/// <summary>
	/// Frees _Count * 4 bytes, so _Count must be the element count the buffer was allocated with in
	/// AllocateBuffer.
	/// </summary>
	internal static unsafe void DeallocateBuffer(std.sr* self, uint* _Ptr, ulong _Count)
	{
		ibt((void*)_Ptr, _Count * 4uL);
	}

	/// <summary>
	/// The byte size comes from CheckedByteCountFor4 rather than a plain multiply, so an oversized
	/// count is handled there before ibv is called.
	/// </summary>
	internal static unsafe uint* AllocateBuffer(std.sr* self, ulong _Count)
	{
		uint* result = (uint*)ibv(CheckedByteCountFor4(_Count));
		return result;
	}

	internal static unsafe uint* DereferenceIterator(uint** _It)
	{
		uint* result = *_It;
		return result;
	}

	internal static unsafe void* ToVoidPointer(uint* _It)
	{
		void* result = _It;
		return result;
	}

	/// <summary>
	/// Places a 4-byte slot at _Ptr through PlaceNew and then copies the value _Val points to into
	/// it. The source element is left unchanged.
	/// </summary>
	internal static unsafe void ConstructElement(std.sr* allocator, uint* _Ptr, uint* _Val)
	{
		*(uint*)PlaceNew(4uL, ToVoidPointer(_Ptr)) = *ForwardArgument(_Val);
	}

	internal static unsafe uint* ForwardArgument(uint* _Arg)
	{
		uint* result = _Arg;
		return result;
	}

	internal static unsafe uint* IdentityPointer(uint* _Ptr)
	{
		uint* result = _Ptr;
		return result;
	}

	/// <summary>
	/// Hands the half-open range [_First, _Last) and this container's allocator view to kvj, and
	/// returns whatever destination pointer kvj yields.
	/// </summary>
	internal static unsafe uint* CopyRangeToDestination(std.NativeBlock24X* self, uint* _First, uint* _Last, uint* _Dest)
	{
		uint* result = kvj(_First, _Last, _Dest, GetAllocator(self));
		return result;
	}

	internal static unsafe uint* ReadIteratorValue(uint** _Val)
	{
		uint* result = *_Val;
		return result;
	}

	internal static unsafe void DestroyRange(uint* _First, uint* _Last, std.sr* _Al)
	{
	}

	internal static unsafe std.sr* AsAllocatorBase(std.ss* self)
	{
		std.sr* result = (std.sr*)self;
		return result;
	}

	/// <summary>
	/// Mirrors AsContainerAllocator and likewise adds no offset, so CopyRangeToDestination and
	/// DestroyRangeWithAllocator receive the container's own address typed as the allocator.
	/// </summary>
	internal static unsafe std.sr* GetAllocator(std.NativeBlock24X* self)
	{
		std.sr* result = AsAllocatorBase((std.ss*)self);
		return result;
	}

	internal static unsafe void DestroyRangeWithAllocator(std.NativeBlock24X* self, uint* _First, uint* _Last)
	{
		DestroyRange(_First, _Last, GetAllocator(self));
	}

	internal static unsafe uint* ReadCurrentPointer(uint** _It)
	{
		uint* result = *_It;
		return result;
	}

	internal static unsafe std.NativeBlock24S* ForwardHeadPointer(std.NativeBlock24S* _Val)
	{
		std.NativeBlock24S* result = _Val;
		return result;
	}

	internal static unsafe void SwapGroupAllocators(std.tg* _Left, std.tg* _Right)
	{
	}

	internal static unsafe void ResetGroupIteratorRange(std.tj._Grp_t** _First, std.tj._Grp_t** _Last)
	{
	}

	internal static unsafe std.tj._Grp_t* ForwardGroupPointer(std.tj._Grp_t* _Ptr)
	{
		std.tj._Grp_t* result = _Ptr;
		return result;
	}

	/// <summary>
	/// Fixed cap for the group array, returned without reading the allocator.
	/// </summary>
	internal static unsafe ulong MaxGroupCount(std.tg* allocator)
	{
		ulong result = 1152921504606846975uL;
		return result;
	}

	internal static unsafe std.tg* AsGroupAllocatorBase(std.th* self)
	{
		std.tg* result = (std.tg*)self;
		return result;
	}

	internal static unsafe std.tg* AsGroupAllocator(std.NativeBlock24S* self)
	{
		std.tg* result = AsGroupAllocatorBase((std.th*)self);
		return result;
	}

	/// <summary>
	/// Same growth rule as CalculateGrowth, with kwb as the current figure and kwf as the cap.
	/// Example: kwb = 4, kwf = 1000 gives num = 6, so a request for 5 gets 6 and a request for 9
	/// gets 9.
	/// </summary>
	internal static unsafe ulong CalculateGroupGrowth(std.NativeBlock24S* self, ulong _Newsize)
	{
		ulong result;
		if (kwb(self) > kwf(self) - kwb(self) / 2uL)
		{
			result = kwf(self);
		}
		else
		{
			ulong num = kwb(self) + kwb(self) / 2uL;
			result = ((num >= _Newsize) ? num : _Newsize);
		}
		return result;
	}

	/// <summary>
	/// Frees 16 bytes per group. This matches the 16-byte stride in GetGroupAtPosition, so _Count
	/// must be the count passed to AllocateGroups.
	/// </summary>
	internal static unsafe void DeallocateGroups(std.tg* self, std.tj._Grp_t* _Ptr, ulong _Count)
	{
		ibt((void*)_Ptr, _Count * 16uL);
	}

	/// <summary>
	/// The size is computed by ComputeBlockBytes before ibv is called, so any limit check on _Count
	/// happens there.
	/// </summary>
	internal static unsafe std.tj._Grp_t* AllocateGroups(std.tg* self, ulong _Count)
	{
		std.tj._Grp_t* result = (std.tj._Grp_t*)ibv(ComputeBlockBytes(_Count));
		return result;
	}

	internal static unsafe std.tj._Grp_t* ReadGroupIterator(std.tj._Grp_t** _It)
	{
		std.tj._Grp_t* result = *_It;
		return result;
	}

	internal static unsafe void* GroupToVoidPointer(std.tj._Grp_t* _It)
	{
		void* result = _It;
		return result;
	}

	internal static unsafe std.tj._Grp_t* ForwardGroupArgument(std.tj._Grp_t* _Arg)
	{
		std.tj._Grp_t* result = _Arg;
		return result;
	}

	internal static unsafe std.tj._Grp_t* ForwardGroupHandle(std.tj._Grp_t* _Ptr)
	{
		std.tj._Grp_t* result = _Ptr;
		return result;
	}

	/// <summary>
	/// Copies groups in [_First, _Last) to _Dest through kwu with this container's allocator view,
	/// and returns kwu's result.
	/// </summary>
	internal static unsafe std.tj._Grp_t* CopyGroupRange(std.NativeBlock24S* self, std.tj._Grp_t* _First, std.tj._Grp_t* _Last, std.tj._Grp_t* _Dest)
	{
		std.tj._Grp_t* result = kwu(_First, _Last, _Dest, GetGroupAllocator(self));
		return result;
	}

	internal static unsafe std.tj._Grp_t* ReadGroupValue(std.tj._Grp_t** _Val)
	{
		std.tj._Grp_t* result = *_Val;
		return result;
	}

	internal static unsafe void DestroyGroupRange(std.tj._Grp_t* _First, std.tj._Grp_t* _Last, std.tg* _Al)
	{
	}

	internal static unsafe std.tg* AsGroupContainerBase(std.th* self)
	{
		std.tg* result = (std.tg*)self;
		return result;
	}

	internal static unsafe std.tg* GetGroupAllocator(std.NativeBlock24S* self)
	{
		std.tg* result = AsGroupContainerBase((std.th*)self);
		return result;
	}

	internal static unsafe void DestroyGroupRangeWithAllocator(std.NativeBlock24S* self, std.tj._Grp_t* _First, std.tj._Grp_t* _Last)
	{
		DestroyGroupRange(_First, _Last, GetGroupAllocator(self));
	}

	internal static unsafe std.tj._Grp_t* ReadGroupCurrent(std.tj._Grp_t** _It)
	{
		std.tj._Grp_t* result = *_It;
		return result;
	}

	/// <summary>
	/// Fixed cap for the 24-byte node array. ComputeNodeBytes checks counts against the same value.
	/// </summary>
	internal static unsafe ulong MaxNodeCount(std.sl* allocator)
	{
		ulong result = 768614336404564650uL;
		return result;
	}

	internal static unsafe std.sl* AsNodeAllocatorBase(std.sn* self)
	{
		std.sl* result = (std.sl*)self;
		return result;
	}

	internal static unsafe std.sl* AsNodeAllocator(std.NativeBlock24W* self)
	{
		std.sl* result = AsNodeAllocatorBase((std.sn*)self);
		return result;
	}

	/// <summary>
	/// Same half-again growth rule, with kxg as the current figure and kxk as the cap. Example: kxg
	/// = 0 makes num 0, so the result is exactly _Newsize.
	/// </summary>
	internal static unsafe ulong CalculateNodeGrowth(std.NativeBlock24W* self, ulong _Newsize)
	{
		ulong result;
		if (kxg(self) > kxk(self) - kxg(self) / 2uL)
		{
			result = kxk(self);
		}
		else
		{
			ulong num = kxg(self) + kxg(self) / 2uL;
			result = ((num >= _Newsize) ? num : _Newsize);
		}
		return result;
	}

	/// <summary>
	/// Counts above the MaxNodeCount limit call hyx before the multiply. Otherwise the byte size is
	/// _Count * 24, so 3 nodes need 72 bytes.
	/// </summary>
	internal static ulong ComputeNodeBytes(ulong _Count)
	{
		ulong result;
		if (_Count > 768614336404564650uL)
		{
			hyx();
		}
		result = _Count * 24uL;
		return result;
	}

	/// <summary>
	/// Allocates through ibv using ComputeNodeBytes. DeallocateNodes must later be given the same
	/// _Count so that the 24-byte sizes agree.
	/// </summary>
	internal static unsafe std.NativeBlock24A* AllocateNodes(std.sl* self, ulong _Count)
	{
		std.NativeBlock24A* result = (std.NativeBlock24A*)ibv(ComputeNodeBytes(_Count));
		return result;
	}

	internal static unsafe std.NativeBlock24A* ReadNodeIterator(std.NativeBlock24A** _It)
	{
		std.NativeBlock24A* result = *_It;
		return result;
	}

	internal static unsafe std.NativeBlock24A* ForwardNodeArgument(std.NativeBlock24A* _Arg)
	{
		std.NativeBlock24A* result = _Arg;
		return result;
	}

	internal static unsafe std.NativeBlock24A* ForwardNodeValue(std.NativeBlock24A* _Arg)
	{
		std.NativeBlock24A* result = _Arg;
		return result;
	}

	/// <summary>
	/// Passes the range, destination and node allocator view to kxt. Unlike CopyRangeToDestination,
	/// this method returns nothing, and kxt's result is dropped.
	/// </summary>
	internal static unsafe void CopyNodeRange(std.NativeBlock24W* self, std.NativeBlock24A* _First, std.NativeBlock24A* _Last, std.NativeBlock24A* _Dest, std.AllocTag tag)
	{
		kxt(_First, _Last, _Dest, GetNodeAllocator(self));
	}

	internal static unsafe void DestroyNodeRange(std.NativeBlock24W* self, std.NativeBlock24A* _First, std.NativeBlock24A* _Last)
	{
		ReleaseNodeRange(_First, _Last, GetNodeAllocator(self));
	}

	/// <summary>
	/// Frees _Count * 24 bytes, matching ComputeNodeBytes, so a mismatched count would free a
	/// different size than was allocated.
	/// </summary>
	internal static unsafe void DeallocateNodes(std.sl* self, std.NativeBlock24A* _Ptr, ulong _Count)
	{
		ibt((void*)_Ptr, _Count * 24uL);
	}

	internal static unsafe void ReleaseNodeRange(std.NativeBlock24A* _First, std.NativeBlock24A* _Last, std.sl* _Al)
	{
	}

	internal static unsafe void* NodeToVoidPointer(std.NativeBlock24A* _It)
	{
		void* result = _It;
		return result;
	}

	/// <summary>
	/// Reserves a 24-byte slot at _Ptr with PlaceNew and then lets pof initialise it in place. No
	/// source value is copied.
	/// </summary>
	internal static unsafe void ConstructNode(std.sl* allocator, std.NativeBlock24A* _Ptr)
	{
		pof((std.NativeBlock24A*)PlaceNew(24uL, NodeToVoidPointer(_Ptr)));
	}

	internal static unsafe std.NativeBlock24A* ForwardNodePointer(std.NativeBlock24A* _Ptr)
	{
		std.NativeBlock24A* result = _Ptr;
		return result;
	}

	internal static unsafe std.sl* AsNodeContainerBase(std.sn* self)
	{
		std.sl* result = (std.sl*)self;
		return result;
	}

	internal static unsafe std.sl* GetNodeAllocator(std.NativeBlock24W* self)
	{
		std.sl* result = AsNodeContainerBase((std.sn*)self);
		return result;
	}

	/// <summary>
	/// Delegates to kyi with the destination, the count and this container's allocator view, and
	/// returns kyi's result pointer.
	/// </summary>
	internal static unsafe std.NativeBlock24A* FillNodesValueInitialized(std.NativeBlock24W* self, std.NativeBlock24A* _Dest, ulong _Count, std._Value_init_tag tag)
	{
		std.NativeBlock24A* result = kyi(_Dest, _Count, GetNodeAllocator(self));
		return result;
	}

	internal static unsafe void ResetNodeIterators(std.NativeBlock24W* self, std.NativeBlock24A* first, std.NativeBlock24A* last)
	{
	}

	/// <summary>
	/// Treats the first 8 bytes of self as a pointer and returns it.
	/// </summary>
	internal static unsafe uint* ReadTreeHead(std.NativeBlock16Part098* self)
	{
		uint* result = *(uint**)self;
		return result;
	}

	/// <summary>
	/// Reads the int at the pointer stored in the first field and ANDs it with kyo(self). The
	/// result is true when any bit is set in both. Example: 6 &amp; 2 is nonzero, so true; 4 &amp;
	/// 2 is zero, so false.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsTreeBitSet(std.NativeBlock16Part098* self)
	{
		return (*(int*)ReadTreeHead(self) & (int)kyo(self)) != 0;
	}

	/// <summary>
	/// Runs kyv on self viewed as the wider block type, always with 0 as the third argument. It
	/// returns self so the call can be chained.
	/// </summary>
	internal static unsafe std.NativeBlock16Part095* InitializeForwardList(std.NativeBlock16Part095* self, uint* _Ptr, std._Container_base0* _Mypvbool)
	{
		kyv((std.NativeBlock16Part096*)self, _Ptr, 0uL, _Mypvbool);
		return self;
	}

	internal static unsafe uint* ForwardListPointer(uint* _Ptr)
	{
		uint* result = _Ptr;
		return result;
	}

	/// <summary>
	/// The container head is the pointer stored in its first 8 bytes.
	/// </summary>
	internal static unsafe uint* ReadContainerHead(std.NativeBlock24X* self)
	{
		uint* result = ForwardListPointer(*(uint**)self);
		return result;
	}

	/// <summary>
	/// Builds the iterator from the container's head pointer, with the container itself passed as
	/// the owner. It fills the caller's storage and returns the same pointer.
	/// </summary>
	internal static unsafe std.NativeBlock16Part097* CreateIteratorFromContainer(std.NativeBlock32A* self, std.NativeBlock16Part097* iterator)
	{
		pog(iterator, ReadContainerHead((std.NativeBlock24X*)self), (std._Container_base0*)self);
		return iterator;
	}

	/// <summary>
	/// The iterator argument is ignored, and the result is always null.
	/// </summary>
	internal static unsafe std._Container_base0* NullContainerBase(std._Iterator_base0* _Iterator)
	{
		std._Container_base0* result = null;
		return result;
	}

	/// <summary>
	/// kyx fills the tree from the iterator seen as the wider block type. The caller's tree pointer
	/// is returned.
	/// </summary>
	internal static unsafe std.NativeBlock16Part098* CreateTreeFromIterator(std.NativeBlock16Part097* iterator, std.NativeBlock16Part098* tree)
	{
		kyx(tree, (std.NativeBlock16Part096*)iterator);
		return tree;
	}

	/// <summary>
	/// Reads the base address from the container's first 8 bytes and steps 16 bytes per position.
	/// Example: _Pos = 3 yields base + 48. No bounds check is made.
	/// </summary>
	internal static unsafe std.tj._Grp_t* GetGroupAtPosition(std.NativeBlock24S* self, ulong _Pos)
	{
		std.ua* container = (std.ua*)self;
		return (std.tj._Grp_t*)(*(long*)container + (long)(_Pos * 16uL));
	}

	/// <summary>
	/// Same addressing with a 24-byte stride, so _Pos = 2 yields base + 48. The position must be
	/// below the element count the caller knows about.
	/// </summary>
	internal static unsafe std.NativeBlock24A* GetNodeAtPosition(std.NativeBlock24W* self, ulong _Pos)
	{
		std.sm* container = (std.sm*)self;
		return (std.NativeBlock24A*)(*(long*)container + (long)(_Pos * 24uL));
	}

	internal static unsafe void ResetIteratorState(std.RelationalOperand* self, std.RelationalOperand* _Right)
	{
	}

	/// <summary>
	/// Equality rests only on the first 8 bytes of each operand. ResetIteratorState runs before the
	/// comparison.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsSameIterator(std.RelationalOperand* self, std.RelationalOperand* _Right)
	{
		ResetIteratorState(self, _Right);
		return *(long*)self == *(long*)_Right;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsDifferentIterator(std.RelationalOperand* self, std.RelationalOperand* _Right)
	{
		return !IsSameIterator(self, _Right);
	}

	internal static unsafe std.sp* ForwardSentinelPointer(std.sp* _Val)
	{
		std.sp* result = _Val;
		return result;
	}

	/// <summary>
	/// Zeroes the first 8 bytes so that a later IsSameIterator against another cleared operand
	/// reports true.
	/// </summary>
	internal static unsafe std.RelationalOperand* ClearIteratorPointer(std.RelationalOperand* _This)
	{
		*(long*)_This = 0L;
		return _This;
	}

	internal static unsafe char* GetIteratorChars(std.RelationalOperand* _It)
	{
		char* result = GetStringIteratorPointer(_It);
		return result;
	}

	/// <summary>
	/// Passes straight through to GetNodeAtPosition, so it has the same 24-byte stride and no range
	/// check.
	/// </summary>
	internal static unsafe std.NativeBlock24A* GetNodeAtOffset(std.NativeBlock24W* self, ulong _Pos)
	{
		std.NativeBlock24A* result = GetNodeAtPosition(self, _Pos);
		return result;
	}

	internal static unsafe std.it* ForwardRecord(std.it* _Arg)
	{
		std.it* result = _Arg;
		return result;
	}

	internal static unsafe std.BucketRecord** ForwardBucketPointer(std.BucketRecord** _Arg)
	{
		std.BucketRecord** result = _Arg;
		return result;
	}

	/// <summary>
	/// Dereferences each of the three bucket pointer slots and passes the values to iln on _This,
	/// viewed as a bucket proxy. _This is returned for chaining.
	/// </summary>
	internal static unsafe std.jc* ConstructPairFromThree(std.jc* _This, std._One_then_variadic_args_t tag, std.it* _Val1, std.BucketRecord** _Val2, std.BucketRecord** _Val3, std.BucketRecord** _Val4)
	{
		ForwardRecord(_Val1);
		iln((std.BucketProxy*)_This, *ForwardBucketPointer(_Val2), *ForwardBucketPointer(_Val3), *ForwardBucketPointer(_Val4));
		return _This;
	}

	/// <summary>
	/// Returns the old pointer held at _Val after storing the one read from _New_val. Example: if
	/// the slot held A and _New_val points to B, the slot now holds B and A is returned.
	/// </summary>
	internal static unsafe std.BucketRecord* ExchangePointer(std.BucketRecord** _Val, void** _New_val)
	{
		std.BucketRecord* result = *_Val;
		*_Val = *(std.BucketRecord**)_New_val;
		return result;
	}

	internal static unsafe std.it* ForwardIteratorArgument(std.it* _Arg)
	{
		std.it* result = _Arg;
		return result;
	}

	/// <summary>
	/// Calls kzr with true, the current version constant and the caller's security parameters.
	/// </summary>
	internal static unsafe Acad.ErrorStatus SaveDatabaseWithParams(AcDbDatabase* pDb, char* fileName, SecurityParams* pSecParams)
	{
		return kzr(pDb, fileName, true, AcDb.AcDbDwgVersion.kDHL_CURRENT, pSecParams);
	}

	/// <summary>
	/// Calls kzr with false, the 1015 version constant and no security parameters.
	/// </summary>
	internal static unsafe Acad.ErrorStatus acdbSaveAs2000(AcDbDatabase* pDb, char* fileName)
	{
		return kzr(pDb, fileName, false, AcDb.AcDbDwgVersion.kDHL_1015, (SecurityParams*)null);
	}

	internal static unsafe int MessageBox(HWND__* hWnd, char* lpText, char* lpCaption, uint uType)
	{
		return MessageBoxW(hWnd, lpText, lpCaption, uType);
	}

	/// <summary>
	/// Copies with a fixed destination capacity of 260 characters, the same size
	/// ConvertStringToLower assumes. The wcscpy_s result is returned unchanged.
	/// </summary>
	internal static unsafe int CopyStringToBuffer(a.ls* _Destination, char* _Source)
	{
		return wcscpy_s((char*)_Destination, 260uL, _Source);
	}

	/// <summary>
	/// Checks arguments in a fixed order. An empty source succeeds even with null pointers. Null
	/// pointers give 22. A destination smaller than the source gives 34 and copies nothing.
	/// Otherwise memmove is used, so overlapping ranges are allowed.
	/// </summary>
	internal static unsafe int SafeMoveMemory(void* _Destination, ulong _DestinationSize, void* _Source, ulong _SourceSize)
	{
		int result;
		if (_SourceSize == 0)
		{
			result = 0;
		}
		else if (_Destination != null && _Source != null)
		{
			// Example: _DestinationSize = 8 and _SourceSize = 8 copy all 8 bytes, while a source
			// of 9 bytes returns 34.
			if (_DestinationSize >= _SourceSize)
			{
				memmove(_Destination, _Source, _SourceSize);
				result = 0;
			}
			else
			{
				*_errno() = 34;
				_invalid_parameter_noinfo();
				result = 34;
			}
		}
		else
		{
			*_errno() = 22;
			_invalid_parameter_noinfo();
			result = 22;
		}
		return result;
	}

	/// <summary>
	/// Unlike SafeMoveMemory, this wipes the whole destination when the source is null or too
	/// large, so callers never see partly stale data. It then reports 22 for a null source or 34
	/// for a short destination. A null destination returns 22 without touching memory.
	/// </summary>
	internal static unsafe int SafeCopyMemory(void* _Destination, ulong _DestinationSize, void* _Source, ulong _SourceSize)
	{
		int result;
		if (_SourceSize == 0)
		{
			result = 0;
		}
		else if (_Destination == null)
		{
			*_errno() = 22;
			_invalid_parameter_noinfo();
			result = 22;
		}
		else if (_Source == null || _DestinationSize < _SourceSize)
		{
			memset(_Destination, 0, _DestinationSize);
			if (_Source == null)
			{
				*_errno() = 22;
				_invalid_parameter_noinfo();
				result = 22;
			}
			else if (_DestinationSize < _SourceSize)
			{
				*_errno() = 34;
				_invalid_parameter_noinfo();
				result = 34;
			}
			else
			{
				result = 22;
			}
		}
		else
		{
			// Only reached with both pointers set and enough room. memcpy is used here, so the
			// ranges must not overlap.
			memcpy(_Destination, _Source, _SourceSize);
			result = 0;
		}
		return result;
	}

	/// <summary>
	/// Zeroes the first 8 bytes, leaving the head pointer null.
	/// </summary>
	internal static unsafe std.NativeBlock8Part033* ResetListHead(std.NativeBlock8Part033* self)
	{
		*(long*)self = 0L;
		return self;
	}

	/// <summary>
	/// Orders documents by pointer address, not by content, so the order is stable only while the
	/// objects stay where they are.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsDocumentLess(std.um* self, AcApDocument** _Left, AcApDocument** _Right)
	{
		return *_Left < *_Right;
	}

	internal static unsafe std.um* AsDocumentCompare(std.un* self)
	{
		std.um* result = (std.um*)self;
		return result;
	}

	internal static unsafe std.um* AsDocumentComparer(std.ul* self)
	{
		std.um* result = AsDocumentCompare((std.un*)self);
		return result;
	}

	internal static unsafe AcApDocument** AsDocumentPointer(std.uo* _Val)
	{
		return (AcApDocument**)_Val;
	}

	internal static unsafe std.NativeBlock16Part054* ForwardDocumentNode(std.NativeBlock16Part054* _Val)
	{
		return _Val;
	}

	internal static unsafe std.NativeBlock16Part054* GetDocumentNode(std.ul* self)
	{
		std.NativeBlock16Part054* result = ForwardDocumentNode((std.NativeBlock16Part054*)self);
		return result;
	}

	/// <summary>
	/// Looks up the key with lah and wraps the found node, together with the container head, into
	/// the caller's iterator.
	/// </summary>
	internal static unsafe std.ui* LocateDocumentNode(std.ul* self, std.ui* iterator, AcApDocument** _Keyval)
	{
		pon(iterator, lah(self, _Keyval), GetDocumentHead(self));
		return iterator;
	}

	/// <summary>
	/// Two document iterators are equal when their first 8 bytes, the node pointers, match.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsSameDocumentIterator(std.uh* self, std.uh* _Right)
	{
		return *(long*)self == *(long*)_Right;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsDifferentDocumentIterator(std.uh* self, std.uh* _Right)
	{
		return !IsSameDocumentIterator(self, _Right);
	}

	internal static unsafe std.NativeBlock16Part054* ForwardDocumentHead(std.NativeBlock16Part054* _Val)
	{
		return _Val;
	}

	internal static unsafe std.NativeBlock16Part054* GetDocumentHead(std.ul* self)
	{
		std.NativeBlock16Part054* result = ForwardDocumentHead(GetDocumentNode(self));
		return result;
	}

	/// <summary>
	/// Stores _Pnode in the first field and then lets iio bind the iterator base to _Plist.
	/// </summary>
	internal static unsafe std.NativeBlock8Part033* ResetListHead(std.NativeBlock8Part033* self, std.up* _Pnode, std.NativeBlock16Part054* _Plist)
	{
		*(std.up**)self = _Pnode;
		iio((std._Iterator_base0*)self, (void*)_Plist);
		return self;
	}

	/// <summary>
	/// The starting position is the node pointer stored at the head, with the head itself recorded
	/// as the owner.
	/// </summary>
	internal static unsafe std.ui* CreateDocumentIterator(std.ul* self, std.ui* iterator)
	{
		std.NativeBlock16Part054* head = GetDocumentHead(self);
		pon(iterator, *(std.up**)head, head);
		return iterator;
	}

	/// <summary>
	/// Returns the address 32 bytes past the node pointer the iterator holds. Example: node at
	/// 0x1000 gives 0x1020.
	/// </summary>
	internal static unsafe std.uo* GetDocumentSentinel(std.uh* self)
	{
		return (std.uo*)(*(long*)self + 32L);
	}

	internal static unsafe std.uo* GetDocumentSentinelFromIterator(std.ui* self)
	{
		std.uo* result = GetDocumentSentinel((std.uh*)self);
		return result;
	}

	/// <summary>
	/// Always reports 0.
	/// </summary>
	internal static int _AfxInitManaged()
	{
		return 0;
	}

	internal static unsafe void AppendReferenceElement(std.NativeBlock24L* self, ReferenceElementDefinition* _Val)
	{
		lbe(self, _Val);
	}

	/// <summary>
	/// Steps 8 bytes per position from the base pointer stored in the first field, so _Pos = 5
	/// gives base + 40.
	/// </summary>
	internal static unsafe ulong* GetValueAtPosition(std.NativeBlock24B2* self, ulong _Pos)
	{
		std.me* container = (std.me*)self;
		return (ulong*)(*(long*)container + (long)(_Pos * 8uL));
	}

	internal static unsafe void AppendValue(std.NativeBlock24B2* self, ulong* _Val)
	{
		lbj(self, ForwardValuePointer(_Val));
	}

	internal static unsafe std.uv* GetReferenceAllocator(std.NativeBlock24L* self)
	{
		return AsReferenceAllocatorBase((std.uw*)self);
	}

	internal static unsafe void ResetReferenceRange(std.NativeBlock24L* self, ReferenceElementDefinition* first, ReferenceElementDefinition* last)
	{
	}

	internal static unsafe void ResetValueRange(std.NativeBlock24B2* self, ulong* first, ulong* last)
	{
	}

	internal static unsafe std.uv* AsReferenceAllocatorBase(std.uw* self)
	{
		std.uv* result = (std.uv*)self;
		return result;
	}

	internal static unsafe ReferenceElementDefinition* ForwardReferenceArgument(ReferenceElementDefinition* _Arg)
	{
		ReferenceElementDefinition* result = _Arg;
		return result;
	}

	internal static unsafe ReferenceElementDefinition* ForwardReferencePointer(ReferenceElementDefinition* _Ptr)
	{
		ReferenceElementDefinition* result = _Ptr;
		return result;
	}

	/// <summary>
	/// Places a 120-byte slot at _Ptr and then lets poq initialise it from _Val.
	/// </summary>
	internal static unsafe void ConstructReferenceElement(std.uv* allocator, ReferenceElementDefinition* _Ptr, ReferenceElementDefinition* _Val)
	{
		poq((ReferenceElementDefinition*)PlaceNew(120uL, ReferenceToVoidPointer(_Ptr)), ForwardReferenceArgument(_Val));
	}

	internal static unsafe ulong* ForwardValuePointer(ulong* _Arg)
	{
		ulong* result = _Arg;
		return result;
	}

	internal static unsafe ulong* ForwardValueArgument(ulong* _Arg)
	{
		ulong* result = _Arg;
		return result;
	}

	internal static unsafe void ConstructValueElement(std.VectorBase* allocator, ulong* _Ptr, ulong* _Val)
	{
		*(ulong*)PlaceNew(8uL, ToVoidUlong(_Ptr)) = *ForwardValueArgument(_Val);
	}

	/// <summary>
	/// Same growth rule, with lcn as the current figure and lcd as the cap. Example: lcn = 100, lcd
	/// = 140 gives 100 &gt; 90, so the result is 140.
	/// </summary>
	internal static unsafe ulong CalculateReferenceGrowth(std.NativeBlock24L* self, ulong _Newsize)
	{
		ulong result;
		if (lcn(self) > lcd(self) - lcn(self) / 2uL)
		{
			result = lcd(self);
		}
		else
		{
			ulong num = lcn(self) + lcn(self) / 2uL;
			result = ((num >= _Newsize) ? num : _Newsize);
		}
		return result;
	}

	internal static unsafe void DestroyReferenceRange(std.NativeBlock24L* self, ReferenceElementDefinition* first, ReferenceElementDefinition* last)
	{
		lct(first, last, GetReferenceAllocator(self));
	}

	internal static unsafe ReferenceElementDefinition* CopyReferenceRange(std.NativeBlock24L* self, ReferenceElementDefinition* _First, ReferenceElementDefinition* _Last, ReferenceElementDefinition* _Dest)
	{
		ReferenceElementDefinition* result = lcu(_First, _Last, _Dest, GetReferenceAllocator(self));
		return result;
	}

	internal static unsafe ReferenceElementDefinition* AllocateReferenceElements(std.uv* self, ulong _Count)
	{
		// ComputeReferenceBytes checks the count against MaxReferenceCount's limit before ibv is
		// called.
		ReferenceElementDefinition* result = (ReferenceElementDefinition*)ibv(ComputeReferenceBytes(_Count));
		return result;
	}

	internal static unsafe void DeallocateReferenceElements(std.uv* self, ReferenceElementDefinition* _Ptr, ulong _Count)
	{
		// Frees _Count * 120 bytes, matching ComputeReferenceBytes.
		ibt((void*)_Ptr, _Count * 120uL);
	}

	/// <summary>
	/// Same growth rule, with lcq as the current figure and lcl as the cap.
	/// </summary>
	internal static unsafe ulong CalculateValueGrowth(std.NativeBlock24B2* self, ulong _Newsize)
	{
		ulong result;
		if (lcq(self) > lcl(self) - lcq(self) / 2uL)
		{
			result = lcl(self);
		}
		else
		{
			ulong num = lcq(self) + lcq(self) / 2uL;
			result = ((num >= _Newsize) ? num : _Newsize);
		}
		return result;
	}

	internal static unsafe ulong* CopyValueRange(std.NativeBlock24B2* self, ulong* _First, ulong* _Last, ulong* _Dest)
	{
		ulong* result = lcx(_First, _Last, _Dest, CastToCountAllocatorBase(self));
		return result;
	}

	internal static unsafe std.uv* GetReferenceAllocatorBase(std.NativeBlock24L* self)
	{
		return AsReferenceAllocator((std.uw*)self);
	}

	internal static unsafe void MoveReferenceRange(std.NativeBlock24L* self, ReferenceElementDefinition* _First, ReferenceElementDefinition* _Last, ReferenceElementDefinition* _Dest, std.AllocTag tag)
	{
		lcu(_First, _Last, _Dest, GetReferenceAllocator(self));
	}

	/// <summary>
	/// Fixed cap equal to the one ComputeReferenceBytes checks.
	/// </summary>
	internal static unsafe ulong MaxReferenceCount(std.uv* allocator)
	{
		return 153722867280912930uL;
	}

	internal static unsafe void MoveValueRange(std.NativeBlock24B2* self, ulong* _First, ulong* _Last, ulong* _Dest, std.AllocTag tag)
	{
		lcx(_First, _Last, _Dest, CastToCountAllocatorBase(self));
	}

	internal static unsafe ulong MaxValueCount(std.VectorBase* allocator)
	{
		return 2305843009213693951uL;
	}

	internal static unsafe std.uv* AsReferenceAllocator(std.uw* self)
	{
		std.uv* result = (std.uv*)self;
		return result;
	}

	internal static unsafe void* ReferenceToVoidPointer(ReferenceElementDefinition* _It)
	{
		void* result = _It;
		return result;
	}

	internal static unsafe ReferenceElementDefinition* ReadReferenceIterator(ReferenceElementDefinition** _It)
	{
		ReferenceElementDefinition* result = *_It;
		return result;
	}

	/// <summary>
	/// Example: 2 elements need 240 bytes. Counts above the limit call hyx before the multiply.
	/// </summary>
	internal static ulong ComputeReferenceBytes(ulong _Count)
	{
		ulong result;
		if (_Count > 153722867280912930uL)
		{
			hyx();
		}
		result = _Count * 120uL;
		return result;
	}

	internal static unsafe void DestroyReferenceElement(std.uv* allocator, ReferenceElementDefinition* _Ptr)
	{
		por(_Ptr, 0u);
	}

	internal static unsafe ReferenceElementDefinition* ForwardReferenceHandle(ReferenceElementDefinition* _Arg)
	{
		ReferenceElementDefinition* result = _Arg;
		return result;
	}

	internal static unsafe ReferenceElementDefinition* ForwardReferenceValue(ReferenceElementDefinition* _Arg)
	{
		ReferenceElementDefinition* result = _Arg;
		return result;
	}

	/// <summary>
	/// Like ConstructReferenceElement, but uses rur to fill the 120-byte slot.
	/// </summary>
	internal static unsafe void ConstructReferenceAt(std.uv* allocator, ReferenceElementDefinition* _Ptr, ReferenceElementDefinition* _Val)
	{
		rur((ReferenceElementDefinition*)PlaceNew(120uL, ReferenceToVoidPointer(_Ptr)), ForwardReferenceValue(_Val));
	}

	/// <summary>
	/// The int index is widened to long before it is scaled by 8, so the offset is computed in 64
	/// bits. Index 3 gives base + 24.
	/// </summary>
	internal static unsafe AcDbObjectId* GetObjectIdAt(NativeBlock24A* self, int index)
	{
		return (AcDbObjectId*)(*(long*)self + index * 8L);
	}

	internal static unsafe std.BucketRecord* AsValueNode(std.NativeBlock40C* _Val)
	{
		std.BucketRecord* result = (std.BucketRecord*)_Val;
		return result;
	}

	/// <summary>
	/// Fixed cap, returned without reading the allocator.
	/// </summary>
	internal static unsafe ulong MaxCallbackCount(std.lz* allocator)
	{
		return 256204778801521550uL;
	}

	internal static unsafe std.lz* AsCallbackBase(std.mg* self)
	{
		std.lz* result = (std.lz*)self;
		return result;
	}

	internal static unsafe std.lz* AsCallbackContainer(std.kv* self)
	{
		std.lz* result = AsCallbackBase((std.mg*)self);
		return result;
	}

	/// <summary>
	/// Same swap as ExchangePointer for this node type: store the new value, return the old one.
	/// </summary>
	internal static unsafe std.lr* ExchangeNodePointer(std.lr** _Val, void** _New_val)
	{
		std.lr* result = *_Val;
		*_Val = *(std.lr**)_New_val;
		return result;
	}

	internal static unsafe void* ToHandlerVoidPointer(std.NativeBlock40A* _It)
	{
		return _It;
	}

	internal static unsafe ContextMenuHandler** ForwardHandlerPointer(ContextMenuHandler** _Arg)
	{
		ContextMenuHandler** result = _Arg;
		return result;
	}

	/// <summary>
	/// Reserves a 40-byte slot at _Ptr and then lets ldv construct it from _Val.
	/// </summary>
	internal static unsafe void ConstructHandler(std.lz* allocator, std.NativeBlock40A* _Ptr, std.NativeBlock40C* _Val)
	{
		ldv((std.NativeBlock40A*)PlaceNew(40uL, ToHandlerVoidPointer(_Ptr)), ForwardVaArgument(_Val));
	}

	internal static unsafe std.lr** ForwardHandlerArgument(std.lr** _Arg)
	{
		std.lr** result = _Arg;
		return result;
	}

	/// <summary>
	/// Writes the pointer value read from _Val into the 8-byte slot at _Obj through PlaceNew.
	/// </summary>
	internal static unsafe void AppendHandlerPointer(std.lr** _Obj, std.lr** _Val)
	{
		*(std.lr**)PlaceNew(8uL, CastNodeSlotToVoid(IdentityNodeSlot(_Obj))) = *ForwardHandlerArgument(_Val);
	}

	/// <summary>
	/// Frees _Count * 72 bytes.
	/// </summary>
	internal static unsafe void DeallocateHandlers(std.lz* self, std.lr* _Ptr, ulong _Count)
	{
		ibt((void*)_Ptr, _Count * 72uL);
	}

	internal static unsafe std.lr** ForwardHandlerIterator(std.lr** _Arg)
	{
		std.lr** result = _Arg;
		return result;
	}

	internal static unsafe std.ks* ForwardMenuArgument(std.ks* _Arg)
	{
		std.ks* result = _Arg;
		return result;
	}

	internal static unsafe std.NativeBlock40C* ForwardVaArgument(std.NativeBlock40C* _Arg)
	{
		std.NativeBlock40C* result = _Arg;
		return result;
	}

	/// <summary>
	/// lel fills the caller's iterator from the container, viewed through another type, and _Val.
	/// The same iterator pointer is returned.
	/// </summary>
	internal static unsafe std.vf* CreateMenuIterator(std.kd* self, std.vf* iterator, std.NativeBlock40C* _Val)
	{
		lel((std.kv*)self, iterator, ForwardVaArgument(_Val));
		return iterator;
	}

	internal static unsafe ContextMenuHandler** ForwardMenuPointer(ContextMenuHandler** _Arg)
	{
		ContextMenuHandler** result = _Arg;
		return result;
	}

	/// <summary>
	/// The arguments reach jej in swapped order, record first and text second.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsStringBefore(char* _Left, std.BucketRecord* _Right)
	{
		return jej(_Right, _Left);
	}

	/// <summary>
	/// Lowercases in place with a fixed 260-character capacity, the same size CopyStringToBuffer
	/// uses.
	/// </summary>
	internal static unsafe int ConvertStringToLower(a.ls* _String)
	{
		return _wcslwr_s((char*)_String, 260uL);
	}

	/// <summary>
	/// les finds the position for the key, and GetTree supplies the owning head. Both are packed
	/// into the caller's iterator by pip.
	/// </summary>
	internal static unsafe std.ql* InsertMapNode(std.ListBase2* self, std.ql* iterator, std.BucketRecord* _Keyval)
	{
		pip(iterator, les(self, _Keyval), GetTree(self));
		return iterator;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsSameMapIterator(std.ql* self, std.ql* _Right)
	{
		return *(long*)self == *(long*)_Right;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsDifferentMapIterator(std.ql* self, std.ql* _Right)
	{
		return !IsSameMapIterator(self, _Right);
	}

	/// <summary>
	/// Starts at the pointer stored in the tree head's first field, with the head passed as the
	/// owner.
	/// </summary>
	internal static unsafe std.ql* CreateMapIterator(std.ListBase2* self, std.ql* iterator)
	{
		std.NativeBlock16Part053* head = GetTree(self);
		pip(iterator, *(void**)head, head);
		return iterator;
	}

	/// <summary>
	/// A null input comes back as null, because the check is skipped and the cast keeps it null. A
	/// non-null pointer is returned only when jdm(inPtr, pou()) holds, and null is returned
	/// otherwise.
	/// </summary>
	internal static unsafe AcDbTable* AsTable(AcRxObject* inPtr)
	{
		if (inPtr != null && !jdm(inPtr, pou()))
		{
			return null;
		}
		return (AcDbTable*)inPtr;
	}

	internal static unsafe char* GetStringBuffer(AcString* self)
	{
		return GetAcStringBuffer(self);
	}

	internal static unsafe int DrawText(HDC__* hdc, char* lpchText, int cchText, tagRECT* lprc, uint format)
	{
		int num = DrawTextW(hdc, lpchText, cchText, lprc, format);
		return num;
	}

	/// <summary>
	/// The template id is cut to its low 16 bits before it is widened. Example: 0x12345 becomes
	/// 0x2345.
	/// </summary>
	internal static unsafe int CreateDialogWithId(CDialog* dialog, uint nIDTemplate, CWnd* pParentWnd)
	{
		return lfc(dialog, (ulong)(ushort)nIDTemplate, pParentWnd);
	}

	internal static unsafe void DumpObject(CObject* self, CDumpContext* dc)
	{
	}

	internal static unsafe void ResetObject(CObject* self)
	{
	}

	internal static unsafe void SerializeObject(CObject* self, CArchive* ar)
	{
	}

	/// <summary>
	/// Passes the font handle to ppf as a generic object handle and casts the result to a font
	/// wrapper.
	/// </summary>
	internal static unsafe CFont* CreateFontFromHandle(HFONT__* hFont)
	{
		void* hObject = hFont;
		return (CFont*)ppf(hObject);
	}

	internal static unsafe void ExchangeWindowData(CWnd* self, CDataExchange* pDX)
	{
	}

	internal static unsafe void DeleteBuffer(void* p)
	{
		delete(p);
	}

	/// <summary>
	/// Steps 40 bytes per position from the stored base pointer, so _Pos = 2 gives base + 80. No
	/// bounds check is made.
	/// </summary>
	internal static unsafe pluginReferenceReload_stc* GetPluginReloadAt(std.NativeBlock24P* self, ulong _Pos)
	{
		std.vy* container = (std.vy*)self;
		return (pluginReferenceReload_stc*)(*(long*)container + (long)(_Pos * 40uL));
	}

	internal static unsafe void AppendPluginReload(std.NativeBlock24P* self, pluginReferenceReload_stc* _Val)
	{
		lfy(self, _Val);
	}
}
