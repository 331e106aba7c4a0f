using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using System.Security;
using Acad;

internal partial class Module1
{
	/// <summary>
	/// Builds a vector iterator in place: the element pointer goes into the iterator's first 8
	/// bytes, then SetIteratorBase links the iterator to _Pvector. The same s is returned, so
	/// InitVectorIteratorCopy and GetVectorBeginIterator can hand it straight back.
	/// </summary>
	internal unsafe static std.IteratorBase2* InitVectorIterator(std.IteratorBase2* s, void** _Parg, std._Container_base0* _Pvector)
	{
		*(long*)s = (long)_Parg;
		SetIteratorBase((std._Iterator_base0*)s, (void*)_Pvector);
		return s;
	}

	/// <summary>
	/// Only a retyping: a MapIterator is initialised as an IteratorBase2 at the same address, so
	/// its layout must begin with the same 8-byte pointer field.
	/// </summary>
	internal unsafe static std.MapIterator* InitVectorIteratorCopy(std.MapIterator* s, void** _Parg, std._Container_base0* _Pvector)
	{
		InitVectorIterator((std.IteratorBase2*)s, _Parg, _Pvector);
		return s;
	}

	/// <summary>
	/// Fills the caller's iterator t with the raw 64-bit value stored in the slot from
	/// GetPointerVectorLastSlot, reinterpreted as void**, with the vector's proxy as container.
	/// GetPointerVectorProxy yields s itself. The method returns t.
	/// </summary>
	internal unsafe static std.MapIterator* GetVectorBeginIterator(std.MapVector* s, std.MapIterator* t)
	{
		std.MapIterator* result = InitVectorIteratorCopy(t, (void**)(*(long*)GetPointerVectorLastSlot((std.MapBase*)s)), (std._Container_base0*)GetPointerVectorProxy((std.MapBase*)s));
		return result;
	}

	/// <summary>
	/// Reads the 8-byte pointer that InitVectorIterator wrote at the iterator's start;
	/// GetIteratorPointerFromVector reaches it through this method.
	/// </summary>
	internal unsafe static void** GetIteratorPointer(std.IteratorBase2* s)
	{
		void** result = (void**)(*(long*)s);
		return result;
	}

	internal unsafe static std.AllocatorBase2* InitAllocatorBase(std.AllocatorBase2* s)
	{
		return s;
	}

	/// <summary>
	/// The allocator layers hold no state and sit at the vector's own address, so these init steps
	/// construct nothing and only return the address they were given.
	/// </summary>
	internal unsafe static std.AllocatorHolder* InitAllocatorHolder(std.AllocatorHolder* s)
	{
		InitAllocatorBase((std.AllocatorBase2*)s);
		return s;
	}

	/// <summary>
	/// Runs the allocator views first (no work) and then InitMapHead on the same address; the tag
	/// argument A_0 is never read.
	/// </summary>
	internal unsafe static std.MapHeadBase* InitProxyAllocator(std.MapHeadBase* s, std._Zero_then_variadic_args_t A_0)
	{
		InitAllocatorHolder((std.AllocatorHolder*)s);
		InitMapHead((std.MapHead*)s);
		return s;
	}

	internal unsafe static std.MapBase* InitPointerVectorBase(std.MapBase* s)
	{
		// A default tag value only selects this construction path and carries no data.
		std._Zero_then_variadic_args_t _Zero_then_variadic_args_t = default(std._Zero_then_variadic_args_t);
		InitProxyAllocator((std.MapHeadBase*)s, _Zero_then_variadic_args_t);
		return s;
	}

	/// <summary>
	/// In-place constructor for a pointer vector; ResetPointerVector is the matching release.
	/// </summary>
	internal unsafe static std.MapVector* InitPointerVector(std.MapVector* s)
	{
		InitPointerVectorBase((std.MapBase*)s);
		return s;
	}

	/// <summary>
	/// Releases the container proxy that sits at the vector's start; both FreePointerVectorStorage
	/// and ResetPointerStorage call it before touching the element range.
	/// </summary>
	internal unsafe static void ReleaseVectorProxy(std.MapBase* s)
	{
		ReleaseContainerProxy((std._Container_base0*)GetPointerVectorProxy(s));
	}

	/// <summary>
	/// Destroying void* elements needs no per-element work, so all four arguments are ignored; the
	/// release paths still call it to keep the destroy-then-deallocate order.
	/// </summary>
	internal unsafe static void DestroyPointerRange(void** A_0, void** A_1, std.AllocatorHolder* A_2, std.AllocatorTag A_3)
	{
	}

	internal unsafe static void DestroyPointerRangeWithAllocator(void** _First, void** _Last, std.AllocatorHolder* _Al)
	{
		// The default AllocatorTag selects the four-argument destroy overload above.
		std.AllocatorTag am = default(std.AllocatorTag);
		DestroyPointerRange(_First, _Last, _Al, am);
	}

	internal unsafe static void DestroyPointerVectorRange(std.MapVector* s, void** _First, void** _Last)
	{
		// Passes the vector's own address, viewed as its allocator, to the destroy step.
		DestroyPointerRangeWithAllocator(_First, _Last, GetPointerVectorAllocator((std.MapBase*)s));
	}

	internal unsafe static void DeallocatePointerBlock(std.AllocatorBase2* s, void** _Ptr, ulong _Count)
	{
		// Element size 8 matches a pointer; _Count is a capacity in elements, not bytes, and the
		// allocator view s is not read.
		DeallocateBytes(_Ptr, _Count, 8uL);
	}

	internal unsafe static void DeallocatePointerStorage(std.AllocatorHolder* s, void** _Ptr, ulong _Count)
	{
		DeallocatePointerBlock((std.AllocatorBase2*)s, _Ptr, _Count);
	}

	internal unsafe static std.AllocatorHolder* AsAllocatorView(std.MapHeadBase* s)
	{
		// Pure reinterpretation with no offset: the allocator view and the map head share one
		// address.
		std.AllocatorHolder* result = (std.AllocatorHolder*)s;
		return result;
	}

	internal unsafe static std.AllocatorHolder* GetPointerVectorAllocator(std.MapBase* s)
	{
		std.AllocatorHolder* result = AsAllocatorView((std.MapHeadBase*)s);
		return result;
	}

	internal unsafe static void*** GetPointerVectorFirstSlot(std.MapBase* s)
	{
		// The first-element slot is the vector's first 8 bytes, reached through the proxy view,
		// which is s itself. FreePointerVectorStorage treats a zero here as a vector with no
		// block.
		void*** result = (void***)GetPointerVectorProxy(s);
		return result;
	}

	internal unsafe static std.MapHead* AsPointerVectorProxy(std.MapHeadBase* s)
	{
		std.MapHead* result = (std.MapHead*)s;
		return result;
	}

	internal unsafe static std.MapHead* GetPointerVectorProxy(std.MapBase* s)
	{
		std.MapHead* result = AsPointerVectorProxy((std.MapHeadBase*)s);
		return result;
	}

	/// <summary>
	/// Returns the vector's whole block and leaves it empty. When the first slot is zero, nothing
	/// happens, so a second call or a call on a never-filled vector has no effect. The count handed
	/// to deallocation is the capacity, (end − first) &gt;&gt; 3, not the size. For example, first
	/// 0x1000 and end 0x1040 give 0x40 &gt;&gt; 3 = 8 pointers.
	/// </summary>
	internal unsafe static void FreePointerVectorStorage(std.MapVector* s)
	{
		if ((long)(*(long*)GetPointerVectorFirstSlot((std.MapBase*)s)) != 0)
		{
			// Order matters: proxy first, then the element range, then the block; the slot values
			// are read before the zeroing below.
			ReleaseVectorProxy((std.MapBase*)s);
			DestroyPointerVectorRange(s, *(void***)GetPointerVectorFirstSlot((std.MapBase*)s), *(void***)GetPointerVectorLastSlot((std.MapBase*)s));
			// All three slots are still intact here; zeroing them afterwards makes the first-slot
			// test above skip any later deallocation.
			DeallocatePointerStorage(GetPointerVectorAllocator((std.MapBase*)s), *(void***)GetPointerVectorFirstSlot((std.MapBase*)s), (ulong)(*(long*)GetPointerVectorEndSlot((std.MapBase*)s) - *(long*)GetPointerVectorFirstSlot((std.MapBase*)s) >> 3));
			*(long*)GetPointerVectorFirstSlot((std.MapBase*)s) = 0L;
			*(long*)GetPointerVectorLastSlot((std.MapBase*)s) = 0L;
			*(long*)GetPointerVectorEndSlot((std.MapBase*)s) = 0L;
		}
	}

