/*
 * Helpers that treat raw memory blocks as containers of fixed-size records. Records are 32, 64, 72
 * or 168 bytes each, plus 4-byte ints and 8-byte ids, and the first 8 bytes of a container or
 * iterator are read as its element pointer. Allocate helpers pass a byte count to ibv. Free
 * helpers pass count times the same record size to ibt, so allocation and release of one block
 * must use the same count. Growth helpers pick 1.5 times the current value, clamped to a maximum
 * and raised to the requested size. Iterator helpers store and compare that leading pointer, and
 * several wrappers forward to SendMessageW, wmemcmp, wcsncpy_s and memcpy.
 */
using System.Runtime.InteropServices;

internal partial class Module1
{
    /// <summary>
    /// Compares the 64-bit values stored at left and right and returns the pointer whose stored
    /// value is larger. On a tie it returns left, because the test is strictly less-than. Example:
    /// *left = 0x10 and *right = 0x20 gives right.
    /// </summary>
    internal static unsafe char** MaxPointer(char** left, char** right)
    {
        char** result;
        // The ulong casts make the comparison unsigned, so a stored value with the top bit set
        // ranks above every value without it instead of counting as negative.
        if ((ulong)(*(long*)left) < (ulong)(*(long*)right))
        {
            result = right;
        }
        else
        {
            result = left;
        }
        return result;
    }

    /// <summary>
    /// Reinterprets the 16-bit value at meta as a char with no conversion, and the attribute
    /// marshals it back as an unsigned 16-bit value.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U2)]
    internal static unsafe char ReadChar(ushort* meta)
    {
        return (char)(*meta);
    }

    /// <summary>
    /// Compares the two 16-bit values directly, so case and other character folding play no part:
    /// 'A' and 'a' differ.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool AreCharsEqual(ushort* left, ushort* right)
    {
        return *left == *right;
    }

    internal static unsafe ushort ReadUShort(char* ch)
    {
        return *(ushort*)ch;
    }

    /// <summary>
    /// 65535 is the largest value a 16-bit ushort can hold, the same as ushort.MaxValue.
    /// </summary>
    internal static ushort MaxCharValue()
    {
        return 65535;
    }

    internal static unsafe char* IdentityCharPointer(char* val)
    {
        return val;
    }

    internal static unsafe char* ForwardCharPointer(char* val)
    {
        return IdentityCharPointer(val);
    }

    internal static unsafe void DestroyContainer(std.NativeBlock24T* this_arg)
    {
        ilk(this_arg);
    }

    internal static unsafe std.it* AsAllocatorBase(std.it* some_type_desc)
    {
        return some_type_desc;
    }

    /// <summary>
    /// AsAllocatorBase returns its argument unchanged and its result is discarded, so the only work
    /// is the iln call on the same address. The tag argument is never read, and this_arg is
    /// returned so a caller can chain the call.
    /// </summary>
    internal static unsafe std.jc* ConstructWithZeroTag(std.jc* this_arg, std._Zero_then_variadic_args_t tag)
    {
        AsAllocatorBase((std.it*)this_arg);
        iln((std.BucketProxy*)this_arg);
        return this_arg;
    }

    /// <summary>
    /// wmemcmp compares charCount 16-bit units in order and returns a negative, zero or positive
    /// value from the first unit that differs. It does not stop at a terminating zero, and a count
    /// of 0 yields 0.
    /// </summary>
    internal static unsafe int CompareWideChars(char* firstChar1, char* firstChar2, ulong charCount)
    {
        return wmemcmp(firstChar1, firstChar2, charCount);
    }

    internal static unsafe void ValidateIteratorRange(std.NativeBlock24T* this_arg, std.BucketRecord* left, std.BucketRecord* right)
    {
    }

    /// <summary>
    /// Returns 2^59 - 1. Times the 32-byte record size used in ComputeByteSize this is 2^64 - 32,
    /// so it is the largest count whose byte size still fits in a ulong. The argument is not read.
    /// </summary>
    internal static unsafe ulong MaxElementCount(std.it* some_type_desc)
    {
        return 576460752303423487UL;
    }

    internal static unsafe std.it* CastToAllocatorBase(std.jc* this_arg)
    {
        return (std.it*)this_arg;
    }

    internal static unsafe std.it* GetAllocatorBase(std.NativeBlock24T* this_arg)
    {
        return CastToAllocatorBase((std.jc*)this_arg);
    }

    /// <summary>
    /// Picks a new capacity from the value ilw returns (held as capacity), the limit ima returns
    /// and the requested newSize. The result is capacity plus half, clamped to the limit, but at
    /// least newSize when that sum is smaller.
    /// </summary>
    internal static unsafe ulong CalculateGrowthCapacity(std.NativeBlock24T* this_arg, ulong newSize)
    {
        ulong result;
        ulong capacity = ilw(this_arg);
        ulong max_size;
        ulong max_size2 = ima(this_arg);
        // The test is written as capacity > limit - capacity/2 rather than capacity + capacity/2 >
        // limit, so the sum is only formed when it cannot pass the limit or wrap. Example:
        // capacity 80 and limit 100 gives 80 > 60, so 100 is returned.
        if (capacity > max_size2 - (capacity / 2UL))
        {
            result = max_size2;
        }
        else
        {
            // Example: capacity 10 gives 15. With newSize 12 the result is 15, and with newSize 20
            // it is 20 because 15 < 20. Capacity 0 or 1 adds nothing (1/2 is 0), so newSize
            // decides the result.
            max_size = capacity + (capacity / 2UL);
            if (max_size < newSize)
            {
                result = newSize;
            }
            else
            {
                result = max_size;
            }
        }
        return result;
    }

    /// <summary>
    /// Counts up to 2^59 - 1 multiplied by 32 give at most 2^64 - 32, which fits in a ulong. Any
    /// larger count first goes through hyx. Example: count 3 gives 96 bytes.
    /// </summary>
    internal static ulong ComputeByteSize(ulong count)
    {
        ulong result;
        if (count > 576460752303423487UL)
        {
            hyx();
        }
        result = count * 32UL;
        return result;
    }

