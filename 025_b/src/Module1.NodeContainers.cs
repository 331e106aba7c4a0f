/*
 * Works on native memory through raw pointers. Most helpers read or write the first 64-bit word of
 * a structure, reinterpret one pointer type as another, or return their argument. The sizing
 * helpers turn an element count into a byte count by a fixed element size before AllocateBytes or
 * DeallocateBytes. Others wrap native calls: registry and handle closing, AutoCAD string and
 * keyword prompts with fixed buffer lengths, memchr, strncpy_s and checked AcRxObject casts; a
 * setter and getter keep the localDstOpening flag. Most dereference their pointer arguments
 * without a null check, so callers must pass live structures of the expected layout.
 */
using System.Runtime.InteropServices;

internal unsafe partial class Module1
{
    /// <summary>
    /// Negates AreEqual: two node pointers differ exactly when the 64-bit addresses stored at their
    /// start differ. The I1 marshalling returns the bool as one byte to native callers.
    /// </summary>
    [return: MarshalAs(UnmanagedType.I1)]
    internal static unsafe bool IsNotEqual(std.NodePointer* h, std.NodePointer* _Right)
    {
        return !AreEqual(h, _Right);
    }

    /// <summary>
    /// Returns GetKeyPointer's result for the registry handle as is; ReleaseHandle below closes the
    /// same handle through CloseRegistryHandle.
    /// </summary>
    internal static unsafe HKEY__** GetHandlePointer(Bentley.ProjectWise.Utils.RegistryHandle* h)
    {
        HKEY__** __ret = GetKeyPointer(h);
        return __ret;
    }

    internal static unsafe void ReleaseHandle(Bentley.ProjectWise.Utils.RegistryHandle* h)
    {
        CloseRegistryHandle(h);
    }

    /// <summary>
    /// GetIteratorBase and GetContainerProxy both only reinterpret h, so FreeIteratorProxy receives
    /// the same address viewed as the iterator base and as the allocator.
    /// </summary>
    internal static unsafe void FreeContainer(std.ContainerHandle* h)
    {
        std.NativeBlock16Part064* __ret = GetIteratorBase(h);
        FreeIteratorProxy(__ret, GetContainerProxy(h));
    }

    /// <summary>
    /// Same shape as FreeContainer: GetContainerBase and GetSlotBase both return h under another
    /// type, and FreeSlotProxy gets both views of it.
    /// </summary>
    internal static unsafe void FreeContainerProxy(std.ProxyHandle* h)
    {
        std.NativeBlock16Part055* __ret = GetContainerBase(h);
        FreeSlotProxy(__ret, GetSlotBase(h));
    }

    /// <summary>
    /// The position handed to AssignValueAt is the first 64-bit word of the list itself, read at
    /// call time.
    /// </summary>
    internal static unsafe void AssignFirstValue(std.ListHandle* h, std.BucketRecord* _Val)
    {
        AssignValueAt(h, *(long*)h, _Val);
    }

    /// <summary>
    /// Fills the caller's iterator buffer __ret from the list's first 64-bit word and the list
    /// address (ForwardNode returns it unchanged). It returns that same buffer, so the caller owns
    /// the storage.
    /// </summary>
    internal static unsafe std.ListIterator* InitializeRange(std.ListHandle* h, std.ListIterator* __ret)
    {
        InitializeListIterator(__ret, *(long*)h, ForwardNode((std.ListNode*)h));
        return __ret;
    }

    /// <summary>
    /// GetTree and GetTable both reinterpret h, so DestroyTree receives one address as a tree and
    /// as its node allocator.
    /// </summary>
    internal static unsafe void DestroyList(std.ListBase2* h)
    {
        std.NativeBlock16Part053* __ret = GetTree(h);
        DestroyTree(__ret, GetTable(h));
    }

    /// <summary>
    /// Compares only the stored 64-bit addresses, not what they point to, so two pointers to equal
    /// but separate nodes are unequal.
    /// </summary>
    [return: MarshalAs(UnmanagedType.I1)]
    internal static unsafe bool AreEqual(std.NodePointer* h, std.NodePointer* _Right)
    {
        return *(long*)h == *(long*)_Right;
    }

    /// <summary>
    /// The value sits 16 bytes past the node address held in the first word: a node pointer holding
    /// 0x1000 yields 0x1010.
    /// </summary>
    internal static unsafe std.BucketRecord* GetValuePointer(std.NodePointer* h)
    {
        std.BucketRecord* __ret = (std.BucketRecord*)(*(long*)h + 16);
        return __ret;
    }

    /// <summary>
    /// Stores the node address in the iterator's first word before AdoptIterator ties the iterator
    /// to _Plist. The same pointer h is returned for chaining.
    /// </summary>
    internal static unsafe std.BucketIterator* InitializeIterator(std.BucketIterator* h, std.BucketSlot* _Pnode, std.ListNode* _Plist)
    {
        *(long*)h= (long)_Pnode;
        AdoptIterator((std._Iterator_base0*)h, (void*)_Plist);
        return h;
    }

    internal static unsafe void ClearNode(std.ListNode* h, std.BucketSlot* _Ptr)
    {
    }

    internal static unsafe std.ListNode* ForwardNode(std.ListNode* _Val)
    {
        std.ListNode* __ret = _Val;
        return __ret;
    }

    /// <summary>
    /// Only the pair at h is initialised, in place, through InitializeContainerBase with the tag
    /// copied from __unnamed003. _Val1 is passed to AsSetHandle, and nothing from it is stored
    /// here.
    /// </summary>
    internal static unsafe std.ContainerPair* EmplaceSingleElement(std.ContainerPair* h, std._One_then_variadic_args_t __unnamed000, std.SetHandle* _Val1, std._Zero_then_variadic_args_t* __unnamed003)
    {
        AsSetHandle(_Val1);
        InitializeContainerBase((std.ContainerProxy*)h, *ForwardZeroArgs(__unnamed003));
        return h;
    }

    /// <summary>
    /// Same shape as EmplaceSingleElement: _Val1 only goes through ForwardValue, and
    /// InitializeProxy sets up the slot pair at h.
    /// </summary>
    internal static unsafe std.SlotPair* EmplaceSingleValue(std.SlotPair* h, std._One_then_variadic_args_t __unnamed000, std.SlotValue* _Val1, std._Zero_then_variadic_args_t* __unnamed003)
    {
        ForwardValue(_Val1);
        InitializeProxy((std.SlotProxy*)h, *ForwardZeroArgs(__unnamed003));
        return h;
    }

    /// <summary>
    /// Same shape again, ending in InitializeTable, which sets up the node allocator view and then
    /// the tree base at h.
    /// </summary>
    internal static unsafe std.TablePair* EmplaceSingleItem(std.TablePair* h, std._One_then_variadic_args_t __unnamed000, std.SetHandle* _Val1, std._Zero_then_variadic_args_t* __unnamed003)
    {
        AsSetHandle(_Val1);
        InitializeTable((std.TableAllocator*)h, *ForwardZeroArgs(__unnamed003));
        return h;
    }

    /// <summary>
    /// Two reinterpretations in a row, list handle to NodeHead to NodeBase; the returned pointer
    /// has the same address as h.
    /// </summary>
    internal static unsafe std.NodeBase* CastToNode(std.ListHandle* h)
    {
        std.NodeBase* __ret = CastToNodeBase((std.NodeHead*)h);
        return __ret;
    }

    /// <summary>
    /// Returns a fixed ceiling that does not depend on its argument; GetMaxNodeAllocCount below
    /// does the same with another value.
    /// </summary>
    internal static unsafe ulong GetMaxNodeCount(std.NodeBase* _0)
    {
        ulong __ret = 384307168202282325;
        return __ret;
    }