	/// <summary>
	/// Full release: afterwards all three slots are zero and no block is held. ResetPointerStorage
	/// instead keeps the block.
	/// </summary>
	internal unsafe static void ResetPointerVector(std.MapVector* s)
	{
		FreePointerVectorStorage(s);
	}

	internal unsafe static std.DataTypeAllocatorBase* InitDataTypeAllocatorBase(std.DataTypeAllocatorBase* s)
	{
		return s;
	}

	internal unsafe static std.DataTypeAllocatorHolder* InitDataTypeAllocatorHolder(std.DataTypeAllocatorHolder* s)
	{
		InitDataTypeAllocatorBase((std.DataTypeAllocatorBase*)s);
		return s;
	}

	/// <summary>
	/// Same two-step construction as the pointer vector: the allocator views (no work), then
	/// InitDataTypeVectorContainer at the same address. The tag is not read.
	/// </summary>
	internal unsafe static std.OpaqueRecord36* InitDataTypeVectorProxy(std.OpaqueRecord36* s, std._Zero_then_variadic_args_t A_0)
	{
		InitDataTypeAllocatorHolder((std.DataTypeAllocatorHolder*)s);
		InitDataTypeVectorContainer((std.DataTypeVectorContainer*)s);
		return s;
	}

	internal unsafe static std.DataTypeStorage* InitDataTypeVectorBase(std.DataTypeStorage* s)
	{
		// A default tag selects this construction path only.
		std._Zero_then_variadic_args_t _Zero_then_variadic_args_t = default(std._Zero_then_variadic_args_t);
		InitDataTypeVectorProxy((std.OpaqueRecord36*)s, _Zero_then_variadic_args_t);
		return s;
	}

	internal unsafe static std.DataTypeVector* InitDataTypeVector(std.DataTypeVector* s)
	{
		InitDataTypeVectorBase((std.DataTypeStorage*)s);
		return s;
	}

	/// <summary>
	/// Releases the proxy found at the vector's start; FreeDataTypeVectorStorage calls it first.
	/// </summary>
	internal unsafe static void ReleaseDataTypeVectorProxy(std.DataTypeStorage* s)
	{
		ReleaseContainerProxy((std._Container_base0*)GetDataTypeVectorContainer(s));
	}

	/// <summary>
	/// DataType elements need no teardown, so the range and allocator are ignored.
	/// </summary>
	internal unsafe static void DestroyDataTypeRange(DataType* A_0, DataType* A_1, std.DataTypeAllocatorHolder* A_2, std.AllocatorTag A_3)
	{
	}

	internal unsafe static void DestroyDataTypeRangeWithAllocator(DataType* _First, DataType* _Last, std.DataTypeAllocatorHolder* _Al)
	{
		std.AllocatorTag am = default(std.AllocatorTag);
		DestroyDataTypeRange(_First, _Last, _Al, am);
	}

	internal unsafe static void DestroyDataTypeVectorRange(std.DataTypeVector* s, DataType* _First, DataType* _Last)
	{
		DestroyDataTypeRangeWithAllocator(_First, _Last, GetDataTypeVectorAllocator((std.DataTypeStorage*)s));
	}

	internal unsafe static void DeallocateDataTypeBlock(std.DataTypeAllocatorBase* s, DataType* _Ptr, ulong _Count)
	{
		// Element size 4 for DataType; _Count is an element count.
		DeallocateBytes(_Ptr, _Count, 4uL);
	}

	internal unsafe static void DeallocateDataTypeStorage(std.DataTypeAllocatorHolder* s, DataType* _Ptr, ulong _Count)
	{
		DeallocateDataTypeBlock((std.DataTypeAllocatorBase*)s, _Ptr, _Count);
	}

	internal unsafe static std.DataTypeAllocatorHolder* AsDataTypeAllocatorHolder(std.OpaqueRecord36* s)
	{
		std.DataTypeAllocatorHolder* result = (std.DataTypeAllocatorHolder*)s;
		return result;
	}

	internal unsafe static std.DataTypeAllocatorHolder* GetDataTypeVectorAllocator(std.DataTypeStorage* s)
	{
		std.DataTypeAllocatorHolder* result = AsDataTypeAllocatorHolder((std.OpaqueRecord36*)s);
		return result;
	}

	internal unsafe static DataType** GetDataTypeVectorFirstSlot(std.DataTypeStorage* s)
	{
		// As with the pointer vector, the first slot is the container's first 8 bytes.
		DataType** result = (DataType**)GetDataTypeVectorContainer(s);
		return result;
	}

	internal unsafe static std.DataTypeVectorContainer* AsDataTypeVectorContainer(std.OpaqueRecord36* s)
	{
		std.DataTypeVectorContainer* result = (std.DataTypeVectorContainer*)s;
		return result;
	}

	internal unsafe static std.DataTypeVectorContainer* GetDataTypeVectorContainer(std.DataTypeStorage* s)
	{
		std.DataTypeVectorContainer* result = AsDataTypeVectorContainer((std.OpaqueRecord36*)s);
		return result;
	}

	/// <summary>
	/// Same release sequence as FreePointerVectorStorage, but for 4-byte DataType elements, so the
	/// capacity is (end − first) &gt;&gt; 2. For example, a 0x20-byte block gives 8 elements, freed
	/// with DeallocateBytes(ptr, 8, 4).
	/// </summary>
	internal unsafe static void FreeDataTypeVectorStorage(std.DataTypeVector* s)
	{
		if ((long)(*(long*)GetDataTypeVectorFirstSlot((std.DataTypeStorage*)s)) != 0)
		{
			ReleaseDataTypeVectorProxy((std.DataTypeStorage*)s);
			DestroyDataTypeVectorRange(s, *(DataType**)GetDataTypeVectorFirstSlot((std.DataTypeStorage*)s), *(DataType**)GetDataTypeVectorLastSlot((std.DataTypeStorage*)s));
			// Slots are read here before being zeroed, so the capacity computation sees the live
			// block.
			DeallocateDataTypeStorage(GetDataTypeVectorAllocator((std.DataTypeStorage*)s), *(DataType**)GetDataTypeVectorFirstSlot((std.DataTypeStorage*)s), (ulong)(*(long*)GetDataTypeVectorEndSlot((std.DataTypeStorage*)s) - *(long*)GetDataTypeVectorFirstSlot((std.DataTypeStorage*)s) >> 2));
			*(long*)GetDataTypeVectorFirstSlot((std.DataTypeStorage*)s) = 0L;
			*(long*)GetDataTypeVectorLastSlot((std.DataTypeStorage*)s) = 0L;
			*(long*)GetDataTypeVectorEndSlot((std.DataTypeStorage*)s) = 0L;
		}
	}

	/// <summary>
	/// Full release; the vector ends with zero slots and no block.
	/// </summary>
	internal unsafe static void ResetDataTypeVector(std.DataTypeVector* s)
	{
		FreeDataTypeVectorStorage(s);
	}

	internal unsafe static std.ULongAllocatorBase* InitULongAllocatorBase(std.ULongAllocatorBase* s)
	{
		return s;
	}

	internal unsafe static std.ULongAllocatorHolder* InitULongAllocatorHolder(std.ULongAllocatorHolder* s)
	{
		InitULongAllocatorBase((std.ULongAllocatorBase*)s);
		return s;
	}

	/// <summary>
	/// Allocator views first (no work), then InitULongVectorContainer on the same address; A_0 is
	/// unused.
	/// </summary>
	internal unsafe static std.ULongVectorProxy* InitULongVectorProxy(std.ULongVectorProxy* s, std._Zero_then_variadic_args_t A_0)
	{
		InitULongAllocatorHolder((std.ULongAllocatorHolder*)s);
		InitULongVectorContainer((std.ULongVectorContainer*)s);
		return s;
	}

	internal unsafe static std.ULongContainer* InitULongVectorBase(std.ULongContainer* s)
	{
		std._Zero_then_variadic_args_t _Zero_then_variadic_args_t = default(std._Zero_then_variadic_args_t);
		InitULongVectorProxy((std.ULongVectorProxy*)s, _Zero_then_variadic_args_t);
		return s;
	}

	internal unsafe static std.ULongVector* InitULongVector(std.ULongVector* s)
	{
		InitULongVectorBase((std.ULongContainer*)s);
		return s;
	}

