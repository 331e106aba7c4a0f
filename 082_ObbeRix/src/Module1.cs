/*
 * Native helper routines behind a managed class. They cover byte allocation with an over-aligned
 * path for large blocks, and move and copy primitives for a wide-string layout with its buffer at
 * 0, length at 16 and capacity at 20. They also tear down and sort a vector of 52-byte comment
 * records keyed by an int at offset 48, and wrap native data-buffer property reads, datasource
 * switching and release of owned native memory. Most helpers take a raw struct pointer and reach
 * fields by fixed byte offsets, so those layouts must match the native side exactly. The sorting
 * helpers (median guess, partition, heap push and pop) order records by descending key and move
 * them field by field through MoveAssign.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Text;

internal partial class Module1
{
    internal static unsafe void* AllocateBytes(uint _Count, uint _Sz, [MarshalAs(UnmanagedType.U1)] bool _Try_aligned_allocation)
    {
        // A zero count returns null without calling @new.
        if (_Count == 0u)
        {
            return null;
        }
        // Rejects counts whose product with _Sz would wrap past uint.MaxValue; testing by division
        // keeps the multiplication on the next step from overflowing.
        if (uint.MaxValue / _Sz < _Count)
        {
            ThrowBadArrayLength();
        }
        void* result;
        uint bytes = _Count * _Sz;
        if (_Try_aligned_allocation && 4096u <= bytes)
        {
            // 35 is 32 bytes of alignment slack plus room for the 4-byte back pointer, less one.
            // If the addition wraps around, blockSize ends up no larger than bytes and the request
            // is rejected.
            uint blockSize = bytes + 35u;
            if (blockSize <= bytes)
            {
                ThrowBadArrayLength();
            }
            void* container = @new(blockSize);
            if (container == null)
            {
                _invalid_parameter_noinfo_noreturn();
            }
            // Example: container 0x1000 gives (0x1000 + 35) & ~31 = 0x1020, so the back pointer
            // sits at 0x101C and the gap is 32 bytes. The gap always lies between 4 and 35, which
            // DeallocateBytes checks.
            result = (void*)(((uint)container + 35u) & 0xFFFFFFE0u);
            *((void**)result - 1) = container;
        }
        else
        {
            // Small or non-aligned requests come straight from @new and carry no back pointer.
            result = @new(bytes);
            if (result == null)
            {
                _invalid_parameter_noinfo_noreturn();
            }
        }
        return result;
    }

    /// <summary>
    /// Frees a block from AllocateBytes, and _Count and _Sz must match the allocation. The same
    /// 4096-byte threshold decides whether the pointer is first unwrapped to its stored container,
    /// so a large block must have been allocated with aligned allocation requested.
    /// </summary>
    internal static unsafe void DeallocateBytes(void* _Ptr, uint _Count, uint _Sz)
    {
        if (_Count > uint.MaxValue / _Sz)
        {
            _invalid_parameter_noinfo_noreturn();
        }
        // If the address is not 32-byte aligned, the container is not below it, or the gap falls
        // outside 4..35 bytes, the call ends in _invalid_parameter_noinfo_noreturn instead of
        // freeing.
        if (4096u <= _Count * _Sz)
        {
            if (((uint)_Ptr & 31u) != 0u)
            {
                _invalid_parameter_noinfo_noreturn();
            }
            void* container = *((void**)_Ptr - 1);
            if (!(container < _Ptr))
            {
                _invalid_parameter_noinfo_noreturn();
            }
            long shift = (byte*)_Ptr - (byte*)container;
            if (4 > shift)
            {
                _invalid_parameter_noinfo_noreturn();
            }
            if (shift > 35)
            {
                _invalid_parameter_noinfo_noreturn();
            }
            // delete must receive the raw block, not the aligned address handed out to the caller.
            _Ptr = container;
        }
        delete(_Ptr);
    }

    internal static unsafe void DestroyWStringVal(std.WStringVal* e)
    {
    }

    internal static unsafe void DestroyWStringStorage(std.WStringStorage._Bxty* e)
    {
    }

    internal static unsafe void DestroyWCharPtr(std.WCharPtrAllocator* e, char** _Ptr)
    {
    }

    /// <summary>
    /// Copies a managed string into unmanaged UTF-16 memory from Marshal.StringToHGlobalUni and
    /// stores the pointer in dst. A null string leaves dst-&gt;str null, and the memory stays with
    /// dst until NativeStringFree.
    /// </summary>
    static internal unsafe PWUtil.nativeStr* NativeStringFromManaged(PWUtil.nativeStr* dst, string str)
    {
        dst->str = null;

        if (null != str)
        {
            System.IntPtr ptr = System.Runtime.InteropServices.Marshal.StringToHGlobalUni(str);
            dst->str = (char*)ptr.ToPointer();
        }

        return dst;
    }

    /// <summary>
    /// Releases memory set by NativeStringFromManaged through Marshal.FreeHGlobal; a null pointer
    /// is skipped.
    /// </summary>
    static internal unsafe void NativeStringFree(PWUtil.nativeStr* str)
    {
        System.IntPtr ptr = new System.IntPtr(str->str);
        if (System.IntPtr.Zero != ptr)
        {
            System.Runtime.InteropServices.Marshal.FreeHGlobal(ptr);
        }
    }

    static internal unsafe char* NativeStrPtr(PWUtil.nativeStr* str)
    {
        return str->str;
    }

    static internal unsafe void InitNativeGUID(PWUtil.nativeGUID* guid)
    {
    }

    /// <summary>
    /// Reinterprets the same memory as a _GUID without copying, so the result is only valid while
    /// src is.
    /// </summary>
    static internal unsafe _GUID* NativeGUIDFanFromNativeGUID(PWUtil.nativeGUID* src)
    {
        return (_GUID*)src;
    }

    internal static unsafe void DestroyCommentList(std.CommentTextList* e)
    {
        TidyCommentList(e);
    }

    /// <summary>
    /// The vector is three pointers: first element, one past the last element, and end of capacity.
    /// Each 52-byte record is destroyed, then last is reset to first, so the storage stays
    /// allocated for reuse.
    /// </summary>
    internal static unsafe void ClearCommentTexts(std.CommentTextVector* e)
    {
        ObbeRix.CCommentText** items = (ObbeRix.CCommentText**)e;
        ObbeRix.CCommentText* last = items[1];
        for (ObbeRix.CCommentText* item = items[0]; item != last; item++)
        {
            DestroyCommentText(item, 0u);
        }
        items[1] = items[0];
    }

    /// <summary>
    /// Writes the one-past-last pointer into the iterator t and returns t; CommentTextsBegin does
    /// the same with the first pointer.
    /// </summary>
    internal static unsafe std.CommentTextIterator* CommentTextsEnd(std.CommentTextVector* e, std.CommentTextIterator* t)
    {
        *(ObbeRix.CCommentText**)t = ((ObbeRix.CCommentText**)e)[1];
        return t;
    }

    internal static unsafe std.CommentTextIterator* CommentTextsBegin(std.CommentTextVector* e, std.CommentTextIterator* t)
    {
        *(ObbeRix.CCommentText**)t = ((ObbeRix.CCommentText**)e)[0];
        return t;
    }

    internal static unsafe void DestroyCommentTexts(std.CommentTextVector* e)
    {
        TidyCommentTexts(e);
    }

    /// <summary>
    /// Finds the length by scanning to '\0', then hands pointer and length to Append.
    /// AssignCString, Append(e, ptr) and Assign(e, ptr) follow the same pattern.
    /// </summary>
    internal static unsafe std.WString* AppendAssign(std.WString* e, char* _Ptr)
    {
        char* end = _Ptr;
        while (*end != '\0')
        {
            end++;
        }
        return Append(e, _Ptr, (uint)(end - _Ptr));
    }

    internal static unsafe std.WString* AssignCString(std.WString* e, char* _Ptr)
    {
        char* end = _Ptr;
        while (*end != '\0')
        {
            end++;
        }
        return Assign(e, _Ptr, (uint)(end - _Ptr));
    }

    /// <summary>
    /// Unlike ClearCommentTexts, this also frees the storage. Capacity is items[2] - items[0]
    /// records of 52 bytes each, passed to DeallocateBytes so its size rule matches the allocation.
    /// A vector with a null first pointer is left untouched.
    /// </summary>
    internal static unsafe void TidyCommentTexts(std.CommentTextVector* e)
    {
        ObbeRix.CCommentText** items = (ObbeRix.CCommentText**)e;
        ObbeRix.CCommentText* first = items[0];
        if (first != null)
        {
            ObbeRix.CCommentText* last = items[1];
            for (ObbeRix.CCommentText* item = first; item != last; item++)
            {
                DestroyCommentText(item, 0u);
            }
            first = items[0];
            DeallocateBytes(first, (uint)(items[2] - first), 52u);
            items[0] = null;
            items[1] = null;
            items[2] = null;
        }
    }

    /// <summary>
    /// Three-way partition of [_First, _Last) around a pivot guessed at the middle, ordered by the
    /// int key at offset 48 with larger keys first. It returns in e the range [pivotFirst,
    /// pivotLast) of records whose key equals the pivot's. Records before that range have larger
    /// keys and records after it have smaller ones.
    /// </summary>
    internal static unsafe std.CommentTextRange* PartitionByMedianGuess(std.CommentTextRange* e, ObbeRix.CCommentText* _First, ObbeRix.CCommentText* _Last, std.CommentTextPredicate* _Pred)
    {
        ObbeRix.CCommentText* mid = _First + (_Last - _First) / 2;
        GuessMedian(_First, mid, _Last - 1, _Pred);
        ObbeRix.CCommentText* pivotFirst = mid;
        ObbeRix.CCommentText* pivotLast = mid + 1;

        // Widens the pivot range outward over neighbours already equal to the pivot key; "neither
        // greater" is the equality test.
        while (_First < pivotFirst)
        {
            int previousKey = *(int*)((byte*)(pivotFirst - 1) + 48);
            int pivotKey = *(int*)((byte*)pivotFirst + 48);
            if (previousKey > pivotKey || pivotKey > previousKey)
            {
                break;
            }
            pivotFirst--;
        }

        int firstPivotKey = *(int*)((byte*)pivotFirst + 48);
        while (pivotLast < _Last)
        {
            int nextKey = *(int*)((byte*)pivotLast + 48);
            if (nextKey > firstPivotKey || firstPivotKey > nextKey)
            {
                break;
            }
            pivotLast++;
        }

        ObbeRix.CCommentText* greaterLast = pivotLast;
        ObbeRix.CCommentText* greaterFirst = pivotFirst;
        // Each pass scans right for a record with a larger key than the pivot and left for one
        // with a smaller key, absorbing equal records into the pivot range on the way. The
        // branches below then swap those out-of-place records, or rotate the pivot range toward
        // whichever side still has one, until both scans reach the ends.
        while (true)
        {
            for (; greaterLast < _Last; greaterLast++)
            {
                int pivotKey = *(int*)((byte*)pivotFirst + 48);
                int itemKey = *(int*)((byte*)greaterLast + 48);
                if (!(pivotKey > itemKey))
                {
                    if (itemKey > pivotKey)
                    {
                        break;
                    }
                    // An equal key is moved to the end of the pivot range, which grows by one.
                    if (pivotLast != greaterLast)
                    {
                        SwapCommentText(pivotLast, greaterLast);
                    }
                    pivotLast++;
                }
            }

            for (; _First < greaterFirst; greaterFirst--)
            {
                int itemKey = *(int*)((byte*)(greaterFirst - 1) + 48);
                int pivotKey = *(int*)((byte*)pivotFirst + 48);
                if (!(itemKey > pivotKey))
                {
                    if (pivotKey > itemKey)
                    {
                        break;
                    }
                    pivotFirst--;
                    if (pivotFirst != greaterFirst - 1)
                    {
                        SwapCommentText(pivotFirst, greaterFirst - 1);
                    }
                }
            }

            // Left scan finished. If the right scan also finished, partitioning is done. Otherwise
            // the larger-key record at greaterLast is rotated in front of the pivot range, which
            // shifts one place right.
            if (greaterFirst == _First)
            {
                if (greaterLast == _Last)
                {
                    break;
                }
                if (pivotLast != greaterLast)
                {
                    SwapCommentText(pivotFirst, pivotLast);
                }
                pivotLast++;
                SwapCommentText(pivotFirst, greaterLast);
                pivotFirst++;
                greaterLast++;
            }
            else if (greaterLast == _Last)
            {
                // Right scan finished: the smaller-key record just left of greaterFirst is rotated
                // behind the pivot range, which shifts one place left.
                greaterFirst--;
                pivotFirst--;
                if (greaterFirst != pivotFirst)
                {
                    SwapCommentText(greaterFirst, pivotFirst);
                }
                pivotLast--;
                SwapCommentText(pivotFirst, pivotLast);
            }
            else
            {
                // Both scans stopped on misplaced records, so one swap puts each on its correct
                // side.
                greaterFirst--;
                SwapCommentText(greaterLast, greaterFirst);
                greaterLast++;
            }
        }

        // The returned range struct holds two record pointers: the first record and one past the
        // last record of the equal block.
        ObbeRix.CCommentText** range = (ObbeRix.CCommentText**)e;
        range[0] = pivotFirst;
        range[1] = pivotLast;
        return e;
    }

    /// <summary>
    /// Picks a pivot by reordering records in place so _Mid holds the guess; here _Last is the last
    /// record itself, not one past it. For 40 or fewer records it takes the median of first, middle
    /// and last. Example above that: 81 records give count 80, step 10, triples 0/10/20,
    /// mid-10/mid/mid+10 and 60/70/80, then the median of 10, mid and 70.
    /// </summary>
    internal static unsafe void GuessMedian(ObbeRix.CCommentText* _First, ObbeRix.CCommentText* _Mid, ObbeRix.CCommentText* _Last, std.CommentTextPredicate* _Pred)
    {
        int count = (int)(_Last - _First);
        if (40 < count)
        {
            int step = (count + 1) / 8;
            int twoSteps = step * 2;
            Median3(_First, _First + step, _First + twoSteps, _Pred);
            Median3(_Mid - step, _Mid, _Mid + step, _Pred);
            Median3(_Last - twoSteps, _Last - step, _Last, _Pred);
            Median3(_First + step, _Mid, _Last - step, _Pred);
        }
        else
        {
            Median3(_First, _Mid, _Last, _Pred);
        }
    }

    /// <summary>
    /// Sift-down step of a heap pop over the first _Bottom records, where the heap keeps the
    /// smallest key at the root. The hole moves down by pulling up the child with the smaller key
    /// at each level. _Val is then placed by PushHeapByIndex, starting from where the hole stopped.
    /// </summary>
    internal static unsafe void PopHeapHoleByIndex(ObbeRix.CCommentText* _First, int _Hole, int _Bottom, ObbeRix.CCommentText* _Val, std.CommentTextPredicate* _Pred)
    {
        int top = _Hole;
        int index = _Hole;
        // Nodes below maxNonLeaf have two children; index 2i+2 is the right child and 2i+1 the
        // left.
        int maxNonLeaf = (_Bottom - 1) / 2;
        while (index < maxNonLeaf)
        {
            index = index * 2 + 2;
            ObbeRix.CCommentText* child = _First + index;
            if (*(int*)((byte*)child + 48) > *(int*)((byte*)(child - 1) + 48))
            {
                index = index - 1;
            }
            ObbeRix.CCommentText* source = _First + index;
            ObbeRix.CCommentText* hole = _First + _Hole;
            // A record moves field by field: the string at offset 0, the string at 24, then the
            // int key at 48.
            MoveAssign((std.WString*)hole, (std.WString*)source);
            MoveAssign((std.WString*)((byte*)hole + 24), (std.WString*)((byte*)source + 24));
            *(int*)((byte*)hole + 48) = *(int*)((byte*)source + 48);
            _Hole = index;
        }
        // An even _Bottom leaves the last parent with only a left child at _Bottom - 1. Example:
        // _Bottom 6 gives maxNonLeaf 2, and node 2 has only child 5.
        if (index == maxNonLeaf && _Bottom % 2 == 0)
        {
            ObbeRix.CCommentText* source = _First + _Bottom - 1;
            ObbeRix.CCommentText* hole = _First + _Hole;
            MoveAssign((std.WString*)hole, (std.WString*)source);
            MoveAssign((std.WString*)((byte*)hole + 24), (std.WString*)((byte*)source + 24));
            *(int*)((byte*)hole + 48) = *(int*)((byte*)source + 48);
            _Hole = _Bottom - 1;
        }
        PushHeapByIndex(_First, _Hole, top, _Val, _Pred);
    }

    /// <summary>
    /// Moves [_First, _Last) so it ends at _Dest, walking from the back so a range shifted right
    /// over itself stays intact. Returns the new start of the moved block.
    /// </summary>
    internal static unsafe ObbeRix.CCommentText* MoveBackward(ObbeRix.CCommentText* _First, ObbeRix.CCommentText* _Last, ObbeRix.CCommentText* _Dest)
    {
        ObbeRix.CCommentText* destination = _Dest;
        ObbeRix.CCommentText* source = _Last;
        while (source != _First)
        {
            source--;
            destination--;
            MoveAssign((std.WString*)destination, (std.WString*)source);
            MoveAssign((std.WString*)((byte*)destination + 24), (std.WString*)((byte*)source + 24));
            *(int*)((byte*)destination + 48) = *(int*)((byte*)source + 48);
        }
        return destination;
    }

    /// <summary>
    /// Sorts three records in place so _First has the largest key, _Mid the middle one and _Last
    /// the smallest. Example keys 1, 3, 2: the first swap gives 3, 1, 2, then 2 &gt; 1 gives 3, 2,
    /// 1, and the last check finds 2 not above 3.
    /// </summary>
    internal static unsafe void Median3(ObbeRix.CCommentText* _First, ObbeRix.CCommentText* _Mid, ObbeRix.CCommentText* _Last, std.CommentTextPredicate* _Pred)
    {
        if (*(int*)((byte*)_Mid + 48) > *(int*)((byte*)_First + 48))
        {
            SwapCommentText(_Mid, _First);
        }
        if (*(int*)((byte*)_Last + 48) > *(int*)((byte*)_Mid + 48))
        {
            SwapCommentText(_Last, _Mid);
            if (*(int*)((byte*)_Mid + 48) > *(int*)((byte*)_First + 48))
            {
                SwapCommentText(_Mid, _First);
            }
        }
    }

    /// <summary>
    /// Sift-up: parents move down into the hole while their key is greater than _Val's, then _Val
    /// is written into the final hole, and _Top bounds how far up it may go. Example: hole 5 has
    /// parent 2, then 0. At hole 0, (0 - 1) / 2 truncates to 0, but the loop has already stopped.
    /// </summary>
    internal static unsafe void PushHeapByIndex(ObbeRix.CCommentText* _First, int _Hole, int _Top, ObbeRix.CCommentText* _Val, std.CommentTextPredicate* _Pred)
    {
        int parent = (_Hole - 1) / 2;
        int valueKey = *(int*)((byte*)_Val + 48);
        while (_Top < _Hole)
        {
            ObbeRix.CCommentText* parentItem = _First + parent;
            if (!(*(int*)((byte*)parentItem + 48) > valueKey))
            {
                break;
            }
            ObbeRix.CCommentText* hole = _First + _Hole;
            MoveAssign((std.WString*)hole, (std.WString*)parentItem);
            MoveAssign((std.WString*)((byte*)hole + 24), (std.WString*)((byte*)parentItem + 24));
            *(int*)((byte*)hole + 48) = *(int*)((byte*)parentItem + 48);
            _Hole = parent;
            parent = (parent - 1) / 2;
        }
        ObbeRix.CCommentText* target = _First + _Hole;
        MoveAssign((std.WString*)target, (std.WString*)_Val);
        MoveAssign((std.WString*)((byte*)target + 24), (std.WString*)((byte*)_Val + 24));
        *(int*)((byte*)target + 48) = *(int*)((byte*)_Val + 48);
    }

    /// <summary>
    /// Releases e's contents through TidyWString, then takes over _Right's. A self-move is skipped
    /// because tidying first would destroy the source.
    /// </summary>
    internal static unsafe std.WString* MoveAssign(std.WString* e, std.WString* _Right)
    {
        if (e != _Right)
        {
            TidyWString(e, true, 0u);
            AssignRvalue(e, _Right);
        }
        return e;
    }

    internal static unsafe void delete(void* A_0, void* A_1)
    {
    }

    /// <summary>
    /// Transfers a string without copying heap data when it can. A capacity below 8 means the
    /// characters live in the 16-byte inline buffer, so length + 1 UTF-16 units, terminator
    /// included, are copied; length 3 copies 4 chars, 8 bytes. Otherwise the heap pointer is taken
    /// over and cleared in _Right.
    /// </summary>
    internal static unsafe void AssignRvalue(std.WString* e, std.WString* _Right)
    {
        byte* target = (byte*)e;
        byte* source = (byte*)_Right;
        if (*(uint*)(source + 20) < 8u)
        {
            uint count = *(uint*)(source + 16) + 1u;
            if (count != 0u)
            {
                memmove((void*)e, (void*)_Right, count << 1);
            }
        }
        else
        {
            if (e != null)
            {
                *(void**)target = *(void**)source;
            }
            *(void**)source = null;
        }
        *(uint*)(target + 16) = *(uint*)(source + 16);
        *(uint*)(target + 20) = *(uint*)(source + 20);
        // _Right is tidied without freeing, since any heap buffer now belongs to e; this leaves it
        // an empty string.
        TidyWString(_Right, false, 0u);
    }

    internal static unsafe std.WString* Append(std.WString* e, char* _Ptr)
    {
        char* end = _Ptr;
        while (*end != '\0')
        {
            end++;
        }
        return Append(e, _Ptr, (uint)(end - _Ptr));
    }

    /// <summary>
    /// The buffer wrappers keep the native data-buffer handle at offset 4. These getters pass it
    /// with a fixed property id and the row index to the accessor and return its result as-is.
    /// </summary>
    internal static unsafe char* GetDocumentBufferString(aac.CDocumentBuffer* e, uint ulIdx)
    {
        return aaApi_DmsDataBufferGetStringProperty(*(void**)((byte*)e + 4), 21, (int)ulIdx);
    }

    internal static unsafe char* GetDmsBufferString(aac.CDmsBuffer* e, int lPropId, uint ulIdx)
    {
        return aaApi_DmsDataBufferGetStringProperty(*(void**)((byte*)e + 4), lPropId, (int)ulIdx);
    }

    /// <summary>
    /// Returns 1 when no buffer handle is held, else 0; the buffer's row count is not consulted.
    /// </summary>
    internal static unsafe int IsDmsBufferEmpty(aac.CDmsBuffer* e)
    {
        return null == *(void**)((byte*)e + 4) ? 1 : 0;
    }

    /// <summary>
    /// Copies the whole of _Right into e, using offset 0 and count uint.MaxValue, unless both point
    /// to the same string.
    /// </summary>
    internal static unsafe std.WString* CopyAssign(std.WString* e, std.WString* _Right)
    {
        if (e != _Right)
        {
            Assign(e, _Right, 0u, uint.MaxValue);
        }
        return e;
    }

    internal static unsafe std.WString* Assign(std.WString* e, char* _Ptr)
    {
        char* end = _Ptr;
        while (*end != '\0')
        {
            end++;
        }
        return Assign(e, _Ptr, (uint)(end - _Ptr));
    }

    internal static void Noop()
    {
    }

    /// <summary>
    /// The holder has a byte ownership flag at offset 0 and a buffer pointer at offset 4. The
    /// buffer is freed with aaApi_Free only while the flag is set, but the pointer is cleared in
    /// every case. The other release helpers of this shape behave the same way.
    /// </summary>
    internal static unsafe void ReleaseAAApiBufferPtr(Bentley.ProjectWise.AAApi.Utils.AAApiBufferPtr* e)
    {
        byte* holder = (byte*)e;
        if (*holder != 0)
        {
            void* buffer = *(void**)(holder + 4);
            if (null != buffer)
            {
                aaApi_Free(buffer);
            }
            *holder = 0;
        }
        *(void**)(holder + 4) = null;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsDesignerWndAttached()
    {
        // Both windows must still exist before the parent check, so a destroyed handle reads as
        // not attached.
        if (IsWindow(designerPaneWindow) != 0 && IsWindow(designerHostWindow) != 0)
        {
            return GetParent(designerPaneWindow) == designerHostWindow;
        }
        return false;
    }

    /// <summary>
    /// Registers the pane control once. Success sets paneCtlRegistered so later calls return at
    /// once; on failure the flag stays 0 and the next call tries again. Every path returns 0.
    /// </summary>
    internal static unsafe int LoginPreHook(int hookId, int hookType, int aParam1, int aParam2, int* pResult)
    {
        if (paneCtlRegistered != 0)
        {
            return 0;
        }
        if (RegisterDMPaneCtl() == 0)
        {
            return 0;
        }
        paneCtlRegistered = 1;
        return 0;
    }

    internal static unsafe void ReleaseAAApiMemPtr(Bentley.ProjectWise.Utils.AAApiMemPtr* e)
    {
        byte* holder = (byte*)e;
        if (*holder != 0)
        {
            void* buffer = *(void**)(holder + 4);
            if (null != buffer)
            {
                aaApi_Free(buffer);
            }
            *holder = 0;
        }
        *(void**)(holder + 4) = null;
    }

    /// <summary>
    /// DesignerPaneRoot stores a GCHandle as a raw pointer, keeping a managed DesignerPane
    /// reachable from native memory. InitDesignerPaneRoot must run first, Get and Set read and
    /// replace the handle's target, and FreeDesignerPaneRoot frees it and nulls the slot.
    /// </summary>
    [System.Security.SecuritySafeCritical]
    internal static unsafe ObbeRix.DesignerPane GetDesignerPane(DesignerPaneRoot* e)
    {
        GCHandle handle = GCHandle.FromIntPtr(new IntPtr(*(void**)e));
        return (ObbeRix.DesignerPane)handle.Target;
    }

    [System.Security.SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe DesignerPaneRoot* SetDesignerPane(DesignerPaneRoot* e, ObbeRix.DesignerPane pane)
    {
        GCHandle handle = GCHandle.FromIntPtr(new IntPtr(*(void**)e));
        handle.Target = pane;
        return e;
    }

    [DebuggerStepThrough]
    [System.Security.SecurityCritical]
    internal static unsafe void FreeDesignerPaneRoot(DesignerPaneRoot* e)
    {
        GCHandle handle = GCHandle.FromIntPtr(new IntPtr(*(void**)e));
        handle.Free();
        *(void**)e = null;
    }

    [System.Security.SecuritySafeCritical]
    [DebuggerStepThrough]
    internal static unsafe DesignerPaneRoot* InitDesignerPaneRoot(DesignerPaneRoot* e)
    {
        // A normal handle with a null target; the pane is attached later through SetDesignerPane.
        IntPtr handle = GCHandle.ToIntPtr(GCHandle.Alloc(null));
        *(void**)e = handle.ToPointer();
        return e;
    }

    internal static unsafe void* GetDmsBufferHandle(aac.CDmsBuffer* e)
    {
        return *(void**)((byte*)e + 4);
    }

    /// <summary>
    /// Clears the struct as 14 ints, 56 bytes in all.
    /// </summary>
    internal static unsafe _AADSCTREEITEM* InitTreeItem(_AADSCTREEITEM* e)
    {
        int* fields = (int*)e;
        for (int i = 0; i < 14; i++)
        {
            fields[i] = 0;
        }
        return e;
    }

    /// <summary>
    /// Layout: requested datasource at 0, saved datasource at 4, saved flag byte at 8. Only the
    /// first switch records the active datasource, so after several switches RestoreDatasource
    /// still returns to the original. If the target is already active, nothing is activated and the
    /// handle is returned.
    /// </summary>
    internal static unsafe void* SwitchDatasource(aac.CDatasourceSwitch* e, void* hDatasource)
    {
        byte* fields = (byte*)e;
        if (fields[8] == 0)
        {
            *(void**)(fields + 4) = aaApi_GetActiveDatasource();
            fields[8] = 1;
        }
        *(void**)fields = hDatasource;
        if (aaApi_GetActiveDatasource() == hDatasource)
        {
            return hDatasource;
        }
        return (void*)aaApi_ActivateDatasourceByHandle(hDatasource);
    }

    /// <summary>
    /// Reactivates the saved datasource unless it equals the one last requested, then clears all
    /// three fields so the struct can be reused.
    /// </summary>
    internal static unsafe void RestoreDatasource(aac.CDatasourceSwitch* e)
    {
        byte* fields = (byte*)e;
        void* previous = *(void**)(fields + 4);
        if (previous != *(void**)fields)
        {
            aaApi_ActivateDatasourceByHandle(previous);
        }
        *(void**)fields = null;
        *(void**)(fields + 4) = null;
        fields[8] = 0;
    }

    internal static unsafe aac.CDatasourceSwitch* InitDatasourceSwitch(aac.CDatasourceSwitch* e)
    {
        byte* fields = (byte*)e;
        *(void**)(fields + 4) = null;
        *(void**)fields = null;
        fields[8] = 0;
        return e;
    }

    /// <summary>
    /// The struct's first int is the error-stack bookmark id that is removed.
    /// </summary>
    internal static unsafe void ReleaseErrorLock(Bentley.ProjectWise.AAApi.Utils.AAApiErrorLock* e)
    {
        aaApi_RemoveErrorStackBookmark(*(int*)e);
    }

    internal static unsafe _GUID* GetVaultBufferGuid(aac.CVaultBuffer* e, uint ulIdx)
    {
        return aaApi_DmsDataBufferGetGuidProperty(*(void**)((byte*)e + 4), 25, (int)ulIdx);
    }

    internal static unsafe void ReleaseAAApiArrayPtr(Bentley.ProjectWise.AAApi.Utils.AAApiArrayPtr* e)
    {
        byte* holder = (byte*)e;
        if (*holder != 0)
        {
            void* buffer = *(void**)(holder + 4);
            if (null != buffer)
            {
                aaApi_Free(buffer);
            }
            *holder = 0;
        }
        *(void**)(holder + 4) = null;
    }

    /// <summary>
    /// Fixed page-type constants, one per page struct; the pointer is not read.
    /// </summary>
    internal static unsafe int GetPageType(ProjPropPageData* e)
    {
        return 2;
    }

    internal static unsafe int GetPageType(DocumentDMSudioPage* e)
    {
        return 4;
    }

    /// <summary>
    /// Walks from pane to system to client; a null at either step returns null.
    /// </summary>
    internal static DranoTo.KNClient GetKNClient()
    {
        ObbeRix.DesignerPane pane = GetDesignPaneObject();
        if (null == pane)
        {
            return null;
        }
        DranoTo.KNSystem system = pane.GetKNSystem();
        if (null == (object)system)
        {
            return null;
        }
        return system.GetClient();
    }

    internal static unsafe void DestroyOwnedBufferHolder(Bentley.ProjectWise.Utils.OwnedBufferHolder* e)
    {
        ReleaseOwnedBufferPtr((Bentley.ProjectWise.Utils.OwnedBufferPtr*)e);
    }

    /// <summary>
    /// The value's ref-counted pointer sits at offset 4.
    /// </summary>
    internal static unsafe void ReleaseRefMapValue(std.RefMapValue* e)
    {
        ReleaseRefCountedPtr((Bentley.ProjectWise.Utils.RefCountedPtr*)((byte*)e + 4));
    }

    /// <summary>
    /// Forwards the modified state only when the int at offset 4 is non-zero, passing the address
    /// at offset 32 as the attribute sheet.
    /// </summary>
    internal static unsafe void SetPageModified(DocumentDMSudioPage* e, int isModified)
    {
        if (0 != *(int*)((byte*)e + 4))
        {
            aaApi_AttributeSheetSetModified((void*)((byte*)e + 32), isModified);
        }
    }

    internal static unsafe void DestroyResourceHolder(Bentley.ProjectWise.Utils.ResourceHolder* e)
    {
        ReleaseResourceHolder(e);
    }

    /// <summary>
    /// A tree's first field is its head node, which doubles as the end position, so end() copies it
    /// into the iterator; the IdSet versions do the same.
    /// </summary>
    internal static unsafe std.RefMapIterator* RefMapEnd(std.RefMapTree* e, std.RefMapIterator* t)
    {
        *(void**)t = *(void**)e;
        return t;
    }

    /// <summary>
    /// Drops one reference through the field at offset 112 of the target, then clears the pointer
    /// whether or not a target was held.
    /// </summary>
    internal static unsafe void ReleaseRefCountedPtr(Bentley.ProjectWise.Utils.RefCountedPtr* e)
    {
        byte* target = *(byte**)e;
        if (null != target)
        {
            ReleaseReference(target + 112);
        }
        *(void**)e = null;
    }

    internal static unsafe void ReleaseSecurityItemData(Bentley.ProjectWise.Utils.SecurityItemDataPtr* e)
    {
        byte* holder = (byte*)e;
        if (*holder != 0)
        {
            void* buffer = *(void**)(holder + 4);
            if (null != buffer)
            {
                aaApi_Free(buffer);
            }
            *holder = 0;
        }
        *(void**)(holder + 4) = null;
    }

    /// <summary>
    /// Frees any buffer already held, marks the holder as owning and returns the address of its
    /// pointer slot for an out-parameter call. Whatever is written there is freed by a later
    /// release.
    /// </summary>
    internal static unsafe _AASEC_ITEM_DATA** GetSecurityItemDataAddress(Bentley.ProjectWise.Utils.SecurityItemDataPtr* e)
    {
        ReleaseSecurityItemData(e);
        *(byte*)e = 1;
        return (_AASEC_ITEM_DATA**)((byte*)e + 4);
    }

    internal static unsafe void ResetSecurityItemData(Bentley.ProjectWise.Utils.SecurityItemDataPtr* e)
    {
        byte* holder = (byte*)e;
        if (*holder != 0)
        {
            void* buffer = *(void**)(holder + 4);
            if (null != buffer)
            {
                aaApi_Free(buffer);
            }
            *holder = 0;
        }
        *(void**)(holder + 4) = null;
    }

    internal static unsafe std.IdSetIterator* IdSetEnd(std.IdSetTree* e, std.IdSetIterator* t)
    {
        *(void**)t = *(void**)e;
        return t;
    }

    internal static unsafe std.IdSetConstIterator* IdSetEnd(std.IdSetTree* e, std.IdSetConstIterator* t)
    {
        *(void**)t = *(void**)e;
        return t;
    }

    /// <summary>
    /// The 1 × 24 size passed to DeallocateBytes must match the node's allocation.
    /// </summary>
    internal static unsafe void FreeRefMapNodeHolder(std.RefMapNodeHolder* e)
    {
        DeallocateBytes(*(void**)e, 1u, 24u);
    }

    /// <summary>
    /// Same holder shape as the aaApi holders, but the buffer is freed through FreeOwnedBuffer.
    /// </summary>
    internal static unsafe void ReleaseOwnedBufferPtr(Bentley.ProjectWise.Utils.OwnedBufferPtr* e)
    {
        byte* holder = (byte*)e;
        if (*holder != 0)
        {
            void* buffer = *(void**)(holder + 4);
            if (null != buffer)
            {
                FreeOwnedBuffer(buffer);
            }
            *holder = 0;
        }
        *(void**)(holder + 4) = null;
    }

    internal static unsafe void FreeIdSetNodeHolder(std.IdSetNodeHolder* e)
    {
        DeallocateBytes(*(void**)e, 1u, 48u);
    }

    /// <summary>
    /// Erases a subtree without rebalancing; the byte at offset 13 marks the nil sentinel, so the
    /// loop stops there. Each step recurses into the right child at offset 8, steps to the left
    /// child at offset 0, and frees the visited node as 48 bytes. Right branches use recursion
    /// while left branches use the loop.
    /// </summary>
    internal static unsafe void EraseIdSetTree(std.IdSetTree* e, std.IdSetNode* _Rootnode)
    {
        std.IdSetNode* node = _Rootnode;
        while (*((sbyte*)node + 13) == 0)
        {
            EraseIdSetTree(e, *(std.IdSetNode**)((byte*)node + 8));
            node = *(std.IdSetNode**)node;
            DeallocateBytes(_Rootnode, 1u, 48u);
            _Rootnode = node;
        }
    }

    /// <summary>
    /// Clears both slots, then stores the newly allocated node in the first.
    /// </summary>
    internal static unsafe std.RefMapNodeHolder* InitRefMapNodeHolder(std.RefMapNodeHolder* e, std.RefMapNodeArgs* _Parg)
    {
        void** holder = (void**)e;
        holder[0] = null;
        holder[1] = null;
        holder[0] = AllocateRefMapNode(e);
        return e;
    }

    /// <summary>
    /// Same walk as EraseIdSetTree for 24-byte nodes, releasing the value at offset 16 before each
    /// node is freed.
    /// </summary>
    internal static unsafe void EraseRefMapTree(std.RefMapTree* e, std.RefMapNode* _Rootnode)
    {
        std.RefMapNode* node = _Rootnode;
        while (*((sbyte*)node + 13) == 0)
        {
            EraseRefMapTree(e, *(std.RefMapNode**)((byte*)node + 8));
            node = *(std.RefMapNode**)node;
            ReleaseRefMapValue((std.RefMapValue*)((byte*)_Rootnode + 16));
            DeallocateBytes(_Rootnode, 1u, 24u);
            _Rootnode = node;
        }
    }

    internal static unsafe void DestroyRefMapNodePtr(std.RefMapNodeDeleter* e, std.RefMapNode** _Ptr)
    {
    }

    internal static unsafe std.ProjSheetIterator* InitProjSheetIterator(std.ProjSheetIterator* e, HAAPROJSHEET__** t)
    {
        *(HAAPROJSHEET__***)e = t;
        return e;
    }

    /// <summary>
    /// Releases the node's value first, then frees the 24-byte node.
    /// </summary>
    internal static unsafe void FreeRefMapNode(std.RefMapTree* e, std.RefMapNode* _Newnode)
    {
        ReleaseRefMapValue((std.RefMapValue*)((byte*)_Newnode + 16));
        DeallocateBytes(_Newnode, 1u, 24u);
    }

    internal static unsafe int GetDmsBufferNumeric(aac.CDmsBuffer* e, int lPropId, uint ulIdx)
    {
        return aaApi_DmsDataBufferGetNumericProperty(*(void**)((byte*)e + 4), lPropId, (int)ulIdx);
    }

    internal static unsafe int GetVaultBufferNumeric(aac.CVaultBuffer* e, uint ulIdx)
    {
        return aaApi_DmsDataBufferGetNumericProperty(*(void**)((byte*)e + 4), 9, (int)ulIdx);
    }

    internal static unsafe char* GetVaultBufferString(aac.CVaultBuffer* e, uint ulIdx)
    {
        return aaApi_DmsDataBufferGetStringProperty(*(void**)((byte*)e + 4), 12, (int)ulIdx);
    }

    /// <summary>
    /// Compares all 16 bytes; returns 0 at the first difference, else 1.
    /// </summary>
    internal static unsafe int IsEqualGUID(_GUID* rguid1, _GUID* rguid2)
    {
        byte* left = (byte*)rguid1;
        byte* right = (byte*)rguid2;
        for (int i = 0; i < 16; i++)
        {
            if (left[i] != right[i])
            {
                return 0;
            }
        }
        return 1;
    }

    /// <summary>
    /// Strict less-than over the first 20 bytes, compared as unsigned bytes in memory order: the
    /// first differing byte decides, and equal keys give false both ways. Multi-byte fields
    /// therefore order by their stored bytes, not their numeric value.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool CompareDocumentIdWithModel(DocumentIdWithModelComparer* e, DocumentIdWithModel* left, DocumentIdWithModel* right)
    {
        byte* leftBytes = (byte*)left;
        byte* rightBytes = (byte*)right;
        for (int i = 0; i < 20; i++)
        {
            if (leftBytes[i] != rightBytes[i])
            {
                return leftBytes[i] < rightBytes[i];
            }
        }
        return false;
    }

    /// <summary>
    /// Example: baseNodeID "n1" and modelID 7 give "n1|Model:7"; a null baseNodeID appends nothing,
    /// giving "|Model:7".
    /// </summary>
    internal static string getModelNodeId(string baseNodeID, int modelID)
    {
        StringBuilder builder = new StringBuilder();
        builder.Append(baseNodeID);
        builder.Append("|Model:");
        builder.Append(modelID);
        return builder.ToString();
    }
}