    internal static unsafe std.NodeBase* CastToNodeBase(std.NodeHead* h)
    {
        std.NodeBase* __ret = (std.NodeBase*)h;
        return __ret;
    }

    /// <summary>
    /// The byte size passed to DeallocateBytes is _Count times 48, so releasing 4 elements frees
    /// 192 bytes.
    /// </summary>
    internal static unsafe void DeallocateNodes(std.NodeBase* __unnamed000, std.BucketSlot* _Ptr, ulong _Count)
    {
        DeallocateBytes((void*)_Ptr, _Count * 48);
    }

    /// <summary>
    /// Initialises in place at h. GetIteratorAllocator returns its argument, then
    /// InitializeIteratorBase sets up the same address as an iterator base.
    /// </summary>
    internal static unsafe std.ContainerProxy* InitializeContainerBase(std.ContainerProxy* h, std._Zero_then_variadic_args_t __unnamed001)
    {
        GetIteratorAllocator((std.IteratorAllocator*)h);
        InitializeIteratorBase((std.NativeBlock16Part064*)h);
        return h;
    }

    /// <summary>
    /// Same two steps for a slot proxy: allocator view first, then InitializeSlotBase on the same
    /// address.
    /// </summary>
    internal static unsafe std.SlotProxy* InitializeProxy(std.SlotProxy* h, std._Zero_then_variadic_args_t __unnamed001)
    {
        GetSlotAllocator((std.SlotAllocator*)h);
        InitializeSlotBase((std.NativeBlock16Part055*)h);
        return h;
    }

    internal static unsafe std.TableAllocator* InitializeTable(std.TableAllocator* h, std._Zero_then_variadic_args_t __unnamed001)
    {
        GetNodeAllocator((std.NodeAllocator*)h);
        InitializeTreeBase((std.NativeBlock16Part053*)h);
        return h;
    }

    internal static unsafe std.SlotValue* ForwardValue(std.SlotValue* _Arg)
    {
        std.SlotValue* __ret = _Arg;
        return __ret;
    }

    /// <summary>
    /// Writes the 64-bit value stored at _0 into the 8-byte slot whose address PlaceNew returns for
    /// _Obj. ForwardIteratorSlot, ToVoidIterator and ForwardIteratorPointer all pass their pointer
    /// through unchanged.
    /// </summary>
    internal static unsafe void AssignIteratorPointer(std.IteratorBlock** _Obj, std.IteratorBlock** _0)
    {
        *(long*)(PlaceNew(8ul, ToVoidIterator(ForwardIteratorSlot(_Obj))))= *(long*)ForwardIteratorPointer(_0);
    }

    /// <summary>
    /// Same copy as AssignIteratorPointer for block slots; the three pass-through helpers are the
    /// block variants.
    /// </summary>
    internal static unsafe void AssignBlockPointer(std.BlockSlot** _Obj, std.BlockSlot** _0)
    {
        *(long*)(PlaceNew(8ul, ToVoidBlock(ForwardBlockSlot(_Obj))))= *(long*)ForwardBlockPointer(_0);
    }

    internal static unsafe void AssignNodePointer(std.NodeSlot** _Obj, std.NodeSlot** _0)
    {
        *(long*)(PlaceNew(8ul, ToVoidPointer(ForwardNodeSlot(_Obj))))= *(long*)ForwardNodePointer(_0);
    }

    /// <summary>
    /// Same copy for bucket slots; AssignBucketFromPointer later in the class does the same through
    /// ForwardBucketRef.
    /// </summary>
    internal static unsafe void AssignBucketPointer(std.BucketSlot** _Obj, std.BucketSlot** _0)
    {
        *(long*)(PlaceNew(8ul, ToVoidBucket(ForwardBucketSlot(_Obj))))= *(long*)ForwardBucketPointer(_0);
    }

    /// <summary>
    /// Frees _Count elements of 72 bytes each, so 3 elements release 216 bytes.
    /// </summary>
    internal static unsafe void DeallocateElements(std.IteratorAllocator* _Al, std.IteratorBlock* _Ptr, ulong _Count)
    {
        DeallocateBytes((void*)_Ptr, _Count * 72);
    }

    internal static unsafe std.IteratorAllocator* GetIteratorAllocator(std.IteratorAllocator* h)
    {
        return h;
    }

    /// <summary>
    /// Uses 80 bytes per element, the same size ComputeSlotBytes uses when AllocateSlots obtains
    /// the block: a block of 5 slots is 400 bytes both ways.
    /// </summary>
    internal static unsafe void DeallocateSlots(std.SlotAllocator* _Al, std.BlockSlot* _Ptr, ulong _Count)
    {
        DeallocateBytes((void*)_Ptr, _Count * 80);
    }

    internal static unsafe std.SlotAllocator* GetSlotAllocator(std.SlotAllocator* h)
    {
        return h;
    }

    internal static unsafe std.NodeAllocator* GetNodeAllocator(std.NodeAllocator* h)
    {
        return h;
    }

    /// <summary>
    /// Swap with ordinary memory accesses: the old pointer is read, the new one written, the old
    /// one returned. With both slots holding the same address, the call returns that address and
    /// leaves it in place.
    /// </summary>
    internal static unsafe std.IteratorBlock* ExchangeIteratorPointer(std.IteratorBlock** _Val, std.IteratorBlock** _New_val)
    {
        std.IteratorBlock* __ret;
        std.IteratorBlock* _Old_val = (std.IteratorBlock*)*(long*)_Val;
        *(long*)_Val= *(long*)_New_val;
        __ret = _Old_val;
        return __ret;
    }

    internal static unsafe std.BlockSlot* ExchangeBlockPointer(std.BlockSlot** _Val, std.BlockSlot** _New_val)
    {
        std.BlockSlot* __ret;
        std.BlockSlot* _Old_val = (std.BlockSlot*)*(long*)_Val;
        *(long*)_Val= *(long*)_New_val;
        __ret = _Old_val;
        return __ret;
    }

    /// <summary>
    /// Copy-constructs _0 with CopyConstructRecord into the 32-byte slot at _Ptr, placed through
    /// PlaceNew. ConstructNodeValue below does the same with a NodeAllocator as first argument.
    /// </summary>
    internal static unsafe void ConstructNode(std.NodeBase* __unnamed000, std.BucketRecord* _Ptr, std.BucketRecord* _0)
    {
        CopyConstructRecord((std.BucketRecord*)(PlaceNew(32ul, ToVoidPointer(_Ptr))), ForwardRecord(_0));
    }

    internal static unsafe std.IteratorBlock** ForwardIteratorPointer(std.IteratorBlock** _Arg)
    {
        std.IteratorBlock** __ret = _Arg;
        return __ret;
    }

    internal static unsafe std.BlockSlot** ForwardBlockPointer(std.BlockSlot** _Arg)
    {
        std.BlockSlot** __ret = _Arg;
        return __ret;
    }

    internal static unsafe std.NodeSlot** ForwardNodePointer(std.NodeSlot** _Arg)
    {
        std.NodeSlot** __ret = _Arg;
        return __ret;
    }

    internal static unsafe std.BucketSlot** ForwardBucketPointer(std.BucketSlot** _Arg)
    {
        std.BucketSlot** __ret = _Arg;
        return __ret;
    }

    internal static unsafe void ConstructNodeValue(std.NodeAllocator* __unnamed000, std.BucketRecord* _Ptr, std.BucketRecord* _0)
    {
        CopyConstructRecord((std.BucketRecord*)(PlaceNew(32ul, ToVoidPointer(_Ptr))), ForwardRecord(_0));
    }