	internal unsafe static void ReleaseULongVectorProxy(std.ULongContainer* s)
	{
		// Releases the container proxy at the vector's start.
		ReleaseContainerProxy((std._Container_base0*)GetULongVectorContainer(s));
	}

	/// <summary>
	/// ulong elements need no teardown, so every argument is ignored.
	/// </summary>
	internal unsafe static void DestroyULongRange(ulong* A_0, ulong* A_1, std.ULongAllocatorHolder* A_2, std.AllocatorTag A_3)
	{
	}

	internal unsafe static void DestroyULongRangeWithAllocator(ulong* _First, ulong* _Last, std.ULongAllocatorHolder* _Al)
	{
		std.AllocatorTag am = default(std.AllocatorTag);
		DestroyULongRange(_First, _Last, _Al, am);
	}

	internal unsafe static void DestroyULongVectorRange(std.ULongVector* s, ulong* _First, ulong* _Last)
	{
		DestroyULongRangeWithAllocator(_First, _Last, GetULongVectorAllocator((std.ULongContainer*)s));
	}

	internal unsafe static void DeallocateULongBlock(std.ULongAllocatorBase* s, ulong* _Ptr, ulong _Count)
	{
		// Element size 8 for ulong values.
		DeallocateBytes(_Ptr, _Count, 8uL);
	}

	internal unsafe static void DeallocateULongStorage(std.ULongAllocatorHolder* s, ulong* _Ptr, ulong _Count)
	{
		DeallocateULongBlock((std.ULongAllocatorBase*)s, _Ptr, _Count);
	}

	internal unsafe static std.ULongAllocatorHolder* AsULongVectorAllocator(std.ULongVectorProxy* s)
	{
		std.ULongAllocatorHolder* result = (std.ULongAllocatorHolder*)s;
		return result;
	}

	internal unsafe static std.ULongAllocatorHolder* GetULongVectorAllocator(std.ULongContainer* s)
	{
		std.ULongAllocatorHolder* result = AsULongVectorAllocator((std.ULongVectorProxy*)s);
		return result;
	}

	internal unsafe static ulong** GetULongVectorFirstSlot(std.ULongContainer* s)
	{
		// The first-element slot is the start of the container.
		ulong** result = (ulong**)GetULongVectorContainer(s);
		return result;
	}

	internal unsafe static std.ULongVectorContainer* AsULongVectorContainer(std.ULongVectorProxy* s)
	{
		std.ULongVectorContainer* result = (std.ULongVectorContainer*)s;
		return result;
	}

	internal unsafe static std.ULongVectorContainer* GetULongVectorContainer(std.ULongContainer* s)
	{
		std.ULongVectorContainer* result = AsULongVectorContainer((std.ULongVectorProxy*)s);
		return result;
	}

	/// <summary>
	/// Same release sequence as the other vectors, with 8-byte ulongs: the capacity is (end −
	/// first) &gt;&gt; 3. For example, a 0x18-byte block frees 3 elements. A zero first slot means
	/// there is nothing to free.
	/// </summary>
	internal unsafe static void FreeULongVectorStorage(std.ULongVector* s)
	{
		if ((long)(*(long*)GetULongVectorFirstSlot((std.ULongContainer*)s)) != 0)
		{
			ReleaseULongVectorProxy((std.ULongContainer*)s);
			DestroyULongVectorRange(s, *(ulong**)GetULongVectorFirstSlot((std.ULongContainer*)s), *(ulong**)GetULongVectorLastSlot((std.ULongContainer*)s));
			DeallocateULongStorage(GetULongVectorAllocator((std.ULongContainer*)s), *(ulong**)GetULongVectorFirstSlot((std.ULongContainer*)s), (ulong)(*(long*)GetULongVectorEndSlot((std.ULongContainer*)s) - *(long*)GetULongVectorFirstSlot((std.ULongContainer*)s) >> 3));
			*(long*)GetULongVectorFirstSlot((std.ULongContainer*)s) = 0L;
			*(long*)GetULongVectorLastSlot((std.ULongContainer*)s) = 0L;
			*(long*)GetULongVectorEndSlot((std.ULongContainer*)s) = 0L;
		}
	}

	/// <summary>
	/// Full release rather than clearing; capacity is not kept.
	/// </summary>
	internal unsafe static void ResetULongVector(std.ULongVector* s)
	{
		FreeULongVectorStorage(s);
	}

	/// <summary>
	/// Forwards to acdbOpenObject with a null final argument and returns its status unchanged; this
	/// method itself never writes *pObj.
	/// </summary>
	internal unsafe static ErrorStatus acdbOpenAcDbObject(AcDbObject** pObj, AcDbObjectId id, AcDb.OpenMode mode, [MarshalAs(UnmanagedType.U1)] bool openErasedObject)
	{
		ErrorStatus result = acdbOpenObject(pObj, id, mode, openErasedObject, null);
		return result;
	}

	/// <summary>
	/// Has an empty body; calling it has no effect.
	/// </summary>
	internal static void EmptyInitializer()
	{
	}

