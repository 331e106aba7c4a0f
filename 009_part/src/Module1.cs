/*
 * Gives low-level access to native memory through raw pointers: growable buffers of int, uint,
 * byte and other elements held as a data pointer at the start of a block, a tree of 40-byte
 * entries ordered by handle, a list of 144-byte nodes each carrying a 112-byte value, and thin
 * wrappers for opening database objects and reading or writing filer fields. Most helpers turn a
 * container's address into one of its parts (allocator, comparer, value, data pointer) by casting,
 * with no offset added, and then pass those pointers to other routines that do the work.
 * Allocation sizes come from multiplying a count by a fixed element size after a bound check, and
 * the matching frees pass the same byte count back. Iterators keep a node pointer in their first 8
 * bytes, so comparing two iterators compares those pointers and reaching a value adds a fixed
 * offset. A GC handle stored as a raw 64-bit value links native memory to a managed
 * List<DwgField>.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

internal partial class Module1
{
    /// <summary>
    /// Returns the same address as an hs pointer, with no offset, so the hs view starts exactly
    /// where the ht value does.
    /// </summary>
    internal static unsafe NativeLayouts.hs* CastHtToHs(NativeLayouts.ht* self)
    {
        return (NativeLayouts.hs*)self;
    }

    /// <summary>
    /// Casts through ht and then hs, so the returned pointer is numerically equal to self.
    /// </summary>
    internal static unsafe NativeLayouts.hs* GetHsFromHc(NativeLayouts.hc* self)
    {
        return CastHtToHs((NativeLayouts.ht*)self);
    }

    /// <summary>
    /// kkb reads the allocator out of self before fxh is called, and fxh then gets that allocator
    /// together with self viewed as hs at the same address.
    /// </summary>
    internal static unsafe void DestroyHc(NativeLayouts.hc* self)
    {
        NativeLayouts.hg* allocator = kkb(self);
        fxh(allocator, GetHsFromHc(self));
    }

    /// <summary>
    /// Empty body: int elements need no teardown one by one, so freeing the whole buffer is the
    /// only release step for a range.
    /// </summary>
    internal static unsafe void DestroyIntRange(int* first, int* last, NativeLayouts.iq* allocator)
    {
    }

    /// <summary>
    /// Forwards to the empty DestroyIntRange with the allocator view of self, so the int memory is
    /// left as it is.
    /// </summary>
    internal static unsafe void DestroyInts(NativeLayouts.OpaqueBlock24G* self, int* first, int* last)
    {
        DestroyIntRange(first, last, GetIntAllocator(self));
    }

    /// <summary>
    /// Turns an element count into bytes at 4 bytes per int before calling fic, e.g. 10 ints give
    /// 40 bytes; self is not used.
    /// </summary>
    internal static unsafe void FreeIntBuffer(NativeLayouts.iq* self, int* ptr, ulong count)
    {
        fic((void*)ptr, count * 4ul);
    }

    internal static unsafe NativeLayouts.iq* CastIrToIq(NativeLayouts.ir* self)
    {
        return (NativeLayouts.iq*)self;
    }

    /// <summary>
    /// The allocator view sits at the block's own address and is reached by two casts with no
    /// offset.
    /// </summary>
    internal static unsafe NativeLayouts.iq* GetIntAllocator(NativeLayouts.OpaqueBlock24G* self)
    {
        return CastIrToIq((NativeLayouts.ir*)self);
    }

    internal static unsafe void ReleaseIntBuffer(NativeLayouts.OpaqueBlock24G* self)
    {
        fxm(self);
    }

    /// <summary>
    /// Reads the node pointer from the iterator's first 8 bytes and adds 32 to reach the value;
    /// PassNodeValue and IdentityNodeValue return their argument unchanged.
    /// </summary>
    internal static unsafe NativeLayouts.OpaqueBlock112A* GetNodeValue(NativeLayouts.jp* self)
    {
        return PassNodeValue(GetIteratorValue(self));
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqual(NativeLayouts.jr* self, NativeLayouts.jr* right)
    {
        // Only negates IsEqual, so it compares nothing but the 8-byte node pointers.
        return !IsEqual(self, right);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqualConst(NativeLayouts.js* self, NativeLayouts.js* right)
    {
        return !IsEqualConst(self, right);
    }

    /// <summary>
    /// Fills the caller-supplied result from the node that fzg returns for key, with the tree value
    /// as its container, and returns result so the call can be chained.
    /// </summary>
    internal static unsafe NativeLayouts.js* LowerBound(NativeLayouts.jt* self, NativeLayouts.js* result, AcDbHandle* key)
    {
        jcx(result, fzg(self, key), GetTreeVal(self));
        return result;
    }

    internal static unsafe NativeLayouts.js* End(NativeLayouts.jt* self, NativeLayouts.js* result)
    {
        // The first 8 bytes of the tree value hold a node pointer, and that pointer itself becomes
        // the end position.
        NativeLayouts.jy* treeVal = GetTreeVal(self);
        jcx(result, *(long*)treeVal, treeVal);
        return result;
    }

    internal static unsafe void EraseTree(NativeLayouts.jt* self)
    {
        // The tree value and the allocator passed to fzh are both self at the same address, seen
        // through different casts.
        NativeLayouts.jy* treeVal = GetTreeVal(self);
        fzh(treeVal, GetTreeAllocator(self));
    }

    internal static unsafe NativeLayouts.jp* ListEnd(NativeLayouts.jv* self, NativeLayouts.jp* result)
    {
        // The record's first 8 bytes hold the list's head node pointer; the end iterator is built
        // on that node with the record as its container.
        NativeLayouts.ka* record = GetListRecord(self);
        InitJpFromRecord(result, (NativeLayouts.jz*)(*(long*)record), record);
        return result;
    }

    [System.Security.SecurityCritical]
    [System.Diagnostics.DebuggerStepThrough]
    internal static unsafe void FreeGCHandle(jw* self)
    {
        // The slot holds a GCHandle encoded as a 64-bit integer; it becomes an IntPtr and is then
        // turned back into the handle by an explicit conversion.
        IntPtr pointer = new IntPtr(*(long*)self);
        GCHandle handle = (GCHandle)pointer;
        // Freeing releases the managed target so the collector can reclaim it, and the slot is
        // then zeroed so it no longer holds the freed handle's value.
        handle.Free();
        *(long*)self = 0L;
    }

    internal static unsafe byte* GetByteAt(NativeLayouts.OpaqueBlock24J* self, ulong pos)
    {
        // Reads the data pointer from the block's first 8 bytes and adds pos directly, e.g. pos 5
        // gives base + 5; nothing checks pos against the size.
        NativeLayouts.ko* data = (NativeLayouts.ko*)self;
        return (byte*)(*(long*)data + (long)pos);
    }

    internal static unsafe void ReleaseByteBuffer(NativeLayouts.OpaqueBlock24J* self)
    {
        fyr(self);
    }

    internal static unsafe uint* GetUIntElementAt(NativeLayouts.OpaqueBlock24K* self, ulong pos)
    {
        // The element offset is pos times 4, so pos 3 lands 12 bytes past the data pointer; there
        // is no bounds check.
        NativeLayouts.kg* data = (NativeLayouts.kg*)self;
        return (uint*)(*(long*)data + (long)(pos * 4ul));
    }

    internal static unsafe int* GetIntElementAt(NativeLayouts.OpaqueBlock24G* self, ulong pos)
    {
        // Same 4-byte stride as the uint version, so pos 3 gives base + 12.
        NativeLayouts.ip* data = (NativeLayouts.ip*)self;
        return (int*)(*(long*)data + (long)(pos * 4ul));
    }

    internal static unsafe NativeLayouts.OpaqueBlock112A* PassNodeValue(NativeLayouts.OpaqueBlock112A* value)
    {
        return IdentityNodeValue(value);
    }

    internal static unsafe NativeLayouts.OpaqueBlock112A* GetIteratorValue(NativeLayouts.jp* self)
    {
        // The list iterator is reinterpreted as jr, whose first 8 bytes are the node pointer, and
        // GetNodeValuePointer then adds 32.
        return GetNodeValuePointer((NativeLayouts.jr*)self);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEqual(NativeLayouts.jr* self, NativeLayouts.jr* right)
    {
        // Equality rests only on the node pointer in the first 8 bytes, not on the container the
        // iterator belongs to.
        return *(long*)self == *(long*)right;
    }

    internal static unsafe NativeLayouts.jr* Increment(NativeLayouts.jr* self)
    {
        // fyu moves the iterator in place, and the same pointer comes back so the caller sees the
        // new position.
        fyu((NativeLayouts.kb*)self);
        return self;
    }

    /// <summary>
    /// Writes the node pointer into the first 8 bytes before fbt links the iterator to its list;
    /// the list is passed as an untyped pointer.
    /// </summary>
    internal static unsafe NativeLayouts.kb* InitializeIterator(NativeLayouts.kb* self, NativeLayouts.jz* node, NativeLayouts.ka* list)
    {
        *(long*)self = (long)node;
        fbt((NativeLayouts._Iterator_base0*)self, (void*)list);
        return self;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEqualConst(NativeLayouts.js* self, NativeLayouts.js* right)
    {
        return *(long*)self == *(long*)right;
    }

    /// <summary>
    /// Same order as InitializeIterator: the node pointer is stored first, then fbt links the
    /// iterator to the tree value.
    /// </summary>
    internal static unsafe NativeLayouts.kc* InitializeIteratorBase(NativeLayouts.kc* self, NativeLayouts.jx* node, NativeLayouts.jy* list)
    {
        *(long*)self = (long)node;
        fbt((NativeLayouts._Iterator_base0*)self, (void*)list);
        return self;
    }

    internal static unsafe NativeLayouts.jy* GetTreeVal(NativeLayouts.jt* self)
    {
        // The tree value starts at the tree's own address; ForwardTreeVal returns its argument
        // unchanged.
        return ForwardTreeVal((NativeLayouts.jy*)self);
    }

    internal static unsafe NativeLayouts.kd* GetTreeAllocator(NativeLayouts.jt* self)
    {
        return CastKfToKd((NativeLayouts.kf*)self);
    }

    /// <summary>
    /// The tag argument is unused. ghw is called on self first, the same call ReleaseUIntBuffer
    /// makes; SwapUIntAllocators only forwards its second argument, so the pointer exchange itself
    /// happens in fyx.
    /// </summary>
    internal static unsafe void SwapContainers(NativeLayouts.OpaqueBlock24K* self, NativeLayouts.OpaqueBlock24K* right, NativeLayouts._Equal_allocators tag)
    {
        ghw(self);
        SwapUIntAllocators(GetUIntAllocator(self), GetUIntAllocator(right));
        fyx((NativeLayouts.kg*)self, (NativeLayouts.kg*)right);
    }

    internal static unsafe NativeLayouts.OpaqueBlock112A* GetNodeValuePointer(NativeLayouts.jr* self)
    {
        // The value sits 32 bytes into each node, so a node at 0x1000 has its value at 0x1020;
        // with the 112-byte value this fills the 144 bytes that each node is allocated and freed
        // with.
        return (NativeLayouts.OpaqueBlock112A*)(*(long*)self + 32L);
    }

    internal static unsafe NativeLayouts.kd* CastKfToKd(NativeLayouts.kf* self)
    {
        return (NativeLayouts.kd*)self;
    }

    internal static unsafe AcDbObjectId* GetObjectIdAt(jj* self, int index)
    {
        // Each object id takes 8 bytes, so index 3 is 24 bytes past the data pointer read from
        // self; index is widened to long, so a negative index moves backward.
        return (AcDbObjectId*)(*(long*)self + index * 8L);
    }

    internal static unsafe jj* ResetHandleBuffer(jj* self)
    {
        // Calls gis with 0 and returns self so the call can be chained.
        gis(self, 0);
        return self;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqualIterator(NativeLayouts.bg* left, NativeLayouts.bg* right)
    {
        // Only negates frp, so its rule for equality decides the result.
        return !frp(left, right);
    }

    internal static unsafe NativeLayouts.ki* InsertValue(NativeLayouts.jn* self, NativeLayouts.ki* result, NativeLayouts.OpaqueBlock112B* value)
    {
        // The jn container is passed to gaj as a jv at the same address; gaj writes the resulting
        // position into result.
        gaj((NativeLayouts.jv*)self, result, ForwardRecord(value));
        return result;
    }

    internal static unsafe NativeLayouts.kj* ForwardByteAllocator(NativeLayouts.kj* arg)
    {
        return arg;
    }

    internal static unsafe byte* ExchangeBytePointer(byte** value, void** newValue)
    {
        // Keeps the old pointer, then copies the new pointer's 8 bytes over it, and returns the
        // old one so the caller takes it over.
        byte* old = (byte*)(*(long*)value);
        *(long*)value = *(long*)newValue;
        return old;
    }

    internal static unsafe NativeLayouts.kk* ConstructByteCompressedPair(NativeLayouts.kk* self, NativeLayouts._One_then_variadic_args_t tag, NativeLayouts.kj* allocator, byte** first, byte** last, byte** end)
    {
        // The allocator is forwarded and its result dropped, so no allocator is stored; fzz
        // receives the values of the first, last and end pointers, not their addresses.
        ForwardByteAllocatorArg(allocator);
        fzz((NativeLayouts.ko*)self, *(long*)ForwardBytePointerRef(first), *(long*)ForwardBytePointerRef(last), *(long*)ForwardBytePointerRef(end));
        return self;
    }

    internal static unsafe NativeLayouts.kk* ConstructByteCompressedPairEmpty(NativeLayouts.kk* self, NativeLayouts._Zero_then_variadic_args_t tag)
    {
        // InitByteAllocator returns self unchanged, so only fzz, called here without pointer
        // arguments, sets up the state.
        InitByteAllocator((NativeLayouts.kj*)self);
        fzz((NativeLayouts.ko*)self);
        return self;
    }

    internal static unsafe NativeLayouts.OpaqueBlock24K* ForwardUIntVector(NativeLayouts.OpaqueBlock24K* value)
    {
        return value;
    }

    internal static unsafe NativeLayouts.kl* ForwardUIntAllocator(NativeLayouts.kl* arg)
    {
        return arg;
    }

    internal static unsafe uint* ExchangeUIntPointer(uint** value, void** newValue)
    {
        // Same exchange as the byte version: the old uint pointer comes back and the slot takes
        // the new pointer's bytes.
        uint* old = (uint*)(*(long*)value);
        *(long*)value = *(long*)newValue;
        return old;
    }

    internal static unsafe NativeLayouts.km* ConstructUIntCompressedPair(NativeLayouts.km* self, NativeLayouts._One_then_variadic_args_t tag, NativeLayouts.kl* allocator, uint** first, uint** last, uint** end)
    {
        // The allocator is forwarded and dropped; gab receives the dereferenced first, last and
        // end pointers.
        ForwardUIntAllocatorArg(allocator);
        gab((NativeLayouts.kg*)self, *(long*)ForwardUIntPointerRef(first), *(long*)ForwardUIntPointerRef(last), *(long*)ForwardUIntPointerRef(end));
        return self;
    }

    internal static unsafe NativeLayouts.iq* ForwardIntAllocator(NativeLayouts.iq* arg)
    {
        return arg;
    }

    internal static unsafe int* ExchangeIntPointer(int** value, void** newValue)
    {
        // Returns the old int pointer after copying the new pointer's 8 bytes into the slot.
        int* old = (int*)(*(long*)value);
        *(long*)value = *(long*)newValue;
        return old;
    }

    internal static unsafe NativeLayouts.ir* ConstructIntCompressedPair(NativeLayouts.ir* self, NativeLayouts._One_then_variadic_args_t tag, NativeLayouts.iq* allocator, int** first, int** last, int** end)
    {
        // The allocator is forwarded and dropped; fvt receives the three dereferenced pointers.
        ForwardIntAllocatorArg(allocator);
        fvt((NativeLayouts.ip*)self, *(long*)ForwardIntPointerRef(first), *(long*)ForwardIntPointerRef(last), *(long*)ForwardIntPointerRef(end));
        return self;
    }

    internal static unsafe NativeLayouts.jy* ForwardTreeVal(NativeLayouts.jy* value)
    {
        return value;
    }

    internal static unsafe NativeLayouts.kn* ConstructTreeCompressedPair(NativeLayouts.kn* self, NativeLayouts._One_then_variadic_args_t tag, NativeLayouts.ke* comparer, NativeLayouts._Zero_then_variadic_args_t* args)
    {
        // The comparer is forwarded and not stored; fal turns args into the tag that
        // ConstructTreeValPair takes.
        ForwardComparer(comparer);
        ConstructTreeValPair((NativeLayouts.kf*)self, *fal(args));
        return self;
    }

    internal static unsafe void SwapUIntAllocators(NativeLayouts.kl* left, NativeLayouts.kl* right)
    {
        // Forwards right and nothing else: neither allocator is read or written.
        ForwardUIntAllocator(right);
    }

    internal static unsafe NativeLayouts.jy* GetTreeScaryVal(NativeLayouts.jt* self)
    {
        return ForwardTreeValArg((NativeLayouts.jy*)self);
    }

    internal static unsafe NativeLayouts.jx* AllocateEntries(NativeLayouts.kd* self, ulong count)
    {
        // The byte size comes from ComputeEntryAllocationSize, e.g. 3 entries give 120 bytes, and
        // fhj receives that size.
        return (NativeLayouts.jx*)fhj(ComputeEntryAllocationSize(count));
    }

    internal static unsafe NativeLayouts.kj* InitByteAllocator(NativeLayouts.kj* self)
    {
        return self;
    }

    internal static unsafe NativeLayouts.kf* ConstructTreeValPair(NativeLayouts.kf* self, NativeLayouts._Zero_then_variadic_args_t tag)
    {
        // InitEntryAllocator leaves self as it is, so gbb is the call that sets up the tree value
        // at the same address.
        InitEntryAllocator((NativeLayouts.kd*)self);
        gbb((NativeLayouts.jy*)self);
        return self;
    }

    internal static unsafe AcDbHandle* ForwardHandle(AcDbHandle* arg)
    {
        return arg;
    }

    internal static unsafe ulong* ForwardUInt64(ulong* arg)
    {
        return arg;
    }

    internal static unsafe ReferenceTemplateDefinition* ForwardTemplateDefinition(ReferenceTemplateDefinition* arg)
    {
        return arg;
    }

    internal static unsafe NativeLayouts.OpaqueBlock112B* ForwardRecord(NativeLayouts.OpaqueBlock112B* arg)
    {
        return arg;
    }

    internal static unsafe NativeLayouts.kj* ForwardByteAllocatorArg(NativeLayouts.kj* arg)
    {
        return arg;
    }

    internal static unsafe byte** ForwardBytePointerRef(byte** arg)
    {
        return arg;
    }

    internal static unsafe NativeLayouts.kl* ForwardUIntAllocatorArg(NativeLayouts.kl* arg)
    {
        return arg;
    }

    internal static unsafe uint** ForwardUIntPointerRef(uint** arg)
    {
        return arg;
    }

    internal static unsafe NativeLayouts.iq* ForwardIntAllocatorArg(NativeLayouts.iq* arg)
    {
        return arg;
    }

    internal static unsafe int** ForwardIntPointerRef(int** arg)
    {
        return arg;
    }

    internal static unsafe NativeLayouts.ke* ForwardComparer(NativeLayouts.ke* arg)
    {
        return arg;
    }

    internal static unsafe void AssignEntryPointerCopy(NativeLayouts.jx** target, NativeLayouts.jx** source)
    {
        *(long*)ConstructAt(8ul, VoidifyEntryPointer(AddressOfEntryPointer(target)), default) = *(long*)ForwardEntryPointerRef(source);
    }

    internal static unsafe NativeLayouts.jy* ForwardTreeValArg(NativeLayouts.jy* value)
    {
        return value;
    }

    internal static unsafe AcDbHandle* PassHandle(AcDbHandle* value)
    {
        return value;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool CompareHandles(NativeLayouts.ke* self, AcDbHandle* left, AcDbHandle* right)
    {
        // self is ignored; the order is IsHandleLess, an unsigned comparison of the 64-bit handle
        // values.
        return IsHandleLess(left, right);
    }

    internal static unsafe NativeLayouts.ke* GetTreeComparer(NativeLayouts.jt* self)
    {
        return CastKnToKe((NativeLayouts.kn*)self);
    }

    internal static unsafe void DeallocateEntries(NativeLayouts.kd* allocator, NativeLayouts.jx* ptr, ulong count)
    {
        // Frees count times 40 bytes, the same size ComputeEntryAllocationSize gives for the
        // allocation.
        fic((void*)ptr, count * 40ul);
    }

    internal static unsafe NativeLayouts.kd* InitEntryAllocator(NativeLayouts.kd* self)
    {
        return self;
    }

    internal static unsafe AcDbHandle* PassHandleValue(AcDbHandle* value)
    {
        return value;
    }

    internal static unsafe NativeLayouts.ke* CastKnToKe(NativeLayouts.kn* self)
    {
        return (NativeLayouts.ke*)self;
    }

    internal static unsafe NativeLayouts.kd* GetTreeEntryAllocator(NativeLayouts.jt* self)
    {
        return CastKfToKdAlt((NativeLayouts.kf*)self);
    }

    internal static unsafe ulong GetMaxAllocationCount(NativeLayouts.kd* allocator)
    {
        // Matches the bound in ComputeEntryAllocationSize: 461168601842738790 times 40 is
        // 18446744073709551600, which still fits under ulong.MaxValue.
        return 461168601842738790ul;
    }

    internal static unsafe void DeallocateEntries2(NativeLayouts.kd* self, NativeLayouts.jx* ptr, ulong count)
    {
        // Same computation as DeallocateEntries: 40 bytes per entry.
        fic((void*)ptr, count * 40ul);
    }

    internal static unsafe NativeLayouts.kd* CastKfToKdAlt(NativeLayouts.kf* self)
    {
        return (NativeLayouts.kd*)self;
    }

    internal static unsafe AcDbHandle* ForwardHandleArg(AcDbHandle* arg)
    {
        return arg;
    }

    internal static unsafe NativeLayouts.js* ForwardConstIterator(NativeLayouts.js* arg)
    {
        return arg;
    }

    internal static unsafe NativeLayouts.jx* ExchangeEntryPointer(NativeLayouts.jx** value, NativeLayouts.jx** newValue)
    {
        // Returns the old entry pointer after copying the new one's 8 bytes into the slot.
        NativeLayouts.jx* old = (NativeLayouts.jx*)(*(long*)value);
        *(long*)value = *(long*)newValue;
        return old;
    }

    internal static unsafe void DestroyEntryPointer(NativeLayouts.jx** target)
    {
    }

    internal static unsafe NativeLayouts.jx** AddressOfEntryPointer(NativeLayouts.jx** value)
    {
        return value;
    }

    internal static unsafe void* VoidifyEntryPointer(NativeLayouts.jx** it)
    {
        return (void*)it;
    }

    internal static unsafe NativeLayouts.jx** ForwardEntryPointerRef(NativeLayouts.jx** arg)
    {
        return arg;
    }

    internal static unsafe AcDbHandle* IdentityHandle(AcDbHandle* value)
    {
        return value;
    }

    internal static unsafe void DestroyHandle(NativeLayouts.kd* allocator, AcDbHandle* ptr)
    {
    }

    internal static unsafe NativeLayouts.jx* ExchangeEntryPointerVoid(NativeLayouts.jx** value, void** newValue)
    {
        // Same exchange as ExchangeEntryPointer, but the new value comes in as a void pointer.
        NativeLayouts.jx* old = (NativeLayouts.jx*)(*(long*)value);
        *(long*)value = *(long*)newValue;
        return old;
    }

    internal static unsafe ulong* GetUInt64Pointer(NativeLayouts.OpaqueBlock112B* value)
    {
        // Reads the start of the record as a ulong, i.e. its first 8 bytes.
        return (ulong*)value;
    }

    internal static unsafe NativeLayouts.ky* GetListNodeAllocator(NativeLayouts.jv* self)
    {
        return CastKzToKy((NativeLayouts.kz*)self);
    }

    internal static unsafe ulong GetMaxNodeCount(NativeLayouts.ky* allocator)
    {
        // Matches ComputeNodeAllocationSize: 128102389400760775 times 144 is 18446744073709551600,
        // under ulong.MaxValue.
        return 128102389400760775ul;
    }

    internal static unsafe void DeallocateNodes(NativeLayouts.ky* self, NativeLayouts.jz* ptr, ulong count)
    {
        // Frees count times 144 bytes, the same node size used when allocating.
        fic((void*)ptr, count * 144ul);
    }

    internal static unsafe NativeLayouts.ky* CastKzToKy(NativeLayouts.kz* self)
    {
        return (NativeLayouts.ky*)self;
    }

    internal static unsafe NativeLayouts.jx** ForwardEntryPointerArg(NativeLayouts.jx** arg)
    {
        return arg;
    }

    internal static unsafe void AssignEntryPointer(NativeLayouts.jx** target, NativeLayouts.jx** source)
    {
        *(long*)ConstructAt(8ul, VoidifyEntryPointer(AddressOfEntryPointer(target)), default) = *(long*)ForwardEntryPointerArg(source);
    }

    internal static unsafe NativeLayouts.jx** ForwardEntryPointerArg2(NativeLayouts.jx** arg)
    {
        return arg;
    }

    internal static unsafe NativeLayouts.jp* ForwardListIterator(NativeLayouts.jp* arg)
    {
        return arg;
    }

    internal static unsafe NativeLayouts.jz* ExchangeNodePointer(NativeLayouts.jz** value, void** newValue)
    {
        NativeLayouts.jz* old = (NativeLayouts.jz*)(*(long*)value);
        *(long*)value = *(long*)newValue;
        return old;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsLessThanPointer(NativeLayouts.lb* self, ulong* left, ulong* right)
    {
        // Both 8-byte values are compared as unsigned, so a stored -1 reads as ulong.MaxValue and
        // sorts last; self is ignored.
        return (ulong)(*(long*)left) < (ulong)(*(long*)right);
    }

    internal static unsafe NativeLayouts.ka* GetListVal(NativeLayouts.jv* self)
    {
        return ForwardListRecord((NativeLayouts.ka*)self);
    }

    internal static unsafe NativeLayouts.lb* GetListLess(NativeLayouts.jv* self)
    {
        return CastLcToLb((NativeLayouts.lc*)self);
    }

    internal static unsafe NativeLayouts.lb* CastLcToLb(NativeLayouts.lc* self)
    {
        return (NativeLayouts.lb*)self;
    }

    internal static unsafe NativeLayouts.jz* AllocateNodes(NativeLayouts.ky* self, ulong count)
    {
        // The byte size comes from ComputeNodeAllocationSize, e.g. 2 nodes give 288 bytes.
        return (NativeLayouts.jz*)fhj(ComputeNodeAllocationSize(count));
    }

    internal static unsafe void* VoidifyHandle(AcDbHandle* it)
    {
        return (void*)it;
    }

    internal static unsafe ulong* GetNodeValueAsUInt64(NativeLayouts.OpaqueBlock112A* value)
    {
        return (ulong*)value;
    }

    internal static unsafe NativeLayouts.jz** ForwardNodePointerRef(NativeLayouts.jz** arg)
    {
        return arg;
    }

    internal static unsafe void ConstructNode(NativeLayouts.ky* allocator, NativeLayouts.OpaqueBlock112A* ptr, NativeLayouts.OpaqueBlock112B* value)
    {
        // ConstructAt marks out 112 bytes at ptr for the value, and gdw then fills that space from
        // the source record; the allocator is not used.
        gdw((NativeLayouts.OpaqueBlock112A*)ConstructAt(112ul, VoidifyNodeValue(ptr), default), ForwardRecord(value));
    }

    internal static unsafe void AssignNodePointer(NativeLayouts.jz** target, NativeLayouts.jz** source)
    {
        *(long*)ConstructAt(8ul, VoidifyNodePointer(AddressOfNodePointer(target)), default) = *(long*)ForwardNodePointerRef(source);
    }

    internal static unsafe NativeLayouts.jz** ForwardNodePointerArg(NativeLayouts.jz** arg)
    {
        return arg;
    }

    internal static unsafe NativeLayouts.ka* ForwardListRecord(NativeLayouts.ka* value)
    {
        return value;
    }

    internal static ulong ComputeNodeAllocationSize(ulong count)
    {
        // The limit keeps count times 144 within 64 bits; fht is called for any larger count.
        if (count > 128102389400760775ul)
        {
            fht();
        }
        // For example, 3 nodes need 432 bytes.
        return count * 144ul;
    }

    internal static unsafe void* VoidifyNodeValue(NativeLayouts.OpaqueBlock112A* it)
    {
        return (void*)it;
    }

    internal static unsafe NativeLayouts.jz** AddressOfNodePointer(NativeLayouts.jz** value)
    {
        return value;
    }

    internal static unsafe void* VoidifyNodePointer(NativeLayouts.jz** it)
    {
        return (void*)it;
    }

    internal static unsafe ReferenceTemplateDefinition* ForwardTemplateDefinitionArg(ReferenceTemplateDefinition* arg)
    {
        return arg;
    }

    internal static unsafe ulong* ForwardUInt64Arg(ulong* arg)
    {
        return arg;
    }

    internal static unsafe void DestroyNode(NativeLayouts.ky* allocator, NativeLayouts.OpaqueBlock112A* ptr)
    {
        // jda is called on the node's value with 0u; the allocator is not used.
        jda(ptr, 0u);
    }

    internal static unsafe void DestroyNodePointer(NativeLayouts.jz** target)
    {
    }

    internal static unsafe NativeLayouts.ky* CastKzToKyAlt(NativeLayouts.kz* self)
    {
        return (NativeLayouts.ky*)self;
    }

    internal static unsafe NativeLayouts.ky* GetListAllocator(NativeLayouts.jv* self)
    {
        return CastKzToKyAlt((NativeLayouts.kz*)self);
    }

    internal static unsafe ulong GetHandleValue(AcDbHandle* self)
    {
        // The handle's 8 bytes are read as a signed long and then reinterpreted as unsigned.
        return (ulong)(*(long*)self);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsHandleLess(AcDbHandle* self, AcDbHandle* other)
    {
        // Unsigned comparison: a handle whose top bit is set is greater than every handle without
        // it.
        return GetHandleValue(self) < GetHandleValue(other);
    }

    internal static ulong ComputeEntryAllocationSize(ulong count)
    {
        // Keeps count times 40 within 64 bits; fht is called for a larger count.
        if (count > 461168601842738790ul)
        {
            fht();
        }
        return count * 40ul;
    }

    internal static unsafe void CopyObjectIds(AcDbObjectId* pDest, int nBufLen, AcDbObjectId* pSource, int nCount)
    {
        // ValidateCopyRange runs before the count check, so it sees every call, including a count
        // of zero.
        ValidateCopyRange(false, pDest, nBufLen, pSource, nCount);
        if (nCount > 0)
        {
            // Both lengths are turned into bytes at 8 bytes per id, e.g. a buffer of 4 and a count
            // of 3 give 32 and 24 bytes.
            SafeCopyMemory((void*)pDest, (ulong)nBufLen * 8ul, (void*)pSource, (ulong)nCount * 8ul);
        }
    }

    internal static unsafe NativeLayouts.OpaqueBlock112A* IdentityNodeValue(NativeLayouts.OpaqueBlock112A* value)
    {
        return value;
    }

    internal static unsafe NativeLayouts.ka* IdentityListRecord(NativeLayouts.ka* value)
    {
        return value;
    }

    internal static unsafe NativeLayouts.ka* GetListRecord(NativeLayouts.jv* self)
    {
        return IdentityListRecord((NativeLayouts.ka*)self);
    }

    internal static unsafe uint GetUInt32Field(DwgRWFiler* filer, int index)
    {
        // gie looks up the field by the type name "UInt32" and index.
        object value = gie(filer, "UInt32", index);
        if (value != null)
        {
            // Convert.ToUInt32 converts boxed numbers and other convertible values; out-of-range
            // or unconvertible values throw.
            return Convert.ToUInt32(value);
        }
        // A missing value comes back as uint.MaxValue, so that value cannot be told apart from a
        // field that really holds it.
        return uint.MaxValue;
    }

    internal static unsafe Acad.ErrorStatus OpenBlockTableRecord(AcDbBlockTableIterator* self, AcDbBlockTableRecord** pRecord, AcDb.OpenMode openMode, [MarshalAs(UnmanagedType.U1)] bool openErasedRec)
    {
        // The block table iterator is passed as a symbol table iterator at the same address.
        return gem((AcDbSymbolTableIterator*)self, pRecord, openMode, openErasedRec);
    }

    internal static unsafe Acad.ErrorStatus OpenBlockTable(AcDbDatabase* self, AcDbBlockTable** pTable, AcDb.OpenMode mode)
    {
        // Forwards to jdc, which fills pTable and returns its status.
        return jdc(self, pTable, mode);
    }

    internal static unsafe AcDbHandle.ju* ClearHandle(AcDbHandle.ju* self)
    {
        *(long*)self = 0L;
        return self;
    }

    internal static unsafe void StoreHandleValue(AcDbHandle* self, ulong value)
    {
        *(long*)self = (long)value;
    }

    internal static unsafe AcDbHandle* SetHandleValue(AcDbHandle* self, ulong value)
    {
        // Zeroes the handle and then overwrites the same 8 bytes with value, so the result is
        // always value.
        ClearHandle((AcDbHandle.ju*)self);
        StoreHandleValue(self, value);
        return self;
    }

    internal static unsafe Acad.ErrorStatus OpenDictionaryEntry(AcDbDictionaryIterator* self, AcDbObject** pObject, AcDb.OpenMode mode)
    {
        // Forwards to ges, which fills pObject according to mode.
        return ges(self, pObject, mode);
    }

    internal static unsafe void OrphanUIntRange(NativeLayouts.OpaqueBlock24K* self, uint* first, uint* last)
    {
    }

    internal static unsafe ulong GetMaxUIntCount(NativeLayouts.kl* allocator)
    {
        // 4611686018427387903 times 4 is 18446744073709551612, so the largest uint count still
        // fits in a 64-bit byte size.
        return 4611686018427387903ul;
    }

    internal static unsafe NativeLayouts.kl* CastKmToKl(NativeLayouts.km* self)
    {
        return (NativeLayouts.kl*)self;
    }

    internal static unsafe NativeLayouts.kl* GetUIntAllocatorOf(NativeLayouts.OpaqueBlock24K* self)
    {
        return CastKmToKl((NativeLayouts.km*)self);
    }

    internal static unsafe ulong CalculateUIntGrowth(NativeLayouts.OpaqueBlock24K* self, ulong newSize)
    {
        ulong oldCapacity = gfa(self);
        ulong maxSize = gfe(self);
        // Written as a subtraction so that the old + old/2 below is never computed when it could
        // pass maxSize; in that case maxSize is returned.
        if (oldCapacity > maxSize - oldCapacity / 2ul)
        {
            return maxSize;
        }
        // Grows by half again: a capacity of 10 gives 15; a request for 20 returns 20, while a
        // request for 12 returns 15.
        ulong geometric = oldCapacity + oldCapacity / 2ul;
        if (geometric < newSize)
        {
            return newSize;
        }
        return geometric;
    }

    internal static unsafe uint* AllocateUInts(NativeLayouts.kl* self, ulong count)
    {
        // fux gives the byte size and fhj allocates it.
        return (uint*)fhj(fux(count));
    }

    internal static unsafe void ConstructUInt(NativeLayouts.kl* allocator, uint* ptr, uint* value)
    {
        *(int*)ConstructAt(4ul, VoidifyUInt(ptr), default) = *(int*)ForwardUIntValue(value);
    }

    internal static unsafe void MoveUIntRange(NativeLayouts.OpaqueBlock24K* self, uint* first, uint* last, uint* dest, NativeLayouts.ao tag)
    {
        // The tag is unused, and gfv is the same call CopyUIntRange makes, so a move here copies
        // the elements.
        gfv(first, last, dest, GetUIntAllocator(self));
    }

    internal static unsafe uint* DereferenceUIntIterator(uint** it)
    {
        return (uint*)(*(long*)it);
    }

    internal static unsafe uint* DereferenceUIntPointer(uint** value)
    {
        return (uint*)(*(long*)value);
    }

    internal static unsafe void* VoidifyUInt(uint* it)
    {
        return (void*)it;
    }

    internal static unsafe void ConstructUIntCopy(NativeLayouts.kl* allocator, uint* ptr, uint* value)
    {
        *(int*)ConstructAt(4ul, VoidifyUInt(ptr), default) = *(int*)ForwardUIntArg(value);
    }

    internal static unsafe uint* ForwardUIntArg(uint* arg)
    {
        return arg;
    }

    internal static unsafe uint* IdentityUIntPointer(uint* ptr)
    {
        return ptr;
    }

    internal static unsafe uint* ForwardUIntArg2(uint* arg)
    {
        return arg;
    }

    internal static unsafe uint* CopyUIntRange(NativeLayouts.OpaqueBlock24K* self, uint* first, uint* last, uint* dest)
    {
        // Returns what gfv returns, which callers use as the position after the last element
        // written.
        return gfv(first, last, dest, GetUIntAllocator(self));
    }

    internal static unsafe uint* ForwardUIntValue(uint* arg)
    {
        return arg;
    }

    internal static unsafe void PushBackUInt(NativeLayouts.OpaqueBlock24K* self, uint* value)
    {
        // gga appends the value pointed to by value.
        gga(self, value);
    }

    internal static unsafe NativeLayouts.kl* InitUIntAllocator(NativeLayouts.kl* self)
    {
        return self;
    }

    internal static unsafe NativeLayouts.km* ConstructUIntCompressedPairEmpty(NativeLayouts.km* self, NativeLayouts._Zero_then_variadic_args_t tag)
    {
        // InitUIntAllocator returns self unchanged; gab, called without pointer arguments, sets up
        // the empty buffer.
        InitUIntAllocator((NativeLayouts.kl*)self);
        gab((NativeLayouts.kg*)self);
        return self;
    }

    internal static unsafe void ConstructInt(NativeLayouts.iq* allocator, int* ptr, int* value)
    {
        *(int*)ConstructAt(4ul, fvf(ptr), default) = *ForwardIntValue(value);
    }

    internal static unsafe int* ForwardIntValue(int* arg)
    {
        return arg;
    }

    internal static unsafe void PushBackInt(NativeLayouts.OpaqueBlock24G* self, int* value)
    {
        // ggi appends the pointed-to int.
        ggi(self, value);
    }

    internal static unsafe void OrphanByteRange(NativeLayouts.OpaqueBlock24J* self, byte* first, byte* last)
    {
    }

    internal static unsafe ulong GetMaxByteCount(NativeLayouts.kj* allocator)
    {
        // With 1-byte elements the byte size is the count itself, so no count can overflow.
        return ulong.MaxValue;
    }

    internal static unsafe NativeLayouts.kj* CastKkToKj(NativeLayouts.kk* self)
    {
        return (NativeLayouts.kj*)self;
    }

    internal static unsafe NativeLayouts.kj* GetByteAllocatorOf(NativeLayouts.OpaqueBlock24J* self)
    {
        return CastKkToKj((NativeLayouts.kk*)self);
    }

    internal static unsafe ulong CalculateByteGrowth(NativeLayouts.OpaqueBlock24J* self, ulong newSize)
    {
        ulong oldCapacity = ggm(self);
        ulong maxSize = ggq(self);
        // Same overflow guard as CalculateUIntGrowth, here using ggm for capacity and ggq for the
        // limit.
        if (oldCapacity > maxSize - oldCapacity / 2ul)
        {
            return maxSize;
        }
        // A capacity of 0 gives a geometric size of 0, so any nonzero request returns the
        // requested size.
        ulong geometric = oldCapacity + oldCapacity / 2ul;
        if (geometric < newSize)
        {
            return newSize;
        }
        return geometric;
    }

    internal static unsafe byte* AllocateBytes(NativeLayouts.kj* self, ulong count)
    {
        // fax gives the byte size for fhj.
        return (byte*)fhj(fax(count));
    }

    internal static unsafe void ConstructByte(NativeLayouts.kj* allocator, byte* ptr, byte* value)
    {
        *(byte*)ConstructAt(1ul, VoidifyByte(ptr), default) = *ForwardByteValue(value);
    }

    internal static unsafe void MoveByteRange(NativeLayouts.OpaqueBlock24J* self, byte* first, byte* last, byte* dest, NativeLayouts.ao tag)
    {
        // The tag is unused, and ghh is the same call CopyByteRange makes.
        ghh(first, last, dest, GetByteAllocator(self));
    }

    internal static unsafe byte* DereferenceByteIterator(byte** it)
    {
        return (byte*)(*(long*)it);
    }

    internal static unsafe byte* DereferenceBytePointer(byte** value)
    {
        return (byte*)(*(long*)value);
    }

    internal static unsafe void* VoidifyByte(byte* it)
    {
        return (void*)it;
    }

    internal static unsafe void ConstructByteCopy(NativeLayouts.kj* allocator, byte* ptr, byte* value)
    {
        *(byte*)ConstructAt(1ul, VoidifyByte(ptr), default) = *ForwardByteArg(value);
    }

    internal static unsafe byte* ForwardByteArg(byte* arg)
    {
        return arg;
    }

    internal static unsafe byte* IdentityBytePointer(byte* ptr)
    {
        return ptr;
    }

    internal static unsafe byte* ForwardByteArg2(byte* arg)
    {
        return arg;
    }

    internal static unsafe byte* CopyByteRange(NativeLayouts.OpaqueBlock24J* self, byte* first, byte* last, byte* dest)
    {
        // Returns ghh's result, the position after the last byte written.
        return ghh(first, last, dest, GetByteAllocator(self));
    }

    internal static unsafe void DestroyByteRange(byte* first, byte* last, NativeLayouts.kj* allocator)
    {
    }

    internal static unsafe void DestroyBytes(NativeLayouts.OpaqueBlock24J* self, byte* first, byte* last)
    {
        // Forwards to the empty DestroyByteRange, so no bytes are touched.
        DestroyByteRange(first, last, GetByteAllocator(self));
    }

    internal static unsafe void DeallocateBytes(NativeLayouts.kj* self, byte* ptr, ulong count)
    {
        // Bytes are 1 byte each, so count is passed straight on as the size.
        fic((void*)ptr, count);
    }

    internal static unsafe NativeLayouts.kj* CastKkToKjAlt(NativeLayouts.kk* self)
    {
        return (NativeLayouts.kj*)self;
    }

    internal static unsafe NativeLayouts.kj* GetByteAllocator(NativeLayouts.OpaqueBlock24J* self)
    {
        return CastKkToKjAlt((NativeLayouts.kk*)self);
    }

    internal static unsafe byte* ForwardByteValue(byte* arg)
    {
        return arg;
    }

    internal static unsafe void PushBackByte(NativeLayouts.OpaqueBlock24J* self, byte* value)
    {
        // ghp appends the pointed-to byte.
        ghp(self, value);
    }

    internal static unsafe void DestroyUIntRange(uint* first, uint* last, NativeLayouts.kl* allocator)
    {
    }

    internal static unsafe void DestroyUInts(NativeLayouts.OpaqueBlock24K* self, uint* first, uint* last)
    {
        // Forwards to the empty DestroyUIntRange.
        DestroyUIntRange(first, last, GetUIntAllocator(self));
    }

    internal static unsafe void DeallocateUInts(NativeLayouts.kl* self, uint* ptr, ulong count)
    {
        // Converts to bytes at 4 per uint, e.g. 8 uints give 32 bytes.
        fic((void*)ptr, count * 4ul);
    }

    internal static unsafe NativeLayouts.kl* CastKmToKlAlt(NativeLayouts.km* self)
    {
        return (NativeLayouts.kl*)self;
    }

    internal static unsafe NativeLayouts.kl* GetUIntAllocator(NativeLayouts.OpaqueBlock24K* self)
    {
        return CastKmToKlAlt((NativeLayouts.km*)self);
    }

    internal static unsafe void ReleaseUIntBuffer(NativeLayouts.OpaqueBlock24K* self)
    {
        // ghw is the same call SwapContainers makes on self before it swaps.
        ghw(self);
    }

    internal static unsafe void SetStringField(DwgRWFiler* filer, int index, string value)
    {
        // Writes value under the type name "String" at index through gia.
        gia(filer, "String", index, value);
    }

    [System.Security.SecuritySafeCritical]
    internal static unsafe List<DwgField> GetFieldList(jw* self)
    {
        // Decodes the stored 64-bit value back into a GCHandle in the same way as FreeGCHandle.
        IntPtr pointer = new IntPtr(*(long*)self);
        GCHandle handle = (GCHandle)pointer;
        // The cast throws if the target is some other type, and yields null if the target is null.
        return (List<DwgField>)handle.Target;
    }

    internal static unsafe string GetStringField(DwgRWFiler* filer, int index)
    {
        // The cast below throws if gie returns something other than a string.
        object value = gie(filer, "String", index);
        if (value != null)
        {
            return (string)value;
        }
        // A missing field gives an empty string instead of null.
        return string.Empty;
    }

    internal static unsafe uint GetHandleLow(AcDbHandle* self)
    {
        // Reads only the first 4 bytes, which on a little-endian machine are the low half of the
        // 64-bit handle.
        return (uint)(*(int*)self);
    }

    internal static unsafe ulong* GetUInt64ElementAt(NativeLayouts.OpaqueBlock24I* self, ulong pos)
    {
        NativeLayouts.ls* data = (NativeLayouts.ls*)self;
        // 8-byte stride: pos 2 lands 16 bytes past the data pointer; there is no bounds check.
        return (ulong*)(*(long*)data + (long)(pos * 8ul));
    }

    internal static unsafe Acad.ErrorStatus acdbOpenObject(AcDbObject** pObj, AcDbObjectId id, AcDb.OpenMode mode, [MarshalAs(UnmanagedType.U1)] bool openErased)
    {
        // Calls the five-argument overload with 0L as the last argument.
        return acdbOpenObject(pObj, id, mode, openErased, 0L);
    }

    internal static unsafe Acad.ErrorStatus OpenDictionaryObject(AcDbDictionary* self, char* entryName, AcDbObject** entryObj, AcDb.OpenMode mode)
    {
        // Forwards the entry name, the output slot and the mode to gim.
        return gim(self, entryName, entryObj, mode);
    }

    internal static unsafe DataType* GetDataTypeAt(NativeLayouts.OpaqueBlock24F* self, ulong pos)
    {
        // 4-byte stride, so each DataType takes 4 bytes: pos 5 gives base + 20.
        NativeLayouts.lo* data = (NativeLayouts.lo*)self;
        return (DataType*)(*(long*)data + (long)(pos * 4ul));
    }
}
