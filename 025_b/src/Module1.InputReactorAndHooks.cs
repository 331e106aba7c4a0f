/*
 * Gathers native-interop helpers in one partial class. These include a bounds-checked memory copy
 * and fixed-size wide-string wrappers over the CRT secure functions, and pointer-arithmetic and
 * pass-through helpers behind native containers of handler pointers, records, slots and node
 * groups. Runtime type checks turn an AcRxObject pointer into a specific class pointer or null.
 * Thin forwards reach database open and lookup routines and Win32 file, directory and environment
 * calls, and command handlers attach or detach drawing-compare hooks and notify palette and
 * compare-insert singletons. The container helpers use fixed element sizes: 8 bytes per handler
 * pointer or object id, 32 per record, 48 per bucket slot, 96 per node group and 4 per int; the
 * input-context reactor callbacks have empty bodies.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

internal partial class Module1
{
	/// <summary>
	/// Copies _SourceSize bytes and returns an errno-style code. It returns 0 with nothing touched
	/// when the size is zero and 22 when the destination is null. A null source or a destination
	/// smaller than the source first zero-fills the whole destination, then returns 22 for the null
	/// source or 34 for the short destination. Example: a 16-byte destination and a 24-byte source
	/// clear all 16 bytes, set errno to 34 and return 34.
	/// </summary>
	internal unsafe static int SafeMemoryCopy(void* _Destination, ulong _DestinationSize, void* _Source, ulong _SourceSize)
	{
		int result;
		// The zero-length check comes before any pointer check, so a zero-size call succeeds even
		// when both pointers are null.
		if (_SourceSize == 0UL)
		{
			result = 0;
		}
		else
		{
			int num;
			if (_Destination != null)
			{
				num = 1;
			}
			else
			{
				num = 0;
			}
			int num2;
			int num3;
			int num4 = num;
			// With a null destination nothing can be cleared, so only errno is set and the
			// invalid-parameter handler is called before returning 22.
			if (num4 == 0)
			{
				*Module1._errno() = 22;
				Module1._invalid_parameter_noinfo();
				result = 22;
			}
			else if (_Source == null || _DestinationSize < _SourceSize)
			{
				// Clearing the destination before reporting the error means a caller that ignores
				// the return code reads zeros rather than stale or partly copied bytes.
				Module1.memset(_Destination, 0, _DestinationSize);
				int num5;
				if (_Source != null)
				{
					num5 = 1;
				}
				else
				{
					num5 = 0;
				}
				num3 = num5;
				// The source is tested before the size, so a null source with a too-small
				// destination reports 22, not 34.
				if (num3 == 0)
				{
					*Module1._errno() = 22;
					Module1._invalid_parameter_noinfo();
					result = 22;
				}
				else
				{
					int num6;
					if (_DestinationSize >= _SourceSize)
					{
						num6 = 1;
					}
					else
					{
						num6 = 0;
					}
					num2 = num6;
					if (num2 == 0)
					{
						*Module1._errno() = 34;
						Module1._invalid_parameter_noinfo();
						result = 34;
					}
					else
					{
						result = 22;
					}
				}
			}
			else
			{
				// Reached only with both pointers non-null and the destination at least as large
				// as the source; memcpy gives no defined result for overlapping ranges.
				Module1.memcpy(_Destination, _Source, _SourceSize);
				result = 0;
			}
		}
		return result;
	}

	/// <summary>
	/// Copies nCount object ids of 8 bytes each into a destination that holds nBufLen ids. Counts
	/// are widened to long before the multiply so the byte sizes cannot overflow int. Example:
	/// nBufLen 4 and nCount 3 give a 32-byte destination and a 24-byte copy. bSameBuffer picks
	/// CopyMemorySafely, otherwise SafeMemoryCopy, and either routine's return code is discarded.
	/// </summary>
	internal unsafe static void CopyObjectIds(AcDbObjectId* pDest, int nBufLen, AcDbObjectId* pSource, int nCount, [MarshalAs(UnmanagedType.U1)] bool bSameBuffer)
	{
		// This call runs on every invocation, including nCount of zero or less, before the count
		// check.
		Module1.NoOpCopyObjectIds(bSameBuffer, pDest, nBufLen, pSource, nCount);
		// A zero or negative count skips both copy routines, so neither pointer is touched.
		if (nCount > 0)
		{
			if (bSameBuffer)
			{
				Module1.CopyMemorySafely((void*)pDest, (ulong)((long)nBufLen * 8L), (void*)pSource, (ulong)((long)nCount * 8L));
			}
			else
			{
				Module1.SafeMemoryCopy((void*)pDest, (ulong)((long)nBufLen * 8L), (void*)pSource, (ulong)((long)nCount * 8L));
			}
		}
	}

	internal unsafe static sbyte* GetStringBuffer(std.BufferHandle* h)
	{
		sbyte* result = Module1.iah((std.BufferBase*)h);
		return result;
	}

	/// <summary>
	/// Writes _Value as wide text in base _Radix; the buffer must hold at least 260 characters, the
	/// size handed to _itow_s, and the _itow_s error code is returned unchanged.
	/// </summary>
	internal unsafe static int IntegerToWideString(int _Value, a.ls* _Buffer, int _Radix)
	{
		int result = Module1._itow_s(_Value, (char*)_Buffer, 260UL, _Radix);
		return result;
	}

	/// <summary>
	/// Forwards to iad and returns its handle pointer, so calls can be chained on the same buffer.
	/// </summary>
	internal unsafe static std.BufferHandle* ConcatCString(std.BufferHandle* h, sbyte* _Ptr)
	{
		std.BufferHandle* result = Module1.iad(h, _Ptr);
		return result;
	}

	internal unsafe static void ClearBuffer(std.ListNode* h)
	{
	}

	/// <summary>
	/// The first argument is ignored; only the record pointer reaches pet, with 0 as the second
	/// argument.
	/// </summary>
	internal unsafe static void FreeBlock(std.NodeBase* __unnamed000, std.BucketRecord* _Ptr)
	{
		Module1.pet(_Ptr, 0U);
	}

	internal unsafe static std.BucketRecord* PassThroughPointer(std.BucketRecord* _Val)
	{
		std.BucketRecord* result = _Val;
		return result;
	}

	internal unsafe static void ReleaseHandleSlot(std.BucketSlot** _Obj)
	{
	}

	/// <summary>
	/// Frees _Count slots of 48 bytes each through ibt; for example, 3 slots pass 144 bytes.
	/// </summary>
	internal unsafe static void DeallocateRecords(std.NodeBase* _Al, std.BucketSlot* _Ptr, ulong _Count)
	{
		Module1.ibt((void*)_Ptr, _Count * 48UL);
	}

	internal unsafe static std.NodeBase* CastToRecordBase(std.NodeHead* h)
	{
		std.NodeBase* result = (std.NodeBase*)h;
		return result;
	}

	/// <summary>
	/// Reinterprets the list handle as a node head, then as a node base, with no pointer
	/// adjustment.
	/// </summary>
	internal unsafe static std.NodeBase* ToRecordBase(std.ListHandle* h)
	{
		std.NodeBase* result = Module1.CastToRecordBase((std.NodeHead*)h);
		return result;
	}

	internal unsafe static void ReleaseRange(int* _First, int* _Last, std.mb* _Al)
	{
	}

	/// <summary>
	/// The allocator is recovered by reinterpreting the list header itself before the range is
	/// handed to ReleaseRange.
	/// </summary>
	internal unsafe static void ReleaseRangeOf(std.NativeBlock24O* h, int* _First, int* _Last)
	{
		Module1.ReleaseRange(_First, _Last, Module1.GetAllocatorFromList(h));
	}

	/// <summary>
	/// Each int occupies 4 bytes, so 10 ints free 40 bytes.
	/// </summary>
	internal unsafe static void DeallocateInts(std.mb* h, int* _Ptr, ulong _Count)
	{
		Module1.ibt((void*)_Ptr, _Count * 4UL);
	}

	internal unsafe static std.mb* CastToAllocator(std.nn* h)
	{
		std.mb* result = (std.mb*)h;
		return result;
	}

	internal unsafe static std.mb* GetAllocatorFromList(std.NativeBlock24O* h)
	{
		std.mb* result = Module1.CastToAllocator((std.nn*)h);
		return result;
	}

	/// <summary>
	/// Forwards the whole list header to jji.
	/// </summary>
	internal unsafe static void ReleaseList(std.NativeBlock24O* h)
	{
		Module1.jji(h);
	}

	/// <summary>
	/// The handle array pointer is the first 8 bytes of the iterator, read through
	/// GetIteratorPointer after reinterpreting the type.
	/// </summary>
	internal unsafe static AcadIntegrationEventHandler** GetHandleArrayPointer(std.NativeBlock8Part115* h)
	{
		AcadIntegrationEventHandler** result = Module1.GetIteratorPointer((std.NativeBlock8Part101*)h);
		return result;
	}

	/// <summary>
	/// Returns the negation of IteratorEquals, so both functions compare only the stored address.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsIteratorNotEqual(std.NativeBlock8Part101* h, std.NativeBlock8Part101* _Right)
	{
		int num;
		if (!Module1.IteratorEquals(h, _Right))
		{
			num = 1;
		}
		else
		{
			num = 0;
		}
		bool result = num != 0;
		return result;
	}

	/// <summary>
	/// Takes the vector's first pointer field as the start position and builds iterator p through
	/// pgz with the vector as its container. It returns p so the call can be used inline.
	/// </summary>
	internal unsafe static std.NativeBlock8Part115* InitializeRangeFromVector(std.NativeBlock24E* h, std.NativeBlock8Part115* p)
	{
		std.NativeBlock24Part131* ptr = (std.NativeBlock24Part131*)h;
		// PassThroughContainerBase returns the same pointer, so the container passed to pgz is the
		// vector header itself.
		Module1.pgz(p, *(AcadIntegrationEventHandler***)ptr, (std._Container_base0*)Module1.PassThroughContainerBase(ptr));
		std.NativeBlock8Part115* result = p;
		return result;
	}

	/// <summary>
	/// Forwards the vector and the value pointer to jjt.
	/// </summary>
	internal unsafe static void AssignVectorValue(std.NativeBlock24E* h, AcadIntegrationEventHandler** _Val)
	{
		Module1.jjt(h, _Val);
	}

	/// <summary>
	/// Forwards the vector to jkd.
	/// </summary>
	internal unsafe static void ClearVectorStorage(std.NativeBlock24E* h)
	{
		Module1.jkd(h);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IteratorEquals(std.NativeBlock8Part101* h, std.NativeBlock8Part101* _Right)
	{
		Module1.CheckIteratorCompatibility(h, _Right);
		int num;
		if (*(long*)h == *(long*)_Right)
		{
			num = 1;
		}
		else
		{
			num = 0;
		}
		bool result = num != 0;
		return result;
	}

	/// <summary>
	/// Steps one handler pointer of 8 bytes forward in place and returns the same iterator so calls
	/// can be chained; nothing checks the end of the range.
	/// </summary>
	internal unsafe static std.NativeBlock8Part101* AdvanceIterator(std.NativeBlock8Part101* h)
	{
		*(long*)h += 8L;
		std.NativeBlock8Part101* result = h;
		return result;
	}

	internal unsafe static AcadIntegrationEventHandler** GetIteratorPointer(std.NativeBlock8Part101* h)
	{
		AcadIntegrationEventHandler** result = *(AcadIntegrationEventHandler***)h;
		return result;
	}

	/// <summary>
	/// Stores the element address first and then registers the container through iio, so the
	/// iterator holds both before it is returned.
	/// </summary>
	internal unsafe static std.NativeBlock8Part101* SetIteratorWithContainer(std.NativeBlock8Part101* h, AcadIntegrationEventHandler** _Parg, std._Container_base0* _Pvector)
	{
		*(AcadIntegrationEventHandler***)h = _Parg;
		Module1.iio((std._Iterator_base0*)h, (void*)_Pvector);
		return h;
	}

	internal unsafe static std.nz* GetVectorAllocator(std.NativeBlock24E* h)
	{
		std.nz* result = Module1.CastToAllocatorBase((std.oa*)h);
		return result;
	}

	internal unsafe static void ReleaseSpan(std.NativeBlock24E* h, AcadIntegrationEventHandler** A_0, AcadIntegrationEventHandler** A_1)
	{
	}

	internal unsafe static void CheckIteratorCompatibility(std.NativeBlock8Part101* h, std.NativeBlock8Part101* _Right)
	{
	}

	internal unsafe static std.nz* CastToAllocatorBase(std.oa* h)
	{
		std.nz* result = (std.nz*)h;
		return result;
	}

	/// <summary>
	/// The allocator is derived from the vector header, but DestroyRangeStorage has an empty body,
	/// so the elements are left as they are.
	/// </summary>
	internal unsafe static void DestroyVectorRange(std.NativeBlock24E* h, AcadIntegrationEventHandler** _First, AcadIntegrationEventHandler** _Last)
	{
		Module1.DestroyRangeStorage(_First, _Last, Module1.GetVectorAllocator(h));
	}

	/// <summary>
	/// Each element is an 8-byte pointer, so _Count 5 passes 40 bytes to ibt.
	/// </summary>
	internal unsafe static void DeallocatePointers(std.nz* h, AcadIntegrationEventHandler** _Ptr, ulong _Count)
	{
		Module1.ibt((void*)_Ptr, _Count * 8UL);
	}

	/// <summary>
	/// GetFirstElement and GetCurrentElement both read the iterator's stored address through
	/// DereferenceIterator, so they return the same value for the same iterator.
	/// </summary>
	internal unsafe static AcadIntegrationEventHandler** GetFirstElement(std.NativeBlock8Part115* _It)
	{
		AcadIntegrationEventHandler** result = Module1.DereferenceIterator(_It);
		return result;
	}

	internal unsafe static AcadIntegrationEventHandler** GetCurrentElement(std.NativeBlock8Part115* _It)
	{
		AcadIntegrationEventHandler** result = Module1.DereferenceIterator(_It);
		return result;
	}

	internal unsafe static std.NativeBlock24Part131* PassThroughContainerBase(std.NativeBlock24Part131* _Val)
	{
		std.NativeBlock24Part131* result = _Val;
		return result;
	}

	/// <summary>
	/// Forwards the source range and destination to jlk and returns its result pointer.
	/// </summary>
	internal unsafe static AcadIntegrationEventHandler** CopyRangeTo(AcadIntegrationEventHandler** _First, AcadIntegrationEventHandler** _Last, AcadIntegrationEventHandler** _Dest)
	{
		AcadIntegrationEventHandler** result = Module1.jlk(_First, _Last, _Dest);
		return result;
	}

	internal unsafe static AcadIntegrationEventHandler** PassThroughHandle(AcadIntegrationEventHandler** _Ptr)
	{
		AcadIntegrationEventHandler** result = _Ptr;
		return result;
	}

	internal unsafe static void ReleaseHandleStorage(std.nz* __unnamed000, AcadIntegrationEventHandler** _Ptr)
	{
	}

	internal unsafe static AcadIntegrationEventHandler** PassThroughArgument(AcadIntegrationEventHandler** _Arg)
	{
		AcadIntegrationEventHandler** result = _Arg;
		return result;
	}

	/// <summary>
	/// Places an 8-byte slot at _Ptr and copies into it the raw pointer value that h holds; the
	/// first argument is ignored.
	/// </summary>
	internal unsafe static void ConstructElementAt(std.nz* __unnamed000, AcadIntegrationEventHandler** _Ptr, AcadIntegrationEventHandler** h)
	{
		*(long*)Module1.PlaceNew(8UL, Module1.ToVoidPointer(_Ptr)) = *(long*)Module1.PassThroughArgument(h);
	}

	/// <summary>
	/// Passes the header through as an allocator, with no effect, then initializes the container
	/// fields through jkv; the tag argument only selects this overload.
	/// </summary>
	internal unsafe static std.oa* InitializeZeroed(std.oa* h, std._Zero_then_variadic_args_t A_0)
	{
		Module1.PassThroughAllocator((std.nz*)h);
		Module1.jkv((std.NativeBlock24Part131*)h);
		return h;
	}

	internal unsafe static void DestroyRangeStorage(AcadIntegrationEventHandler** _First, AcadIntegrationEventHandler** _Last, std.nz* _Al)
	{
	}

	/// <summary>
	/// Reads the first 8 bytes of the iterator as the element address.
	/// </summary>
	internal unsafe static AcadIntegrationEventHandler** DereferenceIterator(std.NativeBlock8Part115* h)
	{
		AcadIntegrationEventHandler** result = Module1.PassThroughHandle(*(AcadIntegrationEventHandler***)h);
		return result;
	}

	/// <summary>
	/// Returns the new capacity for a vector that needs _Newsize elements. It grows by half the
	/// value from jlf, stays within the limit from jlb, and uses _Newsize when growing by half is
	/// not enough. Example with a limit of 100: 10 with _Newsize 12 gives 15, and with _Newsize 20
	/// gives 20; 70 gives 100.
	/// </summary>
	internal unsafe static ulong CalculateVectorGrowth(std.NativeBlock24E* h, ulong _Newsize)
	{
		ulong result;
		ulong num = Module1.jlf(h);
		ulong num2;
		ulong num3 = Module1.jlb(h);
		// The comparison is made against limit minus half rather than computing 1.5 times first,
		// so the sum can neither pass the limit nor overflow ulong.
		if (num > num3 - num / 2UL)
		{
			result = num3;
		}
		else
		{
			num2 = num + num / 2UL;
			// When 1.5 times the current value still falls short, the requested size is used as
			// is.
			if (num2 < _Newsize)
			{
				result = _Newsize;
			}
			else
			{
				result = num2;
			}
		}
		return result;
	}

	/// <summary>
	/// Derives the allocator from the vector header and forwards the range and destination to jlo,
	/// returning the end pointer jlo gives.
	/// </summary>
	internal unsafe static AcadIntegrationEventHandler** CopyRangeWithAllocator(std.NativeBlock24E* h, AcadIntegrationEventHandler** _First, AcadIntegrationEventHandler** _Last, AcadIntegrationEventHandler** _Dest)
	{
		AcadIntegrationEventHandler** result = Module1.jlo(_First, _Last, _Dest, Module1.GetVectorAllocator(h));
		return result;
	}

	/// <summary>
	/// _Count goes through ijk, its result is passed to ibv, and the memory returned is treated as
	/// an array of handler pointers.
	/// </summary>
	internal unsafe static AcadIntegrationEventHandler** AllocateHandleArray(std.nz* h, ulong _Count)
	{
		AcadIntegrationEventHandler** result = (AcadIntegrationEventHandler**)Module1.ibv(Module1.ijk(_Count));
		return result;
	}

	internal unsafe static std.nz* PassThroughAllocator(std.nz* h)
	{
		return h;
	}

	internal unsafe static std.nz* GetVectorAllocatorBase(std.NativeBlock24E* h)
	{
		std.nz* result = Module1.CastToAllocatorTraits((std.oa*)h);
		return result;
	}

	/// <summary>
	/// Same forward to jlo as CopyRangeWithAllocator, but the result is dropped; the tag argument
	/// only selects this overload.
	/// </summary>
	internal unsafe static void CopyRangeWithTag(std.NativeBlock24E* h, AcadIntegrationEventHandler** _First, AcadIntegrationEventHandler** _Last, AcadIntegrationEventHandler** _Dest, std.AllocTag __unnamed003)
	{
		Module1.jlo(_First, _Last, _Dest, Module1.GetVectorAllocator(h));
	}

	/// <summary>
	/// The argument is ignored. The constant equals ulong.MaxValue divided by 8 in integer
	/// arithmetic, so multiplying any count up to it by the 8-byte element size, as
	/// DeallocatePointers does, stays inside ulong.
	/// </summary>
	internal unsafe static ulong GetMaxVectorSize(std.nz* A_0)
	{
		ulong result = 2305843009213693951UL;
		return result;
	}

	internal unsafe static std.nz* CastToAllocatorTraits(std.oa* h)
	{
		std.nz* result = (std.nz*)h;
		return result;
	}

	internal unsafe static void ReleaseIteratorRange(std.NativeBlock8Part115* _First, std.NativeBlock8Part115* _Last)
	{
	}

	/// <summary>
	/// Reads the raw pointer held in _UIt and writes it back as the iterator's stored address.
	/// </summary>
	internal unsafe static void SetIteratorFromUnwrapped(std.NativeBlock8Part115* _It, AcadIntegrationEventHandler*** _UIt)
	{
		Module1.SetIteratorPointer((std.NativeBlock8Part101*)_It, *Module1.PassThroughHandleRef(_UIt));
	}

	internal unsafe static AcadIntegrationEventHandler** DereferenceHandlePointer(AcadIntegrationEventHandler*** _Val)
	{
		AcadIntegrationEventHandler** result = *_Val;
		return result;
	}

	internal unsafe static AcadIntegrationEventHandler** PassThroughHandleArg(AcadIntegrationEventHandler** _Arg)
	{
		AcadIntegrationEventHandler** result = _Arg;
		return result;
	}

	internal unsafe static void* ToVoidPointer(AcadIntegrationEventHandler** _It)
	{
		void* result = _It;
		return result;
	}

	internal unsafe static AcadIntegrationEventHandler** GetPointerValue(AcadIntegrationEventHandler*** _It)
	{
		AcadIntegrationEventHandler** result = *_It;
		return result;
	}

	/// <summary>
	/// Overwrites the iterator's first 8 bytes with the new address and leaves any container link
	/// untouched.
	/// </summary>
	internal unsafe static void SetIteratorPointer(std.NativeBlock8Part101* h, AcadIntegrationEventHandler** _It)
	{
		*(AcadIntegrationEventHandler***)h = Module1.PassThroughHandlePointer(_It);
	}

	internal unsafe static AcadIntegrationEventHandler*** PassThroughHandleRef(AcadIntegrationEventHandler*** _Arg)
	{
		AcadIntegrationEventHandler*** result = _Arg;
		return result;
	}

	internal unsafe static AcadIntegrationEventHandler** PassThroughHandlePointer(AcadIntegrationEventHandler** _Ptr)
	{
		AcadIntegrationEventHandler** result = _Ptr;
		return result;
	}

	internal unsafe static AcadIntegrationEventHandler** PassThroughHandleValue(AcadIntegrationEventHandler** _Arg)
	{
		AcadIntegrationEventHandler** result = _Arg;
		return result;
	}

	/// <summary>
	/// Same placement copy as ConstructElementAt: an 8-byte slot at _Ptr receives the pointer value
	/// from h.
	/// </summary>
	internal unsafe static void ConstructHandleAt(std.nz* __unnamed000, AcadIntegrationEventHandler** _Ptr, AcadIntegrationEventHandler** h)
	{
		*(long*)Module1.PlaceNew(8UL, Module1.ToVoidPointer(_Ptr)) = *(long*)Module1.PassThroughHandleValue(h);
	}

	internal unsafe static char* wcsrchr(char* _String, [MarshalAs(UnmanagedType.U2)] char _C)
	{
		char* result = Module1.rrb(_String, _C);
		return result;
	}

	internal unsafe static std.NativeBlock16Part065* PassThroughBuffer(std.NativeBlock16Part065* _Val)
	{
		std.NativeBlock16Part065* result = _Val;
		return result;
	}

	/// <summary>
	/// The tree header is reinterpreted as the buffer base type, with no offset applied.
	/// </summary>
	internal unsafe static std.NativeBlock16Part065* CastToBufferBase(std.NodeTree* h)
	{
		std.NativeBlock16Part065* result = Module1.PassThroughBuffer((std.NativeBlock16Part065*)h);
		return result;
	}

	internal unsafe static void ReleaseBufferNode(std.NativeBlock16Part065* h, std.NodeGroup* _Ptr)
	{
	}

	/// <summary>
	/// The allocator argument is ignored; only the block pointer reaches pha, with 0 as the second
	/// argument.
	/// </summary>
	internal unsafe static void FreeNodeBlock(std.NodeGroupAllocator* __unnamed000, std.NativeBlock64A* _Ptr)
	{
		Module1.pha(_Ptr, 0U);
	}

	internal unsafe static std.NativeBlock64A* PassThroughNodePointer(std.NativeBlock64A* _Val)
	{
		std.NativeBlock64A* result = _Val;
		return result;
	}

	internal unsafe static void ReleaseNodeSlot(std.NodeGroup** _Obj)
	{
	}

	/// <summary>
	/// Each node group takes 96 bytes, so 2 groups pass 192 bytes to ibt.
	/// </summary>
	internal unsafe static void DeallocateNodes(std.NodeGroupAllocator* _Al, std.NodeGroup* _Ptr, ulong _Count)
	{
		Module1.ibt((void*)_Ptr, _Count * 96UL);
	}

	/// <summary>
	/// Returns the old pointer and overwrites the slot with the 8-byte value from _New_val;
	/// _New_val itself stays unchanged.
	/// </summary>
	internal unsafe static std.NodeGroup* ExchangeNodePointer(std.NodeGroup** _Val, std.NodeGroup** _New_val)
	{
		std.NodeGroup* result;
		std.NodeGroup* ptr = *_Val;
		*(long*)_Val = *(long*)_New_val;
		result = ptr;
		return result;
	}

	internal unsafe static std.NodeGroupAllocator* CastToNodeHeader(std.oi* h)
	{
		std.NodeGroupAllocator* result = (std.NodeGroupAllocator*)h;
		return result;
	}

	/// <summary>
	/// The tree header is reinterpreted as the node-group allocator in two casts with no offset.
	/// </summary>
	internal unsafe static std.NodeGroupAllocator* GetNodeHeader(std.NodeTree* h)
	{
		std.NodeGroupAllocator* result = Module1.CastToNodeHeader((std.oi*)h);
		return result;
	}

	/// <summary>
	/// Type-checked downcast: the object is passed to jdm with the class descriptor from phb, and a
	/// null input or a failed check gives null so callers test the result. AsRxDictionary,
	/// AsDataLink, AsBlockReference, AsUnderlayDefinition and AsDbDictionary follow the same
	/// pattern with their own descriptors.
	/// </summary>
	internal unsafe static AcRxDynamicLinker* AsDynamicLinker(AcRxObject* inPtr)
	{
		AcRxDynamicLinker* result;
		// The && short-circuits, so jdm is never called with a null object.
		if (inPtr != null && Module1.jdm(inPtr, Module1.phb()))
		{
			result = (AcRxDynamicLinker*)inPtr;
		}
		else
		{
			result = null;
		}
		return result;
	}

	internal unsafe static AcRxDictionary* AsRxDictionary(AcRxObject* inPtr)
	{
		AcRxDictionary* result;
		if (inPtr != null && Module1.jdm(inPtr, Module1.phc()))
		{
			result = (AcRxDictionary*)inPtr;
		}
		else
		{
			result = null;
		}
		return result;
	}

	internal unsafe static sbyte* strstr(sbyte* _String, sbyte* _SubString)
	{
		sbyte* result = Module1.rrf(_String, _SubString);
		return result;
	}

	/// <summary>
	/// Writing zero makes the id test as null through IsNullObjectId.
	/// </summary>
	internal unsafe static void ResetObjectId(AcDbObjectId* h)
	{
		*(long*)h = 0L;
	}

	/// <summary>
	/// The destination must hold 520 wide characters, the size given to wcscpy_s; the CRT error
	/// code is returned, and AppendWideStringSafe uses the same capacity.
	/// </summary>
	internal unsafe static int CopyWideStringSafe(a.om* _Destination, char* _Source)
	{
		int result = Module1.wcscpy_s((char*)_Destination, 520UL, _Source);
		return result;
	}

	internal unsafe static int AppendWideStringSafe(a.om* _Destination, char* _Source)
	{
		int result = Module1.wcscat_s((char*)_Destination, 520UL, _Source);
		return result;
	}

	/// <summary>
	/// Two ids are equal when their 8-byte values match; ids reset to zero therefore compare equal
	/// to each other.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool ObjectIdsEqual(AcDbObjectId* h, AcDbObjectId* A_0)
	{
		int num;
		if (*(long*)h == *(long*)A_0)
		{
			num = 1;
		}
		else
		{
			num = 0;
		}
		bool result = num != 0;
		return result;
	}

	internal unsafe static void acutDelString(char** pString)
	{
		Module1.acutDelBuffer((void**)pString);
	}

	internal unsafe static char* GetAcStringBuffer(AcString* h)
	{
		char* result = *(char**)h;
		return result;
	}

	/// <summary>
	/// *pBuf is cleared before anything else, so the caller sees null on every failure path. A
	/// non-eOk status passed in is returned unchanged without copying the string.
	/// </summary>
	internal unsafe static Acad.ErrorStatus acutAcStringToAChar(AcString* s, char** pBuf, Acad.ErrorStatus es)
	{
		*(long*)pBuf = 0L;
		Acad.ErrorStatus result;
		if (es != Acad.ErrorStatus.eOk)
		{
			result = es;
		}
		else
		{
			// Copies the AcString's character buffer, read from its first field, into a new string
			// through acutNewString and returns that call's status.
			result = Module1.acutNewString(Module1.GetAcStringBuffer(s), pBuf);
		}
		return result;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsNullObjectId(AcDbObjectId* h)
	{
		int num;
		if (*(long*)h == 0L)
		{
			num = 1;
		}
		else
		{
			num = 0;
		}
		bool result = num != 0;
		return result;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool HandlesEqual(AcDbHandle* h, AcDbHandle* A_0)
	{
		int num;
		if (Module1.GetHandleValue(h) == Module1.GetHandleValue(A_0))
		{
			num = 1;
		}
		else
		{
			num = 0;
		}
		bool result = num != 0;
		return result;
	}

	internal unsafe static AcDbDataLink* AsDataLink(AcRxObject* inPtr)
	{
		AcDbDataLink* result;
		if (inPtr != null && Module1.jdm(inPtr, Module1.phf()))
		{
			result = (AcDbDataLink*)inPtr;
		}
		else
		{
			result = null;
		}
		return result;
	}

	internal unsafe static AcDbBlockReference* AsBlockReference(AcRxObject* inPtr)
	{
		AcDbBlockReference* result;
		if (inPtr != null && Module1.jdm(inPtr, Module1.phh()))
		{
			result = (AcDbBlockReference*)inPtr;
		}
		else
		{
			result = null;
		}
		return result;
	}

	/// <summary>
	/// Both open wrappers forward to the five-argument acdbOpenObject with 0L as the last argument.
	/// </summary>
	internal unsafe static Acad.ErrorStatus acdbOpenAcDbObject(AcDbObject** pObj, AcDbObjectId id, AcDb.OpenMode mode, [MarshalAs(UnmanagedType.U1)] bool openErasedObject)
	{
		Acad.ErrorStatus result = Module1.acdbOpenObject(pObj, id, mode, openErasedObject, 0L);
		return result;
	}

	/// <summary>
	/// The block table is passed as a symbol table, so the lookup is the general symbol-table entry
	/// lookup done by phi.
	/// </summary>
	internal unsafe static Acad.ErrorStatus GetSymbolTableRecordId(AcDbBlockTable* h, char* entryName, AcDbObjectId* recordId, [MarshalAs(UnmanagedType.U1)] bool getErasedRec)
	{
		Acad.ErrorStatus result = Module1.phi((AcDbSymbolTable*)h, entryName, recordId, getErasedRec);
		return result;
	}

	internal unsafe static AcDbUnderlayDefinition* AsUnderlayDefinition(AcRxObject* inPtr)
	{
		AcDbUnderlayDefinition* result;
		if (inPtr != null && Module1.jdm(inPtr, Module1.phj()))
		{
			result = (AcDbUnderlayDefinition*)inPtr;
		}
		else
		{
			result = null;
		}
		return result;
	}

	internal unsafe static Acad.ErrorStatus GetDictionaryEntry(AcDbDictionaryIterator* h, AcDbObject** pObject, AcDb.OpenMode mode)
	{
		Acad.ErrorStatus result = Module1.jni(h, pObject, mode);
		return result;
	}

	internal unsafe static AcDbDictionary* AsDbDictionary(AcRxObject* inPtr)
	{
		AcDbDictionary* result;
		if (inPtr != null && Module1.jdm(inPtr, Module1.phl()))
		{
			result = (AcDbDictionary*)inPtr;
		}
		else
		{
			result = null;
		}
		return result;
	}

	internal unsafe static Acad.ErrorStatus acdbOpenObject(AcDbObject** pObj, AcDbObjectId id, AcDb.OpenMode mode, [MarshalAs(UnmanagedType.U1)] bool openErased)
	{
		Acad.ErrorStatus result = Module1.acdbOpenObject(pObj, id, mode, openErased, 0L);
		return result;
	}

	internal unsafe static Acad.ErrorStatus GetDictionaryEntryObject(AcDbDictionary* h, char* entryName, AcDbObject** entryObj, AcDb.OpenMode mode)
	{
		Acad.ErrorStatus result = Module1.jnl(h, entryName, entryObj, mode);
		return result;
	}

	/// <summary>
	/// The block table iterator is passed as a general symbol table iterator to jno, which opens
	/// the current record into pRecord.
	/// </summary>
	internal unsafe static Acad.ErrorStatus GetBlockTableRecordFromIterator(AcDbBlockTableIterator* h, AcDbBlockTableRecord** pRecord, AcDb.OpenMode openMode, [MarshalAs(UnmanagedType.U1)] bool openErasedRec)
	{
		Acad.ErrorStatus result = Module1.jno((AcDbSymbolTableIterator*)h, pRecord, openMode, openErasedRec);
		return result;
	}

	internal unsafe static Acad.ErrorStatus OpenBlockTable(AcDbDatabase* h, AcDbBlockTable** pTable, AcDb.OpenMode mode)
	{
		Acad.ErrorStatus result = Module1.phn(h, pTable, mode);
		return result;
	}

	/// <summary>
	/// List counterpart of InitializeRangeFromVector: the first pointer field becomes the start
	/// position and idv supplies the container passed to idk.
	/// </summary>
	internal unsafe static std.NativeBlock8Part109* InitializeRangeFromList(std.NativeBlock24T* h, std.NativeBlock8Part109* p)
	{
		std.BucketProxy* ptr = (std.BucketProxy*)h;
		Module1.idk(p, *(std.BucketRecord**)ptr, (std._Container_base0*)Module1.idv(ptr));
		std.NativeBlock8Part109* result = p;
		return result;
	}

	/// <summary>
	/// Appends to a buffer of 260 wide characters and returns the wcscat_s error code.
	/// </summary>
	internal unsafe static int AppendWideStringBuffer(a.ls* _Destination, char* _Source)
	{
		int result = Module1.wcscat_s((char*)_Destination, 260UL, _Source);
		return result;
	}

	/// <summary>
	/// Buffer sizes given to _wsplitpath_s are 3 characters for the drive and 256 for each of
	/// directory, name and extension; a part that does not fit makes the call return an error code.
	/// </summary>
	internal unsafe static int SplitWidePath(char* _Path, a.oo* _Drive, a.op* _Dir, a.op* _Name, a.op* _Ext)
	{
		int result = Module1._wsplitpath_s(_Path, (char*)_Drive, 3UL, (char*)_Dir, 256UL, (char*)_Name, 256UL, (char*)_Ext, 256UL);
		return result;
	}

	/// <summary>
	/// Builds a path into a 260-character buffer and returns the _wmakepath_s error code.
	/// </summary>
	internal unsafe static int MakeWidePath(a.ls* _Buffer, char* _Drive, char* _Dir, char* _Filename, char* _Ext)
	{
		int result = Module1._wmakepath_s((char*)_Buffer, 260UL, _Drive, _Dir, _Filename, _Ext);
		return result;
	}

	/// <summary>
	/// Same split as SplitWidePath except the directory buffer holds 260 characters.
	/// </summary>
	internal unsafe static int SplitWidePathWithDirBuffer(char* _Path, a.oo* _Drive, a.ls* _Dir, a.op* _Name, a.op* _Ext)
	{
		int result = Module1._wsplitpath_s(_Path, (char*)_Drive, 3UL, (char*)_Dir, 260UL, (char*)_Name, 256UL, (char*)_Ext, 256UL);
		return result;
	}

	/// <summary>
	/// ica initializes the storage at h; h is returned for chaining.
	/// </summary>
	internal unsafe static std.bu* ConstructWithValue(std.bu* h, std._One_then_variadic_args_t __unnamed000, std.ca* _Val1)
	{
		Module1.PassThroughValue(_Val1);
		Module1.ica((std.bw*)h);
		return h;
	}

	/// <summary>
	/// Returns true for any pair of arguments, null included.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool AlwaysEqual(std.ca* _Lhs, std.ca* _Rhs)
	{
		bool result = true;
		return result;
	}

	internal unsafe static std.ca* PassThroughValue(std.ca* _Arg)
	{
		std.ca* result = _Arg;
		return result;
	}

	internal unsafe static char* GetIteratorCharPointer(std.fd* _It)
	{
		char* result = Module1.GetStringDataPointer(_It);
		return result;
	}

	internal unsafe static void ReleaseCharIteratorRange(std.fd* _First, std.fd* _Last)
	{
	}

	/// <summary>
	/// Test-and-clear on the static gyc: after gyc is set, the first call returns true and clears
	/// it, and later calls return false until it is set again.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool TakePendingFlag()
	{
		bool result;
		if (Module1.gyc)
		{
			Module1.gyc = false;
			result = true;
		}
		else
		{
			result = false;
		}
		return result;
	}

	internal unsafe static std.NativeBlock24T* PassThroughListPointer(std.NativeBlock24T* _Val)
	{
		std.NativeBlock24T* result = _Val;
		return result;
	}

	internal unsafe static void ReleaseIteratorPair(std.it* _Left, std.it* _Right)
	{
	}

	internal unsafe static void ReleaseRecordRange(std.BucketRecord** _First, std.BucketRecord** _Last)
	{
	}

	/// <summary>
	/// Moves the stored record pointer by _Off records of 32 bytes each; _Off 2 adds 64 bytes and a
	/// negative offset moves back.
	/// </summary>
	internal unsafe static void AdvanceRecordPointer(std.BucketRecord** _Where, long _Off)
	{
		*(long*)_Where += _Off * 32L;
	}

	/// <summary>
	/// Places a 32-byte record at _Ptr and lets hzk build it from the value passed through
	/// IdentityStringValue.
	/// </summary>
	internal unsafe static void ConstructRecordAt(std.it* __unnamed000, std.BucketRecord* _Ptr, std.BucketRecord* h)
	{
		Module1.hzk((std.BucketRecord*)Module1.PlaceNew(32UL, Module1.ToVoidPointer(_Ptr)), Module1.IdentityStringValue(h));
	}

	/// <summary>
	/// Derives the allocator from the list header and forwards the range and destination to jor,
	/// returning the end pointer it gives.
	/// </summary>
	internal unsafe static std.BucketRecord* CopyRecordRange(std.NativeBlock24T* h, std.BucketRecord* _First, std.BucketRecord* _Last, std.BucketRecord* _Dest)
	{
		std.BucketRecord* result = Module1.jor(_First, _Last, _Dest, Module1.GetBaseAllocator(h));
		return result;
	}

	internal unsafe static std.BucketRecord* GetRecordPointer(std.BucketRecord** _It)
	{
		std.BucketRecord* result = *_It;
		return result;
	}

	internal unsafe static uint GetTempFileName(char* lpPathName, char* lpPrefixString, uint uUnique, char* lpTempFileName)
	{
		uint result = Module1.GetTempFileNameW(lpPathName, lpPrefixString, uUnique, lpTempFileName);
		return result;
	}

	/// <summary>
	/// AssemblyResolverInitialise and AssemblyResolverUninitialise forward directly to the
	/// resolver's Initialise and Uninitialise.
	/// </summary>
	internal static void AssemblyResolverInitialise()
	{
		AssemblyResolver.Initialise();
	}

	internal static void AssemblyResolverUninitialise()
	{
		AssemblyResolver.Uninitialise();
	}

	internal unsafe static char* CastToWideChars(std.os* h)
	{
		char* result = (char*)h;
		return result;
	}

	internal unsafe static long GetWideStringLength(char** _First, char** _Last)
	{
		// The two stored addresses differ by a byte count, and shifting right by one converts it
		// to 2-byte wide characters; 20 bytes give 10 characters.
		long result = (*(long*)_Last - *(long*)_First) >> 1;
		return result;
	}

	internal unsafe static int SetEnvironmentVariable(char* lpName, char* lpValue)
	{
		int result = Module1.SetEnvironmentVariableW(lpName, lpValue);
		return result;
	}

	internal unsafe static int SetCurrentDirectory(char* lpPathName)
	{
		int result = Module1.SetCurrentDirectoryW(lpPathName);
		return result;
	}

	internal unsafe static uint GetCurrentDirectory(uint nBufferLength, char* lpBuffer)
	{
		uint result = Module1.GetCurrentDirectoryW(nBufferLength, lpBuffer);
		return result;
	}

	/// <summary>
	/// Each input-context reactor callback from here to OnPointCaptured ignores its arguments and
	/// does nothing.
	/// </summary>
	internal unsafe static void OnPointPrompted(AcEdInputContextReactor* h, Acad.PromptStatus A_0, AcGePoint3d* A_1, char** A_2)
	{
	}

	internal unsafe static void OnStringPrompted(AcEdInputContextReactor* h, Acad.PromptStatus A_0, char* A_1)
	{
	}

	internal unsafe static void OnKeywordPrompted(AcEdInputContextReactor* h, Acad.PromptStatus A_0, char** A_1)
	{
	}

	internal unsafe static void OnIntegerPrompted(AcEdInputContextReactor* h, Acad.PromptStatus A_0, int* A_1, char** A_2)
	{
	}

	internal unsafe static void OnDistancePrompted(AcEdInputContextReactor* h, Acad.PromptStatus A_0, double* A_1, char** A_2)
	{
	}

	internal unsafe static void OnCommandPrompted(AcEdInputContextReactor* h, Acad.PromptStatus A_0, NativeBlock24A* A_1)
	{
	}

	internal unsafe static void OnInputCancelled(AcEdInputContextReactor* h)
	{
	}

	internal unsafe static void OnPointCommandStarted(AcEdInputContextReactor* h, AcGePoint3d* A_0, char* A_1, int A_2, char* A_3)
	{
	}

	internal unsafe static void OnPointCommandEnded(AcEdInputContextReactor* h, AcGePoint3d* A_0, char* A_1, int A_2, char* A_3)
	{
	}

	internal unsafe static void OnAnglePrompted(AcEdInputContextReactor* h, Acad.PromptStatus A_0, double* A_1, char** A_2)
	{
	}

	internal unsafe static void OnPointInputStarted(AcEdInputContextReactor* h, AcGePoint3d* A_0, char* A_1, int A_2, char* A_3)
	{
	}

	internal unsafe static void OnDistanceCorrected(AcEdInputContextReactor* h, Acad.PromptStatus A_0, double* A_1, char** A_2)
	{
	}

	internal unsafe static void OnPointDragged(AcEdInputContextReactor* h, AcGePoint3d* A_0, char* A_1, int A_2, char* A_3)
	{
	}

	internal unsafe static void OnScalePrompted(AcEdInputContextReactor* h, Acad.PromptStatus A_0, double* A_1, char** A_2)
	{
	}

	internal unsafe static void OnPointDragEnded(AcEdInputContextReactor* h, AcGePoint3d* A_0, char* A_1, int A_2, char* A_3)
	{
	}

	internal unsafe static void OnPointKeywordPrompted(AcEdInputContextReactor* h, Acad.PromptStatus A_0, AcGePoint3d* A_1, char** A_2)
	{
	}

	internal unsafe static void OnPointHovered(AcEdInputContextReactor* h, AcGePoint3d* A_0, char* A_1, int A_2, char* A_3)
	{
	}

	internal unsafe static void OnLengthPrompted(AcEdInputContextReactor* h, Acad.PromptStatus A_0, double* A_1, char** A_2)
	{
	}

	internal unsafe static void OnKeywordEntered(AcEdInputContextReactor* h, char* A_0, int A_1)
	{
	}

	internal unsafe static void OnKeywordInputAccepted(AcEdInputContextReactor* h, char* A_0, int A_1, char* A_2)
	{
	}

	internal unsafe static void OnIntegerInputStarted(AcEdInputContextReactor* h, int* A_0, char* A_1, int A_2, char* A_3)
	{
	}

	internal unsafe static void OnIntegerInputEnded(AcEdInputContextReactor* h, int* A_0, char* A_1, int A_2, char* A_3)
	{
	}

	internal unsafe static void OnIntegerKeywordPrompted(AcEdInputContextReactor* h, Acad.PromptStatus A_0, int* A_1, char** A_2)
	{
	}

	internal unsafe static void OnRealInputStarted(AcEdInputContextReactor* h, double* A_0, char* A_1, int A_2, char* A_3)
	{
	}

	internal unsafe static void OnStringInputAccepted(AcEdInputContextReactor* h, char* A_0, int A_1, char* A_2)
	{
	}

	internal unsafe static void OnEntityPrompted(AcEdInputContextReactor* h, Acad.PromptStatus A_0, AcDbObjectId* A_1, AcGePoint3d* A_2, char* A_3)
	{
	}

	internal unsafe static void OnKeywordSelected(AcEdInputContextReactor* h, char* A_0, [MarshalAs(UnmanagedType.U1)] bool A_1, int A_2, char* A_3)
	{
	}

	internal unsafe static void OnEntityTransformPrompted(AcEdInputContextReactor* h, Acad.PromptStatus A_0, AcDbObjectId A_1, AcGePoint3d* A_2, AcGeMatrix3d* A_3, resbuf* A_4, char* A_5)
	{
	}

	internal unsafe static void OnCommandFinished(AcEdInputContextReactor* h, char* A_0, int A_1, char* A_2, char* A_3, DrawingFrame* A_4, resbuf* A_5)
	{
	}

	internal unsafe static void OnCommandStarted(AcEdInputContextReactor* h, char* A_0)
	{
	}

	internal unsafe static void OnPointVectorPrompted(AcEdInputContextReactor* h, Acad.PromptStatus A_0, AcGePoint3d* A_1, AcGeVector3d* A_2)
	{
	}

	internal unsafe static void OnInputStarted(AcEdInputContextReactor* h)
	{
	}

	internal unsafe static void OnPointCaptured(AcEdInputContextReactor* h, AcGePoint3d* A_0)
	{
	}

	/// <summary>
	/// Databases are closed only when Module6.npm() returns true; closeDmsDocument is passed on
	/// unchanged.
	/// </summary>
	internal static void CloseSheetSetDatabases([MarshalAs(UnmanagedType.U1)] bool closeDmsDocument)
	{
		if (Module6.npm())
		{
			ODMAManagedArx.SheetSetMgr.Instance.CloseAllDatabases(closeDmsDocument);
		}
	}

	internal unsafe static uint GetEnvironmentVariable(char* lpName, char* lpBuffer, uint nSize)
	{
		uint result = Module1.GetEnvironmentVariableW(lpName, lpBuffer, nSize);
		return result;
	}

	internal unsafe static int CopyFile(char* lpExistingFileName, char* lpNewFileName, int bFailIfExists)
	{
		int result = Module1.CopyFileW(lpExistingFileName, lpNewFileName, bFailIfExists);
		return result;
	}

	/// <summary>
	/// A null pointer is skipped; otherwise the block is released through acHeapFree with 0 as the
	/// heap argument.
	/// </summary>
	internal unsafe static void FreeHeapMemory(void* p)
	{
		if (p != null)
		{
			Module1.acHeapFree(0L, p);
		}
	}

	/// <summary>
	/// Returns the block from acHeapAlloc, or null when the allocation fails.
	/// </summary>
	internal unsafe static void* AllocateHeapMemory(ulong size)
	{
		void* ptr = Module1.acHeapAlloc(0L, size);
		void* result = default(void*);
		if (ptr != null)
		{
			result = ptr;
		}
		return result;
	}

	/// <summary>
	/// The information hook is set only when odmaClient_isLoggedIn returns nonzero;
	/// UnhookDrawingCompare below removes hooks without that check.
	/// </summary>
	internal unsafe static void HookDrawingCompareIfLoggedIn(CompareInfoCmdHandler* h, char* cmd)
	{
		if (0 != Module9.odmaClient_isLoggedIn())
		{
			ODMAManagedArx.DrawingCompare.Hooks.SetInformationHook();
		}
	}

	internal unsafe static void UnhookDrawingCompare(CompareInfoCmdHandler* h, char* cmd)
	{
		ODMAManagedArx.DrawingCompare.Hooks.UnHook();
	}

	internal unsafe static void NotifyCompareInsertStarting(CompareInsertInfoCmdHandler* h, char* cmd)
	{
		ODMAManagedArx.DrawingCompare.CompareInsertInfoHandler.Instance.WillStart();
	}

	internal unsafe static void NotifyCompareInsertEnded(CompareInsertInfoCmdHandler* h, char* cmd)
	{
		ODMAManagedArx.DrawingCompare.CompareInsertInfoHandler.Instance.Ended();
	}

	internal unsafe static void IntegrateBlocksPalette(BlocksPaletteCmdHandler* h, char* cmd)
	{
		ODMAManagedArx.BlocksPalette.Instance.IntegratePalette();
	}

	/// <summary>
	/// Drawing-compare hooks are removed before pkl runs.
	/// </summary>
	internal unsafe static void UnhookAndClosePdfImport(PDFImportCmdHandler* h, char* cmd)
	{
		ODMAManagedArx.DrawingCompare.Hooks.UnHook();
		Module1.pkl();
	}

	/// <summary>
	/// The palette holder is reinterpreted as a node pointer, and GetValuePointer supplies the
	/// record pointer that is returned.
	/// </summary>
	internal unsafe static std.BucketRecord* GetPalettePointer(std.pb* h)
	{
		std.BucketRecord* result = Module1.GetValuePointer((std.NodePointer*)h);
		return result;
	}
}