	/// <summary>
	/// Reads the tree node pointer from the wrapper's first field and converts it with
	/// ToReferenceIterator.
	/// </summary>
	internal unsafe static std.ReferenceIterator* GetReferenceIteratorFromRange(std.ReferenceVectorIterator* s)
	{
		std.ReferenceIterator* result = GetReferenceTreeIterator((std.ReferenceIteratorWrapper*)s);
		return result;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool ReferenceIteratorEquals(std.ReferenceIteratorWrapper* s, std.ReferenceIteratorWrapper* _Right)
	{
		int result;
		if (!ReferenceIteratorSame(s, _Right))
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		// Narrowing the 0/1 int through byte gives the bool that the U1 return marshalling
		// expects.
		return (byte)result != 0;
	}

	/// <summary>
	/// Fills iterator t with the node pointer held in the tree container's first field, owned by
	/// the tree head. GetTreeNodeSlot and GetTreeHead both resolve to s.
	/// </summary>
	internal unsafe static std.ReferenceVectorIterator* InsertReferenceRange(std.ReferenceVectorRange* s, std.ReferenceVectorIterator* t)
	{
		std.ReferenceVectorIterator* result = InitReferenceNodeRange(t, *(std.TreeNode3**)GetTreeNodeSlot((std.ReferenceVectorNodeBase*)s), GetTreeHead((std.ReferenceVectorNodeBase*)s));
		return result;
	}

	/// <summary>
	/// Like InsertReferenceRange, but one link further: it reads the node in the container's first
	/// field, then takes the node stored in that node's first field, the same link
	/// FindTreeLeftmostNode follows.
	/// </summary>
	internal unsafe static std.ReferenceVectorIterator* InsertReferenceRangeFromEnd(std.ReferenceVectorRange* s, std.ReferenceVectorIterator* t)
	{
		std.ReferenceVectorIterator* result = InitReferenceNodeRange(t, *(std.TreeNode3**)GetTreeRootSlot(s), GetTreeHead((std.ReferenceVectorNodeBase*)s));
		return result;
	}

	/// <summary>
	/// Converts the node pointer at the tree set iterator's start into a TreeIterator3.
	/// </summary>
	internal unsafe static std.TreeIterator3* GetTreeIterator(std.ReferenceTreeSet* s)
	{
		std.TreeIterator3* result = GetTreeNodeIterator((std.TreeSetBase*)s);
		return result;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool TreeSetEquals(std.TreeSetBase* s, std.TreeSetBase* _Right)
	{
		int result;
		if (!TreeNodeSame(s, _Right))
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		return (byte)result != 0;
	}

	/// <summary>
	/// Builds a tree-map iterator at the node held in the map's first field, linked to the map head
	/// at the same address.
	/// </summary>
	internal unsafe static std.ReferenceTreeSet* InsertTreeRange(std.TreeMap* s, std.ReferenceTreeSet* t)
	{
		std.ReferenceTreeSet* result = InitTreeNodeRange(t, *(std.TreeNodePtr**)GetTreeMapSlot((std.TreeMapBase*)s), GetTreeMapHead((std.TreeMapBase*)s));
		return result;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool ReferenceIteratorNotEquals(std.ReferenceIteratorBase* s, std.ReferenceIteratorBase* _Right)
	{
		int result;
		if (!ReferenceSame(s, _Right))
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		return (byte)result != 0;
	}

	internal unsafe static ReferenceElementDefinition* GetReferenceFirstElement(std.ReferenceIteratorBase* s)
	{
		// The record pointer is the raw 8 bytes at the iterator's start, the field
		// InitReferenceVectorValue writes.
		ReferenceElementDefinition* result = (ReferenceElementDefinition*)(*(long*)s);
		return result;
	}

	/// <summary>
	/// Dereference path: the record pointer comes from the iterator's first field and passes
	/// unchanged through ForwardReferenceValue and ForwardReferenceElement.
	/// </summary>
	internal unsafe static ReferenceElementDefinition* GetReferenceNodeValue(std.ReferenceVectorNode* s)
	{
		ReferenceElementDefinition* result = ForwardReferenceValue(GetReferenceNodeHead(s));
		return result;
	}

	internal unsafe static ReferenceElementDefinition* GetReferenceNodeHead(std.ReferenceVectorNode* s)
	{
		ReferenceElementDefinition* result = GetReferenceFirstElement((std.ReferenceIteratorBase*)s);
		return result;
	}

	internal unsafe static std.ReferenceVectorNode* InsertReferenceNode(std.ReferenceVectorDeque* s, std.ReferenceVectorNode* t)
	{
		// Positions iterator t at the record pointer read from GetReferenceDequeLastSlot, with the
		// deque holder as container.
		std.ReferenceVectorNode* result = InitReferenceVectorRange(t, *(ReferenceElementDefinition**)GetReferenceDequeLastSlot((std.ReferenceDequeBase*)s), (std._Container_base0*)GetDequeMapHolder((std.ReferenceDequeBase*)s));
		return result;
	}

	internal unsafe static std.ReferenceVectorNode* InsertReferenceNodeAtEnd(std.ReferenceVectorDeque* s, std.ReferenceVectorNode* t)
	{
		// Positions iterator t at the record pointer in the deque's first slot (offset 0), with
		// the deque holder as container.
		std.ReferenceVectorNode* result = InitReferenceVectorRange(t, *(ReferenceElementDefinition**)GetReferenceDequeSlot((std.ReferenceDequeBase*)s), (std._Container_base0*)GetDequeMapHolder((std.ReferenceDequeBase*)s));
		return result;
	}

	internal unsafe static void ResetReferenceVector(std.ReferenceVectorDeque* s)
	{
		// Full release through FreeReferenceDeque; the slots end at zero.
		FreeReferenceDeque(s);
	}

	internal unsafe static std.ReferenceVectorDeque* InitReferenceDeque(std.ReferenceVectorDeque* s)
	{
		// In-place constructor for the record block; it builds the holder through
		// InitDequeMapBase.
		InitDequeMapBase((std.ReferenceDequeBase*)s);
		return s;
	}

	internal unsafe static void** GetIteratorPointerFromVector(std.MapIterator* s)
	{
		void** result = GetIteratorPointer((std.IteratorBase2*)s);
		return result;
	}

	/// <summary>
	/// Empties the pointer vector but keeps its block. After the proxy release and the element
	/// destroy (no work for pointers), the last slot is set back to the first, so the size becomes
	/// 0 while end and capacity stay unchanged.
	/// </summary>
	internal unsafe static void ResetPointerStorage(std.MapVector* s)
	{
		ReleaseVectorProxy((std.MapBase*)s);
		DestroyPointerVectorRange(s, *(void***)GetPointerVectorFirstSlot((std.MapBase*)s), *(void***)GetPointerVectorLastSlot((std.MapBase*)s));
		*(long*)GetPointerVectorLastSlot((std.MapBase*)s) = (long)(*(long*)GetPointerVectorFirstSlot((std.MapBase*)s));
	}

	internal unsafe static ReferenceElementDefinition* ForwardReferenceValue(ReferenceElementDefinition* _Val)
	{
		ReferenceElementDefinition* result = ForwardReferenceElement(_Val);
		return result;
	}

	internal unsafe static std.ReferenceElement** GetReferenceMapSlot(std.ReferenceMapBase* s)
	{
		// The first 8 bytes of the element map, reached through the holder view, are read as the
		// element-pointer slot.
		std.ReferenceElement** result = (std.ReferenceElement**)GetReferenceMapHolder(s);
		return result;
	}

	internal unsafe static std.ReferenceMapAllocator* GetReferenceMapAllocator(std.ReferenceMapBase* s)
	{
		// The allocator view is the same address as the map; DestroyReferenceMapRange and
		// InsertReferenceElementRange pass it on.
		std.ReferenceMapAllocator* result = AsReferenceMapAllocator((std.ReferenceMapProxy*)s);
		return result;
	}

	/// <summary>
	/// Initialising calls AdvanceTreeIterator on the node pointer the iterator already holds, so
	/// that field must hold a valid node before this call.
	/// </summary>
	internal unsafe static std.ReferenceVectorIterator* InitReferenceIteratorBase(std.ReferenceVectorIterator* s)
	{
		InitTreeIteratorBase((std.ReferenceIteratorWrapper*)s);
		return s;
	}

	internal unsafe static std.ReferenceVectorIterator* InitReferenceNodeRange(std.ReferenceVectorIterator* s, std.TreeNode3* _Pnode, std.TreeHead* _Plist)
	{
		InitTreeIteratorRange((std.ReferenceIteratorWrapper*)s, _Pnode, _Plist);
		return s;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool ReferenceIteratorSame(std.ReferenceIteratorWrapper* s, std.ReferenceIteratorWrapper* _Right)
	{
		int result;
		if ((long)(*(sbyte**)s) != (long)(*(sbyte**)_Right))
		{
			result = 0;
		}
		else
		{
			result = 1;
		}
		return (byte)result != 0;
	}

	internal unsafe static std.ReferenceIterator* GetReferenceTreeIterator(std.ReferenceIteratorWrapper* s)
	{
		// Reads the node pointer in the wrapper's first field and converts it.
		std.ReferenceIterator* result = ToReferenceIterator(*(std.TreeNode3**)s);
		return result;
	}

	internal unsafe static std.TreeNode3** GetTreeNodeSlot(std.ReferenceVectorNodeBase* s)
	{
		// GetTreeHead returns s, so this slot is the container's first 8 bytes.
		std.TreeNode3** result = (std.TreeNode3**)GetTreeHead(s);
		return result;
	}

	internal unsafe static std.TreeHead* GetTreeHead(std.ReferenceVectorNodeBase* s)
	{
		// The proxy, holder and head views all alias s; no offset is added.
		std.TreeHead* result = AsTreeHead(AsTreeSetHolder((std.TreeSetProxy*)s));
		return result;
	}

	internal unsafe static std.TreeNode3** GetTreeRootSlot(std.ReferenceVectorRange* s)
	{
		// GetTreeHeadNodeSlot also resolves to s. Its value, a node, is then asked for its own
		// first-field slot.
		std.TreeNode3** result = GetTreeNodeRootSlot(*(std.TreeNode3**)GetTreeHeadNodeSlot((std.ReferenceVectorNodeBase*)s));
		return result;
	}

	internal unsafe static std.TreeNodePtr* GetTreeNodeValue(std.TreeNodeBase* s)
	{
		// The node pointer is the raw 8 bytes at the iterator's start.
		std.TreeNodePtr* result = (std.TreeNodePtr*)(*(long*)s);
		return result;
	}

	internal unsafe static std.ReferenceTreeSet* InitTreeNodeRange(std.ReferenceTreeSet* s, std.TreeNodePtr* _Pnode, std.TreeHeadPtr* _Plist)
	{
		InitTreeSetRange((std.TreeSetBase*)s, _Pnode, _Plist);
		return s;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool TreeNodeSame(std.TreeSetBase* s, std.TreeSetBase* _Right)
	{
		int result;
		if ((long)(*(sbyte**)s) != (long)(*(sbyte**)_Right))
		{
			result = 0;
		}
		else
		{
			result = 1;
		}
		return (byte)result != 0;
	}

	internal unsafe static std.TreeIterator3* GetTreeNodeIterator(std.TreeSetBase* s)
	{
		// Converts the node pointer at the iterator's start with ToTreeIterator.
		std.TreeIterator3* result = ToTreeIterator(*(std.TreeNodePtr**)s);
		return result;
	}

	internal unsafe static std.TreeNodePtr** GetTreeMapSlot(std.TreeMapBase* s)
	{
		// The map head view is s, so the slot is the map's first 8 bytes.
		std.TreeNodePtr** result = (std.TreeNodePtr**)GetTreeMapHead(s);
		return result;
	}

	internal unsafe static std.TreeHeadPtr* GetTreeMapHead(std.TreeMapBase* s)
	{
		std.TreeHeadPtr* result = AsTreeHeadPtr(AsTreeMapProxy((std.TreeMapProxy*)s));
		return result;
	}

	internal unsafe static std.TreeMapHeader* GetTreeMapHeader(std.TreeMapBase* s)
	{
		// Another alias of s; TreeMapLess accepts this header but never reads it.
		std.TreeMapHeader* result = AsTreeMapHeader((std.TreeMapProxy*)s);
		return result;
	}

	/// <summary>
	/// Finds a node's key slot: ToTreeIterator converts the node, and GetDocumentSlot reinterprets
	/// that result as the AcApDocument* key address. FindTreeMapSlot reads each visited key this
	/// way.
	/// </summary>
	internal unsafe static AcApDocument** FindTreeMapNode(std.TreeMap* s, std.TreeNodePtr* _Pnode)
	{
		AcApDocument** result = GetTreeMapDocumentSlot(s, GetTreeSetNode(_Pnode));
		return result;
	}

	internal unsafe static std.ReferenceTreeSet* InsertTreeMapNode(std.TreeMap* s, std.ReferenceTreeSet* t, AcApDocument** _Keyval)
	{
		// Builds iterator t at the node FindTreeMapSlot picks for _Keyval, linked to the map head.
		// When no node qualifies, that is the starting node FindTreeMapSlot returns unchanged.
		std.ReferenceTreeSet* result = InitTreeNodeRange(t, FindTreeMapSlot(s, _Keyval), GetTreeMapHead((std.TreeMapBase*)s));
		return result;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool ReferenceSame(std.ReferenceIteratorBase* s, std.ReferenceIteratorBase* _Right)
	{
		// NoOpReferenceAssign has an empty body, so the result rests only on the pointer
		// comparison below.
		NoOpReferenceAssign(s, _Right);
		int result;
		if ((long)(*(void**)s) != (long)(*(void**)_Right))
		{
			result = 0;
		}
		else
		{
			result = 1;
		}
		return (byte)result != 0;
	}

	/// <summary>
	/// Moves to the next record by adding 208 bytes to the stored pointer, the same record size
	/// used to free the block; for example, 0x1000 becomes 0x10D0. No end pointer is checked here,
	/// so staying inside the block is the caller's rule.
	/// </summary>
	internal unsafe static std.ReferenceIteratorBase* AdvanceReferenceIterator(std.ReferenceIteratorBase* s)
	{
		*(long*)s = *(long*)s + 208L;
		return s;
	}

	internal unsafe static std.ReferenceVectorNode* AdvanceReferenceNode(std.ReferenceVectorNode* s)
	{
		// Same stepping, through the ReferenceIteratorBase view at the same address.
		AdvanceReferenceIterator((std.ReferenceIteratorBase*)s);
		return s;
	}

	internal unsafe static std.ReferenceVectorNode* InitReferenceVectorRange(std.ReferenceVectorNode* s, ReferenceElementDefinition* _Parg, std._Container_base0* _Pvector)
	{
		// Stores the record pointer and container link through InitReferenceVectorValue.
		InitReferenceVectorValue((std.ReferenceIteratorBase*)s, _Parg, _Pvector);
		return s;
	}

	internal unsafe static ReferenceElementDefinition** GetReferenceDequeSlot(std.ReferenceDequeBase* s)
	{
		// The deque's first slot is the holder's first 8 bytes.
		ReferenceElementDefinition** result = (ReferenceElementDefinition**)GetDequeMapHolder(s);
		return result;
	}

	internal unsafe static std.DequeMapHolder* GetDequeMapHolder(std.ReferenceDequeBase* s)
	{
		std.DequeMapHolder* result = AsDequeMapHolder((std.OpaqueRecord34*)s);
		return result;
	}

	internal unsafe static std.ReferenceDequeBase* InitDequeMapBase(std.ReferenceDequeBase* s)
	{
		// The default tag only selects the holder's construction path.
		std._Zero_then_variadic_args_t _Zero_then_variadic_args_t = default(std._Zero_then_variadic_args_t);
		InitDequeMapHolder((std.OpaqueRecord34*)s, _Zero_then_variadic_args_t);
		return s;
	}

	/// <summary>
	/// Same release sequence as the vectors, for 208-byte records: the capacity is (end − first) /
	/// 208. For example, an 832-byte block frees 4 records. Unlike the pointer vectors, the destroy
	/// step hands [first, last) to DestroyDefinitionsWithTag.
	/// </summary>
	internal unsafe static void FreeReferenceDeque(std.ReferenceVectorDeque* s)
	{
		if ((long)(*(long*)GetReferenceDequeSlot((std.ReferenceDequeBase*)s)) != 0)
		{
			ReleaseReferenceDequeProxy((std.ReferenceDequeBase*)s);
			DestroyReferenceDequeRange(s, *(ReferenceElementDefinition**)GetReferenceDequeSlot((std.ReferenceDequeBase*)s), *(ReferenceElementDefinition**)GetReferenceDequeLastSlot((std.ReferenceDequeBase*)s));
			// A division is used instead of a shift because 208 is not a power of two; the slots
			// are read before the zeroing below.
			DeallocateReferenceBlock(GetReferenceDequeMapBase((std.ReferenceDequeBase*)s), *(ReferenceElementDefinition**)GetReferenceDequeSlot((std.ReferenceDequeBase*)s), (ulong)((*(long*)GetReferenceDequeEndSlot((std.ReferenceDequeBase*)s) - *(long*)GetReferenceDequeSlot((std.ReferenceDequeBase*)s)) / 208L));
			*(long*)GetReferenceDequeSlot((std.ReferenceDequeBase*)s) = 0L;
			*(long*)GetReferenceDequeLastSlot((std.ReferenceDequeBase*)s) = 0L;
			*(long*)GetReferenceDequeEndSlot((std.ReferenceDequeBase*)s) = 0L;
		}
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool TreeMapLess(std.TreeMapHeader* s, AcApDocument** _Left, AcApDocument** _Right)
	{
		int result;
		if ((ulong)(*(ulong*)_Left) >= (ulong)(*(ulong*)_Right))
		{
			result = 0;
		}
		else
		{
			result = 1;
		}
		return (byte)result != 0;
	}

	internal unsafe static std.ContainerProxy* InitPairValue(std.ContainerProxy* s, std.PairValue* _Parg)
	{
		// Forwards to InitContainerBaseValue through the ContainerBase view.
		InitContainerBaseValue((std.ContainerBase*)s, _Parg);
		return s;
	}

	internal unsafe static std.MapIterator* InitVectorIteratorRange(std.MapIterator* s)
	{
		// Does not set the stored pointer. It advances the value already there through
		// IncrementMapIterator and returns s.
		IncrementMapIterator((std.IteratorBase2*)s);
		return s;
	}

	/// <summary>
	/// Empty body; both range arguments are ignored.
	/// </summary>
	internal unsafe static void NoOpReferenceRange(std.ReferenceElementVector* s, std.ReferenceElement* A_0, std.ReferenceElement* A_1)
	{
	}

	/// <summary>
	/// Makes room for _Count more 40-byte elements. Nothing happens when the unused tail, (end −
	/// last) / 40, already fits _Count. Otherwise, if the limit from GetReferenceCapacity minus the
	/// current size is below _Count, ReportReferenceLengthError is called before reallocation. The
	/// new capacity comes from ComputeReferenceGrowth(size + _Count). For example, with size 4,
	/// capacity 5 and _Count 3, 7 is requested.
	/// </summary>
	internal unsafe static void ReserveReferenceElements(std.ReferenceElementVector* s, ulong _Count)
	{
		if (GetReferenceRemaining(s) < _Count)
		{
			// Testing limit − size against _Count, rather than size + _Count against the limit,
			// keeps this comparison free of addition overflow.
			if (unchecked((ulong)(GetReferenceCapacity(s) - GetReferenceSize(s))) < _Count)
			{
				ReportReferenceLengthError(s);
			}
			ReallocateReferenceElements(s, ComputeReferenceGrowth(s, checked((ulong)unchecked(GetReferenceSize(s) + _Count))));
		}
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsReferenceElementInRange(std.ReferenceElementVector* s, std.ReferenceElement* _Ptr)
	{
		int result;
		if ((ulong)_Ptr < (ulong)(GetElementPointer(*(std.ReferenceElement**)GetReferenceLastSlot((std.ReferenceMapBase*)s))) && (ulong)(GetElementPointer(*(std.ReferenceElement**)GetReferenceFirstSlot((std.ReferenceMapBase*)s))) <= (ulong)_Ptr)
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		return (byte)result != 0;
	}

	internal unsafe static std.ReferenceMapAllocator* AsReferenceMapAllocator(std.ReferenceMapProxy* s)
	{
		std.ReferenceMapAllocator* result = (std.ReferenceMapAllocator*)s;
		return result;
	}

	internal unsafe static std.ReferenceElement** GetReferenceFirstSlot(std.ReferenceMapBase* s)
	{
		// The first-element slot is the map's first 8 bytes through the holder view.
		std.ReferenceElement** result = (std.ReferenceElement**)GetReferenceMapHolderSlot(s);
		return result;
	}

	internal unsafe static std.ReferenceMapHolder* GetReferenceMapHolder(std.ReferenceMapBase* s)
	{
		std.ReferenceMapHolder* result = AsReferenceMapHolder((std.ReferenceMapProxy*)s);
		return result;
	}

	/// <summary>
	/// Pure reinterpretation; together with AsTreeHead it makes GetTreeHead return s itself.
	/// </summary>
	internal unsafe static std.TreeSetHolder* AsTreeSetHolder(std.TreeSetProxy* s)
	{
		std.TreeSetHolder* result = (std.TreeSetHolder*)s;
		return result;
	}

	internal unsafe static std.TreeHead* AsTreeHead(std.TreeSetHolder* s)
	{
		std.TreeHead* result = (std.TreeHead*)s;
		return result;
	}

	internal unsafe static std.ReferenceIteratorWrapper* InitTreeIteratorBase(std.ReferenceIteratorWrapper* s)
	{
		// Steps the iterator to its in-order successor; it does not clear the iterator.
		AdvanceTreeIterator((std.TreeIteratorBase2*)s);
		return s;
	}

	internal unsafe static std.ReferenceIteratorWrapper* InitTreeIteratorRange(std.ReferenceIteratorWrapper* s, std.TreeNode3* _Pnode, std.TreeHead* _Plist)
	{
		// Sets the node pointer and container link through InitTreeIteratorNode.
		InitTreeIteratorNode((std.TreeIteratorBase2*)s, _Pnode, _Plist);
		return s;
	}

	internal unsafe static std.TreeNode3** GetTreeHeadNodeSlot(std.ReferenceVectorNodeBase* s)
	{
		// GetTreeHeadSlot also resolves to s, so this reads the container's first field.
		std.TreeNode3** result = (std.TreeNode3**)GetTreeHeadSlot(s);
		return result;
	}

	internal unsafe static std.TreeNode3** GetTreeNodeRootSlot(std.TreeNode3* _Pnode)
	{
		// A node's first field is the link slot that FindTreeLeftmostNode follows.
		std.TreeNode3** result = GetTreeNodeHeadSlot(_Pnode);
		return result;
	}

	internal unsafe static std.TreeMapHolder* AsTreeMapProxy(std.TreeMapProxy* s)
	{
		// The proxy, holder and head pointer are one address; no offset is applied.
		std.TreeMapHolder* result = (std.TreeMapHolder*)s;
		return result;
	}

	internal unsafe static std.TreeMapHeader* AsTreeMapHeader(std.TreeMapProxy* s)
	{
		std.TreeMapHeader* result = (std.TreeMapHeader*)s;
		return result;
	}

	internal unsafe static std.TreeHeadPtr* AsTreeHeadPtr(std.TreeMapHolder* s)
	{
		std.TreeHeadPtr* result = (std.TreeHeadPtr*)s;
		return result;
	}

	internal unsafe static std.TreeSetBase* InitTreeSetRange(std.TreeSetBase* s, std.TreeNodePtr* _Pnode, std.TreeHeadPtr* _Plist)
	{
		// Stores the node and container through InitTreeNodeBase.
		InitTreeNodeBase((std.TreeNodeBase*)s, _Pnode, _Plist);
		return s;
	}

	internal unsafe static std.TreeIterator3* GetTreeSetNode(std.TreeNodePtr* _Pnode)
	{
		std.TreeIterator3* result = ToTreeIterator(_Pnode);
		return result;
	}

	internal unsafe static AcApDocument** GetTreeMapDocumentSlot(std.TreeMap* s, std.TreeIterator3* _Val)
	{
		// s is not read; the key address is derived from the iterator alone.
		AcApDocument** result = GetDocumentSlot(_Val);
		return result;
	}

	internal unsafe static std.DequeMapHolder* AsDequeMapHolder(std.OpaqueRecord34* s)
	{
		std.DequeMapHolder* result = (std.DequeMapHolder*)s;
		return result;
	}

	internal unsafe static void NoOpReferenceAssign(std.ReferenceIteratorBase* s, std.ReferenceIteratorBase* A_0)
	{
	}

	internal unsafe static std.ReferenceIteratorBase* InitReferenceVectorValue(std.ReferenceIteratorBase* s, ReferenceElementDefinition* _Parg, std._Container_base0* _Pvector)
	{
		*(long*)s = (long)_Parg;
		SetIteratorBase((std._Iterator_base0*)s, (void*)_Pvector);
		return s;
	}

	/// <summary>
	/// Forwards to DeallocateTreeNodeBlock, which frees with a record size of 208; the allocator
	/// view is not read there.
	/// </summary>
	internal unsafe static void DeallocateReferenceBlock(std.DequeAllocator* s, ReferenceElementDefinition* _Ptr, ulong _Count)
	{
		DeallocateTreeNodeBlock((std.DequeStorage*)s, _Ptr, _Count);
	}

	internal unsafe static std.DequeAllocator* GetReferenceDequeMapBase(std.ReferenceDequeBase* s)
	{
		// The allocator view aliases the deque's start.
		std.DequeAllocator* result = AsTreeNodeVector((std.OpaqueRecord34*)s);
		return result;
	}

	internal unsafe static void ReleaseReferenceDequeProxy(std.ReferenceDequeBase* s)
	{
		// Releases the container proxy at the deque's start; FreeReferenceDeque calls it first.
		ReleaseContainerProxy((std._Container_base0*)GetDequeMapHolder(s));
	}

	internal unsafe static void DestroyReferenceDequeRange(std.ReferenceVectorDeque* s, ReferenceElementDefinition* _First, ReferenceElementDefinition* _Last)
	{
		// Passes the record range [_First, _Last) with the deque's allocator view to
		// DestroyReferenceNodeRange.
		DestroyReferenceNodeRange(_First, _Last, GetReferenceDequeMapBase((std.ReferenceDequeBase*)s));
	}

	/// <summary>
	/// Computes a new capacity for 40-byte elements. It starts from the current block capacity,
	/// (end − first) / 40, grows it by half, and raises the result to _Count when that is larger.
	/// For example, capacity 10 with _Count 12 gives 15. Capacity 0 gives 0, so _Count wins.
	/// </summary>
	internal unsafe static ulong ComputeReferenceGrowth(std.ReferenceElementVector* s, ulong _Count)
	{
		ulong num = GetReferenceElementCount(s);
		ulong num2 = num;
		ulong left;
		// Testing limit − cap/2 against cap avoids computing cap + cap/2 past the limit. In that
		// case 0 is used, so _Count is taken below.
		if (unchecked(GetReferenceCapacity(s) - (num2 / 2uL)) < num2)
		{
			left = 0uL;
		}
		else
		{
			left = checked(num2 + (num2 / 2uL));
		}
		num2 = left;
		if (num2 < _Count)
		{
			num2 = _Count;
		}
		return num2;
	}

	/// <summary>
	/// Returns the allocator's fixed maximum element count from GetMaxElementCount.
	/// ReserveReferenceElements and ComputeReferenceGrowth use it as the upper limit, while the
	/// block's own capacity comes from GetReferenceElementCount. The NilTag only selects an
	/// overload.
	/// </summary>
	internal unsafe static ulong GetReferenceCapacity(std.ReferenceElementVector* s)
	{
		std.NilTag nilTag = default(std.NilTag);
		ulong result = GetReferenceAllocatorCapacity(GetReferenceMapAllocatorSlot((std.ReferenceMapBase*)s), nilTag);
		return result;
	}

	internal unsafe static ulong GetReferenceSize(std.ReferenceElementVector* s)
	{
		// The element count is (last − first) / 40; for example, a 120-byte span holds 3 elements.
		ulong result = (ulong)((*(long*)GetReferenceLastSlot((std.ReferenceMapBase*)s) - *(long*)GetReferenceFirstSlot((std.ReferenceMapBase*)s)) / 40L);
		return result;
	}

	internal unsafe static ulong GetReferenceRemaining(std.ReferenceElementVector* s)
	{
		// The spare room is (end − last) / 40 elements; ReserveReferenceElements compares it with
		// the requested count.
		ulong result = (ulong)((*(long*)GetReferenceEndSlot((std.ReferenceMapBase*)s) - *(long*)GetReferenceLastSlot((std.ReferenceMapBase*)s)) / 40L);
		return result;
	}

	internal unsafe static std.ReferenceMapHolder* AsReferenceMapHolder(std.ReferenceMapProxy* s)
	{
		std.ReferenceMapHolder* result = (std.ReferenceMapHolder*)s;
		return result;
	}

	internal unsafe static ulong GetReferenceAllocatorCapacity(std.ReferenceMapAllocator* s, std.NilTag A_0)
	{
		// Forwards to GetReferenceMapMaxSize, which returns GetMaxElementCount's value.
		ulong result = GetReferenceMapMaxSize((std.ElementAllocatorBase*)s);
		return result;
	}

	internal unsafe static void DeallocateReferenceMapBlock(std.ReferenceMapAllocator* s, std.ReferenceElement* _Ptr, ulong _Count)
	{
		// Frees _Count 40-byte elements through DeallocateElementBlock.
		DeallocateElementBlock((std.ElementAllocatorBase*)s, _Ptr, _Count);
	}

	internal unsafe static std.ReferenceElement* AllocateReferenceMapBlock(std.ReferenceMapAllocator* s, ulong _Count)
	{
		// Allocates _Count 40-byte elements through AllocateElementBlock.
		std.ReferenceElement* result = AllocateElementBlock((std.ElementAllocatorBase*)s, _Count);
		return result;
	}

	internal unsafe static std.ReferenceMapHolder* GetReferenceMapHolderSlot(std.ReferenceMapBase* s)
	{
		std.ReferenceMapHolder* result = AsReferenceMapHolderBase((std.ReferenceMapProxy*)s);
		return result;
	}

	internal unsafe static std.ReferenceMapAllocator* GetReferenceMapAllocatorSlot(std.ReferenceMapBase* s)
	{
		std.ReferenceMapAllocator* result = AsReferenceMapAllocatorBase((std.ReferenceMapProxy*)s);
		return result;
	}

	internal unsafe static void FreeReferenceMap(std.ReferenceMapBase* s)
	{
		// Releases only the container proxy; the element block is not deallocated here.
		ReleaseContainerProxy((std._Container_base0*)GetReferenceMapHolder(s));
	}

	/// <summary>
	/// Moves a tree iterator to its in-order successor. When the current node's nil flag is set,
	/// the iterator is left unchanged. With a right subtree present, it goes to that subtree's
	/// leftmost node. Otherwise it climbs while it is its parent's right child, and it stops on the
	/// first parent it is not the right child of, or on a nil parent.
	/// </summary>
	internal unsafe static std.TreeIteratorBase2* AdvanceTreeIterator(std.TreeIteratorBase2* s)
	{
		std.TreeNode3* pnode;
		if (*GetTreeNodeNilFlag(*(std.TreeNode3**)s) == 0)
		{
			// A right child without the nil flag means the successor lies inside that subtree.
			if (*GetTreeNodeNilFlag(*GetTreeNodeRightSlot(*(std.TreeNode3**)s)) == 0)
			{
				*(long*)s = (long)(FindTreeLeftmostNode(*GetTreeNodeRightSlot(*(std.TreeNode3**)s)));
			}
			else
			{
				while (true)
				{
					pnode = *GetTreeNodeParentSlot(*(std.TreeNode3**)s);
					// The walk stops at a nil parent or when s is not the parent's right child. In
					// both cases s then becomes that parent, so from the last node the iterator
					// ends on the nil node.
					if (*GetTreeNodeNilFlag(pnode) != 0 || (long)(*(void**)s) != (long)(*(void**)GetTreeNodeRightSlot(pnode)))
					{
						break;
					}
					*(long*)s = (long)pnode;
				}
				*(long*)s = (long)pnode;
			}
		}
		return s;
	}

	internal unsafe static std.TreeIteratorBase2* InitTreeIteratorNode(std.TreeIteratorBase2* s, std.TreeNode3* _Pnode, std.TreeHead* _Plist)
	{
		*(long*)s = (long)_Pnode;
		SetIteratorBase((std._Iterator_base0*)s, (void*)_Plist);
		return s;
	}

	internal unsafe static std.TreeNode3** GetTreeNodeHeadSlot(std.TreeNode3* _Pnode)
	{
		// Reinterprets the node itself as a pointer to its first field, the left-side link used by
		// FindTreeLeftmostNode.
		std.TreeNode3** result = (std.TreeNode3**)_Pnode;
		return result;
	}

	internal unsafe static std.TreeHead* GetTreeHeadSlot(std.ReferenceVectorNodeBase* s)
	{
		// Both views alias s; no offset is applied.
		std.TreeHead* result = AsTreeHeadBase(AsTreeSetProxyBase((std.TreeSetProxy*)s));
		return result;
	}

	internal unsafe static std.TreeNodeBase* InitTreeNodeBase(std.TreeNodeBase* s, std.TreeNodePtr* _Pnode, std.TreeHeadPtr* _Plist)
	{
		*(long*)s = (long)_Pnode;
		SetIteratorBase((std._Iterator_base0*)s, (void*)_Plist);
		return s;
	}

	internal unsafe static std.DequeAllocator* AsTreeNodeVector(std.OpaqueRecord34* s)
	{
		std.DequeAllocator* result = (std.DequeAllocator*)s;
		return result;
	}

	internal unsafe static void DeallocateTreeNodeBlock(std.DequeStorage* s, ReferenceElementDefinition* _Ptr, ulong _Count)
	{
		// Frees _Count records of 208 bytes each; the allocator view s is not read.
		DeallocateBytes(_Ptr, _Count, 208uL);
	}

	/// <summary>
	/// Allocates a fresh head node and stores it in the head slot; the slot's previous value is not
	/// read.
	/// </summary>
	internal unsafe static void ResetPairNode(std.ContainerBase* s)
	{
		*(long*)GetNodeHeadSlot(s) = (long)(AllocatePairHeadNode(s));
	}

	internal unsafe static void DestroyReferenceMapRange(std.ReferenceElementVector* s, std.ReferenceElement* _First, std.ReferenceElement* _Last)
	{
		// Passes [_First, _Last) with the map's allocator view to DestroyElementsWithTag.
		DestroyReferenceElementRange(_First, _Last, GetReferenceMapAllocator((std.ReferenceMapBase*)s));
	}

	internal unsafe static ulong GetReferenceElementCount(std.ReferenceElementVector* s)
	{
		// The element capacity is (end − first) / 40; for example, a 400-byte block gives 10.
		// ComputeReferenceGrowth grows from this value, not from the size.
		ulong result = (ulong)((*(long*)GetReferenceEndSlot((std.ReferenceMapBase*)s) - *(long*)GetReferenceFirstSlot((std.ReferenceMapBase*)s)) / 40L);
		return result;
	}

	internal unsafe static std.ReferenceMapHolder* AsReferenceMapHolderBase(std.ReferenceMapProxy* s)
	{
		std.ReferenceMapHolder* result = (std.ReferenceMapHolder*)s;
		return result;
	}

	internal unsafe static std.ReferenceMapAllocator* AsReferenceMapAllocatorBase(std.ReferenceMapProxy* s)
	{
		std.ReferenceMapAllocator* result = (std.ReferenceMapAllocator*)s;
		return result;
	}

	internal unsafe static ulong GetReferenceMapMaxSize(std.ElementAllocatorBase* _Al)
	{
		// Forwards to GetMaxElementCount; the allocator view is passed through unread.
		ulong result = GetMaxElementCount(_Al);
		return result;
	}

	internal unsafe static std.TreeSetHolder* AsTreeSetProxyBase(std.TreeSetProxy* s)
	{
		std.TreeSetHolder* result = (std.TreeSetHolder*)s;
		return result;
	}

	internal unsafe static std.TreeHead* AsTreeHeadBase(std.TreeSetHolder* s)
	{
		std.TreeHead* result = (std.TreeHead*)s;
		return result;
	}

	/// <summary>
	/// Follows each node's first-field link while the next node's nil flag is clear, so it returns
	/// the deepest node on that side. A node whose first link is already nil is returned as is.
	/// </summary>
	internal unsafe static std.TreeNode3* FindTreeLeftmostNode(std.TreeNode3* _Pnode)
	{
		while (*GetTreeNodeNilFlag(*GetTreeNodeHeadSlot(_Pnode)) == 0)
		{
			_Pnode = *GetTreeNodeHeadSlot(_Pnode);
		}
		std.TreeNode3* result = _Pnode;
		return result;
	}

	internal unsafe static std.ReferenceElement* AllocateElementBlock(std.ElementAllocatorBase* s, ulong _Count)
	{
		// Requests _Count elements of 40 bytes each from AllocateBytes.
		std.ReferenceElement* result = (std.ReferenceElement*)AllocateBytes(_Count, 40uL, true);
		return result;
	}

	internal unsafe static void DeallocateElementBlock(std.ElementAllocatorBase* s, std.ReferenceElement* _Ptr, ulong _Count)
	{
		DeallocateBytes(_Ptr, _Count, 40uL);
	}

	internal unsafe static ulong GetMaxElementCount(std.ElementAllocatorBase* s)
	{
		// A fixed count that does not depend on s; it is the upper limit checked when the element
		// vector grows.
		return 461168601842738790uL;
	}

	internal unsafe static ulong* GetULongPointer(ulong* _Val)
	{
		ulong* result = _Val;
		return result;
	}

	internal unsafe static void InitULongRange(std.ULongAllocatorHolder* s, ulong* _Ptr, ulong* _Count)
	{
		// Constructs the ulong at _Ptr from the value reached through _Count, as passed through
		// ForwardULongValue.
		ConstructUInt64FromSource((std.ULongAllocatorBase*)s, _Ptr, ForwardULongValue(_Count));
	}

	internal unsafe static std.ReferenceElement* GetElementValue(std.ReferenceElement* _Val)
	{
		std.ReferenceElement* result = _Val;
		return result;
	}

	/// <summary>
	/// Identity; IsReferenceElementInRange passes both bounds through it before comparing.
	/// </summary>
	internal unsafe static std.ReferenceElement* GetElementPointer(std.ReferenceElement* _Ptr)
	{
		std.ReferenceElement* result = _Ptr;
		return result;
	}

	internal unsafe static std.ReferenceElement* GetElementArgument(std.ReferenceElement* _Arg)
	{
		std.ReferenceElement* result = _Arg;
		return result;
	}

	internal unsafe static void InitElementRange(std.ReferenceMapAllocator* s, std.ReferenceElement* _Ptr, std.ReferenceElement* _Count)
	{
		// Constructs the element at _Ptr from the source element _Count, passed through unchanged.
		ConstructNodeFromSource((std.ElementAllocatorBase*)s, _Ptr, GetElementArgument(_Count));
	}

	internal unsafe static ReferenceElementDefinition* ForwardReferenceElement(ReferenceElementDefinition* _Val)
	{
		ReferenceElementDefinition* result = _Val;
		return result;
	}

	/// <summary>
	/// Tree search for the first node whose key is not ordered before _Keyval by
	/// CompareDocumentPointers. The walk starts at the node from GetTreeMapHeadSlot. The result
	/// starts as the node from GetTreeMapRootSlot and stays so when the walk finds no candidate. A
	/// nil-flagged node ends the walk.
	/// </summary>
	internal unsafe static std.TreeNodePtr* FindTreeMapSlot(std.TreeMap* s, AcApDocument** _Keyval)
	{
		std.TreeNodePtr* right = *(std.TreeNodePtr**)GetTreeMapHeadSlot(s);
		std.TreeNodePtr* left = *(std.TreeNodePtr**)GetTreeMapRootSlot((std.TreeMapBase*)s);
		while (*IsTreeNodeNil(right) == 0)
		{
			// Key before _Keyval means the answer lies to the right. For example, with root 20,
			// left child 10 and _Keyval 20, if 20 does not compare before 20 and 10 does, then 20
			// is recorded, the walk goes to 10, then to its nil right link, and 20 is returned.
			if (CompareDocumentPointers(s, FindTreeMapNode(s, right), _Keyval))
			{
				right = (std.TreeNodePtr*)(*(void**)GetTreeRightSlot(right));
			}
			else
			{
				// This node is the best candidate so far; the search continues left for an earlier
				// one.
				left = right;
				right = (std.TreeNodePtr*)(*(void**)GetTreeLeftSlot(right));
			}
		}
		std.TreeNodePtr* result = left;
		return result;
	}

	/// <summary>
	/// Runs ReturnTreeHandle on the allocator view and then InitDequeHolder on the same address;
	/// A_0 is unused.
	/// </summary>
	internal unsafe static std.OpaqueRecord34* InitDequeMapHolder(std.OpaqueRecord34* s, std._Zero_then_variadic_args_t A_0)
	{
		ReturnTreeHandle((std.DequeAllocator*)s);
		InitDequeHolder((std.DequeMapHolder*)s);
		return s;
	}

	internal unsafe static AcApDocument** GetDocumentSlot(std.TreeIterator3* _Val)
	{
		// The key slot is the iterator's own address, reinterpreted.
		AcApDocument** result = (AcApDocument**)_Val;
		return result;
	}

	internal unsafe static void DestroyReferenceNodeRange(ReferenceElementDefinition* _First, ReferenceElementDefinition* _Last, std.DequeAllocator* _Al)
	{
		// The default DestroyTag selects the overload of DestroyDefinitionsWithTag.
		std.DestroyTag an = default(std.DestroyTag);
		DestroyDefinitionsWithTag(_First, _Last, _Al, an);
	}

	internal unsafe static std.ListBase* InitPairConstructor(std.ListBase* s, std._One_then_variadic_args_t A_0, std.PairValue* _Val1, std._Zero_then_variadic_args_t* A_2)
	{
		// The result of PassThroughIterator is discarded. The list head is set up from the
		// zero-args value read through IdentityZeroArgs(A_2), and A_0 is unused.
		PassThroughIterator(_Val1);
		InitializeZeroArgs((std.ListHeadNode*)s, *IdentityZeroArgs(A_2));
		return s;
	}

	internal unsafe static std.ReferenceElement* InsertReferenceElementRange(std.ReferenceElementVector* s, std.ReferenceElement* _First, std.ReferenceElement* _Last, std.ReferenceElement* _Ptr)
	{
		// Copies [_First, _Last) to _Ptr using the map's allocator view and returns what
		// CopyReferenceElements returns.
		std.ReferenceElement* result = CopyReferenceElements(_First, _Last, _Ptr, GetReferenceMapAllocator((std.ReferenceMapBase*)s));
		return result;
	}

	internal unsafe static void DestroyReferenceElementRange(std.ReferenceElement* _First, std.ReferenceElement* _Last, std.ReferenceMapAllocator* _Al)
	{
		std.DestroyTag an = default(std.DestroyTag);
		// The default DestroyTag selects the element destroy overload.
		DestroyElementsWithTag(_First, _Last, _Al, an);
	}

	internal unsafe static std.TreeNodePtr** GetTreeMapRootSlot(std.TreeMapBase* s)
	{
		std.TreeNodePtr** result = (std.TreeNodePtr**)GetHeaderFromRoot(s);
		return result;
	}

	internal unsafe static std.TreeNodePtr** GetTreeRightSlot(std.TreeNodePtr* _Pnode)
	{
		// Right link slot of a node; GetTreeLeftSlot gives the left one through NodeToPointerSlot.
		std.TreeNodePtr** result = NodeToRightPointerSlot(_Pnode);
		return result;
	}

	internal unsafe static std.TreeNodePtr** GetTreeLeftSlot(std.TreeNodePtr* _Pnode)
	{
		std.TreeNodePtr** result = NodeToPointerSlot(_Pnode);
		return result;
	}

	internal unsafe static sbyte* IsTreeNodeNil(std.TreeNodePtr* _Pnode)
	{
		// Returns the address of the node's nil flag byte; a nonzero value ends FindTreeMapSlot's
		// walk.
		sbyte* result = NodeToNilFlag(_Pnode);
		return result;
	}

	internal unsafe static std.TreeNodePtr** GetTreeMapHeadSlot(std.TreeMap* s)
	{
		// Reads the node through GetTreeMapRootSlot, then returns that node's slot from
		// GetNodeSlot; FindTreeMapSlot starts its walk from the value found there.
		std.TreeNodePtr** result = GetNodeSlot((std.TreeNodePtr*)(*(long*)GetTreeMapRootSlot((std.TreeMapBase*)s)));
		return result;
	}
}