    internal static unsafe std.NativeBlock40B* ForwardHead(std.NativeBlock40B* _Val)
    {
        std.NativeBlock40B* __ret = _Val;
        return __ret;
    }

    internal static unsafe void DeallocateHead(std.IteratorAllocator* __unnamed000, std.NativeBlock40B* _Ptr)
    {
        DestroyHead(_Ptr, 0);
    }

    /// <summary>
    /// Same effect as AssignNodePointer: ForwardNodeReference and ForwardNodePointer both return
    /// their argument, so the word at _0 is copied either way.
    /// </summary>
    internal static unsafe void AssignNodePointerFromValue(std.NodeSlot** _Obj, std.NodeSlot** _0)
    {
        *(long*)(PlaceNew(8ul, ToVoidPointer(ForwardNodeSlot(_Obj))))= *(long*)ForwardNodeReference(_0);
    }

    internal static unsafe std.NodeSlot** ForwardNodeSlot(std.NodeSlot** _Val)
    {
        std.NodeSlot** __ret = _Val;
        return __ret;
    }

    internal static unsafe void* ToVoidPointer(std.NodeSlot** _It)
    {
        void* __ret = (void*)_It;
        return __ret;
    }

    internal static unsafe std.IteratorBlock** ForwardIteratorSlot(std.IteratorBlock** _Val)
    {
        std.IteratorBlock** __ret = _Val;
        return __ret;
    }

    internal static unsafe void* ToVoidIterator(std.IteratorBlock** _It)
    {
        void* __ret = (void*)_It;
        return __ret;
    }

    internal static unsafe void ReleaseIteratorSlot(std.IteratorBlock** _Obj)
    {
    }

    internal static unsafe std.NodeSlot** ForwardNodeRef(std.NodeSlot** _Arg)
    {
        std.NodeSlot** __ret = _Arg;
        return __ret;
    }

    /// <summary>
    /// Uses 64 bytes per node, the same size DeallocateNodeBlock uses: releasing 2 nodes frees 128
    /// bytes.
    /// </summary>
    internal static unsafe void DeallocateNodeArray(std.NodeAllocator* h, std.NodeSlot* _Ptr, ulong _Count)
    {
        DeallocateBytes((void*)_Ptr, _Count * 64);
    }

    /// <summary>
    /// Like the other Exchange helpers, but the new value is read from a void** as a raw 64-bit
    /// word, so any address can be stored.
    /// </summary>
    internal static unsafe std.NodeSlot* ExchangeNodePointer(std.NodeSlot** _Val, void** _New_val)
    {
        std.NodeSlot* __ret;
        std.NodeSlot* _Old_val = (std.NodeSlot*)*(long*)_Val;
        *(long*)_Val= *(long*)_New_val;
        __ret = _Old_val;
        return __ret;
    }

    internal static unsafe ulong GetMaxNodeAllocCount(std.NodeAllocator* _0)
    {
        ulong __ret = 288230376151711743;
        return __ret;
    }

    internal static unsafe std.NodeAllocator* CastToAllocator(std.TableAllocator* h)
    {
        std.NodeAllocator* __ret = (std.NodeAllocator*)h;
        return __ret;
    }

    /// <summary>
    /// Casts through TableAllocator to NodeAllocator; the result is h itself.
    /// </summary>
    internal static unsafe std.NodeAllocator* GetAllocatorFromList(std.ListBase2* h)
    {
        std.NodeAllocator* __ret = CastToAllocator((std.TableAllocator*)h);
        return __ret;
    }

    internal static unsafe std.NodeSlot** ForwardNodeReference(std.NodeSlot** _Arg)
    {
        std.NodeSlot** __ret = _Arg;
        return __ret;
    }

    internal static unsafe std.NativeBlock16Part053* ForwardTreeNode(std.NativeBlock16Part053* _Val)
    {
        std.NativeBlock16Part053* __ret = _Val;
        return __ret;
    }

    /// <summary>
    /// ForwardTreeNode returns the reinterpreted h unchanged, so the tree node is the list's own
    /// address.
    /// </summary>
    internal static unsafe std.NativeBlock16Part053* GetTreeNode(std.ListBase2* h)
    {
        std.NativeBlock16Part053* __ret = ForwardTreeNode((std.NativeBlock16Part053*)h);
        return __ret;
    }

    internal static unsafe std.SetHandle* CastToElement(std.TablePair* h)
    {
        std.SetHandle* __ret = (std.SetHandle*)h;
        return __ret;
    }

    internal static unsafe std.SetHandle* GetElement(std.ListBase2* h)
    {
        std.SetHandle* __ret = CastToElement((std.TablePair*)h);
        return __ret;
    }

    internal static unsafe std.BucketRecord* ForwardValueRef(std.BucketRecord* _Val)
    {
        std.BucketRecord* __ret = _Val;
        return __ret;
    }

    internal static unsafe std.BucketRecord* ForwardConstValue(std.BucketRecord* _Val)
    {
        std.BucketRecord* __ret = _Val;
        return __ret;
    }

    /// <summary>
    /// The byte count comes from CheckedByteCountFor64 and the block from AllocateBytes; this
    /// helper only retypes the block and writes nothing into it.
    /// </summary>
    internal static unsafe std.NodeSlot* AllocateNodes(std.NodeAllocator* h, ulong _Count)
    {
        std.NodeSlot* __ret = (std.NodeSlot*)(AllocateBytes(CheckedByteCountFor64(_Count)));
        return __ret;
    }

    internal static unsafe std.IteratorBlock* AllocateElements(std.IteratorAllocator* h, ulong _Count)
    {
        std.IteratorBlock* __ret = (std.IteratorBlock*)(AllocateBytes(CheckedByteCountFor72(_Count)));
        return __ret;
    }

    /// <summary>
    /// Same two steps as InitializeIterator, for tree iterators: node address into the first word,
    /// then AdoptIterator with _Plist.
    /// </summary>
    internal static unsafe std.NativeBlock8Part032* InitializeTreeIterator(std.NativeBlock8Part032* h, std.NodeSlot* _Pnode, std.NativeBlock16Part053* _Plist)
    {
        *(long*)h= (long)_Pnode;
        AdoptIterator((std._Iterator_base0*)h, (void*)_Plist);
        return h;
    }

    internal static unsafe std.RangeValue* ForwardRange(std.RangeValue* _Arg)
    {
        std.RangeValue* __ret = _Arg;
        return __ret;
    }

    /// <summary>
    /// Closes hKey with the Win32 RegCloseKey and returns nothing to the caller.
    /// </summary>
    internal static unsafe void CloseRegistryKey(Bentley.ProjectWise.Utils.CCloseHKey* h, HKEY__* hKey)
    {
        RegCloseKey(hKey);
    }

    internal static unsafe std.IteratorAllocator* CastToContainerProxy(std.ContainerProxy* h)
    {
        std.IteratorAllocator* __ret = (std.IteratorAllocator*)h;
        return __ret;
    }

    internal static unsafe std.IteratorAllocator* GetContainerProxy(std.ContainerHandle* h)
    {
        std.IteratorAllocator* __ret = CastToContainerProxy((std.ContainerProxy*)h);
        return __ret;
    }

    internal static unsafe std.NativeBlock16Part064* ForwardIteratorBase(std.NativeBlock16Part064* _Val)
    {
        std.NativeBlock16Part064* __ret = _Val;
        return __ret;
    }

    internal static unsafe std.NativeBlock16Part064* GetIteratorBase(std.ContainerHandle* h)
    {
        std.NativeBlock16Part064* __ret = ForwardIteratorBase((std.NativeBlock16Part064*)h);
        return __ret;
    }