    internal static unsafe std.BucketRecord* AllocateElements(std.it* this_arg, ulong count)
    {
        // The byte count comes from ComputeByteSize, so oversized counts reach hyx before ibv sees
        // any size. The address ibv returns is reinterpreted as an array of 32-byte records.
        std.BucketRecord* result = (std.BucketRecord*)ibv(ComputeByteSize(count));
        return result;
    }

    /// <summary>
    /// The tag parameter is not read. The call forwards to imn with the allocator view of this_arg
    /// and discards imn's returned pointer, unlike CopyRangeAndReturnEnd, which hands it back.
    /// </summary>
    internal static unsafe void CopyRangeWithAllocator(std.NativeBlock24T* this_arg, std.BucketRecord* first, std.BucketRecord* last, std.BucketRecord* dest, std.AllocTag tag)
    {
        imn(first, last, dest, GetBaseAllocator(this_arg));
    }

    internal static unsafe std.BucketRecord* DereferenceIterator(std.BucketRecord** it)
    {
        return *it;
    }

    internal static unsafe void* ToVoidPointer(std.BucketRecord* ptr)
    {
        return (void*)ptr;
    }

    internal static unsafe void ConstructElementAt(std.it* this_arg, std.BucketRecord* ptr, std.BucketRecord* newVal)
    {
        // PlaceNew is asked for 32 bytes at ptr, and the address it returns goes with newVal to
        // rpc. ptr must therefore point to at least 32 writable bytes that do not yet hold a live
        // record.
        rpc((std.BucketRecord*)PlaceNew(32UL, ToVoidPointer(ptr), default(__clr_placement_new_t)), ForwardElementPointer(newVal));
    }

    internal static unsafe std.BucketRecord* CopyRangeAndReturnEnd(std.NativeBlock24T* this_arg, std.BucketRecord* first, std.BucketRecord* last, std.BucketRecord* dest)
    {
        std.BucketRecord* value = imn(first, last, dest, GetBaseAllocator(this_arg));
        return value;
    }

    internal static unsafe void ClearElementMemory(std.it* this_arg, std.BucketRecord* ptr)
    {
        pet(ptr, 0U);
    }

    internal static unsafe std.BucketRecord* AsElementPointer(std.BucketRecord* ptr)
    {
        return ptr;
    }

    internal static unsafe void DestroyElementRange(std.NativeBlock24T* this_arg, std.BucketRecord* first, std.BucketRecord* last)
    {
        imr(first, last, GetBaseAllocator(this_arg));
    }

    /// <summary>
    /// The byte size is recomputed as count * 32, so it equals what AllocateElements requested only
    /// if the same count is passed. No range check is done on count here.
    /// </summary>
    internal static unsafe void FreeElementBlock(std.it* this_arg, std.BucketRecord* ptr, ulong count)
    {
        ibt(ptr, count * 32UL);
    }

    internal static unsafe std.it* CastToBaseAllocator(std.jc* this_arg)
    {
        return (std.it*)this_arg;
    }

    internal static unsafe std.it* GetBaseAllocator(std.NativeBlock24T* this_arg)
    {
        // The two casts do not change the address. The same memory is only viewed as a different
        // pointer type.
        return CastToBaseAllocator((std.jc*)this_arg);
    }

    internal static unsafe std.BucketRecord* ForwardElementPointer(std.BucketRecord* val)
    {
        return val;
    }

    internal static unsafe std.BucketRecord* ForwardElementValue(std.BucketRecord* val)
    {
        return val;
    }

    internal static unsafe void AssignElementValue(std.NativeBlock24T* this_arg, std.BucketRecord* val)
    {
        imx(this_arg, ForwardElementValue(val));
    }

    internal static unsafe std.ca* AsStringHandle(std.ca* val)
    {
        return val;
    }

    internal static unsafe std.bw* AsSourceBuffer(std.bw* val)
    {
        return val;
    }

    internal static unsafe std.bw* AsDestinationBuffer(std.bw* val)
    {
        return val;
    }

    internal static unsafe void CopyElementBytes(std.BucketRecord* ptr, std.BucketRecord* newVal)
    {
        // memcpy takes its destination first, so the 32 bytes flow from newVal into ptr despite
        // the helper names wrapped around each argument.
        memcpy(AsSourceBuffer((std.bw*)ptr), AsDestinationBuffer((std.bw*)newVal), 32UL);
    }

    internal static unsafe char** ForwardCharPointerRef(char** param1)
    {
        return param1;
    }

    /// <summary>
    /// The copy into ptr happens before hzt is called on newVal, so ptr receives newVal's bytes as
    /// they were before hzt runs.
    /// </summary>
    internal static unsafe void CopyAndReleaseElement(std.BucketRecord* ptr, std.BucketRecord* newVal)
    {
        CopyElementBytes(ptr, newVal);
        hzt(newVal);
    }

    internal static unsafe std.BucketRecord* ComputeElementOffset(std.BucketRecord* ptr, std.BucketRecord* right)
    {
        return inh(ptr, right);
    }

    internal static unsafe std.BucketRecord* ResolveCharHandle(std.BucketRecord* ptr, char* charPtr)
    {
        return hzu(ptr, charPtr);
    }

    internal static unsafe char* GetCharHandle(std.BucketRecord* ptr)
    {
        return hzy((std.bw*)ptr);
    }

    internal static unsafe long SendMessage(HWND__* hWnd, uint msg, ulong wParam, long lParam)
    {
        // SendMessageW does not return until the target window's procedure has handled the
        // message. Its result is that procedure's return value, whose meaning depends on msg.
        return SendMessageW(hWnd, msg, wParam, lParam);
    }

    internal static unsafe std.BucketRecord* AsElementHandle(std.BucketRecord* some_type_desc)
    {
        return some_type_desc;
    }

    internal static unsafe void ValidateStringRange(std.ca* this_arg, std.ca* val)
    {
    }

