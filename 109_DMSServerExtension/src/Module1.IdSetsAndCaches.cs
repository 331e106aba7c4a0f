internal partial class Module1
{
    /// <summary>
    /// Frees one node of the tree type that the first EraseSubtree walks, returning its memory
    /// through delete.
    /// </summary>
    internal static unsafe void Deallocate(std.ig* allocator, std.ic._Node* _Ptr, uint count)
    {
        delete((void*)_Ptr);
    }

    /// <summary>
    /// Two iterators differ when the node pointers stored in their first four bytes differ; nothing
    /// past that word is compared.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IteratorsDiffer(std.hx* self, std.hx* _Right)
    {
        return (byte)((byte)((*(int*)self == *(int*)_Right) ? 1 : 0) == 0 ? 1 : 0) != 0;
    }

    /// <summary>
    /// Frees `_Rootnode` and every node below it in a binary tree whose sentinel nodes carry a
    /// nonzero flag at byte 25. It recurses only into right children (link at offset 8) and follows
    /// the left links (offset 0) in a loop. Recursion depth therefore tracks right branches rather
    /// than the full height. Passing a sentinel frees nothing.
    /// </summary>
    internal static unsafe void EraseSubtree(std.hw* tree, std.ic._Node* _Rootnode)
    {
        std.ic._Node* node = _Rootnode;
        if (*(sbyte*)((nint)_Rootnode + 25) == 0)
        {
            do
            {
                // The right subtree goes first. Then `node` moves to the left child, and only
                // after that is the current node, still held in `_Rootnode`, deleted. This order
                // means both child links are read before the memory is released.
                EraseSubtree(tree, (std.ic._Node*)*(int*)((nint)node + 8));
                node = (std.ic._Node*)*(int*)node;
                delete((void*)_Rootnode);
                _Rootnode = node;
            } while (*(sbyte*)((nint)node + 25) == 0);
        }
    }

    /// <summary>
    /// Returns a pointer to the first UTF-16 unit whose code is 33 or more, skipping spaces and
    /// every control code below it. A terminating zero stops the scan and is what comes back for an
    /// all-blank string. A null buffer returns null. Example: `" \t\tab"` yields a pointer to
    /// `'a'`, three units (six bytes) in.
    /// </summary>
    internal static unsafe char* SkipWhitespace(char* lpstrBuffer)
    {
        if (lpstrBuffer != (char*)null)
        {
            ushort character = *(ushort*)lpstrBuffer;
            if (0u < character)
            {
                while (character < 33)
                {
                    // Advances by two bytes, which is one UTF-16 unit.
                    lpstrBuffer = (char*)((nint)lpstrBuffer + 2);
                    character = *(ushort*)lpstrBuffer;
                    if (0u >= character)
                    {
                        break;
                    }
                }
            }
        }
        return lpstrBuffer;
    }

    /// <summary>
    /// Copies the ints in `[_First, _Last)` to `_Ptr` and returns the pointer just past the copied
    /// block. The count is the byte distance shifted right by two. `memmove_s` copies correctly
    /// even when source and target overlap. Example: a 12-byte range gives count 3, copies 12 bytes
    /// and returns `_Ptr` plus 3 ints. An empty range copies nothing and returns `_Ptr`.
    /// </summary>
    internal static unsafe int* CopyRange(std.cg* vector, int* _First, int* _Last, int* _Ptr)
    {
        int byteCount;
        uint count = (uint)(int)((nint)_Last - (nint)_First >> 2);
        byteCount = (int)count * 4;
        nint end = byteCount + (nint)_Ptr;
        if (count > 0u)
        {
            memmove_s((void*)_Ptr, (uint)byteCount, (void*)_First, (uint)byteCount);
        }
        return (int*)end;
    }

    /// <summary>
    /// Copies `[_First, _Last)` so that the block ends at `_Dest`, which suits shifting elements
    /// toward higher addresses inside one buffer. It returns where the block now starts. Example:
    /// four ints (16 bytes) with `_Dest` at address 1000 land at 984..1000, and 984 is returned. An
    /// empty range returns `_Dest` itself.
    /// </summary>
    internal static unsafe int* CopyRangeBackward(int* _First, int* _Last, int* _Dest)
    {
        int byteCount;
        int* start;
        int count = (int)((nint)_Last - (nint)_First >> 2);
        byteCount = count * 4;
        start = (int*)((nint)_Dest - byteCount);
        if (count > 0)
        {
            memmove_s((void*)start, (uint)byteCount, (void*)_First, (uint)byteCount);
        }
        return start;
    }

    /// <summary>
    /// Frees an int vector's element buffer through delete.
    /// </summary>
    internal static unsafe void Deallocate(std.ch* allocator, int* _Ptr, uint count)
    {
        delete((void*)_Ptr);
    }

    /// <summary>
    /// Vector layout used throughout: the int at offset 4 is the first element, offset 8 is one
    /// past the last stored element, and offset 12 is one past the reserved capacity. The buffer is
    /// freed if present and all three pointers are zeroed. The result is an empty vector that can
    /// be reused, or tidied again without a second free.
    /// </summary>
    internal static unsafe void TidyIntVector(std.cg* self)
    {
        uint first = (uint)(*(int*)((nint)self + 4));
        if (first != 0u)
        {
            delete(first);
        }
        *(int*)((nint)self + 4) = 0;
        *(int*)((nint)self + 8) = 0;
        *(int*)((nint)self + 12) = 0;
    }

    /// <summary>
    /// Same effect as `TidyIntVector`: frees any buffer and leaves all three pointers zero.
    /// </summary>
    internal static unsafe void FreeIntVector(std.cg* self)
    {
        uint first = (uint)(*(int*)((nint)self + 4));
        if (first != 0u)
        {
            delete(first);
        }
        *(int*)((nint)self + 4) = 0;
        *(int*)((nint)self + 8) = 0;
        *(int*)((nint)self + 12) = 0;
    }

    /// <summary>
    /// Allocates room for `_Capacity` ints and leaves the vector empty with that capacity. The
    /// pointers are zeroed first, so a zero request returns false with a valid empty vector.
    /// 1073741823 is the largest count whose byte size, count times 4, still fits in 32 bits
    /// (4294967292); larger requests call `bhb` before allocating. Example: capacity 10 sets first
    /// and last to the buffer and the capacity end to buffer + 40 bytes.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool BuyIntVector(std.cg* self, uint _Capacity)
    {
        *(int*)((nint)self + 4) = 0;
        *(int*)((nint)self + 8) = 0;
        *(int*)((nint)self + 12) = 0;
        if (_Capacity == 0u)
        {
            return false;
        }
        if (1073741823u < _Capacity)
        {
            bhb();
        }
        int* buffer = bhc((std.ch*)self, _Capacity);
        *(int*)((nint)self + 4) = (int)buffer;
        *(int*)((nint)self + 8) = (int)buffer;
        *(int*)((nint)self + 12) = (int)((int)_Capacity * 4 + (nint)buffer);
        return true;
    }

    /// <summary>
    /// Puts a fresh vector into the empty state with all three pointers zero. It allocates nothing
    /// and returns `self` so the call can be chained.
    /// </summary>
    internal static unsafe std.cg* InitIntVector(std.cg* self)
    {
        *(int*)((nint)self + 4) = 0;
        *(int*)((nint)self + 8) = 0;
        *(int*)((nint)self + 12) = 0;
        return self;
    }

    /// <summary>
    /// Sort comparison for ECObjects instances that orders two DMSDocument instances by the
    /// DocFlatSetId in their extended data, highest id first. Any pair in which either class name
    /// is not exactly "DMSDocument" compares as 0.
    /// </summary>
    internal static int CompareDocumentsByFlatSetIdDescending(Bentley.ECObjects.Instance.IECInstance x, Bentley.ECObjects.Instance.IECInstance y)
    {
        if (((Bentley.ECObjects.IECNamed)((Bentley.ECObjects.Instance.IECNamedValueContainer)x).ClassDefinition).Name.Equals("DMSDocument") == true
            && ((Bentley.ECObjects.IECNamed)((Bentley.ECObjects.Instance.IECNamedValueContainer)y).ClassDefinition).Name.Equals("DMSDocument") == true)
        {
            // A missing DocFlatSetId reads as 0, so such documents sort after every document with
            // a positive id.
            int firstSetId = ((Bentley.Collections.IReadAndRemoveNamedValues<object>)((Bentley.Collections.IExtendable)x).ExtendedData).GetValueAs<int>("DocFlatSetId", 0);
            int secondSetId = ((Bentley.Collections.IReadAndRemoveNamedValues<object>)((Bentley.Collections.IExtendable)y).ExtendedData).GetValueAs<int>("DocFlatSetId", 0);

            // The arguments are swapped to get descending order. With x at 5 and y at 9,
            // `9.CompareTo(5)` is positive, so x is placed after y.
            return secondSetId.CompareTo(firstSetId);
        }
        return 0;
    }

    /// <summary>
    /// Owning wrapper layout shared by the release and transfer helpers here: byte 0 says whether
    /// the wrapper owns the value, and the int at offset 4 holds it. An owned checklist set is
    /// passed to `dmsChklSetFree` and the flag is cleared. The slot is zeroed in every case, so a
    /// second call frees nothing.
    /// </summary>
    internal static unsafe void ReleaseAutoChklSet(DMSServerExtension.AutoChklSet* self)
    {
        if (*(byte*)self != 0)
        {
            dmsChklSetFree(*(int*)((nint)self + 4));
            *(sbyte*)self = 0;
        }
        *(int*)((nint)self + 4) = 0;
    }

    /// <summary>
    /// Unmanaged write callback that forwards each block to a managed `Stream`. The context must be
    /// the IntPtr form of a GCHandle whose target is that `Stream`, and that handle must still be
    /// allocated whenever the callback runs. Success returns 0.
    /// </summary>
    internal static unsafe int WriteToStreamCallback(void* context, byte* buffer, uint bufsize, uint* bytesWrite)
    {
        nint handlePointer = new System.IntPtr(context);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        System.IO.Stream stream = (System.IO.Stream)handle.Target;
        // The native block is copied into a new managed array of `bufsize` bytes because
        // `Stream.Write` takes a byte array, not a pointer.
        byte[] data = new byte[(int)bufsize];
        nint bufferPointer = new System.IntPtr((void*)buffer);
        System.Runtime.InteropServices.Marshal.Copy(bufferPointer, data, 0, (int)bufsize);
        // An IOException or ObjectDisposedException from the stream becomes the status -11047, and
        // `bytesWrite` is left untouched. Any other exception propagates out of the callback.
        try
        {
            stream.Write(data, 0, (int)bufsize);
        }
        catch (System.IO.IOException)
        {
            int ioError = -11047;
            return ioError;
        }
        catch (System.ObjectDisposedException)
        {
            int disposedError = -11047;
            return disposedError;
        }

        // The count is stored only after a successful write, and only when the caller passed
        // somewhere to store it.
        if (!(bytesWrite == (uint*)null))
        {
            *(int*)bytesWrite = (int)bufsize;
        }
        return 0;
    }

    /// <summary>
    /// When the flag at byte 0 is set and the pointer is non-null, the pointer is passed to `cgi`
    /// and the flag is cleared. A non-owning wrapper just forgets its pointer.
    /// </summary>
    internal static unsafe void ReleaseOwnedPointer(Bentley.ProjectWise.Utils.ij* self)
    {
        if (*(byte*)self != 0)
        {
            uint pointer = (uint)(*(int*)((nint)self + 4));
            if (0u != pointer)
            {
                cgi(pointer);
            }
            *(sbyte*)self = 0;
        }
        *(int*)((nint)self + 4) = 0;
    }

    /// <summary>
    /// Frees any owned checklist set, marks the wrapper as owning, and returns the address of its
    /// now-zero slot. A native call can then write a new set into the slot, and the wrapper holds
    /// it as owned. The flag is set before anything is written, so the wrapper counts as owner even
    /// if the slot stays zero.
    /// </summary>
    internal static unsafe void** ResetAndGetChklSetAddress(Bentley.ProjectWise.Utils.ex* self)
    {
        if (*(byte*)self != 0)
        {
            dmsChklSetFree(*(int*)((nint)self + 4));
            *(sbyte*)self = 0;
        }
        Bentley.ProjectWise.Utils.ex* slot = (Bentley.ProjectWise.Utils.ex*)((nint)self + 4);
        *(int*)slot = 0;
        *(sbyte*)self = 1;
        return (void**)slot;
    }

    /// <summary>
    /// Wraps a find-document result pointer and takes ownership only when the pointer is non-null,
    /// so wrapping null leaves nothing to free.
    /// </summary>
    internal static unsafe Bentley.ProjectWise.DmsApi.Utils.fa* InitFindDocResults(Bentley.ProjectWise.DmsApi.Utils.fa* self, _FINDDOC_RESULTS* ptr)
    {
        int owned;
        if (!((nint)ptr != 0))
        {
            owned = 0;
        }
        else
        {
            owned = 1;
        }
        int ownsPointer = owned;
        *(sbyte*)self = (sbyte)ownsPointer;
        *(int*)((nint)self + 4) = (int)ptr;
        return self;
    }

    /// <summary>
    /// Returns the stored result pointer without changing ownership.
    /// </summary>
    internal static unsafe _FINDDOC_RESULTS* GetFindDocResults(Bentley.ProjectWise.Utils.ew* self)
    {
        return (_FINDDOC_RESULTS*)*(int*)((nint)self + 4);
    }

    /// <summary>
    /// Frees any owned result block with `dmsFree`, zeroes the slot, and marks the wrapper as owner
    /// before handing out the slot address. Whatever a native call writes there is freed with
    /// `dmsFree` on a later reset.
    /// </summary>
    internal static unsafe _FINDDOC_RESULTS** ResetAndGetFindDocResultsAddress(Bentley.ProjectWise.Utils.ew* self)
    {
        Bentley.ProjectWise.Utils.ew* slot;
        if (*(byte*)self != 0)
        {
            uint pointer = (uint)(*(int*)((nint)self + 4));
            if (0u != pointer)
            {
                dmsFree(pointer);
            }
            *(sbyte*)self = 0;
        }
        slot = (Bentley.ProjectWise.Utils.ew*)((nint)self + 4);
        *(int*)slot = 0;
        *(sbyte*)self = 1;
        return (_FINDDOC_RESULTS**)slot;
    }

    /// <summary>
    /// Same ownership rule as `InitFindDocResults`, for a GUID pointer: non-null means owned, null
    /// means not.
    /// </summary>
    internal static unsafe Bentley.ProjectWise.Utils.ij* InitGuidPointer(Bentley.ProjectWise.Utils.ij* self, _GUID* ptr)
    {
        int owned;
        if (!((nint)ptr != 0))
        {
            owned = 0;
        }
        else
        {
            owned = 1;
        }
        int ownsPointer = owned;
        *(sbyte*)self = (sbyte)ownsPointer;
        *(int*)((nint)self + 4) = (int)ptr;
        return self;
    }

    /// <summary>
    /// Copies a ScopedString field by field into an existing one: the byte at offset 4, the ints at
    /// offsets 12 and 16, and the text. The text sits behind GCHandles stored at offset 8 in each
    /// object. The source handle's target string is assigned to the target's own handle, so `self`
    /// must already hold an allocated handle; no new handle is created. Both objects then refer to
    /// the same string instance.
    /// </summary>
    internal static unsafe DMSServerExtension.ScopedString* CopyScopedString(DMSServerExtension.ScopedString* self, DMSServerExtension.ScopedString* source)
    {
        *(byte*)((nint)self + 4) = *(byte*)((nint)source + 4);
        string text;
        nint sourcePointer = new System.IntPtr(*(int*)((nint)source + 8));
        System.Runtime.InteropServices.GCHandle sourceHandle = (System.Runtime.InteropServices.GCHandle)sourcePointer;
        text = (string)sourceHandle.Target;
        nint targetPointer = new System.IntPtr(*(int*)((nint)self + 8));
        System.Runtime.InteropServices.GCHandle targetHandle = (System.Runtime.InteropServices.GCHandle)targetPointer;
        targetHandle.Target = text;
        *(int*)((nint)self + 12) = *(int*)((nint)source + 12);
        *(int*)((nint)self + 16) = *(int*)((nint)source + 16);
        return self;
    }

    /// <summary>
    /// Move-assigns an item property array by casting both wrappers to the item property pointer
    /// type, which shares the flag-and-pointer layout, and delegating to
    /// `TransferItemPropertyPointer`.
    /// </summary>
    internal static unsafe Bentley.ProjectWise.Utils.ez* TransferItemPropertyArray(Bentley.ProjectWise.Utils.ez* self, Bentley.ProjectWise.Utils.ez* source)
    {
        TransferItemPropertyPointer((Bentley.ProjectWise.Utils.ev*)self, (Bentley.ProjectWise.Utils.ev*)source);
        return self;
    }

    /// <summary>
    /// Same delegation for find-document results via `TransferDmsPointer`, so a replaced block goes
    /// through `dmsFree`.
    /// </summary>
    internal static unsafe Bentley.ProjectWise.DmsApi.Utils.fa* TransferFindDocResults(Bentley.ProjectWise.DmsApi.Utils.fa* self, Bentley.ProjectWise.DmsApi.Utils.fa* source)
    {
        TransferDmsPointer((Bentley.ProjectWise.Utils.ew*)self, (Bentley.ProjectWise.Utils.ew*)source);
        return self;
    }

    /// <summary>
    /// Moves the pointer held by `oPtr` into `self`, in the manner of an owning smart-pointer
    /// assignment; assigning a wrapper to itself does nothing. When the pointers differ, `self`
    /// first frees its own value with `cgi` if it owns it, then takes `oPtr`'s ownership flag. When
    /// both already hold the same pointer, `self` becomes owner if `oPtr` was, and otherwise keeps
    /// its flag. Either way `oPtr` ends non-owning but still holds its pointer. Example: `self`
    /// owns A and `oPtr` owns B; A is freed, `self` owns B, and `oPtr` merely refers to B.
    /// </summary>
    internal static unsafe Bentley.ProjectWise.Utils.ev* TransferItemPropertyPointer(Bentley.ProjectWise.Utils.ev* self, Bentley.ProjectWise.Utils.ev* oPtr)
    {
        if (!((nint)self == (nint)oPtr))
        {
            uint current = (uint)(*(int*)((nint)self + 4));
            int incoming = *(int*)((nint)oPtr + 4);
            if ((int)current != incoming)
            {
                if (*(byte*)self != 0)
                {
                    if (0u != current)
                    {
                        cgi(current);
                    }
                    *(sbyte*)self = 0;
                    *(int*)((nint)self + 4) = 0;
                }
                *(byte*)self = *(byte*)oPtr;
            }
            else if (*(byte*)oPtr != 0)
            {
                *(sbyte*)self = 1;
            }
            *(sbyte*)oPtr = 0;
            *(int*)((nint)self + 4) = incoming;
        }
        return self;
    }

    /// <summary>
    /// Returns the address of element `iIdx` in an array of 16-byte item property references; index
    /// 2 is base + 32. The index is not checked against any length, so callers must keep it in
    /// range.
    /// </summary>
    internal static unsafe _ItemPropertyReference* GetItemPropertyReference(Bentley.ProjectWise.Utils.ev* self, int iIdx)
    {
        return (_ItemPropertyReference*)(iIdx * 16 + *(int*)((nint)self + 4));
    }

    /// <summary>
    /// Same transfer rules as `TransferItemPropertyPointer`, except that an owned value being
    /// replaced goes to `dmsFree` instead of `cgi`.
    /// </summary>
    internal static unsafe Bentley.ProjectWise.Utils.ew* TransferDmsPointer(Bentley.ProjectWise.Utils.ew* self, Bentley.ProjectWise.Utils.ew* oPtr)
    {
        if (!((nint)self == (nint)oPtr))
        {
            uint current = (uint)(*(int*)((nint)self + 4));
            int incoming = *(int*)((nint)oPtr + 4);
            if ((int)current != incoming)
            {
                if (*(byte*)self != 0)
                {
                    if (0u != current)
                    {
                        dmsFree(current);
                    }
                    *(sbyte*)self = 0;
                    *(int*)((nint)self + 4) = 0;
                }
                *(byte*)self = *(byte*)oPtr;
            }
            else if (*(byte*)oPtr != 0)
            {
                *(sbyte*)self = 1;
            }
            *(sbyte*)oPtr = 0;
            *(int*)((nint)self + 4) = incoming;
        }
        return self;
    }

    /// <summary>
    /// Intrusive reference: the wrapper holds a raw pointer whose first int is a shared reference
    /// count. Storing a non-null pointer atomically adds one to that count, so each wrapper set up
    /// this way holds its own reference. Null is stored as is.
    /// </summary>
    internal static unsafe Bentley.ProjectWise.Utils.ir* InitFindItemsDataRef(Bentley.ProjectWise.Utils.ir* self, DMSServerExtension.WrappedFindItemsData* pointed)
    {
        *(int*)self = (int)pointed;
        if (0 != (nint)pointed)
        {
            InterlockedIncrement((int*)pointed);
        }
        return self;
    }

    /// <summary>
    /// Drops this wrapper's reference. Only when the atomic decrement reaches zero does `avz` run
    /// on the object and its memory get deleted; otherwise the other holders keep it. The slot is
    /// cleared either way, so a repeated release decrements nothing.
    /// </summary>
    internal static unsafe void ReleaseFindItemsDataRef(Bentley.ProjectWise.Utils.ir* self)
    {
        Bentley.ProjectWise.Utils.eu* data;
        uint pointer = (uint)(*(int*)self);
        if (0u != pointer)
        {
            data = (Bentley.ProjectWise.Utils.eu*)pointer;
            if (0 == InterlockedDecrement((int*)data) && data != (Bentley.ProjectWise.Utils.eu*)null)
            {
                avz((DMSServerExtension.WrappedFindItemsData*)data);
                delete((void*)data);
            }
        }
        *(int*)self = 0;
    }

    /// <summary>
    /// Hands the raw pointer to the caller and empties the wrapper without touching the count. The
    /// reference this wrapper held now belongs to the caller, who must release it.
    /// </summary>
    internal static unsafe DMSServerExtension.WrappedFindItemsData* DetachFindItemsData(Bentley.ProjectWise.Utils.ir* self)
    {
        int pointer = *(int*)self;
        *(int*)self = 0;
        return (DMSServerExtension.WrappedFindItemsData*)pointer;
    }

    /// <summary>
    /// Releases the current reference exactly as `ReleaseFindItemsDataRef` does and returns the
    /// slot address for an out parameter. Nothing here increments the count for what gets written
    /// there, so the written pointer must already carry a counted reference for this wrapper.
    /// </summary>
    internal static unsafe DMSServerExtension.WrappedFindItemsData** ResetAndGetFindItemsDataAddress(Bentley.ProjectWise.Utils.ir* self)
    {
        Bentley.ProjectWise.Utils.eu* data;
        uint pointer = (uint)(*(int*)self);
        if (0u != pointer)
        {
            data = (Bentley.ProjectWise.Utils.eu*)pointer;
            if (0 == InterlockedDecrement((int*)data) && data != (Bentley.ProjectWise.Utils.eu*)null)
            {
                avz((DMSServerExtension.WrappedFindItemsData*)data);
                delete((void*)data);
            }
        }
        *(int*)self = 0;
        // The slot is the wrapper's first int, so the wrapper's own address serves as the slot
        // address.
        return (DMSServerExtension.WrappedFindItemsData**)self;
    }

    /// <summary>
    /// An owned, non-null string array is passed to `aaApi_Free`; the slot is cleared either way.
    /// </summary>
    internal static unsafe void ReleaseAAApiStringArray(Bentley.ProjectWise.AAApi.Utils.it* self)
    {
        if (*(byte*)self != 0)
        {
            uint pointer = (uint)(*(int*)((nint)self + 4));
            if (0u != pointer)
            {
                aaApi_Free(pointer);
            }
            *(sbyte*)self = 0;
        }
        *(int*)((nint)self + 4) = 0;
    }

    /// <summary>
    /// Wraps a string array and owns it only when the pointer is non-null.
    /// </summary>
    internal static unsafe Bentley.ProjectWise.AAApi.Utils.it* InitAAApiStringArray(Bentley.ProjectWise.AAApi.Utils.it* self, char** ptr)
    {
        int owned;
        if (!((nint)ptr != 0))
        {
            owned = 0;
        }
        else
        {
            owned = 1;
        }
        int ownsPointer = owned;
        *(sbyte*)self = (sbyte)ownsPointer;
        *(int*)((nint)self + 4) = (int)ptr;
        return self;
    }

    /// <summary>
    /// Frees any owned array with `aaApi_Free`, then returns the zeroed slot with ownership already
    /// claimed. An array a native call writes there is held as owned.
    /// </summary>
    internal static unsafe char*** ResetAndGetAAApiStringArrayAddress(Bentley.ProjectWise.Utils.iu* self)
    {
        Bentley.ProjectWise.Utils.iu* slot;
        if (*(byte*)self != 0)
        {
            uint pointer = (uint)(*(int*)((nint)self + 4));
            if (0u != pointer)
            {
                aaApi_Free(pointer);
            }
            *(sbyte*)self = 0;
        }
        slot = (Bentley.ProjectWise.Utils.iu*)((nint)self + 4);
        *(int*)slot = 0;
        *(sbyte*)self = 1;
        return (char***)slot;
    }

    /// <summary>
    /// An owned icon is destroyed with the Win32 `DestroyIcon` call; a non-owning wrapper only
    /// forgets the handle. The slot is zeroed in both cases.
    /// </summary>
    internal static unsafe void ReleaseIconHandle(Bentley.ProjectWise.Utils.iv* self)
    {
        if (*(byte*)self != 0)
        {
            DestroyIcon(*(int*)((nint)self + 4));
            *(sbyte*)self = 0;
        }
        *(int*)((nint)self + 4) = 0;
    }

    /// <summary>
    /// Registers `bif` as an exit-time callback through `_atexit_m`.
    /// </summary>
    internal static unsafe void RegisterExitHandler()
    {
        _atexit_m((delegate*<void>)&bif);
    }

    /// <summary>
    /// Strict lexicographic less-than over a cache key: the int at offset 0, then offset 4, then
    /// offset 8, then the byte at offset 12 compared as unsigned. The first unequal field decides.
    /// Example: keys (1, 2, 3, 0) and (1, 2, 5, 0) tie on the first two ints, and the third gives
    /// true. Equal keys give false, as an ordered map needs.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool CacheKeyLessThan(DMSServerExtension.OdsLinkCache.CacheKey* self, DMSServerExtension.OdsLinkCache.CacheKey* other)
    {
        int otherSecond, ownSecond;
        int ownFirst = *(int*)self;
        int otherFirst = *(int*)other;
        if (ownFirst != otherFirst)
        {
            return (byte)((ownFirst < otherFirst) ? 1 : 0) != 0;
        }
        ownSecond = *(int*)((nint)self + 4);
        otherSecond = *(int*)((nint)other + 4);
        if (ownSecond != otherSecond)
        {
            return (byte)((ownSecond < otherSecond) ? 1 : 0) != 0;
        }
        int ownThird, otherThird;
        ownThird = *(int*)((nint)self + 8);
        otherThird = *(int*)((nint)other + 8);
        if (ownThird != otherThird)
        {
            return (byte)((ownThird < otherThird) ? 1 : 0) != 0;
        }
        return (byte)((uint)(*(byte*)((nint)self + 12)) < (uint)(*(byte*)((nint)other + 12)) ? 1 : 0) != 0;
    }

    /// <summary>
    /// Destroys the id set by passing it to `bjt` as the underlying tree type.
    /// </summary>
    internal static unsafe void DestroyIdSet(std.jc* self)
    {
        bjt((std.iy*)self);
    }

    /// <summary>
    /// Reads the handle value from `*handle` and wraps it, owning it only when the value is
    /// non-zero.
    /// </summary>
    internal static unsafe Bentley.ProjectWise.Utils.jf* InitOdsInstanceHandle(Bentley.ProjectWise.Utils.jf* self, void** handle, Bentley.ProjectWise.AAApi.Utils.DestroyOdsInstance* closer)
    {
        uint value = (uint)(*(int*)handle);
        int owned;
        if (0u == value)
        {
            owned = 0;
        }
        else
        {
            owned = 1;
        }
        int ownsHandle = owned;
        *(sbyte*)self = (sbyte)ownsHandle;
        *(int*)((nint)self + 4) = (int)value;
        return self;
    }

    /// <summary>
    /// Moves an ODS instance handle between wrappers with the same rules as
    /// `TransferItemPropertyPointer`. When `self` owns a handle that is being replaced, `self` is
    /// passed to `bjn` while it still holds that old handle.
    /// </summary>
    internal static unsafe Bentley.ProjectWise.Utils.jf* TransferOdsInstanceHandle(Bentley.ProjectWise.Utils.jf* self, Bentley.ProjectWise.Utils.jf* other)
    {
        if (!((nint)self == (nint)other))
        {
            int current = *(int*)((nint)self + 4);
            int incoming = *(int*)((nint)other + 4);
            if (current != incoming)
            {
                if (*(byte*)self != 0)
                {
                    bjn(self);
                }
                *(byte*)self = *(byte*)other;
            }
            else if (*(byte*)other != 0)
            {
                *(sbyte*)self = 1;
            }
            *(sbyte*)other = 0;
            *(int*)((nint)self + 4) = incoming;
        }
        return self;
    }

    /// <summary>
    /// Returns the slot address without releasing the current handle or touching the ownership
    /// flag, unlike the ResetAndGet helpers.
    /// </summary>
    internal static unsafe void** GetOdsInstanceHandleAddress(Bentley.ProjectWise.Utils.jf* self)
    {
        return (void**)((nint)self + 4);
    }

    /// <summary>
    /// The id set's end iterator is its head node, whose pointer is stored at offset 4 of the set.
    /// </summary>
    internal static unsafe std.iy.iterator* IdSetEnd(std.iy* self, std.iy.iterator* result)
    {
        *(int*)result = *(int*)((nint)self + 4);
        return result;
    }

    /// <summary>
    /// Const iterators differ when their node pointers differ.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IteratorsDiffer(std.iy.const_iterator* self, std.iy.const_iterator* _Right)
    {
        return (byte)(((*(int*)self == *(int*)_Right) ? 1 : 0) == 0 ? 1 : 0) != 0;
    }

    /// <summary>
    /// An empty pointer vector has first, last and capacity end all zero; nothing is allocated.
    /// </summary>
    internal static unsafe std.eq* InitPointerVector(std.eq* self)
    {
        *(int*)((nint)self + 4) = 0;
        *(int*)((nint)self + 8) = 0;
        *(int*)((nint)self + 12) = 0;
        return self;
    }

    /// <summary>
    /// Frees only the array holding the pointers, if there is one, and zeroes the three vector
    /// pointers; the pointed-to objects are not touched.
    /// </summary>
    internal static unsafe void TidyPointerVector(std.eq* self)
    {
        uint first = (uint)(*(int*)((nint)self + 4));
        if (first != 0u)
        {
            delete(first);
        }
        *(int*)((nint)self + 4) = 0;
        *(int*)((nint)self + 8) = 0;
        *(int*)((nint)self + 12) = 0;
    }

    /// <summary>
    /// Size is the byte distance from first to last divided by the 4-byte slot size; 20 bytes gives
    /// 5.
    /// </summary>
    internal static unsafe uint PointerVectorSize(std.eq* self)
    {
        return (uint)(*(int*)((nint)self + 8) - *(int*)((nint)self + 4) >> 2);
    }

    /// <summary>
    /// Returns the address of slot `_Pos`, which is the base plus `_Pos` times 4, with no bounds
    /// check.
    /// </summary>
    internal static unsafe void** PointerVectorAt(std.eq* self, uint _Pos)
    {
        return (void**)((int)(_Pos * 4u) + *(int*)((nint)self + 4));
    }

    /// <summary>
    /// A cache entry keeps its key at offset 0 and a vector of 12-byte handle wrappers at offset
    /// 16. `bmk` runs over the stored range `[first, last)` before the buffer is deleted, and the
    /// vector pointers are then zeroed. An entry with no buffer only gets its pointers zeroed.
    /// </summary>
    internal static unsafe void DestroyCacheEntry(std.jh* self)
    {
        std.jd* handles = (std.jd*)((nint)self + 16);
        uint first = (uint)(*(int*)((nint)handles + 4));
        if (first != 0u)
        {
            std._Nonscalar_ptr_iterator_tag tag, defaultTag;
            tag = defaultTag;
            bmk(first, *(int*)((nint)handles + 8), (std.jt*)handles, tag);
            delete(*(int*)((nint)handles + 4));
        }
        *(int*)((nint)handles + 4) = 0;
        *(int*)((nint)handles + 8) = 0;
        *(int*)((nint)handles + 12) = 0;
    }

    /// <summary>
    /// Cache map nodes store their value from offset 12, after the left, parent and right links,
    /// and that value begins with the key.
    /// </summary>
    internal static unsafe DMSServerExtension.OdsLinkCache.CacheKey* CacheNodeKey(std.jl._Node* _Pnode)
    {
        return (DMSServerExtension.OdsLinkCache.CacheKey*)((nint)_Pnode + 12);
    }

    /// <summary>
    /// The cache map's end iterator is the head node pointer held at offset 4.
    /// </summary>
    internal static unsafe std.iz.iterator* CacheMapEnd(std.iz* self, std.iz.iterator* result)
    {
        *(int*)result = *(int*)((nint)self + 4);
        return result;
    }

    /// <summary>
    /// Comparator hook for the cache map; the comparer object is not read, and `CacheKeyLessThan`
    /// makes the decision.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool CacheKeyLess(std.jm* comparer, DMSServerExtension.OdsLinkCache.CacheKey* _Left, DMSServerExtension.OdsLinkCache.CacheKey* _Right)
    {
        return CacheKeyLessThan(_Left, _Right);
    }

    /// <summary>
    /// Same steps as the handle vector part of `DestroyCacheEntry`, for a vector that stands alone.
    /// </summary>
    internal static unsafe void TidyHandleVector(std.jd* self)
    {
        uint first = (uint)(*(int*)((nint)self + 4));
        if (first != 0u)
        {
            std._Nonscalar_ptr_iterator_tag tag, defaultTag;
            tag = defaultTag;
            bmk(first, *(int*)((nint)self + 8), (std.jt*)self, tag);
            delete(*(int*)((nint)self + 4));
        }
        *(int*)((nint)self + 4) = 0;
        *(int*)((nint)self + 8) = 0;
        *(int*)((nint)self + 12) = 0;
    }

    /// <summary>
    /// Id set nodes hold the left link at 0, parent at 4, right at 8, the int value at 12, the
    /// color byte at 16 and the nil flag at 17. A nonzero nil flag marks a sentinel, which is where
    /// EraseSubtree stops.
    /// </summary>
    internal static unsafe sbyte* IdNodeIsNil(std.jk._Node* _Pnode)
    {
        return (sbyte*)((nint)_Pnode + 17);
    }

    internal static unsafe int* IdNodeValue(std.jk._Node* _Pnode)
    {
        return (int*)((nint)_Pnode + 12);
    }

    internal static unsafe std.jk._Node** IdNodeRight(std.jk._Node* _Pnode)
    {
        return (std.jk._Node**)((nint)_Pnode + 8);
    }

    /// <summary>
    /// The head node's right link points at the rightmost node of the set, and its address is
    /// returned.
    /// </summary>
    internal static unsafe std.jk._Node** IdSetRightmost(std.iy* self)
    {
        return (std.jk._Node**)(*(int*)((nint)self + 4) + 8);
    }

    /// <summary>
    /// Set elements are their own keys, so the key of a value is the value itself.
    /// </summary>
    internal static unsafe int* IdKey(int* _Val)
    {
        return (int*)_Val;
    }

    /// <summary>
    /// Moves to the next node via `bla` and returns the same iterator so calls can be chained.
    /// </summary>
    internal static unsafe std.iy.const_iterator* IncrementIdIterator(std.iy.const_iterator* self)
    {
        bla(self);
        return self;
    }

    /// <summary>
    /// Moves to the previous node via `bkz` and returns the same iterator.
    /// </summary>
    internal static unsafe std.iy.const_iterator* DecrementIdIterator(std.iy.const_iterator* self)
    {
        bkz(self);
        return self;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IteratorsEqual(std.iy.const_iterator* self, std.iy.const_iterator* _Right)
    {
        return (byte)((*(int*)self == *(int*)_Right) ? 1 : 0) != 0;
    }

    internal static unsafe std.jk._Node* IdIteratorNode(std.iy.const_iterator* self)
    {
        return (std.jk._Node*)*(int*)self;
    }

    /// <summary>
    /// The begin iterator copies the vector's first pointer.
    /// </summary>
    internal static unsafe std.jb* PointerVectorBegin(std.eq* self, std.jb* result)
    {
        *(int*)result = *(int*)((nint)self + 4);
        return result;
    }

    /// <summary>
    /// End iterators copy the last pointer, which is one past the final stored element.
    /// </summary>
    internal static unsafe std.js* PointerVectorEnd(std.eq* self, std.js* result)
    {
        *(int*)result = *(int*)((nint)self + 8);
        return result;
    }

    internal static unsafe std.jb* PointerVectorEnd(std.eq* self, std.jb* result)
    {
        *(int*)result = *(int*)((nint)self + 8);
        return result;
    }

    /// <summary>
    /// Allocation for the pointer vector, with the same steps as `BuyIntVector`. A zero request
    /// returns false with an empty vector. Counts above 1073741823 call `blc`, because count times
    /// 4 would exceed 32 bits. On success, first and last both point at the new buffer, and the
    /// capacity end is buffer plus 4 times `_Capacity`.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool BuyPointerVector(std.eq* self, uint _Capacity)
    {
        *(int*)((nint)self + 4) = 0;
        *(int*)((nint)self + 8) = 0;
        *(int*)((nint)self + 12) = 0;
        if (_Capacity == 0u)
        {
            return false;
        }
        if (1073741823u < _Capacity)
        {
            blc();
        }
        void** buffer = (void**)ble((std.ji*)self, _Capacity);
        *(int*)((nint)self + 4) = (int)buffer;
        *(int*)((nint)self + 8) = (int)buffer;
        *(int*)((nint)self + 12) = (int)((int)_Capacity * 4 + (nint)buffer);
        return true;
    }

    internal static unsafe void FreePointerVector(std.eq* self)
    {
        uint first = (uint)(*(int*)((nint)self + 4));
        if (first != 0u)
        {
            delete(first);
        }
        *(int*)((nint)self + 4) = 0;
        *(int*)((nint)self + 8) = 0;
        *(int*)((nint)self + 12) = 0;
    }

    /// <summary>
    /// Writes the pointer `*_Val` into `_Count` consecutive slots starting at `_Ptr` and returns
    /// the address just past them. Example: `_Count` 3 fills three slots and returns `_Ptr` + 12
    /// bytes. `_Count` 0 writes nothing and returns `_Ptr`.
    /// </summary>
    internal static unsafe void** FillPointers(std.eq* self, void** _Ptr, uint _Count, void** _Val)
    {
        void** current;
        uint remaining = _Count;
        current = (void**)_Ptr;
        if (0u < _Count)
        {
            do
            {
                *(int*)current = *(int*)_Val;
                remaining = remaining - 1u;
                current = (void**)((nint)current + 4);
            } while (remaining > 0u);
        }
        return (void**)((int)(_Count * 4u) + (nint)_Ptr);
    }

    /// <summary>
    /// Cache map iterators are equal when they point at the same node.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IteratorsEqual(std.iz.const_iterator* self, std.iz.const_iterator* _Right)
    {
        return (byte)((*(int*)self == *(int*)_Right) ? 1 : 0) != 0;
    }

    internal static unsafe std.jl._Node* CacheIteratorNode(std.iz.const_iterator* self)
    {
        return (std.jl._Node*)*(int*)self;
    }

    /// <summary>
    /// Cache nodes carry a 32-byte value from offset 12, so the color byte sits at 44 and the nil
    /// flag at 45.
    /// </summary>
    internal static unsafe sbyte* CacheNodeIsNil(std.jl._Node* _Pnode)
    {
        return (sbyte*)((nint)_Pnode + 45);
    }

    internal static unsafe std.jl._Node** CacheNodeRight(std.jl._Node* _Pnode)
    {
        return (std.jl._Node**)((nint)_Pnode + 8);
    }

    /// <summary>
    /// Returns the address of the head's right link, which points at the cache map's rightmost
    /// node.
    /// </summary>
    internal static unsafe std.jl._Node** CacheMapRightmost(std.iz* self)
    {
        return (std.jl._Node**)(*(int*)((nint)self + 4) + 8);
    }

    /// <summary>
    /// A cache entry begins with its key, so the entry's address doubles as the key's address.
    /// </summary>
    internal static unsafe DMSServerExtension.OdsLinkCache.CacheKey* CacheEntryKey(std.jh* _Val)
    {
        return (DMSServerExtension.OdsLinkCache.CacheKey*)_Val;
    }

    /// <summary>
    /// Allocation for the handle vector, whose elements are 12 bytes each. 357913941 is the largest
    /// count whose size, count times 12, fits in 32 bits (4294967292); larger requests call `blp`.
    /// Example: capacity 4 puts the capacity end at buffer + 48 bytes, while first and last stay at
    /// the buffer.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool BuyHandleVector(std.jd* self, uint _Capacity)
    {
        *(int*)((nint)self + 4) = 0;
        *(int*)((nint)self + 8) = 0;
        *(int*)((nint)self + 12) = 0;
        if (_Capacity == 0u)
        {
            return false;
        }
        if (357913941u < _Capacity)
        {
            blp();
        }
        Bentley.ProjectWise.Utils.jf* buffer = blr((std.jt*)self, _Capacity);
        *(int*)((nint)self + 4) = (int)buffer;
        *(int*)((nint)self + 8) = (int)buffer;
        *(int*)((nint)self + 12) = (int)((int)_Capacity * 12 + (nint)buffer);
        return true;
    }

    /// <summary>
    /// The stored handle elements go through `bmk` before their buffer is deleted, and the vector
    /// is then zeroed.
    /// </summary>
    internal static unsafe void FreeHandleVector(std.jd* self)
    {
        uint first = (uint)(*(int*)((nint)self + 4));
        if (first != 0u)
        {
            std._Nonscalar_ptr_iterator_tag tag, defaultTag;
            tag = defaultTag;
            bmk(first, *(int*)((nint)self + 8), (std.jt*)self, tag);
            delete(*(int*)((nint)self + 4));
        }
        *(int*)((nint)self + 4) = 0;
        *(int*)((nint)self + 8) = 0;
        *(int*)((nint)self + 12) = 0;
    }

    internal static unsafe sbyte* IdNodeColor(std.jk._Node* _Pnode)
    {
        return (sbyte*)((nint)_Pnode + 16);
    }

    /// <summary>
    /// The left link is the node's first field, so the node address itself is returned.
    /// </summary>
    internal static unsafe std.jk._Node** IdNodeLeft(std.jk._Node* _Pnode)
    {
        return (std.jk._Node**)_Pnode;
    }

    internal static unsafe std.jk._Node** IdNodeParent(std.jk._Node* _Pnode)
    {
        return (std.jk._Node**)((nint)_Pnode + 4);
    }

    /// <summary>
    /// The head node's parent link, at head + 4, holds the root.
    /// </summary>
    internal static unsafe std.jk._Node** IdSetRoot(std.iy* self)
    {
        return (std.jk._Node**)(*(int*)((nint)self + 4) + 4);
    }

    /// <summary>
    /// Frees one id set node through delete.
    /// </summary>
    internal static unsafe void Deallocate(std.jw* allocator, std.jk._Node* _Ptr, uint count)
    {
        delete((void*)_Ptr);
    }

    internal static unsafe std.js* PointerVectorBegin(std.eq* self, std.js* result)
    {
        *(int*)result = *(int*)((nint)self + 4);
        return result;
    }

    internal static unsafe void Deallocate(std.ji* allocator, void** _Ptr, uint count)
    {
        delete((void*)_Ptr);
    }

    /// <summary>
    /// Advances via `blw` and returns the same iterator for chaining.
    /// </summary>
    internal static unsafe std.iz.const_iterator* IncrementCacheIterator(std.iz.const_iterator* self)
    {
        blw(self);
        return self;
    }

    /// <summary>
    /// Steps back via `blv` and returns the same iterator.
    /// </summary>
    internal static unsafe std.iz.const_iterator* DecrementCacheIterator(std.iz.const_iterator* self)
    {
        blv(self);
        return self;
    }

    internal static unsafe sbyte* CacheNodeColor(std.jl._Node* _Pnode)
    {
        return (sbyte*)((nint)_Pnode + 44);
    }

    /// <summary>
    /// The left link is the first field of a cache node, so the node address is returned as is.
    /// </summary>
    internal static unsafe std.jl._Node** CacheNodeLeft(std.jl._Node* _Pnode)
    {
        return (std.jl._Node**)_Pnode;
    }

    internal static unsafe std.jl._Node** CacheNodeParent(std.jl._Node* _Pnode)
    {
        return (std.jl._Node**)((nint)_Pnode + 4);
    }

    /// <summary>
    /// The cache map's root is the head node's parent link at head + 4.
    /// </summary>
    internal static unsafe std.jl._Node** CacheMapRoot(std.iz* self)
    {
        return (std.jl._Node**)(*(int*)((nint)self + 4) + 4);
    }

    /// <summary>
    /// Passes `[_First, _Last)` to `bmk` with a default iterator tag; the buffer itself is not
    /// freed.
    /// </summary>
    internal static unsafe void DestroyHandleRange(std.jd* self, Bentley.ProjectWise.Utils.jf* _First, Bentley.ProjectWise.Utils.jf* _Last)
    {
        std._Nonscalar_ptr_iterator_tag tag, defaultTag;
        tag = defaultTag;
        bmk(_First, _Last, (std.jt*)self, tag);
    }

    internal static unsafe void Deallocate(std.jt* allocator, Bentley.ProjectWise.Utils.jf* _Ptr, uint count)
    {
        delete((void*)_Ptr);
    }

    internal static unsafe void Deallocate(std.jx* allocator, std.jl._Node* _Ptr, uint count)
    {
        delete((void*)_Ptr);
    }

    /// <summary>
    /// Same erase walk as the other EraseSubtree, for id set nodes whose nil flag is at byte 17.
    /// </summary>
    internal static unsafe void EraseSubtree(std.iy* tree, std.jk._Node* _Rootnode)
    {
        std.jk._Node* node = _Rootnode;
        if (*(sbyte*)((nint)_Rootnode + 17) == 0)
        {
            do
            {
                EraseSubtree(tree, (std.jk._Node*)*(int*)((nint)node + 8));
                node = (std.jk._Node*)*(int*)node;
                delete((void*)_Rootnode);
                _Rootnode = node;
            } while (*(sbyte*)((nint)node + 17) == 0);
        }
    }

    /// <summary>
    /// Pointer-slot version of `CopyRange`: copies the 4-byte slots in `[_First, _Last)` to `_Ptr`
    /// with `memmove_s` and returns `_Ptr` advanced by the count.
    /// </summary>
    internal static unsafe void** CopyRange(std.eq* vector, void** _First, void** _Last, void** _Ptr)
    {
        int byteCount;
        uint count = (uint)(int)((nint)_Last - (nint)_First >> 2);
        byteCount = (int)count * 4;
        nint end = byteCount + (nint)_Ptr;
        if (count > 0u)
        {
            memmove_s((void*)_Ptr, (uint)byteCount, (void*)_First, (uint)byteCount);
        }
        return (void**)end;
    }

    /// <summary>
    /// Pointer-slot version of `CopyRangeBackward`: the copied block ends at `_Dest`, and its start
    /// is returned.
    /// </summary>
    internal static unsafe void** CopyRangeBackward(void** _First, void** _Last, void** _Dest)
    {
        int byteCount;
        void** start;
        int count = (int)((nint)_Last - (nint)_First >> 2);
        byteCount = count * 4;
        start = (void**)((nint)_Dest - byteCount);
        if (count > 0)
        {
            memmove_s((void*)start, (uint)byteCount, (void*)_First, (uint)byteCount);
        }
        return start;
    }

    /// <summary>
    /// Move-constructs a handle wrapper in the storage at `_Ptr` from `_Val`. The ownership flag
    /// and the handle are copied and `_Val`'s flag is cleared, so ownership passes to the new
    /// wrapper while both still hold the handle. Null storage is left unwritten. If the copy
    /// throws, the finally block passes the storage to delete before the exception continues.
    /// </summary>
    internal static unsafe void ConstructHandle(std.jt* allocator, Bentley.ProjectWise.Utils.jf* _Ptr, Bentley.ProjectWise.Utils.jf* _Val)
    {
        Bentley.ProjectWise.Utils.jf* target;
        void* storage = (void*)_Ptr;
        target = _Ptr;
        bool constructed = false;
        try
        {
            if (_Ptr != (Bentley.ProjectWise.Utils.jf*)null)
            {
                *(byte*)_Ptr = *(byte*)_Val;
                *(sbyte*)_Val = 0;
                *(int*)((nint)_Ptr + 4) = *(int*)((nint)_Val + 4);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete((void*)target, storage);
            }
        }
    }

    /// <summary>
    /// Iterators differ when their stored node pointers differ.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IteratorsDiffer(std.ja* self, std.ja* _Right)
    {
        return (byte)((byte)((*(int*)self == *(int*)_Right) ? 1 : 0) == 0 ? 1 : 0) != 0;
    }

    /// <summary>
    /// Vector iterators differ when their element pointers differ.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IteratorsDiffer(std.jb* self, std.jb* _Right)
    {
        return (byte)((byte)((*(int*)self == *(int*)_Right) ? 1 : 0) == 0 ? 1 : 0) != 0;
    }

    /// <summary>
    /// Removes the error stack bookmark whose id the lock keeps in its first int.
    /// </summary>
    internal static unsafe void RemoveErrorBookmark(Bentley.ProjectWise.AAApi.Utils.AAApiErrorLock* self)
    {
        aaApi_RemoveErrorStackBookmark(*(int*)self);
    }

    /// <summary>
    /// Same release rule as the first `ReleaseOwnedPointer`: `cgi` runs only for an owned, non-null
    /// pointer, and the slot is zeroed either way.
    /// </summary>
    internal static unsafe void ReleaseOwnedPointer(Bentley.ProjectWise.Utils.kb* self)
    {
        if (*(byte*)self != 0)
        {
            uint pointer = (uint)(*(int*)((nint)self + 4));
            if (0u != pointer)
            {
                cgi(pointer);
            }
            *(sbyte*)self = 0;
        }
        *(int*)((nint)self + 4) = 0;
    }

    /// <summary>
    /// Same release rule again: only an owned, non-null pointer reaches `cgi`, and the flag and
    /// slot end cleared.
    /// </summary>
    internal static unsafe void ReleaseOwnedPointer(Bentley.ProjectWise.Utils.kc* self)
    {
        if (*(byte*)self != 0)
        {
            uint pointer = (uint)(*(int*)((nint)self + 4));
            if (0u != pointer)
            {
                cgi(pointer);
            }
            *(sbyte*)self = 0;
        }
        *(int*)((nint)self + 4) = 0;
    }
}