    /// <summary>
    /// Counts above the bound call ThrowLengthError before the multiplication. Otherwise the result
    /// is _Count times 80, so 3 slots need 240 bytes.
    /// </summary>
    internal static ulong ComputeSlotBytes(ulong _Count)
    {
        ulong __ret;
        ulong _Size_bytes_in_64_bits = 230584300921369395;
        if (_Count > _Size_bytes_in_64_bits) { ThrowLengthError(); }
        __ret = _Count * 80;
        return __ret;
    }

    internal static unsafe std.BlockSlot* AllocateSlots(std.SlotAllocator* h, ulong _Count)
    {
        std.BlockSlot* __ret = (std.BlockSlot*)(AllocateBytes(ComputeSlotBytes(_Count)));
        return __ret;
    }

    internal static unsafe void* ToVoidBlock(std.BlockSlot** _It)
    {
        void* __ret = (void*)_It;
        return __ret;
    }

    internal static unsafe std.BlockSlot** ForwardBlockSlot(std.BlockSlot** _Val)
    {
        std.BlockSlot** __ret = _Val;
        return __ret;
    }

    internal static unsafe std.SlotAllocator* CastToSlotBase(std.SlotProxy* h)
    {
        std.SlotAllocator* __ret = (std.SlotAllocator*)h;
        return __ret;
    }

    internal static unsafe std.SlotAllocator* GetSlotBase(std.ProxyHandle* h)
    {
        std.SlotAllocator* __ret = CastToSlotBase((std.SlotProxy*)h);
        return __ret;
    }

    internal static unsafe void ReleaseBlockSlot(std.BlockSlot** _Obj)
    {
    }

    internal static unsafe void DeallocateSlotHead(std.SlotAllocator* __unnamed000, std.SlotHead* _Ptr)
    {
        DestroySlotHead(_Ptr, 0);
    }

    internal static unsafe std.SlotHead* ForwardSlotHead(std.SlotHead* _Val)
    {
        std.SlotHead* __ret = _Val;
        return __ret;
    }

    /// <summary>
    /// Same check-then-multiply as ComputeSlotBytes, with 16 bytes per element: 5 elements give 80
    /// bytes.
    /// </summary>
    internal static ulong ComputeBlockBytes(ulong _Count)
    {
        ulong __ret;
        ulong _Size_bytes_in_64_bits = 1152921504606846975;
        if (_Count > _Size_bytes_in_64_bits) { ThrowLengthError(); }
        __ret = _Count * 16;
        return __ret;
    }

    internal static unsafe void ReleaseContainerBase(std._Container_base12* h)
    {
    }

    internal static unsafe void ReleaseContainer(std.ContainerTable* h)
    {
        ReleaseContainerBase((std._Container_base12*)CastToContainerIndex(h));
    }

    internal static unsafe std.BucketAllocator* ForwardBucketAllocator(std.BucketAllocator* h, std.UndoAllocator* __unnamed001)
    {
        return h;
    }

    /// <summary>
    /// Empty means the 64-bit word at the address GetContainerFirst returns is zero; any nonzero
    /// value counts as holding elements.
    /// </summary>
    [return: MarshalAs(UnmanagedType.I1)]
    internal static unsafe bool IsContainerEmpty(std.ContainerTable* h)
    {
        return *(long*)GetContainerFirst(h) == 0;
    }

    /// <summary>
    /// Undo items are 64 bytes each, so 3 items free 192 bytes.
    /// </summary>
    internal static unsafe void DeallocateUndoItems(std.UndoAllocator* h, UndoStackItem* _Ptr, ulong _Count)
    {
        DeallocateBytes((void*)_Ptr, _Count * 64);
    }

    internal static unsafe void ReleaseUndoSlot(UndoStackItem** _Obj)
    {
    }

    /// <summary>
    /// Here each element is an 8-byte pointer to an undo item, so 10 slots free 80 bytes. The items
    /// they point to are not released by this call.
    /// </summary>
    internal static unsafe void DeallocateUndoSlots(std.BucketAllocator* h, UndoStackItem** _Ptr, ulong _Count)
    {
        DeallocateBytes((void*)_Ptr, _Count * 8);
    }

    internal static unsafe std.DirectAllocator* ForwardDirectAllocator(std.DirectAllocator* h, std.UndoAllocator* __unnamed001)
    {
        return h;
    }

    /// <summary>
    /// Proxies are 16 bytes each. DestroyProxy and DeallocateProxy below both end here with a count
    /// of 1, freeing 16 bytes.
    /// </summary>
    internal static unsafe void DeallocateProxies(std.DirectAllocator* _Al, std._Container_proxy* _Ptr, ulong _Count)
    {
        DeallocateBytes((void*)_Ptr, _Count * 16);
    }

    internal static unsafe void DeallocateProxy(std.DirectAllocator* _Al, std._Container_proxy* _Ptr)
    {
        DeallocateProxies(_Al, _Ptr, 1);
    }

    internal static unsafe void DestroyProxy(std.DirectAllocator* _Al, std._Container_proxy* _Ptr)
    {
        DeallocateProxy(_Al, _Ptr);
    }

    /// <summary>
    /// Exchange for container proxy pointers; the new value is read as a raw 64-bit word from a
    /// void**.
    /// </summary>
    internal static unsafe std._Container_proxy* ExchangeProxyPointer(std._Container_proxy** _Val, void** _New_val)
    {
        std._Container_proxy* __ret;
        std._Container_proxy* _Old_val = (std._Container_proxy*)*(long*)_Val;
        *(long*)_Val= *(long*)_New_val;
        __ret = _Old_val;
        return __ret;
    }

    internal static unsafe std.NativeBlock16Part055* ForwardContainerBase(std.NativeBlock16Part055* _Val)
    {
        std.NativeBlock16Part055* __ret = _Val;
        return __ret;
    }

    internal static unsafe std.NativeBlock16Part055* GetContainerBase(std.ProxyHandle* h)
    {
        std.NativeBlock16Part055* __ret = ForwardContainerBase((std.NativeBlock16Part055*)h);
        return __ret;
    }

    internal static unsafe std.ContainerIndex* CastToContainerTable(std.ContainerTable* h)
    {
        std.ContainerIndex* __ret = (std.ContainerIndex*)h;
        return __ret;
    }

    /// <summary>
    /// Delegates to GetTableOffset with h viewed as a ContainerIndex; the offset comes back
    /// unchanged from that call.
    /// </summary>
    internal static unsafe ulong GetContainerOffset(std.ContainerTable* h, ulong _Off)
    {
        ulong __ret = GetTableOffset(CastToContainerTable(h), _Off);
        return __ret;
    }

    internal static unsafe void ReleaseUndoItem(std.UndoAllocator* __unnamed000, UndoStackItem* _Ptr)
    {
        DestroyUndoItem(_Ptr, 0u);
    }

    internal static unsafe UndoStackItem* ForwardUndoItem(UndoStackItem* _Ptr)
    {
        UndoStackItem* __ret = _Ptr;
        return __ret;
    }

    internal static unsafe std.UndoAllocator* CastToBucket(std.BucketPair* h)
    {
        std.UndoAllocator* __ret = (std.UndoAllocator*)h;
        return __ret;
    }

    internal static unsafe std.UndoAllocator* GetBucket(std.ContainerTable* h)
    {
        std.UndoAllocator* __ret = CastToBucket((std.BucketPair*)h);
        return __ret;
    }

    internal static unsafe std.ContainerIndex* CastToContainerIndex(std.ContainerTable* h)
    {
        std.ContainerIndex* __ret = (std.ContainerIndex*)h;
        return __ret;
    }