    internal static unsafe std.BucketRecord* CopyCharSequence(std.BucketRecord* this_arg, char* ptr)
    {
        // ptr is used twice: directly as inh's second argument and, after passing through iba and
        // then ibh, as its third.
        return inh(this_arg, ptr, ibh(iba(ptr)));
    }

    internal static unsafe std.BucketRecord* ComputeCharOffset(std.BucketRecord* this_arg, char* ptr)
    {
        return CopyCharSequence(this_arg, ptr);
    }

    internal static unsafe OptionsDlgFilesTabHookHandler.FileTreeItem* GetFileTreeNode(std.NativeBlock8Part118* this_arg)
    {
        // Reads the first 8 bytes of this_arg as a FileTreeItem pointer, with no null check.
        return *(OptionsDlgFilesTabHookHandler.FileTreeItem**)this_arg;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqualIterator(std.NativeBlock8Part104* this_arg, std.NativeBlock8Part104* val)
    {
        return !IsEqualIterator(this_arg, val);
    }

    /// <summary>
    /// ValidateIteratorPair has an empty body, so the result depends only on whether the two
    /// leading 8-byte pointers are equal.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEqualIterator(std.NativeBlock8Part104* this_arg, std.NativeBlock8Part104* val)
    {
        ValidateIteratorPair(this_arg, val);
        return *(long*)this_arg == *(long*)val;
    }

    internal static unsafe std.NativeBlock64B* GetBufferStart(std.NativeBlock8Part124* this_arg)
    {
        return *(std.NativeBlock64B**)this_arg;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqualRangeIterator(std.NativeBlock8Part110* this_arg, std.NativeBlock8Part110* val)
    {
        return !IsEqualRangeIterator(this_arg, val);
    }

    /// <summary>
    /// The iterator is built in caller-supplied storage param1 from the container's leading 8-byte
    /// pointer and the container address. param1 is returned so the call can be used in an
    /// expression.
    /// </summary>
    internal static unsafe std.NativeBlock8Part124* CreateBeginIterator(std.NativeBlock24V* this_arg, std.NativeBlock8Part124* param1)
    {
        std.lu* this_arg1;
        this_arg1 = (std.lu*)this_arg;
        pga(param1, *(std.NativeBlock64B**)this_arg1, (std._Container_base0*)AsContainerBase(this_arg1));
        return param1;
    }

    internal static unsafe void AppendElement(std.NativeBlock24V* this_arg, std.NativeBlock64B* val)
    {
        ipu(this_arg, AsValueHandle(val));
    }

    internal static unsafe void ClearContainer(std.NativeBlock24V* this_arg)
    {
        isf(this_arg);
    }

    internal static unsafe std.BucketRecord* GetFirstElementHandle(std.NativeBlock8Part123* this_arg)
    {
        return icz((std.NativeBlock8Part109*)this_arg);
    }

    internal static unsafe std.NativeBlock8Part109* ResetIteratorToNull(std.NativeBlock8Part109* this_arg)
    {
        *(long*)this_arg = 0L;
        return this_arg;
    }

    internal static unsafe char* GetStringBuffer(SessionToken* this_arg)
    {
        char* result = ReadStringBuffer(this_arg);
        return result;
    }

    /// <summary>
    /// FreeStringArray has already zeroed the slot, so the returned char** points at a slot holding
    /// null rather than at the released array.
    /// </summary>
    internal static unsafe char** ReleaseAndGetCharArray(SessionToken* this_arg)
    {
        FreeStringArray(this_arg);
        char** result = (char**)this_arg;
        return result;
    }

    internal static unsafe char* ReadStringBuffer(SessionToken* this_arg)
    {
        // Returns whatever the slot holds, which is null after FreeStringArray or
        // ResetStringHandle.
        char* result = *(char**)this_arg;
        return result;
    }

    internal static unsafe void ReleaseStringBuffer(SessionToken* this_arg)
    {
        FreeStringArray(this_arg);
    }

    internal static unsafe SessionToken* ResetStringHandle(SessionToken* this_arg)
    {
        *(long*)this_arg = 0L;
        return this_arg;
    }

    internal static unsafe void ValidateFileTreeRange(std.NativeBlock24J* this_arg, OptionsDlgFilesTabHookHandler.FileTreeItem* first, OptionsDlgFilesTabHookHandler.FileTreeItem* last)
    {
    }

    internal static unsafe OptionsDlgFilesTabHookHandler.FileTreeItem* GetFileTreeFirst(std.NativeBlock24J* this_arg)
    {
        return *(OptionsDlgFilesTabHookHandler.FileTreeItem**)this_arg;
    }

    /// <summary>
    /// Same shape as CreateBeginIterator: the FileTreeItem pointer comes from the first 8 bytes of
    /// the container and the result is written into param1.
    /// </summary>
    internal static unsafe std.NativeBlock8Part118* CreateFileTreeBegin(std.NativeBlock24J* this_arg, std.NativeBlock8Part118* param1)
    {
        std.lx* this_arg1;
        this_arg1 = (std.lx*)this_arg;
        pgb(param1, *(OptionsDlgFilesTabHookHandler.FileTreeItem**)this_arg1, (std._Container_base0*)AsIteratorHandle(this_arg1));
        return param1;
    }

    internal static unsafe void ClearFileTree(std.NativeBlock24J* this_arg)
    {
        isi(this_arg);
    }

    internal static unsafe std.NativeBlock40A* GetItemEndPointer(std.ks* this_arg)
    {
        return GetNodeEndPointer((std.ku*)this_arg);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqualNodeIterator(std.ku* this_arg, std.ku* val)
    {
        return !IsEqualNodeIterator(this_arg, val);
    }

    /// <summary>
    /// The result is built into param1 from iux's return for keyVal and the list view of this_arg,
    /// then param1 is returned.
    /// </summary>
    internal static unsafe std.ks* InsertMapEntry(std.kv* this_arg, std.ks* param1, std.BucketRecord* keyVal)
    {
        pgj(param1, iux(this_arg, keyVal), CastToListPointer(this_arg));
        return param1;
    }

    internal static unsafe std.ks* CreateMapBegin(std.kv* this_arg, std.ks* param1)
    {
        std.NativeBlock16Part063* this_arg1 = CastToListPointer(this_arg);
        // The leading 8 bytes of the list view are passed as a raw long together with the view
        // itself.
        pgj(param1, *(long*)this_arg1, this_arg1);
        return param1;
    }

    internal static unsafe void ClearMapNodes(std.kv* this_arg)
    {
        std.NativeBlock16Part063* param1 = CastToListPointer(this_arg);
        iuy(param1, CastToNodeBaseFromList(this_arg));
    }

    internal static unsafe std.kx* GetListEndPointer(std.kw* this_arg)
    {
        return GetListSentinelPointer((std.lf*)this_arg);
    }

    internal static unsafe void ReleaseTreeNodes(std.ky* this_arg)
    {
        std.NativeBlock16Part060* param1 = CastToListHead(this_arg);
        ivb(param1, CastToContainerAllocatorRoot(this_arg));
    }

    internal static unsafe FindAndReplaceRefPathHandler.Reference* GetReferenceHead(std.NativeBlock24F* this_arg)
    {
        std.NativeBlock24Part132* this_arg1;
        this_arg1 = (std.NativeBlock24Part132*)this_arg;
        // The intermediate cast does not move the address, so this returns the same pointer as
        // GetReferenceFirst.
        return *(FindAndReplaceRefPathHandler.Reference**)this_arg1;
    }

    internal static unsafe FindAndReplaceRefPathHandler.Reference* GetReferenceFirst(std.NativeBlock24F* this_arg)
    {
        return *(FindAndReplaceRefPathHandler.Reference**)this_arg;
    }

    internal static unsafe void PushReference(std.NativeBlock24F* this_arg, FindAndReplaceRefPathHandler.Reference* newVal)
    {
        iri(this_arg, AsReferenceHandle(newVal));
    }

    internal static unsafe void ClearReferences(std.NativeBlock24F* this_arg)
    {
        iss(this_arg);
    }

    internal static unsafe int* GetIntAtIndex(std.NativeBlock24O* this_arg, ulong pos)
    {
        std.nm* this_arg1;
        this_arg1 = (std.nm*)this_arg;
        // Address = base pointer from the first 8 bytes plus pos * 4. Example: pos 3 gives base +
        // 12. pos is not compared against any size.
        return (int*)(*(long*)this_arg1 + (long)(pos * 4UL));
    }

    internal static unsafe void AppendIntValue(std.NativeBlock24O* this_arg, int* val)
    {
        irp(this_arg, val);
    }

    internal static unsafe std.BucketRecord* GetElementAtIndex(std.NativeBlock24T* this_arg, ulong pos)
    {
        std.BucketProxy* this_arg1;
        this_arg1 = (std.BucketProxy*)this_arg;
        // Same indexing with a 32-byte stride. Example: pos 2 gives base + 64.
        return (std.BucketRecord*)(*(long*)this_arg1 + (long)(pos * 32UL));
    }

    internal static unsafe std.BucketRecord* GetElementBegin(std.NativeBlock24T* this_arg)
    {
        return *(std.BucketRecord**)this_arg;
    }

    internal static unsafe void ValidateIteratorPair(std.NativeBlock8Part104* this_arg, std.NativeBlock8Part104* right)
    {
    }

    internal static unsafe std.NativeBlock8Part104* InitFileTreeIterator(std.NativeBlock8Part104* this_arg, OptionsDlgFilesTabHookHandler.FileTreeItem* parg, std._Container_base0* pvector)
    {
        *(OptionsDlgFilesTabHookHandler.FileTreeItem**)this_arg = parg;
        iio((std._Iterator_base0*)this_arg, (void*)pvector);
        return this_arg;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEqualRangeIterator(std.NativeBlock8Part110* this_arg, std.NativeBlock8Part110* val)
    {
        ValidateRangeIteratorPair(this_arg, val);
        return *(long*)this_arg == *(long*)val;
    }

    internal static unsafe std.NativeBlock8Part110* InitRangeIterator(std.NativeBlock8Part110* this_arg, std.NativeBlock64B* parg, std._Container_base0* pvector)
    {
        *(std.NativeBlock64B**)this_arg = parg;
        iio((std._Iterator_base0*)this_arg, (void*)pvector);
        return this_arg;
    }

    internal static unsafe std.ld* GetBaseNode(std.NativeBlock24V* this_arg)
    {
        std.li* this_arg1;
        this_arg1 = (std.li*)this_arg;
        return CastToNodeBase(this_arg1);
    }

    internal static unsafe void ValidateElementRange(std.NativeBlock24V* this_arg, std.NativeBlock64B* first, std.NativeBlock64B* last)
    {
    }

    internal static unsafe std.NativeBlock8Part109* AdvanceIterator(std.NativeBlock8Part109* this_arg)
    {
        *(long*)this_arg += 32L;
        return this_arg;
    }

    internal static unsafe void FreeStringArray(SessionToken* this_arg)
    {
        // Only a nonzero value is passed to the release routine. The slot is zeroed afterwards
        // either way, so a second call finds zero and makes no release call.
        if (*(long*)this_arg != 0L)
        {
            odmaClient_FreeArray(*(long*)this_arg);
        }
        *(long*)this_arg = 0L;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEqualNodeIterator(std.ku* this_arg, std.ku* val)
    {
        // Equality here is only the leading 8-byte value, with no validation step, unlike
        // IsEqualIterator.
        return *(long*)this_arg == *(long*)val;
    }

    internal static unsafe std.ku* NormalizeNodeIterator(std.ku* this_arg)
    {
        ita((std.NativeBlock8Part041*)this_arg);
        return this_arg;
    }

    internal static unsafe std.NativeBlock40A* GetNodeEndPointer(std.ku* this_arg)
    {
        // Returns the stored address plus 32 bytes. Example: 0x2000 gives 0x2020.
        return (std.NativeBlock40A*)(*(long*)this_arg + 32L);
    }

    internal static unsafe std.kx* GetListSentinelPointer(std.lf* this_arg)
    {
        // Same arithmetic as GetNodeEndPointer: stored address plus 32 bytes.
        return (std.kx*)(*(long*)this_arg + 32L);
    }

    internal static unsafe std.lh* GetReferenceAllocator(std.NativeBlock24F* this_arg)
    {
        return CastToReferenceBase((std.lm*)this_arg);
    }

    internal static unsafe void ValidateReferenceRange(std.NativeBlock24F* this_arg, FindAndReplaceRefPathHandler.Reference* first, FindAndReplaceRefPathHandler.Reference* last)
    {
    }

    internal static unsafe void DestroyReferenceRange(std.NativeBlock24F* this_arg, FindAndReplaceRefPathHandler.Reference* first, FindAndReplaceRefPathHandler.Reference* last)
    {
        // The range [first, last) goes to ivp with the allocator view, which is the same address
        // cast to std.lh.
        ivp(first, last, GetReferenceAllocator(this_arg));
    }

    internal static unsafe void ValidateRangeIteratorPair(std.NativeBlock8Part110* this_arg, std.NativeBlock8Part110* right)
    {
    }

    internal static unsafe std.ld* CastToNodeBase(std.li* this_arg)
    {
        return (std.ld*)this_arg;
    }

    internal static unsafe void DestroyElementsRange(std.NativeBlock24V* this_arg, std.NativeBlock64B* first, std.NativeBlock64B* last)
    {
        ivr(first, last, GetBaseNode(this_arg));
    }

    internal static unsafe void FreeElementBuffer64(std.ld* this_arg, std.NativeBlock64B* ptr, ulong count)
    {
        // The byte size is count * 64. It matches the block from AllocateNodeBlock only when the
        // same count is used.
        ibt(ptr, count * 64UL);
    }

    internal static unsafe void FreeFileTreeBuffer(std.lj* this_arg, OptionsDlgFilesTabHookHandler.FileTreeItem* ptr, ulong count)
    {
        // The byte size is count * 72, matching the 72-byte placement in ConstructFileTreeItem.
        ibt(ptr, count * 72UL);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqualBlockIterator(std.NativeBlock8Part038* this_arg, std.NativeBlock8Part038* right)
    {
        return !IsEqualBlockIterator(this_arg, right);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEqualBlockIterator(std.NativeBlock8Part038* this_arg, std.NativeBlock8Part038* right)
    {
        return *(long*)this_arg == *(long*)right;
    }

    internal static unsafe std.lh* CastToReferenceBase(std.lm* this_arg)
    {
        return (std.lh*)this_arg;
    }

    internal static unsafe void FreeReferenceBuffer(std.lh* this_arg, FindAndReplaceRefPathHandler.Reference* ptr, ulong count)
    {
        // The byte size is count * 168, matching the 168-byte placement in ConstructReferenceAt.
        ibt(ptr, count * 168UL);
    }

    internal static unsafe void ValidateDirectoryNode(std.NativeBlock16Part060* this_arg, std.lg* ptr)
    {
    }

    internal static unsafe AcDbObjectId* GetObjectIdAtIndex(NativeBlock24A* this_arg, int param1)
    {
        // param1 is widened to long before the multiply by 8, so index 5 gives base + 40 and a
        // negative index gives an address before base.
        return (AcDbObjectId*)(*(long*)this_arg + param1 * 8L);
    }

    internal static unsafe int FindObjectIdIndex(NativeBlock24A* this_arg, AcDbObjectId* value)
    {
        return ixl(this_arg, value);
    }

    internal static unsafe int CopyWideStringSafe(a.ls* destination, char* source, ulong count)
    {
        // The destination capacity is fixed at 260 wide characters, terminator included, so
        // destination must provide at least that many. wcsncpy_s returns zero on success and a
        // nonzero error code otherwise.
        return wcsncpy_s((char*)destination, 260UL, source, count);
    }

    internal static unsafe std.NativeBlock64B* GetVectorBufferStart(std.NativeBlock8Part124* this_arg)
    {
        // Both this and GetVectorBufferFirst read the same leading pointer through
        // GetVectorValueHandle, so they return the same value.
        return GetVectorValueHandle(this_arg);
    }

    internal static unsafe std.NativeBlock64B* GetVectorBufferFirst(std.NativeBlock8Part124* this_arg)
    {
        return GetVectorValueHandle(this_arg);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqualElement(std.BucketRecord* left, std.BucketRecord* right)
    {
        // Returns the negation of IsNotEqualString, so it is true exactly when that call reports
        // false.
        return !IsNotEqualString(left, right);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqualElementChar(std.BucketRecord* left, char* right)
    {
        // Likewise the negation of IsNotEqualStringToBuffer for a record and a raw character
        // buffer.
        return !IsNotEqualStringToBuffer(left, right);
    }

    internal static unsafe OptionsDlgFilesTabHookHandler.FileTreeItem* GetFileTreeNodeItem(std.NativeBlock8Part118* this_arg)
    {
        return GetFileTreeNodeValue(this_arg);
    }

    internal static unsafe OptionsDlgFilesTabHookHandler.FileTreeItem* GetFileTreeNodeFirst(std.NativeBlock8Part118* this_arg)
    {
        return GetFileTreeNodeValue(this_arg);
    }

    internal static unsafe OptionsDlgFilesTabHookHandler.FileTreeItem* AsFileTreeItemHandle(OptionsDlgFilesTabHookHandler.FileTreeItem* val)
    {
        return val;
    }

    internal static unsafe void ConstructFileTreeItem(std.lj* this_arg, OptionsDlgFilesTabHookHandler.FileTreeItem* ptr, OptionsDlgFilesTabHookHandler.FileTreeItem* newVal)
    {
        // PlaceNew is asked for 72 bytes at ptr, and its result is given to pgd with newVal. ptr
        // needs 72 writable bytes.
        pgd((OptionsDlgFilesTabHookHandler.FileTreeItem*)PlaceNew(72UL, ToFileTreeVoidPointer(ptr), default(__clr_placement_new_t)), AsFileTreeItemHandle(newVal));
    }

    internal static unsafe std.lu* AsContainerBase(std.lu* this_arg)
    {
        return this_arg;
    }

    internal static unsafe std.NativeBlock64B* AsValueHandle(std.NativeBlock64B* this_arg)
    {
        return this_arg;
    }

    internal static unsafe std.NativeBlock64B* AsValueSource(std.NativeBlock64B* this_arg)
    {
        return this_arg;
    }

    internal static unsafe std.NativeBlock64B* AsValuePointer(std.NativeBlock64B* ptr)
    {
        return ptr;
    }

    internal static unsafe void ConstructValueAt(std.ld* this_arg, std.NativeBlock64B* ptr, std.NativeBlock64B* newVal)
    {
        // 64-byte counterpart of ConstructFileTreeItem: PlaceNew reserves 64 bytes at ptr and pge
        // receives newVal.
        pge((std.NativeBlock64B*)PlaceNew(64UL, ToValueVoidPointer(ptr), default(__clr_placement_new_t)), AsValueSource(newVal));
    }

    internal static unsafe std.li* ConstructNodeWithZeroTag(std.li* this_arg, std._Zero_then_variadic_args_t tag)
    {
        AsNodeHandle((std.ld*)this_arg);
        ivy((std.lu*)this_arg);
        return this_arg;
    }

    internal static unsafe std.VectorBase* AsPairHandle(std.VectorBase* this_arg)
    {
        return this_arg;
    }

    internal static unsafe ulong* ExchangePointerValue(ulong** val, void** newVal)
    {
        // Returns the old pointer and overwrites it with the 8 bytes at newVal, which is left
        // unchanged. Example: *val 0xA and *newVal 0xB returns 0xA and leaves *val as 0xB.
        ulong* result = *val;
        *(long*)val = *(long*)newVal;
        return result;
    }

    /// <summary>
    /// The IdentityCountRef result is discarded. The three pointers are read from params3, params4
    /// and params5 through the identity AsULongPointerRef and passed by value to iwh on the std.me
    /// view.
    /// </summary>
    internal static unsafe std.VectorProxy2* ConstructPairWithOneTag(std.VectorProxy2* this_arg, std._One_then_variadic_args_t tag, std.VectorBase* param2, ulong** params3, ulong** params4, ulong** params5)
    {
        IdentityCountRef(param2);
        iwh((std.me*)this_arg, *AsULongPointerRef(params3), *AsULongPointerRef(params4), *AsULongPointerRef(params5));
        return this_arg;
    }

    internal static unsafe std.lx* AsIteratorHandle(std.lx* this_arg)
    {
        return this_arg;
    }

    internal static unsafe std.ly* ConstructListWithZeroTag(std.ly* this_arg, std._Zero_then_variadic_args_t tag)
    {
        AsFileTreeBlockHandle((std.lj*)this_arg);
        iwi((std.lx*)this_arg);
        return this_arg;
    }

    internal static unsafe std.NativeBlock8Part038* AsBlockIterator(std.NativeBlock8Part038* this_arg)
    {
        return this_arg;
    }

    internal static unsafe FindAndReplaceRefPathHandler.Reference* AsReferenceHandle(FindAndReplaceRefPathHandler.Reference* val)
    {
        return val;
    }

    internal static unsafe FindAndReplaceRefPathHandler.Reference* AsReferenceSource(FindAndReplaceRefPathHandler.Reference* val)
    {
        return val;
    }

    internal static unsafe FindAndReplaceRefPathHandler.Reference* AsReferencePointer(FindAndReplaceRefPathHandler.Reference* ptr)
    {
        return ptr;
    }

    internal static unsafe void ConstructReferenceAt(std.lh* this_arg, FindAndReplaceRefPathHandler.Reference* ptr, FindAndReplaceRefPathHandler.Reference* newVal)
    {
        // PlaceNew reserves 168 bytes at ptr before pff receives newVal, so ptr needs 168 writable
        // bytes.
        pff((FindAndReplaceRefPathHandler.Reference*)PlaceNew(168UL, ToReferenceVoidPointer(ptr), default(__clr_placement_new_t)), AsReferenceSource(newVal));
    }

    internal static unsafe int* CopyIntRange(int* param1, int* param2, int* param3)
    {
        return jhf(param1, param2, param3);
    }

    internal static unsafe void ValidateIntSlot(std.mb* this_arg, int* ptr)
    {
    }

    internal static unsafe int* AsIntPointer(int* val)
    {
        return val;
    }

    internal static unsafe void StoreIntAt(std.mb* this_arg, int* ptr, int* newVal)
    {
        *(int*)PlaceNew(4UL, CastIntPointerToVoid(ptr), default(__clr_placement_new_t)) = *AsIntPointer(newVal);
    }

    /// <summary>
    /// The AsSetHandle result is not used. The tag handed to ConstructMapBaseWithZeroTag is read by
    /// value from iez(params3).
    /// </summary>
    internal static unsafe std.mc* ConstructMapWithOneTag(std.mc* this_arg, std._One_then_variadic_args_t tag, std.le* param2, std._Zero_then_variadic_args_t* params3)
    {
        AsSetHandle(param2);
        ConstructMapBaseWithZeroTag((std.mg*)this_arg, *iez(params3));
        return this_arg;
    }

    internal static unsafe std.md* ConstructSetWithOneTag(std.md* this_arg, std._One_then_variadic_args_t tag, std.ListNodeRef* param2, std._Zero_then_variadic_args_t* params3)
    {
        ieg(param2);
        ConstructSetBaseWithZeroTag((std.mh*)this_arg, *iez(params3));
        return this_arg;
    }

    internal static unsafe std.lm* ConstructReferenceListWithZeroTag(std.lm* this_arg, std._Zero_then_variadic_args_t tag)
    {
        AsReferenceBlockHandle((std.lh*)this_arg);
        iwr((std.NativeBlock24Part132*)this_arg);
        return this_arg;
    }

    internal static unsafe OptionsDlgFilesTabHookHandler.FileTreeItem* GetFileTreeNodeValue(std.NativeBlock8Part118* this_arg)
    {
        return IdentityTreeItemRef(*(OptionsDlgFilesTabHookHandler.FileTreeItem**)this_arg);
    }

    internal static unsafe std.NativeBlock64B* GetVectorValueHandle(std.NativeBlock8Part124* this_arg)
    {
        return AsValuePointer(*(std.NativeBlock64B**)this_arg);
    }

    /// <summary>
    /// Same growth rule as CalculateGrowthCapacity, using ixb and iwe. Example: capacity 4 and
    /// newSize 5 gives 4 + 2 = 6, which is kept because 6 ≥ 5.
    /// </summary>
    internal static unsafe ulong CalculateListGrowth(std.NativeBlock24V* this_arg, ulong newSize)
    {
        ulong result;
        ulong capacity = ixb(this_arg);
        ulong max_size = iwe(this_arg);
        if (capacity > max_size - (capacity / 2UL))
        {
            result = max_size;
        }
        else
        {
            ulong new_capacity = capacity + (capacity / 2UL);
            if (new_capacity < newSize)
            {
                result = newSize;
            }
            else
            {
                result = new_capacity;
            }
        }
        return result;
    }

    internal static unsafe std.NativeBlock64B* MoveElementRange(std.NativeBlock24V* this_arg, std.NativeBlock64B* first, std.NativeBlock64B* last, std.NativeBlock64B* dest)
    {
        // Returns iyk's result for [first, last) moved to dest, using the node view of this_arg.
        std.NativeBlock64B* value = iyk(first, last, dest, GetBaseNode(this_arg));
        return value;
    }

    internal static unsafe std.NativeBlock64B* AllocateNodeBlock(std.ld* this_arg, ulong count)
    {
        // The byte count comes from CheckedByteCountFor64 rather than being multiplied inline.
        // FreeElementBuffer64 recomputes count * 64, so both calls need the same count.
        std.NativeBlock64B* result = (std.NativeBlock64B*)ibv(CheckedByteCountFor64(count));
        return result;
    }

    internal static unsafe std.ld* AsNodeHandle(std.ld* this_arg)
    {
        return this_arg;
    }

    /// <summary>
    /// Same growth rule using ixf and iwo. Example: capacity 1 adds 1/2 = 0, so with newSize 2 the
    /// result is 2.
    /// </summary>
    internal static unsafe ulong CalculateFileTreeGrowth(std.NativeBlock24J* this_arg, ulong newSize)
    {
        ulong result;
        ulong capacity = ixf(this_arg);
        ulong max_size;
        ulong max_size2 = iwo(this_arg);
        if (capacity > max_size2 - (capacity / 2UL))
        {
            result = max_size2;
        }
        else
        {
            max_size = capacity + (capacity / 2UL);
            if (max_size < newSize)
            {
                result = newSize;
            }
            else
            {
                result = max_size;
            }
        }
        return result;
    }

    internal static unsafe OptionsDlgFilesTabHookHandler.FileTreeItem* MoveFileTreeRange(std.NativeBlock24J* this_arg, OptionsDlgFilesTabHookHandler.FileTreeItem* first, OptionsDlgFilesTabHookHandler.FileTreeItem* last, OptionsDlgFilesTabHookHandler.FileTreeItem* dest)
    {
        OptionsDlgFilesTabHookHandler.FileTreeItem* value = iym(first, last, dest, CastToNodeHead(this_arg));
        return value;
    }

    internal static unsafe OptionsDlgFilesTabHookHandler.FileTreeItem* AllocateFileTreeBlock(std.lj* this_arg, ulong count)
    {
        // Sized by CheckedByteCountFor72. FreeFileTreeBuffer later frees count * 72 bytes.
        OptionsDlgFilesTabHookHandler.FileTreeItem* result = (OptionsDlgFilesTabHookHandler.FileTreeItem*)ibv(CheckedByteCountFor72(count));
        return result;
    }

    internal static unsafe std.lj* AsFileTreeBlockHandle(std.lj* this_arg)
    {
        return this_arg;
    }

    /// <summary>
    /// Same growth rule using ixi and iwx. Boundary example: capacity 60 and limit 90 fails 60 &gt;
    /// 60, so 60 + 30 = 90 is returned, exactly the limit.
    /// </summary>
    internal static unsafe ulong CalculateReferenceGrowth(std.NativeBlock24F* this_arg, ulong newSize)
    {
        ulong result;
        ulong capacity = ixi(this_arg);
        ulong max_size = iwx(this_arg);
        if (capacity > max_size - (capacity / 2UL))
        {
            result = max_size;
        }
        else
        {
            ulong new_capacity = capacity + (capacity / 2UL);
            if (new_capacity < newSize)
            {
                result = newSize;
            }
            else
            {
                result = new_capacity;
            }
        }
        return result;
    }

    internal static unsafe FindAndReplaceRefPathHandler.Reference* MoveReferenceRange(std.NativeBlock24F* this_arg, FindAndReplaceRefPathHandler.Reference* first, FindAndReplaceRefPathHandler.Reference* last, FindAndReplaceRefPathHandler.Reference* dest)
    {
        FindAndReplaceRefPathHandler.Reference* value = iyo(first, last, dest, GetReferenceAllocator(this_arg));
        return value;
    }

    internal static unsafe FindAndReplaceRefPathHandler.Reference* AllocateReferenceBlock(std.lh* this_arg, ulong count)
    {
        // Sized by CheckedByteCountFor168. FreeReferenceBuffer later frees count * 168 bytes.
        FindAndReplaceRefPathHandler.Reference* result = (FindAndReplaceRefPathHandler.Reference*)ibv(CheckedByteCountFor168(count));
        return result;
    }

    internal static unsafe std.lh* AsReferenceBlockHandle(std.lh* this_arg)
    {
        return this_arg;
    }

    internal static unsafe std.ld* GetNodeBase(std.NativeBlock24V* this_arg)
    {
        return CastToNodeHandle((std.li*)this_arg);
    }

    internal static unsafe void MoveRangeWithAllocator(std.NativeBlock24V* this_arg, std.NativeBlock64B* first, std.NativeBlock64B* last, std.NativeBlock64B* dest, std.AllocTag tag)
    {
        // The tag is not read, and iyk's returned pointer is discarded, unlike in
        // MoveElementRange.
        iyk(first, last, dest, GetBaseNode(this_arg));
    }

    internal static unsafe ulong MaxNodeCount(std.ld* this_arg)
    {
        // Returns 2^58 - 1. Times the 64-byte record size this is 2^64 - 64, the largest count
        // whose byte size fits in a ulong.
        return 288230376151711743UL;
    }

    internal static unsafe std.lj* CastToFileTreeBlock(std.NativeBlock24J* this_arg)
    {
        return CastToFileTreeHandle((std.ly*)this_arg);
    }

    internal static unsafe void MoveFileTreeRangeWithAllocator(std.NativeBlock24J* this_arg, OptionsDlgFilesTabHookHandler.FileTreeItem* first, OptionsDlgFilesTabHookHandler.FileTreeItem* last, OptionsDlgFilesTabHookHandler.FileTreeItem* dest, std.AllocTag tag)
    {
        iym(first, last, dest, CastToNodeHead(this_arg));
    }

    internal static unsafe ulong MaxFileTreeBlockCount(std.lj* this_arg)
    {
        // Times the 72-byte item size this gives 18446744073709551600, 16 below 2^64, so it is the
        // largest count whose byte size fits.
        return 256204778801521550UL;
    }

    internal static unsafe std.lh* GetReferenceBlock(std.NativeBlock24F* this_arg)
    {
        return CastToReferenceHandle((std.lm*)this_arg);
    }

    internal static unsafe void MoveReferenceRangeWithAllocator(std.NativeBlock24F* this_arg, FindAndReplaceRefPathHandler.Reference* first, FindAndReplaceRefPathHandler.Reference* last, FindAndReplaceRefPathHandler.Reference* dest, std.AllocTag tag)
    {
        iyo(first, last, dest, GetReferenceAllocator(this_arg));
    }

    internal static unsafe ulong MaxReferenceBlockCount(std.lh* this_arg)
    {
        // Times the 168-byte record size this also gives 18446744073709551600, the largest count
        // whose byte size fits in a ulong.
        return 109802048057794950UL;
    }

    internal static unsafe std.ld* CastToNodeHandle(std.li* this_arg)
    {
        return (std.ld*)this_arg;
    }

    internal static unsafe std.lj* CastToFileTreeHandle(std.ly* this_arg)
    {
        return (std.lj*)this_arg;
    }

    internal static unsafe std.lh* CastToReferenceHandle(std.lm* this_arg)
    {
        return (std.lh*)this_arg;
    }

    internal static unsafe std.mg* ConstructMapBaseWithZeroTag(std.mg* this_arg, std._Zero_then_variadic_args_t tag)
    {
        // The GetNodeAllocatorSelf result is discarded, so the work is izc on the 16-byte view of
        // the same address.
        GetNodeAllocatorSelf((std.lz*)this_arg);
        izc((std.NativeBlock16Part063*)this_arg);
        return this_arg;
    }

    internal static unsafe std.mh* ConstructSetBaseWithZeroTag(std.mh* this_arg, std._Zero_then_variadic_args_t tag)
    {
        // As in ConstructMapBaseWithZeroTag, the first call's result is discarded and izf does the
        // work on the same address.
        GetIndexAllocatorSelf((std.ma*)this_arg);
        izf((std.NativeBlock16Part060*)this_arg);
        return this_arg;
    }

    internal static unsafe void ValidateVectorRange(std.NativeBlock8Part124* first, std.NativeBlock8Part124* last)
    {
    }

    internal static unsafe void InitVectorIteratorFromPointer(std.NativeBlock8Part124* this_arg, std.NativeBlock64B** params1)
    {
        // The stored pointer is read through an identity helper and written into the same memory
        // viewed as std.NativeBlock8Part110.
        AssignIteratorPointer((std.NativeBlock8Part110*)this_arg, *IdentityIteratorPointer(params1));
    }

    internal static unsafe char** AsCharPointerRef(char** param1)
    {
        return param1;
    }

    internal static unsafe void ValidateFileTreeIteratorRange(std.NativeBlock8Part118* first, std.NativeBlock8Part118* last)
    {
    }

    internal static unsafe void InitFileTreeIteratorFromPointer(std.NativeBlock8Part118* this_arg, OptionsDlgFilesTabHookHandler.FileTreeItem** params1)
    {
        // File-tree counterpart: the item pointer is read from params1 and assigned through the
        // std.NativeBlock8Part104 view of this_arg.
        AssignTreeItemPointer((std.NativeBlock8Part104*)this_arg, *IdentityTreeItemPointer(params1));
    }

    internal static unsafe void* ToFileTreeVoidPointer(OptionsDlgFilesTabHookHandler.FileTreeItem* this_arg)
    {
        return (void*)this_arg;
    }

    internal static unsafe void* ToValueVoidPointer(std.NativeBlock64B* this_arg)
    {
        return (void*)this_arg;
    }

    internal static unsafe ulong** AsULongPointerRef(ulong** param1)
    {
        return param1;
    }

    internal static unsafe void ValidateBlockIteratorRange(std.NativeBlock8Part038* first, std.NativeBlock8Part038* last)
    {
    }

    internal static unsafe void* ToReferenceVoidPointer(FindAndReplaceRefPathHandler.Reference* this_arg)
    {
        return (void*)this_arg;
    }

    internal static unsafe std.le* AsSetHandle(std.le* param1)
    {
        return param1;
    }

    internal static unsafe void ClearReferenceMemory(std.lh* this_arg, FindAndReplaceRefPathHandler.Reference* ptr)
    {
        pgf(ptr, 0U);
    }

    internal static unsafe void ClearNodeMemory(std.ld* this_arg, std.NativeBlock64B* ptr)
    {
        pgg(ptr, 0U);
    }
}
