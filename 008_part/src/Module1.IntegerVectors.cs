/*
 * Helpers that treat raw native memory as standard-library containers and database records, with
 * managed bridges for filer values and field lists. Tree and list iterators store their node
 * pointer in their first word. Advancing or initializing one rewrites that word in place, and the
 * container address is recorded alongside it as the owner. The uint and byte vectors are read
 * through three pointer slots at the start of their storage; size, free room and capacity are
 * pointer differences divided by the element size. Growth goes through reserve, grow-capacity and
 * reallocate, and teardown through orphan, destroy, deallocate and then zeroing the slots. Most
 * Cast, Identity and PassThrough helpers return their argument's address unchanged under another
 * type.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;

internal partial class Module1
{
    /// <summary>
    /// Advances a tree iterator to the in-order next node by rewriting its first word, and returns
    /// the same iterator so calls can be chained. A node whose nil flag is set is left where it is.
    /// If the right child is not nil, the iterator moves to GetTreeMinNode of that right subtree.
    /// Otherwise it climbs through parents until it leaves a left child or reaches a nil parent.
    /// For the largest node, the climb passes the root and stops on the nil node above it.
    /// </summary>
    internal unsafe static std.TreeIterator2* NormalizeTreeIterator(std.TreeIterator2* self)
    {
        // The iterator's first word is its node pointer, so writes through current update the
        // caller's iterator directly.
        std.TreeNode2** current = (std.TreeNode2**)self;
        std.TreeNode2* parent;
        if (*GetNodeIsNil(*current) != 0) {
        } else if (*GetNodeIsNil(*GetNodeRight(*current)) == 0) {
            *current = GetTreeMinNode(*GetNodeRight(*current));
        } else {
            // The loop exits in one of two cases: current is not the parent's right child, or the
            // parent is nil. After the loop, parent is that ancestor or the nil node, and the
            // iterator is set to it.
            while (true) {
                parent = *GetNodeParent(*current);
                if (*GetNodeIsNil(parent) != 0 || *current != *GetNodeRight(parent)) {
                    break;
                }
                *current = parent;
            }
            *current = parent;
        }
        std.TreeIterator2* result = self;
        return result;
    }

    /// <summary>
    /// Reinterprets the base iterator as a tree iterator so it shares the advance logic, then
    /// returns the original pointer.
    /// </summary>
    internal unsafe static std.IteratorBase* NormalizeIteratorBase(std.IteratorBase* self)
    {
        NormalizeTreeIterator((std.TreeIterator2*)self);
        std.IteratorBase* result = self;
        return result;
    }

    /// <summary>
    /// The handle's 8 bytes are read as a signed long and reinterpreted bit for bit, so a handle
    /// with the top bit set becomes a large unsigned value, not a negative one.
    /// </summary>
    internal unsafe static ulong HandleToUInt64(AcDbHandle* self)
    {
        ulong result = (ulong)(*(long*)self);
        return result;
    }

    /// <summary>
    /// Compares as unsigned 64-bit values. A handle whose top bit is set therefore orders after 1,
    /// for example, instead of before it as a signed comparison would.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool HandleLessThan(AcDbHandle* self, AcDbHandle* other)
    {
        int flag;
        if (HandleToUInt64(self) < HandleToUInt64(other)) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }

    internal unsafe static std.PointerHolder* PassThroughPointerHolder(std.PointerHolder* _Val)
    {
        std.PointerHolder* result = _Val;
        return result;
    }

    /// <summary>
    /// Fetches the "UInt32" entry at index through GetValue. A missing entry (null) is reported as
    /// uint.MaxValue, so a stored MaxValue cannot be told apart from no value. Convert.ToUInt32
    /// throws for negative or out-of-range numbers and for strings that are not numbers.
    /// </summary>
    internal unsafe static uint GetUInt32Value(DwgRWFiler* self, int index)
    {
        object value = null;
        value = GetValue(self, "UInt32", index);
        uint result;
        if (null != value)
        {
            result = Convert.ToUInt32(value);
        }
        else
        {
            result = uint.MaxValue;
        }
        return result;
    }

    /// <summary>
    /// The block table iterator is passed on as a symbol table iterator, unchanged in address, and
    /// the status from OpenSymbolTableRecord is returned as is.
    /// </summary>
    internal unsafe static Acad.ErrorStatus OpenBlockTableRecord(AcDbBlockTableIterator* self, AcDbBlockTableRecord** pRecord, AcDb.OpenMode openMode, [MarshalAs(UnmanagedType.U1)] bool openErasedRec)
    {
        Acad.ErrorStatus result = OpenSymbolTableRecord((AcDbSymbolTableIterator*)self, pRecord, openMode, openErasedRec);
        return result;
    }

    internal unsafe static Acad.ErrorStatus OpenBlockTable(AcDbDatabase* self, AcDbBlockTable** pTable, AcDb.OpenMode mode)
    {
        Acad.ErrorStatus result = GetDatabaseBlockTable(self, pTable, mode);
        return result;
    }

    /// <summary>
    /// Reads the container's first word as the head node pointer slot; the two casts inside
    /// GetListHead leave the address unchanged.
    /// </summary>
    internal unsafe static std.TreeNode2** GetNodeHeadSlot(std.ContainerBase* self)
    {
        std.TreeNode2** result = (std.TreeNode2**)GetListHead(self);
        return result;
    }

    /// <summary>
    /// Points the iterator at the node stored in the container's first word and records the
    /// container itself as the owner.
    /// </summary>
    internal unsafe static std.ListIterator* InitIteratorFromContainer(std.ContainerProxy* self, std.ListIterator* iterator)
    {
        InitIteratorFromNode(iterator, *GetNodeHeadSlot((std.ContainerBase*)self), GetListHead((std.ContainerBase*)self));
        std.ListIterator* result = iterator;
        return result;
    }

    /// <summary>
    /// Only the first 8 bytes, the node pointer, are compared. Iterators on the same node count as
    /// equal even if they record different owners.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool IteratorEquals(std.IteratorBase* self, std.IteratorBase* _Right)
    {
        int flag;
        if (*(long*)self == *(long*)_Right) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool IteratorNotEquals(std.IteratorBase* self, std.IteratorBase* _Right)
    {
        int flag;
        if (!IteratorEquals(self, _Right)) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }

    /// <summary>
    /// The node pointer goes into the iterator's first word, and SetIteratorBase then records the
    /// owning list. InitIteratorBase and InitIteratorFromNode reach this method through
    /// address-preserving casts.
    /// </summary>
    internal unsafe static std.TreeIterator2* InitTreeIterator(std.TreeIterator2* self, std.TreeNode2* _Pnode, std.ListHead* _Plist)
    {
        *(std.TreeNode2**)self = _Pnode;
        SetIteratorBase((std._Iterator_base0*)self, (void*)_Plist);
        return self;
    }

    internal unsafe static std.IteratorBase* InitIteratorBase(std.IteratorBase* self, std.TreeNode2* _Pnode, std.ListHead* _Plist)
    {
        InitTreeIterator((std.TreeIterator2*)self, _Pnode, _Plist);
        return self;
    }

    internal unsafe static std.ListIterator* InitIteratorFromNode(std.ListIterator* self, std.TreeNode2* _Pnode, std.ListHead* _Plist)
    {
        InitIteratorBase((std.IteratorBase*)self, _Pnode, _Plist);
        return self;
    }

    internal unsafe static std.ListHead* CastToListHead(std.ListHeadNode* self)
    {
        std.ListHead* result = (std.ListHead*)self;
        return result;
    }

    internal unsafe static std.ListHeadNode* CastToListBase(std.ListBase* self)
    {
        std.ListHeadNode* result = (std.ListHeadNode*)self;
        return result;
    }

    /// <summary>
    /// Returns the container's own address, reinterpreted through the list base and head node
    /// types.
    /// </summary>
    internal unsafe static std.ListHead* GetListHead(std.ContainerBase* self)
    {
        std.ListHead* result = CastToListHead(CastToListBase((std.ListBase*)self));
        return result;
    }

    /// <summary>
    /// Reinterprets a node as a pointer slot, so dereferencing the result yields the node's first
    /// field.
    /// </summary>
    internal unsafe static std.TreeNode2** CastNodeToSlot(std.TreeNode2* _Pnode)
    {
        std.TreeNode2** result = (std.TreeNode2**)_Pnode;
        return result;
    }

    internal unsafe static std.TreeNode2** GetNodeSlot(std.TreeNode2* _Pnode)
    {
        std.TreeNode2** result = CastNodeToSlot(_Pnode);
        return result;
    }

    internal unsafe static std.ListHead* CastToHeadNode(std.ListHeadNode* self)
    {
        std.ListHead* result = (std.ListHead*)self;
        return result;
    }

    internal unsafe static std.ListHeadNode* CastToBaseNode(std.ListBase* self)
    {
        std.ListHeadNode* result = (std.ListHeadNode*)self;
        return result;
    }

    internal unsafe static std.ListHead* GetHeadNode(std.ContainerBase* self)
    {
        std.ListHead* result = CastToHeadNode(CastToBaseNode((std.ListBase*)self));
        return result;
    }

    internal unsafe static std.TreeNode2** GetNodeSlotPointer(std.ContainerBase* self)
    {
        std.TreeNode2** result = (std.TreeNode2**)GetHeadNode(self);
        return result;
    }

    /// <summary>
    /// Dereferences twice: first the container's first word (its head node), then that head node's
    /// first field. The result is a slot holding the node the head points to, one level past
    /// GetNodeHeadSlot.
    /// </summary>
    internal unsafe static std.TreeNode2** GetContainerHeadSlot(std.ContainerProxy* self)
    {
        std.TreeNode2** result = GetNodeSlot(*GetNodeSlotPointer((std.ContainerBase*)self));
        return result;
    }

    /// <summary>
    /// Unlike InitIteratorFromContainer, which starts on the head node itself, this starts on the
    /// node stored in the head's first field. The owner recorded is still the container.
    /// </summary>
    internal unsafe static std.ListIterator* InitContainerIterator(std.ContainerProxy* self, std.ListIterator* iterator)
    {
        InitIteratorFromNode(iterator, *GetContainerHeadSlot(self), GetListHead((std.ContainerBase*)self));
        std.ListIterator* result = iterator;
        return result;
    }

    /// <summary>
    /// Zeroes all 8 bytes of the handle word.
    /// </summary>
    internal unsafe static AcDbHandle.HandleOverlay* ClearHandleValue(AcDbHandle.HandleOverlay* self)
    {
        *(long*)self = 0L;
        return self;
    }

    internal unsafe static void SetHandleValue(AcDbHandle* self, ulong val)
    {
        *(long*)self = (long)val;
    }

    /// <summary>
    /// After the clear, SetHandleValue overwrites the same 8 bytes, so the stored word equals
    /// value. For example, CreateHandle(h, 0x2A) leaves 0x2A in h.
    /// </summary>
    internal unsafe static AcDbHandle* CreateHandle(AcDbHandle* self, ulong value)
    {
        ClearHandleValue((AcDbHandle.HandleOverlay*)self);
        SetHandleValue(self, value);
        return self;
    }

    /// <summary>
    /// Forwards to GetDictionaryIteratorObject and returns its status unchanged.
    /// </summary>
    internal unsafe static Acad.ErrorStatus OpenDictionaryEntry(AcDbDictionaryIterator* self, AcDbObject** pObject, AcDb.OpenMode mode)
    {
        Acad.ErrorStatus result = GetDictionaryIteratorObject(self, pObject, mode);
        return result;
    }

    /// <summary>
    /// Tests the half-open range from the address in the first slot up to, but not including, the
    /// one in the last slot. With first 0x1000 and last 0x1010, 0x100C is inside and 0x1010 is not.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool IsPointerInVectorRange(std.UIntVector* self, uint* _Ptr)
    {
        int flag;
        if (_Ptr < IdentityUIntValuePointer(*GetUIntVectorLastSlot((std.UIntVectorProxy*)self)) && IdentityUIntValuePointer(*GetUIntVectorFirstSlot((std.UIntVectorProxy*)self)) <= _Ptr) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }

    internal unsafe static uint* PassThroughUIntPointer(uint* _Val)
    {
        uint* result = _Val;
        return result;
    }

    /// <summary>
    /// PlacementNew returns the address at which to build the element. When it yields null, nothing
    /// is written; otherwise the 4-byte value pointed to by value is copied in.
    /// </summary>
    internal unsafe static void ConstructUIntElement(std.UIntAllocator* self, uint* _Ptr, uint* value)
    {
        uint* slot = (uint*)PlacementNew(4ul, (void*)_Ptr);
        if (slot != null) {
            *slot = *IdentityUIntPointer(value);
        }
    }

    internal unsafe static void ConstructUIntElementFromAlloc(std.UIntAllocator* _Al, uint* _Ptr, uint* value)
    {
        ConstructUIntElement(_Al, _Ptr, IdentityUIntPointer(value));
    }

    internal unsafe static uint* IdentityUIntPointer(uint* _Arg)
    {
        uint* result = _Arg;
        return result;
    }

    /// <summary>
    /// The allocator argument passes through the FromAlloc and plain overloads without being read;
    /// only _Ptr and value decide what gets written.
    /// </summary>
    internal unsafe static void ConstructUIntElementAt(std.UIntAllocatorBase* self, uint* _Ptr, uint* value)
    {
        ConstructUIntElementFromAlloc((std.UIntAllocator*)self, _Ptr, IdentityUIntPointer(value));
    }

    /// <summary>
    /// Subtraction binds tighter than &gt;&gt;, so the byte distance from the last slot's address
    /// to the end slot's address is divided by 4. A 40-byte gap gives 10 elements. Reserve compares
    /// this count against the number of elements requested.
    /// </summary>
    internal unsafe static ulong GetUIntVectorSize(std.UIntVector* self)
    {
        ulong result = (ulong)(*(long*)GetUIntVectorEndSlot((std.UIntVectorProxy*)self) - *(long*)GetUIntVectorLastSlot((std.UIntVectorProxy*)self) >> 2);
        return result;
    }

    /// <summary>
    /// Requests _Count elements of 4 bytes each; the allocator argument is not used.
    /// </summary>
    internal unsafe static uint* AllocateUIntBuffer(std.UIntAllocator* self, ulong _Count)
    {
        uint* result = (uint*)AllocateElements(_Count, 4ul, true);
        return result;
    }

    internal unsafe static uint* AllocateUIntBufferFromBase(std.UIntAllocatorBase* self, ulong _Count)
    {
        uint* result = AllocateUIntBuffer((std.UIntAllocator*)self, _Count);
        return result;
    }

    internal unsafe static uint** AssignUIntPointer(uint** _Dest, uint* _Src)
    {
        *_Dest = _Src;
        uint** result = _Dest;
        return result;
    }

    /// <summary>
    /// The allocator and both tag arguments are only there to select this overload. The copy itself
    /// is CopyUIntBackward over [_First, _Last) into _Dest.
    /// </summary>
    internal unsafe static uint* CopyUIntRange(uint* _First, uint* _Last, uint* _Dest, std.UIntAllocatorBase* allocator, std._Really_trivial_ptr_iterator_tag iteratorTag, std.AllocatorTag allocatorTag)
    {
        uint* result = CopyUIntBackward(_First, _Last, _Dest);
        return result;
    }

    internal unsafe static std._Really_trivial_ptr_iterator_tag* PassThroughIteratorTag(std._Really_trivial_ptr_iterator_tag* self, uint** first, uint** last)
    {
        std._Really_trivial_ptr_iterator_tag* result = self;
        return result;
    }

    internal unsafe static uint* IdentityUIntSource(uint* _Src)
    {
        uint* result = _Src;
        return result;
    }

    /// <summary>
    /// Moves [_First, _Last) into the uninitialized memory at _Ptr, passing the vector
    /// reinterpreted as its allocator base. It returns whatever MoveUIntRangeUninitialized returns.
    /// </summary>
    internal unsafe static uint* InsertUIntRange(std.UIntVector* self, uint* _First, uint* _Last, uint* _Ptr)
    {
        uint* result = MoveUIntRangeUninitialized(_First, _Last, _Ptr, GetUIntBase((std.UIntVectorProxy*)self));
        return result;
    }

    /// <summary>
    /// Byte distance from the first slot to the end slot, divided by 4: the number of uint elements
    /// the current buffer can hold.
    /// </summary>
    internal unsafe static ulong GetUIntVectorCapacity(std.UIntVector* self)
    {
        ulong result = (ulong)(*(long*)GetUIntVectorEndSlot((std.UIntVectorProxy*)self) - *(long*)GetUIntVectorFirstSlot((std.UIntVectorProxy*)self) >> 2);
        return result;
    }

    /// <summary>
    /// This is ulong.MaxValue / 4 (2^62 - 1), the largest element count whose byte size, count * 4,
    /// still fits in 64 bits.
    /// </summary>
    internal unsafe static ulong GetMaxUIntCount(std.UIntAllocator* self)
    {
        ulong result = 4611686018427387903ul;
        return result;
    }

    internal unsafe static ulong GetMaxUIntCountFromAlloc(std.UIntAllocator* _Al)
    {
        ulong result = GetMaxUIntCount(_Al);
        return result;
    }

    internal unsafe static ulong GetMaxUIntCountFromBase(std.UIntAllocatorBase* self, std.NilTag nil)
    {
        ulong result = GetMaxUIntCountFromAlloc((std.UIntAllocator*)self);
        return result;
    }

    internal unsafe static std.UIntAllocatorBase* CastToUIntBase(std.UIntProxyBase* self)
    {
        std.UIntAllocatorBase* result = (std.UIntAllocatorBase*)self;
        return result;
    }

    internal unsafe static std.UIntAllocatorBase* CastToUIntProxyBase(std.UIntVectorProxy* self)
    {
        std.UIntAllocatorBase* result = CastToUIntBase((std.UIntProxyBase*)self);
        return result;
    }

    internal unsafe static ulong GetMaxUIntVectorSize(std.UIntVector* self)
    {
        ulong result;
        result = GetMaxUIntCountFromBase(CastToUIntProxyBase((std.UIntVectorProxy*)self), default(std.NilTag));
        return result;
    }

    /// <summary>
    /// Proposes the current capacity plus half, rounded down. It falls back to 0 when capacity plus
    /// half would pass the maximum size, and in every case raises the result to at least _Count.
    /// With capacity 10: _Count 12 gives 15, and _Count 20 gives 20. An empty vector (capacity 0)
    /// gets exactly _Count.
    /// </summary>
    internal unsafe static ulong CalculateUIntGrowCapacity(std.UIntVector* self, ulong _Count)
    {
        ulong capacity = GetUIntVectorCapacity(self);
        long grown;
        if (GetMaxUIntVectorSize(self) - capacity / 2ul < capacity) {
            grown = 0L;
        } else {
            grown = (long)(capacity + capacity / 2ul);
        }
        capacity = (ulong)grown;
        if (capacity < _Count) {
            capacity = _Count;
        }
        ulong result = capacity;
        return result;
    }

    /// <summary>
    /// _Count is the number of extra elements needed. Nothing happens when the room between the
    /// last and end slots already holds them. Otherwise the overflow check must run first, so that
    /// count + _Count cannot pass the maximum before the grown capacity is computed. Example: count
    /// 8, room 2, _Count 5 leads to a reallocation sized by CalculateUIntGrowCapacity(self, 13).
    /// </summary>
    internal unsafe static void ReserveUIntVectorCapacity(std.UIntVector* self, ulong _Count)
    {
        if (GetUIntVectorSize(self) < _Count) {
            if (GetMaxUIntVectorSize(self) - GetUIntVectorCount(self) < _Count) {
                ThrowUIntVectorTooLong(self);
            }
            ReallocateUIntVector(self, CalculateUIntGrowCapacity(self, GetUIntVectorCount(self) + _Count));
        }
    }

    /// <summary>
    /// Empty body; the vector and range arguments are not read.
    /// </summary>
    internal unsafe static void NoOpUIntRange(std.UIntVector* self, uint* first, uint* last)
    {
    }

    /// <summary>
    /// Same placement-and-copy pattern as ConstructUIntElement: a null slot from PlacementNew skips
    /// the write.
    /// </summary>
    internal unsafe static void ConstructUIntValue(std.UIntAllocator* self, uint* _Ptr, uint* value)
    {
        uint* slot = (uint*)PlacementNew(4ul, (void*)_Ptr);
        if (slot != null) {
            *slot = *IdentityUIntValue(value);
        }
    }

    internal unsafe static void ConstructUIntValueFromAlloc(std.UIntAllocator* _Al, uint* _Ptr, uint* value)
    {
        ConstructUIntValue(_Al, _Ptr, IdentityUIntValue(value));
    }

    internal unsafe static uint* IdentityUIntValue(uint* _Arg)
    {
        uint* result = _Arg;
        return result;
    }

    internal unsafe static void ConstructUIntValueAt(std.UIntAllocatorBase* self, uint* _Ptr, uint* value)
    {
        ConstructUIntValueFromAlloc((std.UIntAllocator*)self, _Ptr, IdentityUIntValue(value));
    }

    internal unsafe static uint* IdentityUIntValuePointer(uint* _Ptr)
    {
        uint* result = _Ptr;
        return result;
    }

    internal unsafe static std.UIntAllocator* PassThroughUIntAllocator(std.UIntAllocator* self)
    {
        return self;
    }

    internal unsafe static std.UIntAllocatorBase* InitUIntAllocatorBase(std.UIntAllocatorBase* self)
    {
        PassThroughUIntAllocator((std.UIntAllocator*)self);
        return self;
    }

    /// <summary>
    /// The allocator step changes nothing, so all setup of the pointer slots is left to
    /// InitUIntStorage at the same address. The tag argument only selects this overload.
    /// </summary>
    internal unsafe static std.UIntProxyBase* InitUIntProxyZeroed(std.UIntProxyBase* self, std._Zero_then_variadic_args_t tag)
    {
        InitUIntAllocatorBase((std.UIntAllocatorBase*)self);
        InitUIntStorage((std.UIntStorage*)self);
        return self;
    }

    internal unsafe static std.UIntVectorProxy* InitUIntVectorProxy(std.UIntVectorProxy* self)
    {
        InitUIntProxyZeroed((std.UIntProxyBase*)self, default(std._Zero_then_variadic_args_t));
        return self;
    }

    /// <summary>
    /// Initializes a vector in place through the proxy and zeroed-proxy chain and returns the same
    /// address.
    /// </summary>
    internal unsafe static std.UIntVector* InitUIntVectorBase(std.UIntVector* self)
    {
        InitUIntVectorProxy((std.UIntVectorProxy*)self);
        return self;
    }

    internal unsafe static int* IdentityIntPointer(int* _Val)
    {
        int* result = _Val;
        return result;
    }

    /// <summary>
    /// Constructs a signed 4-byte int at _Ptr through PlacementNew, writing only when the returned
    /// slot is not null.
    /// </summary>
    internal unsafe static void ConstructIntElement(std.IntAllocator* self, int* _Ptr, int* value)
    {
        int* slot = (int*)PlacementNew(4ul, (void*)_Ptr);
        if (slot != null) {
            *slot = *IdentityIntValue(value);
        }
    }

    internal unsafe static void ConstructIntElementFromAlloc(std.IntAllocator* _Al, int* _Ptr, int* value)
    {
        ConstructIntElement(_Al, _Ptr, IdentityIntValue(value));
    }

    internal unsafe static int* IdentityIntValue(int* _Arg)
    {
        int* result = _Arg;
        return result;
    }

    /// <summary>
    /// Forwarding chain ending in ConstructIntElement; the allocator is never read, and value
    /// passes through identity helpers unchanged.
    /// </summary>
    internal unsafe static void ConstructIntElementAt(std.IntAllocatorBase* self, int* _Ptr, int* value)
    {
        ConstructIntElementFromAlloc((std.IntAllocator*)self, _Ptr, IdentityIntValue(value));
    }

    /// <summary>
    /// Same behaviour as ConstructIntElement, reached through the IdentityIntValuePointer chain
    /// instead.
    /// </summary>
    internal unsafe static void ConstructIntValue(std.IntAllocator* self, int* _Ptr, int* value)
    {
        int* slot = (int*)PlacementNew(4ul, (void*)_Ptr);
        if (slot != null) {
            *slot = *IdentityIntValuePointer(value);
        }
    }

    internal unsafe static void ConstructIntValueFromAlloc(std.IntAllocator* _Al, int* _Ptr, int* value)
    {
        ConstructIntValue(_Al, _Ptr, IdentityIntValuePointer(value));
    }

    internal unsafe static int* IdentityIntValuePointer(int* _Arg)
    {
        int* result = _Arg;
        return result;
    }

    internal unsafe static void ConstructIntValueAt(std.IntAllocatorBase* self, int* _Ptr, int* value)
    {
        ConstructIntValueFromAlloc((std.IntAllocator*)self, _Ptr, IdentityIntValuePointer(value));
    }

    /// <summary>
    /// GetByteVectorEndSlot reads the storage's first word, so this tests the half-open range from
    /// that first address up to, but not including, the address in the last slot.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool IsBytePointerInVectorRange(std.ByteVector* self, byte* _Ptr)
    {
        int flag;
        if (_Ptr < IdentityBytePointerValue(*GetByteVectorLastSlot((std.ByteContainerProxy*)self)) && IdentityBytePointerValue(*GetByteVectorEndSlot((std.ByteContainerProxy*)self)) <= _Ptr) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }

    internal unsafe static byte* IdentityBytePointer(byte* _Val)
    {
        byte* result = _Val;
        return result;
    }

    /// <summary>
    /// Builds one byte at _Ptr via a 1-byte PlacementNew, writing only when the returned slot is
    /// not null.
    /// </summary>
    internal unsafe static void ConstructByteElement(std.ByteAllocator* self, byte* _Ptr, byte* value)
    {
        byte* slot = (byte*)PlacementNew(1ul, (void*)_Ptr);
        if (slot != null) {
            *slot = *IdentityByteValue(value);
        }
    }

    internal unsafe static void ConstructByteElementFromAlloc(std.ByteAllocator* _Al, byte* _Ptr, byte* value)
    {
        ConstructByteElement(_Al, _Ptr, IdentityByteValue(value));
    }

    internal unsafe static byte* IdentityByteValue(byte* _Arg)
    {
        byte* result = _Arg;
        return result;
    }

    internal unsafe static void ConstructByteElementAt(std.ByteAllocatorBase* self, byte* _Ptr, byte* value)
    {
        ConstructByteElementFromAlloc((std.ByteAllocator*)self, _Ptr, IdentityByteValue(value));
    }

    /// <summary>
    /// Elements are 1 byte, so no shift is needed. The result is the number of bytes between the
    /// last slot and the limit slot, the free room that Reserve checks.
    /// </summary>
    internal unsafe static ulong GetByteVectorCapacity(std.ByteVector* self)
    {
        ulong result = (ulong)(*(long*)GetByteVectorLimitSlot((std.ByteContainerProxy*)self) - *(long*)GetByteVectorLastSlot((std.ByteContainerProxy*)self));
        return result;
    }

    /// <summary>
    /// Requests _Count single-byte elements; the allocator argument is not used.
    /// </summary>
    internal unsafe static byte* AllocateByteBuffer(std.ByteAllocator* self, ulong _Count)
    {
        byte* result = (byte*)AllocateElements(_Count, 1ul, true);
        return result;
    }

    internal unsafe static byte* AllocateByteBufferFromBase(std.ByteAllocatorBase* self, ulong _Count)
    {
        byte* result = AllocateByteBuffer((std.ByteAllocator*)self, _Count);
        return result;
    }

    internal unsafe static byte** AssignBytePointer(byte** _Dest, byte* _Src)
    {
        *_Dest = _Src;
        byte** result = _Dest;
        return result;
    }

    /// <summary>
    /// As with CopyUIntRange, only first, last and destination reach CopyByteBackward.
    /// </summary>
    internal unsafe static byte* CopyByteRange(byte* _First, byte* _Last, byte* _Dest, std.ByteAllocatorBase* allocator, std._Really_trivial_ptr_iterator_tag iteratorTag, std.AllocatorTag allocatorTag)
    {
        byte* result = CopyByteBackward(_First, _Last, _Dest);
        return result;
    }

    internal unsafe static std._Really_trivial_ptr_iterator_tag* PassThroughByteIteratorTag(std._Really_trivial_ptr_iterator_tag* self, byte** first, byte** last)
    {
        std._Really_trivial_ptr_iterator_tag* result = self;
        return result;
    }

    internal unsafe static byte* IdentityByteSource(byte* _Src)
    {
        byte* result = _Src;
        return result;
    }

    /// <summary>
    /// Moves [_First, _Last) into uninitialized memory at _Ptr, using the vector viewed as its
    /// allocator base.
    /// </summary>
    internal unsafe static byte* InsertByteRange(std.ByteVector* self, byte* _First, byte* _Last, byte* _Ptr)
    {
        byte* result = MoveByteRangeUninitialized(_First, _Last, _Ptr, GetByteProxy((std.ByteContainerProxy*)self));
        return result;
    }

    /// <summary>
    /// Empty body, so the destroy chain from DestroyByteRangeInVector ends here without touching
    /// memory.
    /// </summary>
    internal unsafe static void DestroyByteRange(byte* first, byte* last, std.ByteAllocatorBase* allocator, std.AllocatorTag tag)
    {
    }

    internal unsafe static void DestroyByteRangeWithAlloc(byte* _First, byte* _Last, std.ByteAllocatorBase* _Al)
    {
        DestroyByteRange(_First, _Last, _Al, default(std.AllocatorTag));
    }

    internal unsafe static void DestroyByteRangeInVector(std.ByteVector* self, byte* _First, byte* _Last)
    {
        DestroyByteRangeWithAlloc(_First, _Last, GetByteProxy((std.ByteContainerProxy*)self));
    }

    /// <summary>
    /// Passes an element size of 1, so _Count is also the byte count released.
    /// </summary>
    internal unsafe static void DeallocateByteBuffer(std.ByteAllocator* self, byte* _Ptr, ulong _Count)
    {
        DeallocateElements((void*)_Ptr, _Count, 1ul);
    }

    internal unsafe static void DeallocateByteBufferFromBase(std.ByteAllocatorBase* self, byte* _Ptr, ulong _Count)
    {
        DeallocateByteBuffer((std.ByteAllocator*)self, _Ptr, _Count);
    }

    /// <summary>
    /// Only calls OrphanAllIterators on the storage address; no memory is released here.
    /// </summary>
    internal unsafe static void FreeByteVectorStorage(std.ByteContainerProxy* self)
    {
        OrphanAllIterators((std._Container_base0*)GetByteStorage(self));
    }

    internal unsafe static byte** GetByteVectorStorage(std.ByteContainerProxy* self)
    {
        byte** result = (byte**)GetByteStorage(self);
        return result;
    }

    /// <summary>
    /// Distance from the storage's first word, read through GetByteVectorEndSlot, to the limit
    /// slot: the total bytes allocated. CalculateByteGrowCapacity grows from this value.
    /// </summary>
    internal unsafe static ulong GetByteVectorSize(std.ByteVector* self)
    {
        ulong result = (ulong)(*(long*)GetByteVectorLimitSlot((std.ByteContainerProxy*)self) - *(long*)GetByteVectorEndSlot((std.ByteContainerProxy*)self));
        return result;
    }

    /// <summary>
    /// With 1-byte elements the byte size never exceeds the count, so the full ulong range is
    /// allowed.
    /// </summary>
    internal unsafe static ulong GetMaxByteCount(std.ByteAllocator* self)
    {
        ulong result = ulong.MaxValue;
        return result;
    }

    internal unsafe static ulong GetMaxByteCountFromAlloc(std.ByteAllocator* _Al)
    {
        ulong result = GetMaxByteCount(_Al);
        return result;
    }

    internal unsafe static ulong GetMaxByteCountFromBase(std.ByteAllocatorBase* self, std.NilTag nil)
    {
        ulong result = GetMaxByteCountFromAlloc((std.ByteAllocator*)self);
        return result;
    }

    internal unsafe static std.ByteAllocatorBase* CastToByteBase(std.ByteProxyBase* self)
    {
        std.ByteAllocatorBase* result = (std.ByteAllocatorBase*)self;
        return result;
    }

    internal unsafe static std.ByteAllocatorBase* GetByteBase(std.ByteContainerProxy* self)
    {
        std.ByteAllocatorBase* result = CastToByteBase((std.ByteProxyBase*)self);
        return result;
    }

    internal unsafe static ulong GetMaxByteVectorSize(std.ByteVector* self)
    {
        ulong result;
        result = GetMaxByteCountFromBase(GetByteBase((std.ByteContainerProxy*)self), default(std.NilTag));
        return result;
    }

    /// <summary>
    /// Same growth-by-half rule as the uint version, applied to the allocated size. Allocated 120,
    /// need 130 gives 180. Allocated 0 gives exactly _Count.
    /// </summary>
    internal unsafe static ulong CalculateByteGrowCapacity(std.ByteVector* self, ulong _Count)
    {
        ulong capacity = GetByteVectorSize(self);
        long grown;
        if (GetMaxByteVectorSize(self) - capacity / 2ul < capacity) {
            grown = 0L;
        } else {
            grown = (long)(capacity + capacity / 2ul);
        }
        capacity = (ulong)grown;
        if (capacity < _Count) {
            capacity = _Count;
        }
        ulong result = capacity;
        return result;
    }

    /// <summary>
    /// Reallocates only when the free room between the last and limit slots is below _Count. The
    /// overflow check guards bytes in use + _Count before growing. Example: first 0, last 100,
    /// limit 120, _Count 30 means room 20 &lt; 30, and the target becomes
    /// CalculateByteGrowCapacity(self, 130), which is 180.
    /// </summary>
    internal unsafe static void ReserveByteVectorCapacity(std.ByteVector* self, ulong _Count)
    {
        if (GetByteVectorCapacity(self) < _Count) {
            if (GetMaxByteVectorSize(self) - GetByteVectorRemaining(self) < _Count) {
                ThrowByteVectorTooLong(self);
            }
            ReallocateByteVector(self, CalculateByteGrowCapacity(self, GetByteVectorRemaining(self) + _Count));
        }
    }

    internal unsafe static void NoOpByteRange(std.ByteVector* self, byte* first, byte* last)
    {
    }

    /// <summary>
    /// Same single-byte placement copy as ConstructByteElement, reached through
    /// IdentityByteValuePointer.
    /// </summary>
    internal unsafe static void ConstructByteValue(std.ByteAllocator* self, byte* _Ptr, byte* value)
    {
        byte* slot = (byte*)PlacementNew(1ul, (void*)_Ptr);
        if (slot != null) {
            *slot = *IdentityByteValuePointer(value);
        }
    }

    internal unsafe static void ConstructByteValueFromAlloc(std.ByteAllocator* _Al, byte* _Ptr, byte* value)
    {
        ConstructByteValue(_Al, _Ptr, IdentityByteValuePointer(value));
    }

    internal unsafe static byte* IdentityByteValuePointer(byte* _Arg)
    {
        byte* result = _Arg;
        return result;
    }

    internal unsafe static void ConstructByteValueAt(std.ByteAllocatorBase* self, byte* _Ptr, byte* value)
    {
        ConstructByteValueFromAlloc((std.ByteAllocator*)self, _Ptr, IdentityByteValuePointer(value));
    }

    internal unsafe static std.ByteAllocatorBase* CastToByteProxy(std.ByteProxyBase* self)
    {
        std.ByteAllocatorBase* result = (std.ByteAllocatorBase*)self;
        return result;
    }

    internal unsafe static std.ByteAllocatorBase* GetByteProxy(std.ByteContainerProxy* self)
    {
        std.ByteAllocatorBase* result = CastToByteProxy((std.ByteProxyBase*)self);
        return result;
    }

    internal unsafe static byte* IdentityBytePointerValue(byte* _Ptr)
    {
        byte* result = _Ptr;
        return result;
    }

    internal unsafe static std.ByteStorage* CastToByteStorage(std.ByteProxyBase* self)
    {
        std.ByteStorage* result = (std.ByteStorage*)self;
        return result;
    }

    internal unsafe static std.ByteStorage* GetByteStorage(std.ByteContainerProxy* self)
    {
        std.ByteStorage* result = CastToByteStorage((std.ByteProxyBase*)self);
        return result;
    }

    internal unsafe static std.ByteStorage* CastToByteStorageAlt(std.ByteProxyBase* self)
    {
        std.ByteStorage* result = (std.ByteStorage*)self;
        return result;
    }

    internal unsafe static std.ByteStorage* GetByteStorageAlt(std.ByteContainerProxy* self)
    {
        std.ByteStorage* result = CastToByteStorageAlt((std.ByteProxyBase*)self);
        return result;
    }

    /// <summary>
    /// Returns the storage address itself as a byte pointer slot, so *result is the storage's first
    /// word. The byte range and size helpers use it as the start of the buffer.
    /// </summary>
    internal unsafe static byte** GetByteVectorEndSlot(std.ByteContainerProxy* self)
    {
        byte** result = (byte**)GetByteStorageAlt(self);
        return result;
    }

    /// <summary>
    /// Bytes in use: the last slot's address minus the storage's first word.
    /// </summary>
    internal unsafe static ulong GetByteVectorRemaining(std.ByteVector* self)
    {
        ulong result = (ulong)(*(long*)GetByteVectorLastSlot((std.ByteContainerProxy*)self) - *(long*)GetByteVectorEndSlot((std.ByteContainerProxy*)self));
        return result;
    }

    internal unsafe static std.UIntStorage* CastToUIntStorage(std.UIntProxyBase* self)
    {
        std.UIntStorage* result = (std.UIntStorage*)self;
        return result;
    }

    internal unsafe static std.UIntStorage* GetUIntStorage(std.UIntVectorProxy* self)
    {
        std.UIntStorage* result = CastToUIntStorage((std.UIntProxyBase*)self);
        return result;
    }

    /// <summary>
    /// The uint storage's first word is the start-of-buffer slot. Count, capacity and the range
    /// test all subtract it.
    /// </summary>
    internal unsafe static uint** GetUIntVectorFirstSlot(std.UIntVectorProxy* self)
    {
        uint** result = (uint**)GetUIntStorage(self);
        return result;
    }

    /// <summary>
    /// Elements in use: the byte distance from the first slot to the last slot, divided by 4. A
    /// 24-byte gap gives 6.
    /// </summary>
    internal unsafe static ulong GetUIntVectorCount(std.UIntVector* self)
    {
        ulong result = (ulong)(*(long*)GetUIntVectorLastSlot((std.UIntVectorProxy*)self) - *(long*)GetUIntVectorFirstSlot((std.UIntVectorProxy*)self) >> 2);
        return result;
    }

    /// <summary>
    /// Like the byte version, this only orphans iterators on the storage and releases nothing.
    /// </summary>
    internal unsafe static void FreeUIntVectorStorage(std.UIntVectorProxy* self)
    {
        OrphanAllIterators((std._Container_base0*)GetUIntStorageAlt(self));
    }

    /// <summary>
    /// Empty body; uint elements need no per-element work, so the destroy chain ends here.
    /// </summary>
    internal unsafe static void DestroyUIntRange(uint* first, uint* last, std.UIntAllocatorBase* allocator, std.AllocatorTag tag)
    {
    }

    internal unsafe static void DestroyUIntRangeWithAlloc(uint* _First, uint* _Last, std.UIntAllocatorBase* _Al)
    {
        DestroyUIntRange(_First, _Last, _Al, default(std.AllocatorTag));
    }

    internal unsafe static void DestroyUIntRangeInVector(std.UIntVector* self, uint* _First, uint* _Last)
    {
        DestroyUIntRangeWithAlloc(_First, _Last, GetUIntBase((std.UIntVectorProxy*)self));
    }

    /// <summary>
    /// Element size 4, so the allocator is told _Count * 4 bytes.
    /// </summary>
    internal unsafe static void DeallocateUIntBuffer(std.UIntAllocator* self, uint* _Ptr, ulong _Count)
    {
        DeallocateElements((void*)_Ptr, _Count, 4ul);
    }

    internal unsafe static void DeallocateUIntBufferFromBase(std.UIntAllocatorBase* self, uint* _Ptr, ulong _Count)
    {
        DeallocateUIntBuffer((std.UIntAllocator*)self, _Ptr, _Count);
    }

    internal unsafe static std.UIntAllocatorBase* CastToUIntBaseAlt(std.UIntProxyBase* self)
    {
        std.UIntAllocatorBase* result = (std.UIntAllocatorBase*)self;
        return result;
    }

    internal unsafe static std.UIntAllocatorBase* GetUIntBase(std.UIntVectorProxy* self)
    {
        std.UIntAllocatorBase* result = CastToUIntBaseAlt((std.UIntProxyBase*)self);
        return result;
    }

    internal unsafe static uint** GetUIntVectorStorage(std.UIntVectorProxy* self)
    {
        uint** result = (uint**)GetUIntStorageAlt(self);
        return result;
    }

    internal unsafe static std.UIntStorage* CastToUIntStorageAlt(std.UIntProxyBase* self)
    {
        std.UIntStorage* result = (std.UIntStorage*)self;
        return result;
    }

    internal unsafe static std.UIntStorage* GetUIntStorageAlt(std.UIntVectorProxy* self)
    {
        std.UIntStorage* result = CastToUIntStorageAlt((std.UIntProxyBase*)self);
        return result;
    }

    /// <summary>
    /// Runs only when the first slot is non-null, so clearing an already empty vector does nothing.
    /// The order matters: iterators are orphaned and the range destroyed before deallocation. The
    /// element count passed on is (end - first) / 4; for first 0x2000 and end 0x2020 that is 8. All
    /// three slots are zeroed last, because deallocation still reads them and a second call must
    /// see an empty vector.
    /// </summary>
    internal unsafe static void ClearUIntVector(std.UIntVector* self)
    {
        std.UIntVectorProxy* proxy = (std.UIntVectorProxy*)self;
        if (*(long*)GetUIntVectorStorage(proxy) != 0L) {
            FreeUIntVectorStorage(proxy);
            DestroyUIntRangeInVector(self, *GetUIntVectorStorage(proxy), *GetUIntVectorLastSlotAlt(proxy));
            DeallocateUIntBufferFromBase(GetUIntBase(proxy), *GetUIntVectorStorage(proxy), (ulong)(*(long*)GetUIntVectorEndSlotAlt(proxy) - *(long*)GetUIntVectorStorage(proxy) >> 2));
            *(long*)GetUIntVectorStorage(proxy) = 0L;
            *(long*)GetUIntVectorLastSlotAlt(proxy) = 0L;
            *(long*)GetUIntVectorEndSlotAlt(proxy) = 0L;
        }
    }

    /// <summary>
    /// Same effect as ClearUIntVector: afterwards the first, last and end slots are all zero.
    /// </summary>
    internal unsafe static void ResetUIntVector(std.UIntVector* self)
    {
        ClearUIntVector(self);
    }

    /// <summary>
    /// Stores value under the "String" type key at index through SetValue.
    /// </summary>
    internal unsafe static void SetStringValue(DwgRWFiler* self, int index, string value)
    {
        SetValue(self, "String", index, value);
    }

    /// <summary>
    /// The record's first 8 bytes hold a GCHandle converted to an integer. The explicit
    /// IntPtr-to-GCHandle conversion throws InvalidOperationException when that word is zero. The
    /// cast of Target throws InvalidCastException if the target is not a List&lt;DwgField&gt;, and
    /// yields null when the target is null. The handle is not freed here, so the list stays
    /// reachable after the call.
    /// </summary>
    [SecuritySafeCritical]
    internal unsafe static System.Collections.Generic.List<DwgField> GetFieldListFromHandle(OpaqueRecord03* self)
    {
        System.Collections.Generic.List<DwgField> result;
        IntPtr handle = new IntPtr(*(long*)self);
        System.Runtime.InteropServices.GCHandle h = (System.Runtime.InteropServices.GCHandle)handle;
        result = (System.Collections.Generic.List<DwgField>)h.Target;
        return result;
    }

    /// <summary>
    /// A missing entry becomes string.Empty rather than null. A stored value that is not a string
    /// makes the cast throw InvalidCastException.
    /// </summary>
    internal unsafe static string GetStringValue(DwgRWFiler* self, int index)
    {
        object value = null;
        value = GetValue(self, "String", index);
        string result;
        if (value != null)
        {
            result = (string)value;
        }
        else
        {
            result = string.Empty;
        }
        return result;
    }

    /// <summary>
    /// Reads only the first 4 bytes of the 8-byte handle, which on little-endian hardware is the
    /// low half. For example, 0x0000000100000002 gives 2.
    /// </summary>
    internal unsafe static uint HandleToUInt32(AcDbHandle* self)
    {
        uint result = (uint)(*(int*)self);
        return result;
    }

    /// <summary>
    /// Supplies the string length from GetCStringLength(_Ptr) as the fourth argument and forwards
    /// to the four-argument overload.
    /// </summary>
    internal unsafe static ulong GetNarrowStringLength(std.ElementPointer* self, char* _Ptr, ulong _Off)
    {
        ulong result = GetNarrowStringLength(self, _Ptr, _Off, GetCStringLength(_Ptr));
        return result;
    }

    /// <summary>
    /// Address arithmetic only: the first slot plus _Pos * 8, with no comparison against the count,
    /// so the caller must keep _Pos below it. _Pos 3 lands 24 bytes past the start.
    /// </summary>
    internal unsafe static ulong* GetULongElementAt(std.ULongVector* self, ulong _Pos)
    {
        ulong* result = (ulong*)(*(long*)GetULongVectorFirstSlot((std.ULongContainer*)self) + (long)(_Pos * 8ul));
        return result;
    }

    /// <summary>
    /// Fills the trailing argument of the five-argument overload with 0 and returns its status
    /// unchanged.
    /// </summary>
    internal unsafe static Acad.ErrorStatus acdbOpenObject(AcDbObject** pObj, AcDbObjectId id, AcDb.OpenMode mode, [MarshalAs(UnmanagedType.U1)] bool openErased)
    {
        Acad.ErrorStatus result = acdbOpenObject(pObj, id, mode, openErased, 0L);
        return result;
    }

    /// <summary>
    /// Forwards to GetDictionaryEntry with the same name, output slot and mode.
    /// </summary>
    internal unsafe static Acad.ErrorStatus OpenDictionaryEntryByName(AcDbDictionary* self, char* entryName, AcDbObject** entryObj, AcDb.OpenMode mode)
    {
        Acad.ErrorStatus result = GetDictionaryEntry(self, entryName, entryObj, mode);
        return result;
    }

    internal unsafe static std.MapHead* CastToMapHead(std.MapHeadBase* self)
    {
        std.MapHead* result = (std.MapHead*)self;
        return result;
    }

    internal unsafe static std.MapHead* GetMapHead(std.MapBase* self)
    {
        std.MapHead* result = CastToMapHead((std.MapHeadBase*)self);
        return result;
    }

    /// <summary>
    /// The map base's own address, read as a slot holding a pointer to the first element.
    /// </summary>
    internal unsafe static void*** GetMapSlot(std.MapBase* self)
    {
        void*** result = (void***)GetMapHead(self);
        return result;
    }

    /// <summary>
    /// Elements are 8-byte pointers, hence &gt;&gt; 3. A 48-byte gap between first and last is 6
    /// entries.
    /// </summary>
    internal unsafe static ulong GetMapCount(std.MapVector* self)
    {
        ulong result = (ulong)(*(long*)GetMapLastSlot((std.MapBase*)self) - *(long*)GetMapSlot((std.MapBase*)self) >> 3);
        return result;
    }

    /// <summary>
    /// DataType elements are stepped in 4-byte units from the first slot. _Pos 2 is 8 bytes in;
    /// nothing is range-checked.
    /// </summary>
    internal unsafe static DataType* GetDataTypeAt(std.DataTypeVector* self, ulong _Pos)
    {
        DataType* result = (DataType*)(*(long*)GetDataTypeVectorFirstSlot((std.DataTypeStorage*)self) + (long)(_Pos * 4ul));
        return result;
    }

    /// <summary>
    /// Pointer elements are stepped in 8-byte units from the pointer vector's first slot, with no
    /// range check.
    /// </summary>
    internal unsafe static void** GetMapValueAt(std.MapVector* self, ulong _Pos)
    {
        void** result = (void**)(*(long*)GetPointerVectorFirstSlot((std.MapBase*)self) + (long)(_Pos * 8ul));
        return result;
    }

    /// <summary>
    /// Returns the pointer, not the value. On a tie, _Left is returned, because only a strict
    /// less-than selects _Right.
    /// </summary>
    internal unsafe static int* MaxIntPointer(int* _Left, int* _Right)
    {
        int* larger;
        if (*_Left < *_Right) {
            larger = _Right;
        } else {
            larger = _Left;
        }
        int* result = larger;
        return result;
    }

    /// <summary>
    /// Copies the 8-byte id word and returns the destination so assignments can be chained.
    /// </summary>
    internal unsafe static AcDbObjectId* AssignObjectId(AcDbObjectId* self, AcDbObjectId* other)
    {
        *(long*)self = *(long*)other;
        AcDbObjectId* result = self;
        return result;
    }

    internal unsafe static AcDbObjectId* IdentityObjectId(AcDbObjectId* _Arg)
    {
        AcDbObjectId* result = _Arg;
        return result;
    }

    /// <summary>
    /// Zeroes the 8-byte id word in place and returns the same id.
    /// </summary>
    internal unsafe static AcDbObjectId* SetNullObjectId(AcDbObjectId* self)
    {
        *(long*)self = 0L;
        return self;
    }

    internal unsafe static void CopyObjectIdBlock([MarshalAs(UnmanagedType.U1)] bool bSameBuffer, AcDbObjectId* pDest, ulong nBufLen, AcDbObjectId* pSource, ulong nCount)
    {
    }

    /// <summary>
    /// Checks run in a fixed order: zero size, then destination, then source, then room. A zero
    /// _SourceSize returns 0 even when either pointer is null. A null destination or source sets
    /// errno to 22 (EINVAL) and returns 22, after calling the invalid-parameter handler. A
    /// destination smaller than the source gives 34 (ERANGE). Only when all checks pass is memmove
    /// called, which allows the two ranges to overlap.
    /// </summary>
    internal unsafe static int MemMoveSafe(void* _Destination, ulong _DestinationSize, void* _Source, ulong _SourceSize)
    {
        int result;
        if (_SourceSize == 0ul)
        {
            result = 0;
        }
        else
        {
            int destinationValid;
            if (_Destination != null)
            {
                destinationValid = 1;
            }
            else
            {
                destinationValid = 0;
            }
            if (destinationValid == 0)
            {
                *_errno() = 22;
                _invalid_parameter_noinfo();
                result = 22;
            }
            else
            {
                int sourceValid;
                if (_Source != null)
                {
                    sourceValid = 1;
                }
                else
                {
                    sourceValid = 0;
                }
                if (sourceValid == 0)
                {
                    *_errno() = 22;
                    _invalid_parameter_noinfo();
                    result = 22;
                }
                else
                {
                    int sizeValid;
                    if (_DestinationSize >= _SourceSize)
                    {
                        sizeValid = 1;
                    }
                    else
                    {
                        sizeValid = 0;
                    }
                    if (sizeValid == 0)
                    {
                        *_errno() = 34;
                        _invalid_parameter_noinfo();
                        result = 34;
                    }
                    else
                    {
                        memmove(_Destination, _Source, _SourceSize);
                        result = 0;
                    }
                }
            }
        }
        return result;
    }

    /// <summary>
    /// A zero size returns 0, and a null destination returns 22 as in MemMoveSafe. The memcpy fast
    /// path needs a non-null source and enough room. On any other path the destination is
    /// zero-filled for its full _DestinationSize before the error is reported. A null source then
    /// yields 22, and a too-small destination yields 34.
    /// </summary>
    internal unsafe static int MemCopySafe(void* _Destination, ulong _DestinationSize, void* _Source, ulong _SourceSize)
    {
        int result;
        if (_SourceSize == 0ul)
        {
            result = 0;
        }
        else
        {
            int destinationValid;
            if (_Destination != null)
            {
                destinationValid = 1;
            }
            else
            {
                destinationValid = 0;
            }
            if (destinationValid == 0)
            {
                *_errno() = 22;
                _invalid_parameter_noinfo();
                result = 22;
            }
            else if (_Source != null && _DestinationSize >= _SourceSize)
            {
                memcpy(_Destination, _Source, _SourceSize);
                result = 0;
            }
            else
            {
                memset(_Destination, 0, _DestinationSize);
                int sourceValid;
                if (_Source != null)
                {
                    sourceValid = 1;
                }
                else
                {
                    sourceValid = 0;
                }
                if (sourceValid == 0)
                {
                    *_errno() = 22;
                    _invalid_parameter_noinfo();
                    result = 22;
                }
                else
                {
                    int sizeValid;
                    if (_DestinationSize >= _SourceSize)
                    {
                        sizeValid = 1;
                    }
                    else
                    {
                        sizeValid = 0;
                    }
                    if (sizeValid == 0)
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
            }
        }
        return result;
    }

    /// <summary>
    /// Object ids are 8 bytes, so both lengths are multiplied by 8. With bSameBuffer the copy goes
    /// through MemMoveSafe, which tolerates overlap; otherwise it uses MemCopySafe. The status from
    /// either is not returned, so a short buffer (nBufLen 4, nCount 5, 32 bytes of room for 40)
    /// shows up only through errno and the invalid-parameter handler. A count of zero skips the
    /// copy entirely.
    /// </summary>
    internal unsafe static void CopyObjectIds(AcDbObjectId* pDest, ulong nBufLen, AcDbObjectId* pSource, ulong nCount, [MarshalAs(UnmanagedType.U1)] bool bSameBuffer)
    {
        CopyObjectIdBlock(bSameBuffer, pDest, nBufLen, pSource, nCount);
        if (nCount > 0ul)
        {
            if (bSameBuffer)
            {
                MemMoveSafe((void*)pDest, nBufLen * 8ul, (void*)pSource, nCount * 8ul);
            }
            else
            {
                MemCopySafe((void*)pDest, nBufLen * 8ul, (void*)pSource, nCount * 8ul);
            }
        }
    }

    /// <summary>
    /// Sets the iterator to the element pointer in the first slot and records the pointer vector's
    /// proxy as its owning container.
    /// </summary>
    internal unsafe static std.MapIterator* GetMapIteratorBegin(std.MapVector* self, std.MapIterator* iterator)
    {
        InitVectorIteratorCopy(iterator, *(void***)GetPointerVectorFirstSlot((std.MapBase*)self), (std._Container_base0*)GetPointerVectorProxy((std.MapBase*)self));
        std.MapIterator* result = iterator;
        return result;
    }

    /// <summary>
    /// Advances the iterator by one 8-byte pointer element. Nothing stops it from stepping past the
    /// end, so callers must compare against an end iterator.
    /// </summary>
    internal unsafe static std.IteratorBase2* IncrementMapIterator(std.IteratorBase2* self)
    {
        *(long*)self = *(long*)self + 8L;
        std.IteratorBase2* result = self;
        return result;
    }

    internal unsafe static void NoOpIteratorCompare(std.IteratorBase2* self, std.IteratorBase2* other)
    {
    }

    /// <summary>
    /// Equality is decided by the element address in the first word alone.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool IteratorEqual(std.IteratorBase2* self, std.IteratorBase2* _Right)
    {
        NoOpIteratorCompare(self, _Right);
        int flag;
        if (*(long*)self == *(long*)_Right) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }

    /// <summary>
    /// Plain negation of IteratorEqual, so it too compares only the element addresses.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool IteratorNotEqual(std.IteratorBase2* self, std.IteratorBase2* _Right)
    {
        int flag;
        if (!IteratorEqual(self, _Right)) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }
}