    /// <summary>
    /// _Val1 goes through IdentityCountRef only; the vector data at h is initialised in place and h
    /// is returned.
    /// </summary>
    internal static unsafe std.VectorProxy2* EmplaceInitialize(std.VectorProxy2* h, std._One_then_variadic_args_t __unnamed000, std.VectorBase* _Val1)
    {
        IdentityCountRef(_Val1);
        InitializeVectorData((std.VectorData*)h);
        return h;
    }

    internal static unsafe std.VectorBase* ForwardAllocatorPair(std.VectorBase* h, std.VectorBase* _Al)
    {
        std.VectorBase* __ret = h;
        return __ret;
    }

    internal static unsafe std.VectorBase* CastToVectorBase(std.VectorProxy2* h)
    {
        std.VectorBase* __ret = (std.VectorBase*)h;
        return __ret;
    }

    internal static unsafe std.VectorBase* GetVectorBase(std.NativeBlock24B2* h)
    {
        std.VectorBase* __ret = CastToVectorBase((std.VectorProxy2*)h);
        return __ret;
    }

    /// <summary>
    /// The byte count comes from CheckedByteCountFor8 and the block from AllocateBytes, retyped as
    /// an array of ulong.
    /// </summary>
    internal static unsafe ulong* AllocateUlongs(std.VectorBase* h, ulong _Count)
    {
        ulong* __ret = (ulong*)(AllocateBytes(CheckedByteCountFor8(_Count)));
        return __ret;
    }

    /// <summary>
    /// The structure holds an address in its first word. Zero means nothing to free, so FreeMemory
    /// runs only for a nonzero address. The word is not reset here.
    /// </summary>
    internal static unsafe void FreeIfNotNull(std.OwnedPointer* h)
    {
        if (*(long*)h != 0)
        {
            FreeMemory(*(long*)h);
        }
    }

    /// <summary>
    /// Unlike the pass-through Forward helpers, this one dereferences: it returns the ulong pointer
    /// stored at _It. GetUlongPointer below does exactly the same.
    /// </summary>
    internal static unsafe ulong* ForwardUlongPointer(ulong** _It)
    {
        ulong* __ret = (ulong*)*(long*)_It;
        return __ret;
    }

    internal static unsafe ulong* GetUlongPointer(ulong** _Val)
    {
        ulong* __ret = (ulong*)*(long*)_Val;
        return __ret;
    }

    internal static unsafe void* ToVoidUlong(ulong* _It)
    {
        void* __ret = (void*)_It;
        return __ret;
    }

    /// <summary>
    /// Writes the 64-bit value at _0 into the 8 bytes PlaceNew returns for _Ptr; ForwardUlong and
    /// ToVoidUlong pass their pointers through.
    /// </summary>
    internal static unsafe void ConstructUlong(std.VectorBase* __unnamed000, ulong* _Ptr, ulong* _0)
    {
        *(long*)(PlaceNew(8ul, ToVoidUlong(_Ptr)))= *(long*)ForwardUlong(_0);
    }

    internal static unsafe ulong* ForwardUlong(ulong* _Arg)
    {
        ulong* __ret = _Arg;
        return __ret;
    }

    internal static unsafe ulong* ForwardUlongPtr(ulong* _Ptr)
    {
        ulong* __ret = _Ptr;
        return __ret;
    }

    /// <summary>
    /// Hands the source range, the destination and h (viewed by CastToCountAllocatorBase) to
    /// UninitializedCopyUlongs, and returns what that call returns.
    /// </summary>
    internal static unsafe ulong* CopyUlongRange(std.NativeBlock24B2* h, ulong* _First, ulong* _Last, ulong* _Dest)
    {
        ulong* __ret = UninitializedCopyUlongs(_First, _Last, _Dest, CastToCountAllocatorBase(h));
        return __ret;
    }

    internal static unsafe std.NativeBlock16Part053* ForwardTree(std.NativeBlock16Part053* _Val)
    {
        std.NativeBlock16Part053* __ret = _Val;
        return __ret;
    }

    internal static unsafe std.NativeBlock16Part053* GetTree(std.ListBase2* h)
    {
        std.NativeBlock16Part053* __ret = ForwardTree((std.NativeBlock16Part053*)h);
        return __ret;
    }

    internal static unsafe void ReleaseTreeNode(std.NativeBlock16Part053* h, std.NodeSlot* _Ptr)
    {
    }

    internal static unsafe void DeallocateValue(std.NodeAllocator* __unnamed000, std.BucketRecord* _Ptr)
    {
        DestroyRecord(_Ptr, 0);
    }

    internal static unsafe void ReleaseNodeSlot(std.NodeSlot** _Obj)
    {
    }

    /// <summary>
    /// Same 64 bytes per node as DeallocateNodeArray above.
    /// </summary>
    internal static unsafe void DeallocateNodeBlock(std.NodeAllocator* _Al, std.NodeSlot* _Ptr, ulong _Count)
    {
        DeallocateBytes((void*)_Ptr, _Count * 64);
    }

    /// <summary>
    /// Old-for-new swap of a node slot, read from and written to the first 64-bit word of _Val.
    /// </summary>
    internal static unsafe std.NodeSlot* ExchangeNodeSlot(std.NodeSlot** _Val, std.NodeSlot** _New_val)
    {
        std.NodeSlot* __ret;
        std.NodeSlot* _Old_val = (std.NodeSlot*)*(long*)_Val;
        *(long*)_Val= *(long*)_New_val;
        __ret = _Old_val;
        return __ret;
    }

    internal static unsafe std.NodeAllocator* CastToTable(std.TableAllocator* h)
    {
        std.NodeAllocator* __ret = (std.NodeAllocator*)h;
        return __ret;
    }

    internal static unsafe std.NodeAllocator* GetTable(std.ListBase2* h)
    {
        std.NodeAllocator* __ret = CastToTable((std.TableAllocator*)h);
        return __ret;
    }

    /// <summary>
    /// Closes hW32 with the Win32 CloseHandle; the handle value is not cleared by this call.
    /// </summary>
    internal static unsafe void CloseWin32Handle(Bentley.ProjectWise.Utils.CDeleteWin32* h, void* hW32)
    {
        CloseHandle(hW32);
    }

    internal static unsafe void ReleaseQueue(Bentley.ProjectWise.Utils.QueueHandle* h)
    {
        ReleaseQueueItems(h);
    }

    internal static unsafe void ReleaseRxObject(AcRxObject* _0)
    {
    }

    /// <summary>
    /// localDstOpening is a static field, so the value set here is shared by every caller in the
    /// process until it is set again. IsLocalDstOpening reads it back, and both marshal the bool as
    /// one byte.
    /// </summary>
    internal static void SetLocalDstOpening([MarshalAs(UnmanagedType.I1)] bool bLocalDSTOpening)
    {
        global::Module1.localDstOpening = bLocalDSTOpening;
    }

    [return: MarshalAs(UnmanagedType.I1)]
    internal static bool IsLocalDstOpening()
    {
        var __ret = global::Module1.localDstOpening;
        return __ret;
    }

    /// <summary>
    /// Checked downcast: a null pointer, or an object that IsKindOf does not report as of the
    /// underlay reference class, yields a null pointer. Otherwise the same address is returned
    /// retyped.
    /// </summary>
    internal static unsafe AcDbUnderlayReference* CastToUnderlayReference(AcRxObject* inPtr)
    {
        return inPtr != null && IsKindOf(inPtr, GetUnderlayReferenceClass()) != false ? (AcDbUnderlayReference*)inPtr : default(AcDbUnderlayReference*);
    }

