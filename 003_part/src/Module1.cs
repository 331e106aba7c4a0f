/*
 * Provides pointer-level helpers over native container memory: contiguous arrays of 32-byte string
 * elements, 72-byte file tree items, 168-byte reference records and 64-byte nodes, plus map and
 * set node teardown and a slot holding a native char array. Each array block is reached through
 * accessor helpers that return its first, last and end pointer slots. Counts come from dividing
 * the gap between two of those pointers by the element size. Iterators are a single pointer slot
 * that is stepped by the element size and tied to its owner through AdoptContainer. Clear routines
 * destroy the items, free the storage and then zero all three pointers, while reserve routines
 * check a fixed maximum before reallocating to a roughly 1.5× growth. The class keeps no state of
 * its own; everything lives in the memory passed in.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using NativeLayouts;
using uint32_t = System.UInt32;
using uint64_t = System.UInt64;
using int64_t = System.Int64;
using FileTreeItem = OptionsDlgFilesTabHookHandler.FileTreeItem;
using Reference = FindAndReplaceRefPathHandler.Reference;

internal unsafe static partial class Module1
{

    /// <summary>
    /// Uses cdecl with SetLastError, so Marshal.GetLastWin32Error reports the native error code
    /// after a call. SuppressUnmanagedCodeSecurity skips the runtime security stack walk on each
    /// call.
    /// </summary>
    [DllImport("odmaClient", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]


    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal extern static unsafe int64_t SendMessageW(HWND__* p0, uint32_t p1, uint64_t p2, int64_t p3);

    /// <summary>
    /// Releases an array that the same native library allocated. Here it is only reached through
    /// FreeCharBuffer, and only when the slot is non-null.
    /// </summary>
    [DllImport("odmaClient", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]


    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal extern static unsafe void odmaClient_FreeArray(void* p0);

    /// <summary>
    /// Ignores the allocator and forwards to DeallocateRaw, passing the count together with the
    /// 32-byte element size.
    /// </summary>
    internal static unsafe void DeallocateBuffer(Allocator* h, Element* _Ptr, ulong _Count)
    {
        DeallocateRaw((void*)_Ptr, _Count, 32ul);
    }

    /// <summary>
    /// Reinterprets the node allocator view as the plain allocator and frees the same 32-byte
    /// elements.
    /// </summary>
    internal static unsafe void DeallocateAllocatorBuffer(NodeAllocatorView* h, Element* _Ptr, ulong _Count)
    {
        DeallocateBuffer((Allocator*)h, _Ptr, _Count);
    }

    /// <summary>
    /// Does nothing, so every Reset, Free or Clear helper below that calls it gets no
    /// iterator-tracking side effect.
    /// </summary>
    internal static unsafe void ResetContainerBase(_Container_base0* h)
    {
    }

    /// <summary>
    /// Resets the container base found at the block's own address, which is the address
    /// GetIteratorBase returns.
    /// </summary>
    internal static unsafe void ResetContainerProxy(Blob24No102* h)
    {
        ResetContainerBase((_Container_base0*)GetIteratorBase(h));
    }

    /// <summary>
    /// Returns the block's address viewed as its first pointer slot; GetElementAt indexes from the
    /// pointer stored there.
    /// </summary>
    internal static unsafe Element** GetFirstElementPointer(Blob24No102* h)
    {
        return (Element**)GetIteratorBase(h);
    }

    /// <summary>
    /// Subtracts the pointer read through GetBufferPointer from the one read through
    /// GetBufferEndOfStorage, then shifts right by 5 (divides by 32). For example, 128 bytes apart
    /// gives 4, and a zeroed block gives 0.
    /// </summary>
    internal static unsafe ulong GetElementCount(LayoutBlock24T* h)
    {
        return (ulong)((*(long*)GetBufferEndOfStorage((Blob24No102*)h) - *(long*)GetBufferPointer((Blob24No102*)h)) >> 5);
    }

    /// <summary>
    /// Returns a fixed upper bound whatever the allocator is; 576460752303423487 multiplied by the
    /// 32-byte element size still fits in a ulong.
    /// </summary>
    internal static unsafe ulong GetMaxAllocationCount(Allocator* h)
    {
        return 576460752303423487ul;
    }

    internal static unsafe ulong GetMaxSizeFromAllocator(Allocator* _Al)
    {
        return GetMaxAllocationCount(_Al);
    }

    /// <summary>
    /// The NilTag is only a selector; the result is the same fixed bound from
    /// GetMaxAllocationCount.
    /// </summary>
    internal static unsafe ulong GetMaxSizeForNil(NodeAllocatorView* h, NilTag A_0)
    {
        return GetMaxSizeFromAllocator((Allocator*)h);
    }

    internal static unsafe NodeAllocatorView* CastToRebindAllocator(VectorBase* h)
    {
        return (NodeAllocatorView*)h;
    }

    internal static unsafe NodeAllocatorView* GetRebindAllocator(Blob24No102* h)
    {
        return CastToRebindAllocator((VectorBase*)h);
    }

    /// <summary>
    /// Despite taking a block, the result does not depend on its contents; it is the constant bound
    /// reached through the allocator chain.
    /// </summary>
    internal static unsafe ulong GetCapacity(LayoutBlock24T* h)
    {
        return GetMaxSizeForNil(GetRebindAllocator((Blob24No102*)h), new NilTag());
    }

    /// <summary>
    /// Computes a new slot count for reallocation from the current 32-byte slot count and the
    /// requested minimum.
    /// </summary>
    internal static unsafe ulong CalculateGrowth(LayoutBlock24T* h, ulong _Count)
    {
        ulong oldCount = GetElementCount(h);
        ulong growth;
        // When growing by half would pass the maximum, growth falls back to 0, and the check below
        // then raises it to _Count. For example, old = 8 with a large maximum gives 8 + 4 = 12.
        if (GetCapacity(h) - oldCount / 2ul < oldCount)
        {
            growth = 0ul;
        }
        else
        {
            growth = oldCount + oldCount / 2ul;
        }
        // The result is never below the requested count: old = 8 with _Count = 20 gives 20, while
        // _Count = 10 keeps 12.
        if (growth < _Count)
        {
            growth = _Count;
        }
        return growth;
    }

    internal static unsafe BufferBase* CastToBufferBase(VectorBase* h)
    {
        return (BufferBase*)h;
    }

    internal static unsafe BufferBase* GetBufferBase(Blob24No102* h)
    {
        return CastToBufferBase((VectorBase*)h);
    }

    /// <summary>
    /// Returns the block's own address as its first pointer slot, the same address
    /// GetFirstElementPointer gives.
    /// </summary>
    internal static unsafe Element** GetBufferPointer(Blob24No102* h)
    {
        return (Element**)GetBufferBase(h);
    }

    /// <summary>
    /// Counts elements in use from the gap between the last pointer and the first pointer, divided
    /// by 32. For example, 96 bytes apart gives 3.
    /// </summary>
    internal static unsafe ulong GetSize(LayoutBlock24T* h)
    {
        return (ulong)((*(long*)GetBufferLast((Blob24No102*)h) - *(long*)GetBufferPointer((Blob24No102*)h)) >> 5);
    }

    /// <summary>
    /// Reallocates only when GetAllocatedCapacity is below _Count. The growth target is the current
    /// size plus _Count, not _Count alone.
    /// </summary>
    internal static unsafe void ReserveCapacity(LayoutBlock24T* h, ulong _Count)
    {
        if (GetAllocatedCapacity(h) < _Count)
        {
            // Throws when adding _Count to the current size would pass the fixed maximum. For
            // example, size 3 and _Count 5 stays far below it, so there is no throw.
            if (GetCapacity(h) - GetSize(h) < _Count)
            {
                ThrowLengthError(h);
            }
            // With size 3 and _Count 5, this passes 8 to CalculateGrowth and reallocates to
            // whatever count it returns.
            Reallocate(h, CalculateGrowth(h, GetSize(h) + _Count));
        }
    }

    /// <summary>
    /// Does nothing; range arguments are accepted without any check.
    /// </summary>
    internal static unsafe void ValidateElementRange(LayoutBlock24T* h, Element* A_0, Element* A_1)
    {
    }

    /// <summary>
    /// Places a 32-byte object at _Ptr through placement new, then move-constructs the string from
    /// p into it.
    /// </summary>
    internal static unsafe void ConstructElementAt(Allocator* h, Element* _Ptr, Element* p)
    {
        Element* constructed = (Element*)@new(32ul, (void*)_Ptr);
        // Skips the move when placement new yields null, leaving _Ptr unconstructed.
        if (constructed != null)
        {
            MoveConstructString(constructed, ForwardValue(p));
        }
    }

    internal static unsafe void ConstructElementForward(Allocator* _Al, Element* _Ptr, Element* h)
    {
        ConstructElementAt(_Al, _Ptr, ForwardValue(h));
    }

    /// <summary>
    /// Passes through two identity forwarders before construction; the pointers reach
    /// ConstructElementAt unchanged.
    /// </summary>
    internal static unsafe void ConstructElementViaAllocator(NodeAllocatorView* h, Element* _Ptr, Element* p)
    {
        ConstructElementForward((Allocator*)h, _Ptr, ForwardValue(p));
    }

    internal static unsafe NodeAllocatorView* CastToAllocatorBase(VectorBase* h)
    {
        return (NodeAllocatorView*)h;
    }

    internal static unsafe NodeAllocatorView* GetAllocatorBase(Blob24No102* h)
    {
        return CastToAllocatorBase((VectorBase*)h);
    }

    internal static unsafe Element* ForwardPointer(Element* _Ptr)
    {
        return _Ptr;
    }

    internal static unsafe BufferBase* CastToIteratorBase(VectorBase* h)
    {
        return (BufferBase*)h;
    }

    internal static unsafe BufferBase* GetIteratorBase(Blob24No102* h)
    {
        return CastToIteratorBase((VectorBase*)h);
    }

    /// <summary>
    /// Moves a string from _Right into h, copying the characters or taking over the heap pointer
    /// depending on _Right's reserved field.
    /// </summary>
    internal static unsafe void AssignStringValue(Element* h, Element* _Right)
    {
        // A reserved value below 8 means the characters sit in the buffer itself, so they are
        // copied. Size + 1 chars are copied, so size 3 copies 4 and takes the element just past
        // the size along.
        if ((ulong)*(long*)GetStringReserved((StringCore*)_Right) < 8ul)
        {
            CopyChars((char*)GetStringBuffer((StringCore*)h), (char*)GetStringBuffer((StringCore*)_Right), (ulong)(*(long*)GetStringSizeField((StringCore*)_Right) + 1L));
        }
        else
        {
            // Otherwise the pointer stored in _Right's buffer is taken over by h, and _Right's
            // slot is zeroed so that _Right no longer refers to that heap block.
            ConstructPointer(GetStringAllocator((StringCore*)h), AddressOfPointer((char**)GetStringBuffer((StringCore*)h)), (char**)GetStringBuffer((StringCore*)_Right));
            *(long*)GetStringBuffer((StringCore*)_Right) = 0L;
        }
        *(long*)GetStringSizeField((StringCore*)h) = *(long*)GetStringSizeField((StringCore*)_Right);
        *(long*)GetStringReserved((StringCore*)h) = *(long*)GetStringReserved((StringCore*)_Right);
        // Runs only after size and reserved have been copied into h; Tidy then resets _Right with
        // its pointer already cleared.
        Tidy(_Right, false, 0ul);
    }

    internal static unsafe Element* ForwardValue(Element* _Arg)
    {
        return _Arg;
    }

    internal static unsafe Element* AppendString(Element* h, Element* _Right)
    {
        // An offset of 0 with StringNpos as the length appends all of _Right.
        return AppendSubstring(h, _Right, 0ul, StringNpos);
    }

    internal static unsafe Element* AppendStringCopy(Element* h, Element* _Right)
    {
        return AppendString(h, _Right);
    }

    internal static unsafe Element* AssignCString(Element* h, char* _Ptr)
    {
        // The length of _Ptr is decided inside AssignChars; nothing is measured here.
        return AssignChars(h, _Ptr);
    }

    internal static unsafe ulong GetStringSize(Element* h)
    {
        // Reads the stored size field; it does not scan for a terminator.
        return (ulong)*(long*)GetStringSizeConst((StringCore*)h);
    }

    internal static unsafe char* GetStringData(Element* h)
    {
        return GetCharData((StringCore*)h);
    }

    /// <summary>
    /// Passes all four arguments straight to the native SendMessageW and returns its result
    /// unchanged.
    /// </summary>
    internal static unsafe long SendMessage(HWND__* hWnd, uint Msg, ulong wParam, long lParam)
    {
        return SendMessageW(hWnd, Msg, wParam, lParam);
    }

    internal static void NoOpInitialize()
    {
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool AlwaysEqual(IteratorOperand* A_0, IteratorOperand* A_1)
    {
        return true;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IteratorEquals(IteratorPair* _Left, IteratorPair* _Right)
    {
        return AlwaysEqual((IteratorOperand*)_Left, (IteratorOperand*)_Right);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IteratorNotEquals(IteratorPair* _Left, IteratorPair* _Right)
    {
        // Because equality is always true here, a loop that uses this as its continue test exits
        // at once.
        return !IteratorEquals(_Left, _Right);
    }

    /// <summary>
    /// Does nothing; the one-tag and two-argument overloads above it therefore also perform no
    /// work.
    /// </summary>
    internal static unsafe void DestroyIteratorRange(IteratorPair* A_0, IteratorPair* A_1, AllocatorTag A_2)
    {
    }

    internal static unsafe void DestroyIteratorRange(IteratorPair* _Left, IteratorPair* _Right)
    {
        DestroyIteratorRange(_Left, _Right, new AllocatorTag());
    }

    internal static unsafe void DestroyIteratorFor(StringCore* h, IteratorPair* _Al)
    {
        DestroyIteratorRange(GetStringAllocator(h), _Al);
    }

    internal static unsafe Element* AssignString(Element* h, Element* _Right)
    {
        // Offset 0 with StringNpos replaces h with the whole of _Right.
        return AssignSubstring(h, _Right, 0ul, StringNpos);
    }

    internal static unsafe Element* AssignStringIfDifferent(Element* h, Element* _Right)
    {
        // Skips the copy when both pointers name the same string, so self-assignment leaves h as
        // it was.
        if (h != _Right)
        {
            AssignString(h, _Right);
        }
        return h;
    }

    internal static unsafe Element* AppendCString(Element* h, char* _Ptr)
    {
        // Measures _Ptr with GetCStringLength and appends exactly that many chars, so _Ptr must be
        // terminated.
        return AppendChars(h, _Ptr, GetCStringLength(_Ptr));
    }

    internal static unsafe Element* AppendCStringCopy(Element* h, char* _Ptr)
    {
        return AppendCString(h, _Ptr);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool NodeIteratorNotEquals(Blob8No125* h, Blob8No125* _Right)
    {
        return !NodeIteratorEquals(h, _Right);
    }

    internal static unsafe LayoutBlock64B* GetHeadNode(NodeHolder* h)
    {
        // Reads the node pointer held by the iterator and passes it through the identity
        // forwarder.
        return ForwardNodePointer(GetNodeHead(h));
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsListEmpty(ListCore* h)
    {
        // A list is empty only when its size field is exactly 0; no nodes are walked.
        return *(long*)GetListSizeField((ListHead*)h) == 0L;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool TreeIteratorNotEquals(Blob8No118* h, Blob8No118* _Right)
    {
        return !TreeIteratorEquals(h, _Right);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool TreeIteratorEquals(Blob8No118* h, Blob8No118* _Right)
    {
        // The validation call is a no-op, so equality is decided only by comparing the two stored
        // pointer values.
        ValidateTreeIteratorPair(h, _Right);
        return *(long*)h == *(long*)_Right;
    }

    internal static unsafe TreeIteratorWrapper* IncrementTreeIterator(TreeIteratorWrapper* h)
    {
        // Steps the stored pointer by one 72-byte item and returns the same iterator so calls can
        // be chained.
        IncrementTreeIteratorBase((Blob8No118*)h);
        return h;
    }

    internal static unsafe FileTreeItem* GetFileTreeItem(TreeIteratorWrapper* h)
    {
        // Returns the item pointer currently stored in the iterator slot, unchanged by the
        // forwarders.
        return ForwardFileTreeItem(GetFileTreeItemPointer(h));
    }

    internal static unsafe FileTreeItem* GetFileTreeItemPointer(TreeIteratorWrapper* h)
    {
        return GetTreeNodeValue((Blob8No118*)h);
    }

    internal static unsafe ulong GetTreeSize(LayoutBlock24J* h)
    {
        // Divides the byte gap between the pointers read through GetTreeStorageLastPointer and
        // GetTreeStorageBegin by 72. For example, 216 bytes apart gives 3.
        return (ulong)((*(long*)GetTreeStorageLastPointer((Blob24No092*)h) - *(long*)GetTreeStorageBegin((Blob24No092*)h)) / 72L);
    }

    internal static unsafe TreeIteratorWrapper* GetTreeBegin(LayoutBlock24J* h, TreeIteratorWrapper* p)
    {
        // Builds the iterator in caller-provided memory p from the pointer in the
        // GetTreeStorageLast slot, tied to the storage proxy, and returns p.
        ConstructTreeIterator(p, *(FileTreeItem**)GetTreeStorageLast((Blob24No092*)h), (_Container_base0*)GetTreeStorageProxy((Blob24No092*)h));
        return p;
    }

    internal static unsafe TreeIteratorWrapper* GetTreeEnd(LayoutBlock24J* h, TreeIteratorWrapper* p)
    {
        // Same as GetTreeBegin, but positioned from the pointer in the GetTreeStorageFirst slot.
        ConstructTreeIterator(p, *(FileTreeItem**)GetTreeStorageFirst((Blob24No092*)h), (_Container_base0*)GetTreeStorageProxy((Blob24No092*)h));
        return p;
    }

    internal static unsafe void ClearTree(LayoutBlock24J* h)
    {
        // Delegates to ClearTreeStorage, which does nothing when the first pointer is null.
        ClearTreeStorage(h);
    }

    internal static unsafe LayoutBlock24J* InitializeTree(LayoutBlock24J* h)
    {
        // Initializes the storage through InitializeNodeBase and returns h so construction can be
        // chained.
        InitializeTreeStorage((Blob24No092*)h);
        return h;
    }

    internal static unsafe LayoutBlock40A* GetMapRootNode(Blob8No022* h)
    {
        return GetMapNode((Blob8No008*)h);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool MapIteratorNotEquals(Blob8No008* h, Blob8No008* _Right)
    {
        return !MapIteratorEquals(h, _Right);
    }

    internal static unsafe Blob8No022* MapBegin(MapCore* h, Blob8No022* p)
    {
        // Builds the iterator in p from the node pointer held at the map head, tied to the map
        // proxy.
        ConstructMapIterator(p, *(Blob72No039**)GetMapHead((MapNodeStorage*)h), GetMapProxy((MapNodeStorage*)h));
        return p;
    }

    internal static unsafe MapNodePointer* GetMapSentinel(Blob8No019* h)
    {
        return GetMapSentinelNode((Blob8No005*)h);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ReferenceIteratorNotEquals(Blob8No114* h, Blob8No114* _Right)
    {
        return !ReferenceIteratorEquals(h, _Right);
    }

    internal static unsafe Blob8No132* IncrementReferenceIterator(Blob8No132* h)
    {
        // Steps the stored pointer by one 168-byte record.
        IncrementReferenceBase((Blob8No114*)h);
        return h;
    }

    internal static unsafe Reference* GetReferenceItem(Blob8No132* h)
    {
        return GetReferenceValue((Blob8No114*)h);
    }

    /// <summary>
    /// Destroys every record but keeps the allocation: afterwards the last pointer equals the
    /// first, so the count is 0 while the buffer remains.
    /// </summary>
    internal static unsafe void ClearReferenceList(LayoutBlock24F* h)
    {
        Blob24No088* storage = (Blob24No088*)h;
        // Resets tracking before destruction; ResetContainerBase is a no-op, so this has no effect
        // at present.
        FreeReferenceStorage(storage);
        // Destroys the records in the range from the first pointer up to the last pointer, before
        // the last pointer is moved back.
        DestroyReferenceRange(h, *GetReferenceBufferBegin(storage), *(Reference**)GetReferenceLast(storage));
        *(long*)GetReferenceLast(storage) = *(long*)GetReferenceBufferBegin(storage);
    }

    internal static unsafe ulong GetReferenceCount(LayoutBlock24F* h)
    {
        // Divides the byte gap between the pointers read through GetReferenceBufferLast and
        // GetReferenceBufferEnd by 168. For example, 336 bytes apart gives 2.
        return (ulong)((*(long*)GetReferenceBufferLast((Blob24No088*)h) - *(long*)GetReferenceBufferEnd((Blob24No088*)h)) / 168L);
    }

    internal static unsafe Blob8No132* ReferenceListBegin(LayoutBlock24F* h, Blob8No132* p)
    {
        // Builds the iterator in p from the pointer in the GetReferenceLast slot, tied to the
        // storage.
        ConstructReferenceIterator(p, *(Reference**)GetReferenceLast((Blob24No088*)h), (_Container_base0*)GetReferenceStorage((Blob24No088*)h));
        return p;
    }

    internal static unsafe Blob8No132* ReferenceListEnd(LayoutBlock24F* h, Blob8No132* p)
    {
        // Builds the iterator in p from the pointer held in the first slot of the storage.
        ConstructReferenceIterator(p, *GetReferenceBufferBegin((Blob24No088*)h), (_Container_base0*)GetReferenceStorage((Blob24No088*)h));
        return p;
    }

    internal static unsafe void ResetReferenceList(LayoutBlock24F* h)
    {
        // Unlike ClearReferenceList, this frees the buffer too and zeroes all three pointers.
        ClearReferenceStorage(h);
    }

    internal static unsafe NodeHolder* SequenceBegin(LayoutBlock24V* h, NodeHolder* p)
    {
        // Builds a node iterator in p from the pointer in the GetSequenceLast slot.
        InitializeNodeHolder(p, *(LayoutBlock64B**)GetSequenceLast((Blob24No104*)h), (_Container_base0*)GetSequenceBase((Blob24No104*)h));
        return p;
    }

    internal static unsafe NodeHolder* SequenceEnd(LayoutBlock24V* h, NodeHolder* p)
    {
        // Builds a node iterator in p from the pointer in the storage's first slot.
        InitializeNodeHolder(p, *GetSequenceBeginPointer((Blob24No104*)h), (_Container_base0*)GetSequenceBase((Blob24No104*)h));
        return p;
    }

    internal static unsafe void ClearSequence(LayoutBlock24V* h)
    {
        // Delegates to ClearNodeStorage, which does nothing when the first pointer is null.
        ClearNodeStorage(h);
    }

    internal static unsafe LayoutBlock24V* InitializeSequence(LayoutBlock24V* h)
    {
        InitializeSequenceBase((Blob24No104*)h);
        return h;
    }

    internal static unsafe int* GetIntAt(LayoutBlock24O* h, ulong _Pos)
    {
        // Indexes from the buffer pointer, and pointer arithmetic scales _Pos by the int size:
        // _Pos 3 lands 12 bytes in. No bounds check is made, so _Pos must be inside the buffer.
        return *(int**)GetIntBuffer((Blob24No097*)h) + _Pos;
    }

    internal static unsafe NodeIterator* InitializeStringVector(NodeIterator* h)
    {
        // Moves the stored pointer forward one 32-byte element and returns the same iterator.
        AdvanceStringPointer((Blob8No124*)h);
        return h;
    }

    internal static unsafe Element* GetStringVectorBegin(NodeIterator* h)
    {
        return GetStringPointerValue((Blob8No124*)h);
    }

    internal static unsafe NodeIterator* ResetStringVector(NodeIterator* h)
    {
        // Sets the iterator's pointer to null.
        ResetStringPointer((Blob8No124*)h);
        return h;
    }

    internal static unsafe Element* GetElementAt(LayoutBlock24T* h, ulong _Pos)
    {
        // Computes first + _Pos × 32 bytes; _Pos 2 lands 64 bytes after the first element. The
        // caller must keep _Pos below the size.
        return (Element*)((byte*)*GetFirstElementPointer((Blob24No102*)h) + _Pos * 32ul);
    }

    internal static unsafe NodeIterator* CopyToStringVector(LayoutBlock24T* h, NodeIterator* p)
    {
        // Builds an iterator in p from the pointer in the GetBufferLastPointer slot, tied to the
        // block.
        InitializeStringVectorAt(p, *(Element**)GetBufferLastPointer((Blob24No102*)h), (_Container_base0*)GetIteratorBase((Blob24No102*)h));
        return p;
    }

    internal static unsafe char* GetRawCharPointer(CharBuffer* h)
    {
        return ReadCharPointer(h);
    }

    internal static unsafe char** GetRawCharPointerPointer(CharBuffer* h)
    {
        // Releases any held array and zeroes the slot before handing out its address, so anything
        // written through the returned pointer starts from null.
        FreeCharBuffer(h);
        return (char**)h;
    }

    internal static unsafe char* ReadCharPointer(CharBuffer* h)
    {
        // Reads the held pointer without changing ownership.
        return *(char**)h;
    }

    internal static unsafe void ReleaseCharBuffer(CharBuffer* h)
    {
        FreeCharBuffer(h);
    }

    internal static unsafe CharBuffer* ClearCharPointer(CharBuffer* h)
    {
        *(long*)h = 0L;
        return h;
    }

    internal static unsafe FileTreeItem* ForwardFileTreeItem(FileTreeItem* _Val)
    {
        return PassThroughFileItem(_Val);
    }

    internal static unsafe LayoutBlock64B* ForwardNodePointer(LayoutBlock64B* _Val)
    {
        // Identity pass-through; the node pointer comes back unchanged.
        return PassThroughNode(_Val);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool NodeIteratorEquals(Blob8No125* h, Blob8No125* _Right)
    {
        // The validation call does nothing, so the result depends only on the two stored pointers.
        ValidateNodeIteratorPair(h, _Right);
        return *(long*)h == *(long*)_Right;
    }

    internal static unsafe LayoutBlock64B* GetNodeHead(NodeHolder* h)
    {
        return GetNodeIteratorValue((Blob8No125*)h);
    }

    internal static unsafe NodeHolder* InitializeNodeHolder(NodeHolder* h, LayoutBlock64B* _Parg, _Container_base0* _Pvector)
    {
        // Stores _Parg in the iterator and registers it with _Pvector; the caller owns the memory
        // at h.
        ConstructNodeIterator((Blob8No125*)h, _Parg, _Pvector);
        return h;
    }

    internal static unsafe LayoutBlock64B** GetSequenceBeginPointer(Blob24No104* h)
    {
        // The block's own address is its first pointer slot.
        return (LayoutBlock64B**)GetSequenceBase(h);
    }

    internal static unsafe SequenceBaseRef* GetSequenceBase(Blob24No104* h)
    {
        return CastToSequenceBase((SequenceCore*)h);
    }

    internal static unsafe SequenceAllocator* GetSequenceAllocator(Blob24No104* h)
    {
        return CastToSequenceAllocator((SequenceCore*)h);
    }

    internal static unsafe Blob24No104* InitializeSequenceBase(Blob24No104* h)
    {
        // The zero-then-variadic tag selects proxy construction with a default allocator and no
        // arguments.
        InitializeProxy((SequenceCore*)h, new _Zero_then_variadic_args_t());
        return h;
    }

    internal static unsafe Element* GetListFront(ListAdapter* h)
    {
        // Takes the node held by the list iterator and returns a pointer to the element stored in
        // it.
        return GetListNodeValue((ListNodeWrapper*)h);
    }

    internal static unsafe ListAdapter* InitializeListAt(ListCore* h, ListAdapter* p)
    {
        // Reads the list's head node, then follows its next pointer, so the iterator starts at the
        // node after the head.
        ConstructListNode(p, *(ListNodeInput**)GetListNodeNextPointer(*(ListNodeInput**)GetListHeadPointer((ListHead*)h)), GetListProxy((ListHead*)h));
        return p;
    }

    internal static unsafe void ValidateTreeIteratorPair(Blob8No118* h, Blob8No118* A_0)
    {
    }

    internal static unsafe Blob8No118* IncrementTreeIteratorBase(Blob8No118* h)
    {
        *(long*)h = *(long*)h + 72L;
        return h;
    }

    internal static unsafe FileTreeItem* GetTreeNodeValue(Blob8No118* h)
    {
        // Dereferences the iterator slot to get the current item pointer.
        return *(FileTreeItem**)h;
    }

    internal static unsafe TreeIteratorWrapper* ConstructTreeIterator(TreeIteratorWrapper* h, FileTreeItem* _Parg, _Container_base0* _Pvector)
    {
        // Delegates to ConstructTreeIteratorBase, which stores the pointer and adopts the
        // container.
        ConstructTreeIteratorBase((Blob8No118*)h, _Parg, _Pvector);
        return h;
    }

    internal static unsafe FileTreeItem** GetTreeStorageBegin(Blob24No092* h)
    {
        return (FileTreeItem**)GetTreeStorageBase(h);
    }

    internal static unsafe Blob24No092* InitializeTreeStorage(Blob24No092* h)
    {
        // Uses the same tag-based default construction as InitializeSequenceBase.
        InitializeNodeBase((TreeStorageWrapper*)h, new _Zero_then_variadic_args_t());
        return h;
    }

    /// <summary>
    /// Frees the tree item array only when the first pointer is set; a null first pointer means
    /// nothing was allocated.
    /// </summary>
    internal static unsafe void ClearTreeStorage(LayoutBlock24J* h)
    {
        Blob24No092* storage = (Blob24No092*)h;
        if (*(long*)GetTreeStorageFirst(storage) != 0L)
        {
            OrphanTreeStorage(storage);
            // Items are destroyed before their memory is released.
            DestroyTreeItems(h, *(FileTreeItem**)GetTreeStorageFirst(storage), *(FileTreeItem**)GetTreeStorageLast(storage));
            // The count passed is the allocated slots, (end − first) / 72, not the items in use;
            // 720 bytes gives 10.
            DeallocateTreeNodes(GetTreeAllocator(storage), *(FileTreeItem**)GetTreeStorageFirst(storage), (ulong)((*(long*)GetTreeStorageEnd(storage) - *(long*)GetTreeStorageFirst(storage)) / 72L));
            *(long*)GetTreeStorageFirst(storage) = 0L;
            *(long*)GetTreeStorageLast(storage) = 0L;
            *(long*)GetTreeStorageEnd(storage) = 0L;
        }
    }

    internal static unsafe Blob8No022* InitializeMapIterator(Blob8No022* h)
    {
        // Moves the iterator to the next map node through NormalizeTreeNode and returns it.
        IncrementMapIterator((Blob8No008*)h);
        return h;
    }

    internal static unsafe LayoutBlock40A* GetMapNode(Blob8No008* h)
    {
        // Reads the node pointer from the iterator and returns its key/value part.
        return GetMapNodeKeyValue(*(Blob72No039**)h);
    }

    internal static unsafe void DestroyMapNodeTree(MapNodeStorage* h)
    {
        // Starts teardown from the node stored at the map head.
        DestroyMapSubtree(h, *(Blob72No039**)GetMapHead(h));
    }

    internal static unsafe Blob8No022* MapFindKey(MapCore* h, Blob8No022* p, Element* _Keyval)
    {
        // Builds the result in p from the node FindInsertionPoint returns for _Keyval, tied to the
        // map proxy.
        ConstructMapIterator(p, FindInsertionPoint(h, _Keyval), GetMapProxy((MapNodeStorage*)h));
        return p;
    }

    internal static unsafe MapCore* InitializeMapWithCompare(MapCore* h, MapCompare* _Parg)
    {
        // Initializes storage with the given compare object and returns h.
        InitializeMapStorage((MapNodeStorage*)h, _Parg);
        return h;
    }

    internal static unsafe MapNodePointer* GetMapSentinelNode(Blob8No005* h)
    {
        // Reads the node pointer held in the slot and resolves it through ResolveMapSentinel.
        return ResolveMapSentinel(*(MapNodePointer**)h);
    }

    internal static unsafe void DestroySetTree(SetCore* h)
    {
        // Starts teardown from the node stored at the set head.
        DestroySetSubtree(h, *(Blob48No036**)GetSetHead(h));
    }

    internal static unsafe LayoutBlock16C* SetFindOrInsert(SetWrapper* h, LayoutBlock16C* p, HWND__** _Keyval)
    {
        // Writes the result into caller-provided p through FindOrInsertWindow and returns p.
        FindOrInsertWindow(h, p, _Keyval);
        return p;
    }

    internal static unsafe SetWrapper* InitializeSet(SetWrapper* h, SetKey* _Parg)
    {
        InitializeSetStorage((SetCore*)h, _Parg);
        return h;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ReferenceIteratorEquals(Blob8No114* h, Blob8No114* _Right)
    {
        // Equality is the comparison of the stored pointer values; the validation call does
        // nothing.
        ValidateReferenceIteratorPair(h, _Right);
        return *(long*)h == *(long*)_Right;
    }

    internal static unsafe Blob8No114* IncrementReferenceBase(Blob8No114* h)
    {
        *(long*)h = *(long*)h + 168L;
        return h;
    }

    internal static unsafe Reference* GetReferenceValue(Blob8No114* h)
    {
        // Dereferences the slot to get the current record.
        return *(Reference**)h;
    }

    internal static unsafe Blob8No132* ConstructReferenceIterator(Blob8No132* h, Reference* _Parg, _Container_base0* _Pvector)
    {
        // Delegates to ConstructReferenceIteratorBase, which stores the pointer and adopts the
        // container.
        ConstructReferenceIteratorBase((Blob8No114*)h, _Parg, _Pvector);
        return h;
    }

    internal static unsafe Reference** GetReferenceBufferEnd(Blob24No088* h)
    {
        return (Reference**)GetReferenceStorageBase(h);
    }

    internal static unsafe Reference** GetReferenceBufferBegin(Blob24No088* h)
    {
        // The storage's own address is its first pointer slot.
        return (Reference**)GetReferenceStorage(h);
    }

    internal static unsafe StorageBase* GetReferenceStorage(Blob24No088* h)
    {
        return CastToReferenceStorage((StorageCore*)h);
    }

    internal static unsafe ReferenceAllocator* GetReferenceAllocator(Blob24No088* h)
    {
        return CastToReferenceWrapper((StorageCore*)h);
    }

    internal static unsafe void FreeReferenceStorage(Blob24No088* h)
    {
        // Resets tracking state; a no-op, since ResetContainerBase is empty.
        ResetContainerBase((_Container_base0*)GetReferenceStorage(h));
    }

    internal static unsafe void ValidateReferenceRange(LayoutBlock24F* h, Reference* A_0, Reference* A_1)
    {
    }

    internal static unsafe void ClearReferenceStorage(LayoutBlock24F* h)
    {
        Blob24No088* storage = (Blob24No088*)h;
        // Skips all work when the first pointer is null, so clearing twice is harmless.
        if (*(long*)GetReferenceBufferBegin(storage) != 0L)
        {
            FreeReferenceStorage(storage);
            DestroyReferenceRange(h, *GetReferenceBufferBegin(storage), *(Reference**)GetReferenceLast(storage));
            // Frees the allocated slots, (end − first) / 168, after the records are destroyed;
            // 1680 bytes gives 10.
            DeallocateReferences(GetReferenceAllocator(storage), *GetReferenceBufferBegin(storage), (ulong)((*(long*)GetReferenceStorageEnd(storage) - *(long*)GetReferenceBufferBegin(storage)) / 168L));
            *(long*)GetReferenceBufferBegin(storage) = 0L;
            *(long*)GetReferenceLast(storage) = 0L;
            *(long*)GetReferenceStorageEnd(storage) = 0L;
        }
    }

    /// <summary>
    /// Reallocates only when the free room returned by GetReferenceSize is below _Count. The growth
    /// target is the current count plus _Count.
    /// </summary>
    internal static unsafe void ReserveReferences(LayoutBlock24F* h, ulong _Count)
    {
        if (GetReferenceSize(h) < _Count)
        {
            // Throws when the current count plus _Count would exceed the fixed maximum.
            if (GetReferenceCapacity(h) - GetReferenceCount(h) < _Count)
            {
                ThrowReferenceLengthError(h);
            }
            ReallocateReferences(h, CalculateReferenceGrowth(h, GetReferenceCount(h) + _Count));
        }
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsReferenceInRange(LayoutBlock24F* h, Reference* _Ptr)
    {
        return _Ptr < PassThroughReferencePtr(*(Reference**)GetReferenceBufferLast((Blob24No088*)h))
            && PassThroughReferencePtr(*GetReferenceBufferEnd((Blob24No088*)h)) <= _Ptr;
    }

    internal static unsafe void DestroyReferenceRange(LayoutBlock24F* h, Reference* _First, Reference* _Last)
    {
        // Destroys each record in [_First, _Last) using the storage's allocator.
        DestroyReferenceRange(_First, _Last, GetReferenceAllocator((Blob24No088*)h));
    }

    internal static unsafe LayoutBlock24F* InitializeReferenceList(LayoutBlock24F* h)
    {
        // Sets up default-constructed storage and returns h for chaining.
        InitializeReferenceStorage((Blob24No088*)h);
        return h;
    }

    internal static unsafe void ValidateNodeRange(LayoutBlock24V* h, LayoutBlock64B* A_0, LayoutBlock64B* A_1)
    {
    }

    internal static unsafe void ClearNodeStorage(LayoutBlock24V* h)
    {
        Blob24No104* sequence = (Blob24No104*)h;
        // Skips all work when no node array has been allocated.
        if (*(long*)GetSequenceBeginPointer(sequence) != 0L)
        {
            ClearSequenceBase(sequence);
            DestroyNodeRange(h, *GetSequenceBeginPointer(sequence), *(LayoutBlock64B**)GetSequenceLast(sequence));
            // Shifting by 6 divides by the 64-byte node size; 640 bytes gives 10 slots to free.
            DeallocateNodes(GetSequenceAllocator(sequence), *GetSequenceBeginPointer(sequence), (ulong)((*(long*)GetSequenceStorageEnd(sequence) - *(long*)GetSequenceBeginPointer(sequence)) >> 6));
            *(long*)GetSequenceBeginPointer(sequence) = 0L;
            *(long*)GetSequenceLast(sequence) = 0L;
            *(long*)GetSequenceStorageEnd(sequence) = 0L;
        }
    }

    /// <summary>
    /// Reallocates only when the capacity is below _Count, and throws first if the current count
    /// plus _Count would pass the maximum.
    /// </summary>
    internal static unsafe void ReserveNodes(LayoutBlock24V* h, ulong _Count)
    {
        if (GetNodeCapacity(h) < _Count)
        {
            if (GetMaxNodeCount(h) - GetNodeCount(h) < _Count)
            {
                ThrowNodeLengthError(h);
            }
            ReallocateNodes(h, CalculateNodeGrowth(h, GetNodeCount(h) + _Count));
        }
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNodeInRange(LayoutBlock24V* h, LayoutBlock64B* _Ptr)
    {
        return _Ptr < PassThroughNodePtr(*(LayoutBlock64B**)GetSequenceLastConst((Blob24No104*)h))
            && PassThroughNodePtr(*GetSequenceEnd((Blob24No104*)h)) <= _Ptr;
    }

    internal static unsafe Blob8No124* AdvanceStringPointer(Blob8No124* h)
    {
        *(long*)h = *(long*)h + 32L;
        return h;
    }

    internal static unsafe Blob8No124* ResetStringPointer(Blob8No124* h)
    {
        *(long*)h = 0L;
        return h;
    }

    /// <summary>
    /// Frees a held array through the native library and then always zeroes the slot, so calling it
    /// again on the same slot is harmless.
    /// </summary>
    internal static unsafe void FreeCharBuffer(CharBuffer* h)
    {
        if (*(long*)h != 0L)
        {
            odmaClient_FreeArray(*(void**)h);
        }
        *(long*)h = 0L;
    }

    internal static unsafe SequenceBaseRef* CastToSequenceBase(SequenceCore* h)
    {
        return (SequenceBaseRef*)h;
    }

    internal static unsafe SequenceAllocator* CastToSequenceAllocator(SequenceCore* h)
    {
        return (SequenceAllocator*)h;
    }

    internal static unsafe void ValidateNodeIteratorPair(Blob8No125* h, Blob8No125* A_0)
    {
    }

    internal static unsafe LayoutBlock64B* GetNodeIteratorValue(Blob8No125* h)
    {
        return *(LayoutBlock64B**)h;
    }

    internal static unsafe Blob8No125* ConstructNodeIterator(Blob8No125* h, LayoutBlock64B* _Parg, _Container_base0* _Pvector)
    {
        *(LayoutBlock64B**)h = _Parg;
        AdoptContainer((_Iterator_base0*)h, (void*)_Pvector);
        return h;
    }

    internal static unsafe void DeallocateNodes(SequenceAllocator* h, LayoutBlock64B* _Ptr, ulong _Count)
    {
        // Reinterprets the allocator and frees _Count nodes starting at _Ptr.
        FreeNodes((NodeDeallocator*)h, _Ptr, _Count);
    }

    internal static unsafe LayoutBlock64B** GetSequenceEnd(Blob24No104* h)
    {
        return (LayoutBlock64B**)GetHeadProxy(h);
    }

    internal static unsafe void ClearSequenceBase(Blob24No104* h)
    {
        // A no-op through ResetContainerBase, called before nodes are destroyed.
        ResetContainerBase((_Container_base0*)GetSequenceBase(h));
    }

    internal static unsafe ListAdapter* ConstructListNode(ListAdapter* h, ListNodeInput* _Pnode, ListNodePointer* _Plist)
    {
        // Fills the iterator at h with the node and its owning list, and returns h.
        InitIterator((ListNodeWrapper*)h, _Pnode, _Plist);
        return h;
    }

    internal static unsafe Element* GetListNodeValue(ListNodeWrapper* h)
    {
        // Reads the node pointer from the iterator slot and returns that node's element.
        return GetListNodeElement(*(ListNodeInput**)h);
    }

    internal static unsafe ListNodePointer* GetListSentinel(ListHead* h)
    {
        return AsListNode((ListNodeCore*)h);
    }

    internal static unsafe Blob8No118* ConstructTreeIteratorBase(Blob8No118* h, FileTreeItem* _Parg, _Container_base0* _Pvector)
    {
        *(FileTreeItem**)h = _Parg;
        AdoptContainer((_Iterator_base0*)h, (void*)_Pvector);
        return h;
    }

    internal static unsafe void DeallocateTreeNodes(TreeDeallocator* h, FileTreeItem* _Ptr, ulong _Count)
    {
        // Frees _Count 72-byte slots through the tree node deallocator.
        FreeFileTreeItems((TreeNodeDeallocator*)h, _Ptr, _Count);
    }

    internal static unsafe TreeStorageRef* GetTreeStorageBase(Blob24No092* h)
    {
        return AsNodeBase((TreeStorageWrapper*)h);
    }

    internal static unsafe Blob8No008* IncrementMapIterator(Blob8No008* h)
    {
        // Advancing is delegated entirely to NormalizeTreeNode.
        NormalizeTreeNode((Blob8No056*)h);
        return h;
    }

    internal static unsafe void DestroyMapSubtree(MapNodeStorage* h, Blob72No039* _Pnode)
    {
        // Releases the left, parent and right link fields of the node before the node itself.
        DestroyMapNodeLink(GetMapNodeAllocator(h), AddressOfMapNodeLink(GetMapNodeLeft(_Pnode)));
        DestroyMapNodeLink(GetMapNodeAllocator(h), AddressOfMapNodeLink(GetMapNodeParent(_Pnode)));
        DestroyMapNodeLink(GetMapNodeAllocator(h), AddressOfMapNodeLink(GetMapNodeRight(_Pnode)));
        // Frees exactly one node; the link fields must already be destroyed.
        DeallocateMapNodes(GetMapNodeAllocator(h), _Pnode, 1ul);
    }

    internal static unsafe void DestroySetSubtree(SetCore* h, Blob48No036* _Pnode)
    {
        // Same order as DestroyMapSubtree: the three link fields first, then one node.
        DestroySetNodeLink(GetSetNodeAllocator(h), AddressOfSetNodeLink(GetSetNodeLeft(_Pnode)));
        DestroySetNodeLink(GetSetNodeAllocator(h), AddressOfSetNodeLink(GetSetNodeParent(_Pnode)));
        DestroySetNodeLink(GetSetNodeAllocator(h), AddressOfSetNodeLink(GetSetNodeRight(_Pnode)));
        DeallocateSetNodes(GetSetNodeAllocator(h), _Pnode, 1ul);
    }

    /// <summary>
    /// Erases every node below the root, then makes the root, leftmost and rightmost links all
    /// point back at the head, with size 0: the empty-set state.
    /// </summary>
    internal static unsafe void ResetSetStorage(SetWrapper* h)
    {
        // The root is read before the links are overwritten; once they point back at the head, the
        // subtree is no longer reachable through the root.
        EraseSubtree(h, *(Blob48No036**)GetSetRootLink(h));
        *(long*)GetSetRootLink(h) = *(long*)GetSetHead((SetCore*)h);
        *(long*)GetSetLeftmostLink(h) = *(long*)GetSetHead((SetCore*)h);
        *(long*)GetSetRightmostLink(h) = *(long*)GetSetHead((SetCore*)h);
        *(long*)GetSetSizeField((SetCore*)h) = 0L;
    }

    internal static unsafe StorageBase* CastToReferenceStorage(StorageCore* h)
    {
        return (StorageBase*)h;
    }

    internal static unsafe ReferenceAllocator* CastToReferenceWrapper(StorageCore* h)
    {
        return (ReferenceAllocator*)h;
    }

    internal static unsafe void ValidateReferenceIteratorPair(Blob8No114* h, Blob8No114* A_0)
    {
    }

    internal static unsafe Blob8No114* ConstructReferenceIteratorBase(Blob8No114* h, Reference* _Parg, _Container_base0* _Pvector)
    {
        *(Reference**)h = _Parg;
        AdoptContainer((_Iterator_base0*)h, (void*)_Pvector);
        return h;
    }

    internal static unsafe void DeallocateReferences(ReferenceAllocator* h, Reference* _Ptr, ulong _Count)
    {
        // Frees _Count 168-byte slots starting at _Ptr.
        FreeReferences((ReferenceDeallocator*)h, _Ptr, _Count);
    }

    internal static unsafe StorageBase* GetReferenceStorageBase(Blob24No088* h)
    {
        return AsMapBase((StorageCore*)h);
    }

    internal static unsafe Blob24No088* InitializeReferenceStorage(Blob24No088* h)
    {
        // Default-constructs the storage using the tag-based overload.
        InitializeMapBase((StorageCore*)h, new _Zero_then_variadic_args_t());
        return h;
    }

    /// <summary>
    /// Uses the same rule as CalculateGrowth, with a count from GetReferenceCount2 and the
    /// reference maximum. For example, old 6 gives 9, and _Count 12 lifts it to 12.
    /// </summary>
    internal static unsafe ulong CalculateReferenceGrowth(LayoutBlock24F* h, ulong _Count)
    {
        ulong oldCount = GetReferenceCount2(h);
        ulong growth;
        if (GetReferenceCapacity(h) - oldCount / 2ul < oldCount)
        {
            growth = 0ul;
        }
        else
        {
            growth = oldCount + oldCount / 2ul;
        }
        if (growth < _Count)
        {
            growth = _Count;
        }
        return growth;
    }

    internal static unsafe ulong GetReferenceCapacity(LayoutBlock24F* h)
    {
        // Returns the maximum element count the reference allocator allows.
        return GetMaxElementCount(GetReferenceAllocator2((Blob24No088*)h), new NilTag());
    }

    internal static unsafe ulong GetReferenceSize(LayoutBlock24F* h)
    {
        // Divides the gap from the pointer in the GetReferenceBufferLast slot to the one from
        // GetReferenceStorageEndConst by 168; 504 bytes gives 3.
        return (ulong)((*(long*)GetReferenceStorageEndConst((Blob24No088*)h) - *(long*)GetReferenceBufferLast((Blob24No088*)h)) / 168L);
    }

    /// <summary>
    /// Same rule as the other growth routines: old × 1.5 unless that passes the maximum, and never
    /// below _Count. For example, old 4 and _Count 5 gives 6.
    /// </summary>
    internal static unsafe ulong CalculateNodeGrowth(LayoutBlock24V* h, ulong _Count)
    {
        ulong oldCount = GetAllocatedCount(h);
        ulong growth;
        if (GetMaxNodeCount(h) - oldCount / 2ul < oldCount)
        {
            growth = 0ul;
        }
        else
        {
            growth = oldCount + oldCount / 2ul;
        }
        if (growth < _Count)
        {
            growth = _Count;
        }
        return growth;
    }

    internal static unsafe void DestroyNodeRange(LayoutBlock24V* h, LayoutBlock64B* _First, LayoutBlock64B* _Last)
    {
        // Destroys each node in [_First, _Last) with the sequence's allocator; the memory itself
        // stays allocated.
        DestroyNodeRange(_First, _Last, GetSequenceAllocator((Blob24No104*)h));
    }
}