    /// <summary>
    /// Passes all four arguments unchanged to acdbOpenObject and returns its ErrorStatus, so
    /// callers test that status before using *pEnt.
    /// </summary>
    internal static unsafe Acad.ErrorStatus acdbOpenAcDbEntity(AcDbEntity** pEnt, AcDbObjectId id, AcDb.OpenMode mode, [MarshalAs(UnmanagedType.I1)] bool openErasedEntity)
    {
        Acad.ErrorStatus __ret = acdbOpenObject(pEnt, id, mode, openErasedEntity);
        return __ret;
    }

    /// <summary>
    /// Moves the stored address in place by two bytes per step: an address of 0x100 advanced by 3
    /// becomes 0x106, and a negative offset moves it back.
    /// </summary>
    internal static unsafe std.RelationalOperand* AdvancePointer(std.RelationalOperand* h, long _Off)
    {
        *(long*)h= *(long*)h + _Off * 2;
        return h;
    }

    /// <summary>
    /// Advances the iterator in place through AdvancePointer and returns the same iterator.
    /// </summary>
    internal static unsafe std.StringIterator* AdvanceIterator(std.StringIterator* h, long _Off)
    {
        AdvancePointer((std.RelationalOperand*)h, _Off);
        return h;
    }

    internal static unsafe std.NodeBase* ForwardNodeBase(std.NodeBase* h)
    {
        return h;
    }

    /// <summary>
    /// ForwardNodeBase only returns h; the work is done by InitializeListNode on the same address.
    /// </summary>
    internal static unsafe std.NodeHead* InitializeNodeBase(std.NodeHead* h, std._Zero_then_variadic_args_t __unnamed001)
    {
        ForwardNodeBase((std.NodeBase*)h);
        InitializeListNode((std.ListNode*)h);
        return h;
    }

    /// <summary>
    /// The byte count comes from CheckedByteCountFor48; DeallocateNodes frees a BucketSlot block at
    /// 48 bytes per element.
    /// </summary>
    internal static unsafe std.BucketSlot* AllocateNodeBuckets(std.NodeBase* h, ulong _Count)
    {
        std.BucketSlot* __ret = (std.BucketSlot*)(AllocateBytes(CheckedByteCountFor48(_Count)));
        return __ret;
    }

    internal static unsafe void* ToVoidBucket(std.BucketSlot** _It)
    {
        void* __ret = (void*)_It;
        return __ret;
    }

    internal static unsafe std.BucketSlot** ForwardBucketSlot(std.BucketSlot** _Val)
    {
        std.BucketSlot** __ret = _Val;
        return __ret;
    }

    internal static unsafe std.BucketSlot** ForwardBucketRef(std.BucketSlot** _Arg)
    {
        std.BucketSlot** __ret = _Arg;
        return __ret;
    }

    internal static unsafe void AssignBucketFromPointer(std.BucketSlot** _Obj, std.BucketSlot** _0)
    {
        *(long*)(PlaceNew(8ul, ToVoidBucket(ForwardBucketSlot(_Obj))))= *(long*)ForwardBucketRef(_0);
    }

    /// <summary>
    /// The node base at h is initialised first, then AllocateSentinel runs on the list; h is
    /// returned for chaining.
    /// </summary>
    internal static unsafe std.ListHandle* InitializeList(std.ListHandle* h)
    {
        std._Zero_then_variadic_args_t __unnamed0 = default(std._Zero_then_variadic_args_t);
        InitializeNodeBase((std.NodeHead*)h, __unnamed0);
        AllocateSentinel(h);
        return h;
    }

    /// <summary>
    /// Iterators are orphaned before any node is freed. FreeNodeChain and FreeHeadNode each read
    /// the list's first word at their own call, so the head word is read again after the chain has
    /// been freed.
    /// </summary>
    internal static unsafe void ClearList(std.ListHandle* h)
    {
        std.ListNode* _Vec_hdr = default(std.ListNode*);
        std.NodeBase* _Al = ToRecordBase(h);
        _Vec_hdr = (std.ListNode*)h;
        OrphanAllIterators((std._Container_base0*)_Vec_hdr);
        FreeNodeChain(_Al, *(long*)_Vec_hdr);
        FreeHeadNode(_Al, *(long*)_Vec_hdr);
    }

    /// <summary>
    /// Does only what ClearList does; nothing is re-initialised afterwards.
    /// </summary>
    internal static unsafe void ResetList(std.ListHandle* h)
    {
        ClearList(h);
    }

    /// <summary>
    /// CheckOffset validates _Off against the record before CopySubRange builds the sub-range from
    /// _Off and _Count.
    /// </summary>
    internal static unsafe std.BucketRecord* GetSubRange(std.BucketRecord* h, ulong _Off, ulong _Count)
    {
        CheckOffset((std.StringBase*)h, _Off);
        std.BucketRecord* __ret = CopySubRange(h, _Off, _Count);
        return __ret;
    }

    /// <summary>
    /// acedGetString writes into the 255-element buffer and is told that length. The int returned
    /// is its status code, which callers check before reading buf. A nonzero cronly lets the input
    /// contain spaces.
    /// </summary>
    internal static unsafe int GetStringInput(int cronly, char* prompt, a.TextBuffer255* buf)
    {
        int __ret = acedGetString(cronly, prompt, (char*)buf, 255ul);
        return __ret;
    }

    /// <summary>
    /// Keyword prompt into a 260-element buffer; GetKeywordInputShort below uses 131. In every
    /// prompt helper, the length passed matches the number in the buffer type.
    /// </summary>
    internal static unsafe int GetKeywordInput(char* pszPrompt, a.TextBuffer260* buf)
    {
        int __ret = acedGetKword(pszPrompt, (char*)buf, 260ul);
        return __ret;
    }

    /// <summary>
    /// True when CompareTo orders the record before _Right, that is, returns a negative value;
    /// equal values give false.
    /// </summary>
    [return: MarshalAs(UnmanagedType.I1)]
    internal static unsafe bool IsLessThan(std.BucketRecord* _Left, char* _Right)
    {
        bool __ret = CompareTo(_Left, _Right) < 0;
        return __ret;
    }

    internal static unsafe int GetKeywordInputShort(char* pszPrompt, a.TextBuffer131* buf)
    {
        int __ret = acedGetKword(pszPrompt, (char*)buf, 131ul);
        return __ret;
    }

    /// <summary>
    /// Same as GetStringInput with 131-element buffers; GetStringInputLong below uses 260.
    /// </summary>
    internal static unsafe int GetStringInputShort(int cronly, char* prompt, a.TextBuffer131* buf)
    {
        int __ret = acedGetString(cronly, prompt, (char*)buf, 131ul);
        return __ret;
    }

    internal static unsafe int GetStringInputLong(int cronly, char* prompt, a.TextBuffer260* buf)
    {
        int __ret = acedGetString(cronly, prompt, (char*)buf, 260ul);
        return __ret;
    }

    /// <summary>
    /// Same checked downcast as CastToUnderlayReference, for the command stack class.
    /// </summary>
    internal static unsafe AcEdCommandStack* CastToCommandStack(AcRxObject* inPtr)
    {
        return inPtr != null && IsKindOf(inPtr, GetCommandStackClass()) != false ? (AcEdCommandStack*)inPtr : default(AcEdCommandStack*);
    }

    /// <summary>
    /// Sets the stored interface pointer to zero through ClearFolderManPointer and returns h.
    /// </summary>
    internal static unsafe ATL.AtlEventSink* ClearFolderMan(ATL.AtlEventSink* h)
    {
        ClearFolderManPointer((ATL.AtlQueueItem*)h);
        return h;
    }

    /// <summary>
    /// Reads the first 64-bit word as the folder manager accessor pointer; GetFolderManInstance
    /// reads the same word as an IODMFolderMan2 pointer.
    /// </summary>
    internal static unsafe ATL.FolderManAccessor* GetFolderManPointer(ATL.AtlQueueItem* h)
    {
        ATL.FolderManAccessor* __ret = (ATL.FolderManAccessor*)*(long*)h;
        return __ret;
    }

    /// <summary>
    /// Returns the address of the stored pointer, not the pointer itself, so a caller can write a
    /// new value into it.
    /// </summary>
    internal static unsafe IODMFolderMan2** CastToFolderManPointer(ATL.AtlQueueItem* h)
    {
        IODMFolderMan2** __ret = (IODMFolderMan2**)h;
        return __ret;
    }

    /// <summary>
    /// Dereferences h: the record pointer is the 64-bit word it holds.
    /// </summary>
    internal static unsafe std.BucketRecord* GetValueFromPointer(std.NativeBlock8Part123* h)
    {
        std.BucketRecord* __ret = (std.BucketRecord*)*(long*)h;
        return __ret;
    }

    internal static unsafe void InitializeStream(std.StreamHandle* h, std.locale* _Loc)
    {
        ImbueStream(h, ForwardLocale(_Loc));
    }

    /// <summary>
    /// Returns the count that WriteStreamChars reports, with h viewed as a StreamBase; ReadChars
    /// below does the same through ReadStreamChars.
    /// </summary>
    internal static unsafe long WriteChars(std.StreamHandle* h, char* _Ptr, long _Count)
    {
        long __ret = WriteStreamChars((std.StreamBase*)h, _Ptr, _Count);
        return __ret;
    }

    internal static unsafe long ReadChars(std.StreamHandle* h, char* _Ptr, long _Count)
    {
        long __ret = ReadStreamChars((std.StreamBase*)h, _Ptr, _Count);
        return __ret;
    }

    /// <summary>
    /// OpenFile receives GetCharHandle's result for _Str, with _Mode and _Prot unchanged.
    /// </summary>
    internal static unsafe void OpenFileByString(std.FileStream* h, std.BucketRecord* _Str, int _Mode, int _Prot)
    {
        OpenFile(h, GetCharHandle(_Str), _Mode, _Prot);
    }

    internal static unsafe std.NativeBlock64A* GetNodeStart(std.NodeStart* h)
    {
        std.NativeBlock64A* __ret = GetNodeOffset((std.NodeRef*)h);
        return __ret;
    }

    /// <summary>
    /// Negates AreNodesEqual, which compares the addresses held in the first words.
    /// </summary>
    [return: MarshalAs(UnmanagedType.I1)]
    internal static unsafe bool IsNotEqualNode(std.NodeRef* h, std.NodeRef* _Right)
    {
        return !AreNodesEqual(h, _Right);
    }

    internal static unsafe std.NativeBlock8Part042* ResetPointer(std.NativeBlock8Part042* h)
    {
        *(long*)h= 0;
        return h;
    }

    internal static unsafe void InitializeWithLocale(std.LocaleStream* h, std.locale* _Loc)
    {
        ImbueLocaleStream(h, ForwardLocaleRef(_Loc));
    }

    /// <summary>
    /// Fills the caller's NodeStart at __unnamed000 from FindLowerBound's result for the key and
    /// from the tree's base, then returns that buffer.
    /// </summary>
    internal static unsafe std.NodeStart* InsertNodeByKey(std.NodeTree* h, std.NodeStart* __unnamed000, std.BucketRecord* _Keyval)
    {
        InitializeNodeStart((std.NodeStart*)__unnamed000, FindLowerBound(h, _Keyval), CastToBufferBase(h));
        return __unnamed000;
    }

    /// <summary>
    /// Same as InsertNodeByKey, but uses the first word of the tree base in place of a key search.
    /// </summary>
    internal static unsafe std.NodeStart* InsertNodeHead(std.NodeTree* h, std.NodeStart* __unnamed000)
    {
        std.NativeBlock16Part065* _Mynode = CastToBufferBase(h);
        InitializeNodeStart((std.NodeStart*)__unnamed000, *(long*)_Mynode, _Mynode);
        return __unnamed000;
    }

    /// <summary>
    /// EraseNodeTree gets the tree base and GetNodeHeader's result for h.
    /// </summary>
    internal static unsafe void ClearNodeTree(std.NodeTree* h)
    {
        std.NativeBlock16Part065* _Mynode = CastToBufferBase(h);
        EraseNodeTree(_Mynode, GetNodeHeader(h));
    }

    internal static unsafe ATL.AtlEventSink* ResetFolderMan(ATL.AtlEventSink* h, IODMFolderMan2* lp)
    {
        AssignFolderManPointer((ATL.AtlQueueItem*)h, lp);
        return h;
    }

    internal static unsafe IODMFolderMan2* GetFolderManInstance(ATL.AtlQueueItem* h)
    {
        IODMFolderMan2* __ret = (IODMFolderMan2*)*(long*)h;
        return __ret;
    }

    /// <summary>
    /// Swaps the two stored interface pointers word for word. Reference counts are left untouched
    /// because no method of the interface is called.
    /// </summary>
    internal static unsafe void SwapFolderMan(ATL.AtlQueueItem* h, ATL.AtlQueueItem* other)
    {
        IODMFolderMan2* _Temp = (IODMFolderMan2*)*(long*)h;
        *(long*)h = *(long*)other;
        *(long*)other = (long)_Temp;
    }

    internal static unsafe ATL.AtlQueueItem* ClearFolderManPointer(ATL.AtlQueueItem* h)
    {
        *(long*)h= 0;
        return h;
    }

    [return: MarshalAs(UnmanagedType.I1)]
    internal static unsafe bool AreNodesEqual(std.NodeRef* h, std.NodeRef* _Right)
    {
        return *(long*)h == *(long*)_Right;
    }

    /// <summary>
    /// Adds 32 to the address held in the first word, so 0x2000 becomes 0x2020. GetNodeStart
    /// reaches this through a NodeRef view of h.
    /// </summary>
    internal static unsafe std.NativeBlock64A* GetNodeOffset(std.NodeRef* h)
    {
        std.NativeBlock64A* __ret = (std.NativeBlock64A*)(*(long*)h + 32);
        return __ret;
    }

    internal static unsafe std.NativeBlock8Part042* InitializeBucketIterator(std.NativeBlock8Part042* h, std.NodeGroup* _Pnode, std.NativeBlock16Part065* _Plist)
    {
        *(long*)h= (long)_Pnode;
        AdoptIterator((std._Iterator_base0*)h, (void*)_Plist);
        return h;
    }

    /// <summary>
    /// Writes ComputeBufferEnd's result into the caller's iterator buffer and returns that buffer.
    /// </summary>
    internal static unsafe std.BufferIterator* GetBufferEnd(std.BufferHandle* h, std.BufferIterator* __ret)
    {
        *(long*)__ret = (long)ComputeBufferEnd(h);
        return __ret;
    }

    internal static unsafe sbyte* GetBufferPointer(std.BufferHandle* h)
    {
        sbyte* __ret = GetBufferData((std.BufferBase*)h);
        return __ret;
    }

    /// <summary>
    /// The offset is checked with CheckBufferOffset before CopyBufferRange runs, as in GetSubRange.
    /// </summary>
    internal static unsafe std.BufferHandle* GetBufferSubRange(std.BufferHandle* h, ulong _Off, ulong _Count)
    {
        CheckBufferOffset((std.BufferBase*)h, _Off);
        std.BufferHandle* __ret = CopyBufferRange(h, _Off, _Count);
        return __ret;
    }

    /// <summary>
    /// A state different from the default is returned as is; the default is replaced by its flag
    /// opposite. With a default of 0, 0 becomes 1 and 5 stays 5; with any nonzero default, the
    /// default becomes 0.
    /// </summary>
    internal static unsafe int GetMetaState(int* _Meta)
    {
        int __ret;
        if (*_Meta != GetDefaultMetaState()) {
            __ret = *_Meta;
        } else {
            __ret = GetDefaultMetaState() == 0 ? 1 : 0;
        }
        return __ret;
    }

    /// <summary>
    /// Indexes a table of 8-byte char pointers whose base address is the first word of h: base
    /// 0x3000 and index 2 give 0x3010.
    /// </summary>
    internal static unsafe char** GetCharPointerAt(TextOptions* h, int _0)
    {
        char** __ret = (char**)(*(long*)h + _0 * 8L);
        return __ret;
    }

    /// <summary>
    /// Copies at most _Count bytes from _Source into the 81-byte buffer through strncpy_s and
    /// returns its error code, zero on success.
    /// </summary>
    internal static unsafe int CopyStringSafe(a.TextBuffer81* _Destination, sbyte* _Source, ulong _Count)
    {
        int __ret = strncpy_s((sbyte*)_Destination, (ulong)81, _Source, _Count);
        return __ret;
    }

    internal static unsafe std.InsertResult* InsertNodeValue(std.NodeTreeSet* h, std.InsertResult* __ret, std.NativeBlock64B* _Val)
    {
        InsertValue((std.NodeTree*)h, __ret, AsValueSource(_Val));
        return __ret;
    }

    /// <summary>
    /// The result is GetStringDataPointer's pointer for _It, read after NoOpAdvanceStringIterator
    /// has been called with _Off.
    /// </summary>
    internal static unsafe char* GetCharAtOffset(std.StringIterator* _It, long _Off)
    {
        char* __ret = default(char*);
        NoOpAdvanceStringIterator((std.RelationalOperand*)_It, _Off);
        __ret = GetStringDataPointer(_It);
        return __ret;
    }

    internal static unsafe std.StreamHandle* ForwardStream(std.StreamHandle* _Val)
    {
        std.StreamHandle* __ret = _Val;
        return __ret;
    }

    internal static unsafe std.LocaleStream* ForwardLocaleStream(std.LocaleStream* _Val)
    {
        std.LocaleStream* __ret = _Val;
        return __ret;
    }

    internal static unsafe std.StreamBuffer* ForwardStreamBuffer(std.StreamBuffer* _Val)
    {
        std.StreamBuffer* __ret = _Val;
        return __ret;
    }

    internal static unsafe std.BufferState* ForwardBufferState(std.BufferState* _Val)
    {
        std.BufferState* __ret = _Val;
        return __ret;
    }

    /// <summary>
    /// Same shape as EmplaceSingleElement, ending in InitializeNodeTree on the pair at h.
    /// </summary>
    internal static unsafe std.LeafNode* EmplaceNodeValue(std.LeafNode* h, std._One_then_variadic_args_t __unnamed000, std.SetHandle* _Val1, std._Zero_then_variadic_args_t* __unnamed003)
    {
        AsSetHandle(_Val1);
        InitializeNodeTree((std.NodeTreePair*)h, *ForwardZeroArgs(__unnamed003));
        return h;
    }

    internal static unsafe std.NativeBlock16Part065* GetNodeHeadBase(std.NodeTree* h)
    {
        std.NativeBlock16Part065* __ret = ForwardNodeHead((std.NativeBlock16Part065*)h);
        return __ret;
    }

    /// <summary>
    /// The byte count comes from ComputeNodeGroupBytes at 96 per group, so 2 groups need 192 bytes.
    /// </summary>
    internal static unsafe std.NodeGroup* AllocateNodeGroup(std.NodeGroupAllocator* h, ulong _Count)
    {
        std.NodeGroup* __ret = (std.NodeGroup*)(AllocateBytes(ComputeNodeGroupBytes(_Count)));
        return __ret;
    }

    /// <summary>
    /// memchr looks for the byte at _Ch within the first _Count bytes from _First. The result is
    /// the first match or null, and a count of 0 always yields null.
    /// </summary>
    internal static unsafe sbyte* FindByteInBuffer(sbyte* _First, ulong _Count, sbyte* _Ch)
    {
        sbyte* __ret = (sbyte*)memchr((void*)_First, *_Ch, _Count);
        return __ret;
    }

    /// <summary>
    /// ForwardNodeGroup only returns h; InitializeNodeHeadBase then sets up the same address.
    /// </summary>
    internal static unsafe std.NodeTreePair* InitializeNodeTree(std.NodeTreePair* h, std._Zero_then_variadic_args_t __unnamed001)
    {
        ForwardNodeGroup((std.NodeGroupAllocator*)h);
        InitializeNodeHeadBase((std.NativeBlock16Part065*)h);
        return h;
    }

    internal static unsafe std.BufferReference* ForwardBufferRef(std.BufferReference* _Arg)
    {
        std.BufferReference* __ret = _Arg;
        return __ret;
    }

    internal static unsafe void AssignNodeGroupPointer(std.NodeGroup** _Obj, std.NodeGroup** _0)
    {
        *(long*)(PlaceNew(8ul, ToVoidNodeGroup(ForwardNodeGroupSlot(_Obj))))= *(long*)ForwardNodeGroupRef(_0);
    }

    internal static unsafe std.NativeBlock16Part065* ForwardNodeHead(std.NativeBlock16Part065* _Val)
    {
        std.NativeBlock16Part065* __ret = _Val;
        return __ret;
    }

    /// <summary>
    /// Check-then-multiply with 96 bytes per group; counts above the bound reach ThrowLengthError
    /// first.
    /// </summary>
    internal static ulong ComputeNodeGroupBytes(ulong _Count)
    {
        ulong __ret;
        ulong _Size_bytes_in_64_bits = 192153584101141162;
        if (_Count > _Size_bytes_in_64_bits) { ThrowLengthError(); }
        __ret = _Count * 96;
        return __ret;
    }

    /// <summary>
    /// Sizes are in 8-byte pointer slots: nBufLen 10 and nCount 3 give an 80-byte destination and a
    /// 24-byte copy. Arguments are validated first, and a count of 0 or less copies nothing.
    /// bSameBuffer selects SafeMoveMemory instead of SafeCopyMemory.
    /// </summary>
    internal static unsafe void CopyCharPointers(char** pDest, int nBufLen, char** pSource, int nCount, [MarshalAs(UnmanagedType.I1)] bool bSameBuffer)
    {
        ValidateCopyArguments(bSameBuffer, pDest, nBufLen, pSource, nCount);
        if (nCount > 0)
        {
            if (bSameBuffer)
            {
                global::Module1.SafeMoveMemory((void*)pDest, (ulong)nBufLen * 8, (void*)pSource, (ulong)nCount * 8);
            }
            else
            {
                global::Module1.SafeCopyMemory((void*)pDest, (ulong)nBufLen * 8, (void*)pSource, (ulong)nCount * 8);
            }
        }
    }

    /// <summary>
    /// Reinterprets the tree as a LeafNode and then as a SetHandle; the address is unchanged.
    /// </summary>
    internal static unsafe std.SetHandle* GetLeafNode(std.NodeTree* h)
    {
        std.SetHandle* __ret = CastToLeaf((std.LeafNode*)h);
        return __ret;
    }

    internal static unsafe std.NodeGroupAllocator* ForwardNodeGroup(std.NodeGroupAllocator* h)
    {
        return h;
    }

    internal static unsafe std.SetHandle* CastToLeaf(std.LeafNode* h)
    {
        std.SetHandle* __ret = (std.SetHandle*)h;
        return __ret;
    }
}
