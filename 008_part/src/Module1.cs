/*
 * Gives native code small helpers for doubly linked lists, vectors of 32-byte elements, wide
 * strings and an ordered tree map, along with wrappers over CRT wide-string and Win32 file and
 * window calls. Most helpers read a container or iterator by casting its pointer and reading or
 * writing the 8-byte words at its start. Iterators are built by storing a raw pointer first and
 * then registering the owning container through SetIteratorBase. Window hooks pass an HWND on to
 * managed presentation classes. Pairs of getters and setters reach managed objects through
 * GCHandles stored in native records.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;

internal partial class Module1
{
    /// <summary>
    /// Converts the element with fjw and passes it to fpj with the list viewed as std.fd; the
    /// NilTag argument is ignored.
    /// </summary>
    internal static unsafe std.ff* FindListNode(std.fc* s, std.NilTag __unnamed000, std.ElementPointer* _Val)
    {
      return fpj((std.fd*) s, fjw(_Val));
    }

    /// <summary>
    /// Same result as ListHeadSlot, reached through the Alt cast chain: the list's first word,
    /// viewed as a node-pointer slot.
    /// </summary>
    internal static unsafe std.ff** ListContainerSlot(std.fd* s)
    {
      return (std.ff**) ToListContainerAlt(s);
    }

    /// <summary>
    /// Reads the head node pointer from the list's first word, then returns that node's first slot.
    /// The head is dereferenced, so the list must already hold a head node.
    /// </summary>
    internal static unsafe std.ff** HeadNextSlot(std.fc* s)
    {
      return NodeNextSlot(*ListHeadSlot((std.fd*) s));
    }

    /// <summary>
    /// Like HeadNextSlot, but returns the head node's slot given by fps.
    /// </summary>
    internal static unsafe std.ff** HeadPrevSlot(std.fc* s)
    {
      return NodePrevSlot(*ListHeadSlot((std.fd*) s));
    }

    internal static unsafe sbyte* GetNodeFlagA(std.ff* _Pnode)
    {
      return fpq(_Pnode);
    }

    internal static unsafe std.ff** NodePrevSlot(std.ff* _Pnode)
    {
      return fps(_Pnode);
    }

    /// <summary>
    /// A node's first 8 bytes hold a node pointer, so the node address itself is that slot's
    /// address.
    /// </summary>
    internal static unsafe std.ff** NodeFirstSlot(std.ff* _Pnode)
    {
      return (std.ff**) _Pnode;
    }

    /// <summary>
    /// The "next" link is the node's first slot, so this is the same as NodeFirstSlot.
    /// </summary>
    internal static unsafe std.ff** NodeNextSlot(std.ff* _Pnode)
    {
      return NodeFirstSlot(_Pnode);
    }

    internal static unsafe sbyte* GetNodeFlagB(std.ff* _Pnode)
    {
      return fpx(_Pnode);
    }

    internal static unsafe std.ff** NodeThirdSlot(std.ff* _Pnode)
    {
      return fpz(_Pnode);
    }

    internal static unsafe std.fj* ToFjPointer(std.OpaqueRecord39* s)
    {
      return (std.fj*) s;
    }

    internal static unsafe std.OpaqueRecord39* ToFiPointer(std.fh* s)
    {
      return (std.OpaqueRecord39*) s;
    }

    /// <summary>
    /// Goes through two pointer casts without moving the address, so the list object is read as its
    /// own container record.
    /// </summary>
    internal static unsafe std.fj* ToListContainer(std.fd* s)
    {
      return ToFjPointer(ToFiPointer((std.fh*) s));
    }

    /// <summary>
    /// The list's first word holds the head node pointer.
    /// </summary>
    internal static unsafe std.ff** ListHeadSlot(std.fd* s)
    {
      return (std.ff**) ToListContainer(s);
    }

    /// <summary>
    /// Returns the head node's slot given by fpz.
    /// </summary>
    internal static unsafe std.ff** HeadThirdSlot(std.fc* s)
    {
      return NodeThirdSlot(*ListHeadSlot((std.fd*) s));
    }

    /// <summary>
    /// Stores the node pointer in the iterator's first word, then records the owning list through
    /// SetIteratorBase. Write the pointer before registering, because the registration does not set
    /// it.
    /// </summary>
    internal static unsafe std.fn* InitListIterator(std.fn* s, std.ff* _Pnode, std.fj* _Plist)
    {
      *(std.ff**) s = _Pnode;
      SetIteratorBase((std._Iterator_base0*) s, (void*) _Plist);
      return s;
    }

    /// <summary>
    /// A const list iterator has the same layout, so it is built by the non-const initializer.
    /// </summary>
    internal static unsafe std.ac* InitListConstIterator(std.ac* s, std.ff* _Pnode, std.fj* _Plist)
    {
      InitListIterator((std.fn*) s, _Pnode, _Plist);
      return s;
    }

    internal static unsafe std.fj* ToFjPointerAlt(std.OpaqueRecord39* s)
    {
      return (std.fj*) s;
    }

    internal static unsafe std.OpaqueRecord39* ToFiPointerAlt(std.fh* s)
    {
      return (std.OpaqueRecord39*) s;
    }

    internal static unsafe std.fj* ToListContainerAlt(std.fd* s)
    {
      return ToFjPointerAlt(ToFiPointerAlt((std.fh*) s));
    }

    internal static unsafe std.ac* ForwardListIterator(std.ac* _Arg)
    {
      return _Arg;
    }

    /// <summary>
    /// Does nothing: the list state must be set up by its callers.
    /// </summary>
    internal static unsafe void InitListEmpty(std.fc* s, std.NilTag A_0)
    {
    }

    /// <summary>
    /// Inserts through fql with false and a default NilTag, then returns the caller's result slot
    /// t, which fql is expected to fill.
    /// </summary>
    internal static unsafe std.fo* InsertListValue(std.fc* s, std.fo* t, std.ElementPointer* _Val)
    {
      std.NilTag nilTag = default (std.NilTag);
      fql(s, t, false, fjw(_Val), nilTag);
      return t;
    }

    /// <summary>
    /// The destination is treated as a 520-character buffer, so copies longer than that fail in
    /// wcscpy_s rather than overflow.
    /// </summary>
    internal static unsafe int CopyWideString(a.fp* _Destination, char* _Source)
    {
      return wcscpy_s((char*) _Destination, 520UL, _Source);
    }

    /// <summary>
    /// Uses the same 520-character limit as CopyWideString, and the total length after appending
    /// must fit in it.
    /// </summary>
    internal static unsafe int AppendWideString(a.fp* _Destination, char* _Source)
    {
      return wcscat_s((char*) _Destination, 520UL, _Source);
    }

    internal static unsafe int CreateDirectory(char* lpPathName, _SECURITY_ATTRIBUTES* lpSecurityAttributes)
    {
      return CreateDirectoryW(lpPathName, lpSecurityAttributes);
    }

    internal static unsafe int DeleteFile(char* lpFileName)
    {
      return DeleteFileW(lpFileName);
    }

    internal static unsafe uint GetTempFileName(char* lpPathName, char* lpPrefixString, uint uUnique, char* lpTempFileName)
    {
      return GetTempFileNameW(lpPathName, lpPrefixString, uUnique, lpTempFileName);
    }

    /// <summary>
    /// Lowercases in place within a 260-character buffer and returns the wcslwr_s error code.
    /// </summary>
    internal static unsafe int LowerCaseWideString(a.fg* _String)
    {
      return _wcslwr_s((char*) _String, 260UL);
    }

    /// <summary>
    /// Builds the allocator from _Right with fkg. No state is copied here, only the forwarded
    /// pointer.
    /// </summary>
    internal static unsafe std.ev* InitAllocatorFrom(std.ev* s, std.ey* _Right)
    {
      fkg((std.ey*) s, ForwardAllocator(_Right));
      return s;
    }

    /// <summary>
    /// Sets up the allocator part first, then the string value with fkn. That order matches the
    /// pair layout, where the allocator sits at offset zero.
    /// </summary>
    internal static unsafe std.ew* InitStringPair(std.ew* s, std._One_then_variadic_args_t __unnamed000, std.ey* _Val1)
    {
      InitAllocatorFrom((std.ev*) s, ForwardAllocator(_Val1));
      fkn((std.ez*) s);
      return s;
    }

    internal static unsafe std.ey* ForwardAllocator(std.ey* _Arg)
    {
      return _Arg;
    }

    /// <summary>
    /// The default one-then-variadic tag picks the pair constructor that takes the allocator as its
    /// first argument.
    /// </summary>
    internal static unsafe std.ex* InitStringWithAllocator(std.ex* s, std.ey* _Al)
    {
      std._One_then_variadic_args_t tag = default (std._One_then_variadic_args_t);
      InitStringPair((std.ew*) s, tag, ForwardAllocator(_Al));
      return s;
    }

    /// <summary>
    /// fmg supplies the length of the null-terminated _Ptr, so the whole C string up to its
    /// terminator is appended by fbl.
    /// </summary>
    internal static unsafe std.ElementPointer* AppendCString(std.ElementPointer* s, char* _Ptr)
    {
      return fbl(s, _Ptr, fmg(_Ptr));
    }

    internal static unsafe std.ElementPointer* AppendText(std.ElementPointer* s, char* _Ptr)
    {
      return AppendCString(s, _Ptr);
    }

    /// <summary>
    /// Same as CopyWideString, but for a 260-character path buffer.
    /// </summary>
    internal static unsafe int CopyPathString(a.fg* _Destination, char* _Source)
    {
      return wcscpy_s((char*) _Destination, 260UL, _Source);
    }

    /// <summary>
    /// Clears the element pointer to zero, leaving any other iterator words as they were.
    /// </summary>
    internal static unsafe std.VectorIterator* ResetVectorIterator(std.VectorIterator* s)
    {
      *(long*) s = 0L;
      return s;
    }

    /// <summary>
    /// Points t at the vector's element read through ljv and ties it to the container proxy from
    /// fjn.
    /// </summary>
    internal static unsafe std.VectorIterator* AssignVectorIterator(std.av* s, std.VectorIterator* t)
    {
      SetVectorIterator(t, *(std.ElementPointer**) ljv((std.eu*) s), (std._Container_base0*) fjn((std.eu*) s));
      return t;
    }

    /// <summary>
    /// Elements are 32 bytes, so one step adds 32 to the stored address; an iterator at 0x1000
    /// moves to 0x1020.
    /// </summary>
    internal static unsafe std.VectorIterator* AdvanceVectorIterator(std.VectorIterator* s)
    {
      *(long*) s = *(long*) s + 32L;
      return s;
    }

    /// <summary>
    /// Buffer sizes in characters: 3 for the drive, such as "C:" plus terminator, and 256 each for
    /// directory, name and extension. Any part too long makes the call return an error.
    /// </summary>
    internal static unsafe int SplitPath(char* _Path, a.fr* _Drive, a.fs* _Dir, a.fs* _Name, a.fs* _Ext)
    {
      return _wsplitpath_s(_Path, (char*) _Drive, 3UL, (char*) _Dir, 256UL, (char*) _Name, 256UL, (char*) _Ext, 256UL);
    }

    /// <summary>
    /// Joins the parts into a 260-character buffer, and fails if the result is longer.
    /// </summary>
    internal static unsafe int MakePath(a.fg* _Buffer, char* _Drive, char* _Dir, char* _Filename, char* _Ext)
    {
      return _wmakepath_s((char*) _Buffer, 260UL, _Drive, _Dir, _Filename, _Ext);
    }

    /// <summary>
    /// Same split as SplitPath, except that the directory goes into a 260-character buffer.
    /// </summary>
    internal static unsafe int SplitPathWithDirBuffer(char* _Path, a.fr* _Drive, a.fg* _Dir, a.fs* _Name, a.fs* _Ext)
    {
      return _wsplitpath_s(_Path, (char*) _Drive, 3UL, (char*) _Dir, 260UL, (char*) _Name, 256UL, (char*) _Ext, 256UL);
    }

    internal static unsafe char* UnfancyCharPointer(char* _Ptr)
    {
      return _Ptr;
    }

    /// <summary>
    /// The iterator's first word is its character pointer.
    /// </summary>
    internal static unsafe char* UnwrapStringIterator(std.ag* s)
    {
      return UnfancyCharPointer(*(char**) s);
    }

    internal static void NoOperation()
    {
    }

    /// <summary>
    /// Always true: the element allocator carries no state, so any two instances compare equal.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool AllocatorsEqual(std.ElementAllocator* A_0, std.ElementAllocator* A_1)
    {
      return true;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ElementAllocatorsEqual(std.eh* _Left, std.eh* _Right)
    {
      return AllocatorsEqual((std.ElementAllocator*) _Left, (std.ElementAllocator*) _Right);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ElementAllocatorsDiffer(std.eh* _Left, std.eh* _Right)
    {
      // Always false, because ElementAllocatorsEqual always returns true.
      return !ElementAllocatorsEqual(_Left, _Right);
    }

    /// <summary>
    /// The DestroyTag overload does nothing, so propagating this allocator leaves both sides
    /// unchanged.
    /// </summary>
    internal static unsafe void PropagateElementAllocator(std.eh* A_0, std.eh* A_1, std.DestroyTag A_2)
    {
    }

    internal static unsafe void PropagateElementAllocator(std.eh* _Left, std.eh* _Right)
    {
      std.DestroyTag tag = default (std.DestroyTag);
      PropagateElementAllocator(_Left, _Right, tag);
    }

    internal static unsafe void PropagateVectorAllocator(std.eu* s, std.eh* _Al)
    {
      PropagateElementAllocator(ljx(s), _Al);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool VectorIsEmpty(std.av* s)
    {
      // Compares the two pointer words read through ljv and fjl; the vector is empty when they
      // hold the same address.
      return *(long*) ljv((std.eu*) s) == *(long*) fjl((std.eu*) s);
    }

    /// <summary>
    /// Clears all three pointer words first, so the vector is valid and empty even when this
    /// returns false.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool AllocateVectorStorage(std.av* s, ulong _Capacity)
    {
      *(long*) fjb((std.eu*) s) = 0L;
      *(long*) ljy((std.eu*) s) = 0L;
      *(long*) fja((std.eu*) s) = 0L;
      // A zero capacity allocates nothing and returns false, leaving the three pointers null.
      if (_Capacity == 0UL)
        return false;
      // A request above fjj's limit goes to fie instead of allocating.
      if (fjj(s) < _Capacity)
      {
        fie(s);
      }
      else
      {
        *(long*) fjb((std.eu*) s) = (long) fig(ljx((std.eu*) s), _Capacity);
        *(long*) ljy((std.eu*) s) = *(long*) fjb((std.eu*) s);
        *(long*) fja((std.eu*) s) = *(long*) fjb((std.eu*) s) + (long) _Capacity * 32L;
      }
      return true;
    }

    internal static unsafe std.ElementPointer* MoveRangeIntoStorage(std.av* s, std.ElementPointer* _First, std.ElementPointer* _Last, std.ElementPointer* _Ptr)
    {
      // Passes the range and destination to frz together with the vector's allocator from ljx, and
      // returns the pointer frz gives back.
      return frz(_First, _Last, _Ptr, ljx((std.eu*) s));
    }

    internal static unsafe ulong GetStringLength(std.ElementPointer* s)
    {
      // The length is the long read through lkj.
      return (ulong) *(long*) lkj((std.ex*) s);
    }

    internal static unsafe std.ElementPointer* InsertString(std.ElementPointer* s, ulong _Off, std.ElementPointer* _Right)
    {
      // An offset of 0 and a count of ulong.MaxValue ask fsd to insert all of _Right at _Off.
      return fsd(s, _Off, _Right, 0UL, ulong.MaxValue);
    }

    internal static unsafe void ReserveString(std.ElementPointer* s, ulong _Newcap)
    {
      // Acts only when the value read through lkc is at most _Newcap and the value read through
      // fma is not already _Newcap. Otherwise the string is left as it is.
      if ((ulong) *(long*) lkc((std.ex*) s) <= _Newcap && *(long*) fma((std.ex*) s) != (long) _Newcap)
      {
        // The lkc value is saved before fmc runs, so that fmf can be given the pre-change value
        // once fmc succeeds.
        ulong oldSize = (ulong) *(long*) lkc((std.ex*) s);
        if (fmc(s, _Newcap, true))
          fmf(s, oldSize);
      }
    }

    /// <summary>
    /// Destroys the elements from the begin word up to the last word, then sets last equal to
    /// begin. The end word and the allocated storage are kept.
    /// </summary>
    internal static unsafe void ClearVector(std.av* s)
    {
      fiz((std.eu*) s);
      fiv(s, *(std.ElementPointer**) fjb((std.eu*) s), *(std.ElementPointer**) ljy((std.eu*) s));
      *(long*) ljy((std.eu*) s) = *(long*) fjb((std.eu*) s);
    }

    internal static unsafe std.ev* AllocatorFrom(std.ev* s, std.ev* _Right)
    {
      // Runs fjz on _Right and discards the result; nothing is stored in s.
      fjz(_Right);
      return s;
    }

    internal static unsafe void AssignStringAllocator(std.ev* _Left, std.ev* _Right, std.AllocatorTag __unnamed002)
    {
      // The AllocatorTag overload just forwards through AllocatorFrom.
      AllocatorFrom(_Left, fjz(_Right));
    }

    internal static unsafe void AssignStringAllocator(std.ev* _Left, std.ev* _Right)
    {
      std.AllocatorTag tag = default (std.AllocatorTag);
      AssignStringAllocator(_Left, _Right, tag);
    }

    internal static unsafe void CopyStringAllocator(std.ex* s, std.ev* _Al)
    {
      AssignStringAllocator(lki(s), _Al);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ConstStringIteratorsEqual(std.af* s, std.af* _Right)
    {
      CheckStringIteratorCompat(s, _Right);
      return *(long*) s == *(long*) _Right;
    }

    internal static unsafe long StringIteratorDifference(std.ag* s, std.af* _Right)
    {
      return ConstStringIteratorDifference((std.af*) s, _Right);
    }

    internal static unsafe char* ConstStringIteratorPointer(std.af* s)
    {
      return *(char**) s;
    }

    internal static unsafe char* StringIteratorPointer(std.ag* s)
    {
      return ConstStringIteratorPointer((std.af*) s);
    }

    internal static unsafe void CheckStringIteratorCompat(std.af* s, std.af* A_0)
    {
    }

    /// <summary>
    /// The addresses are byte addresses and each character is 2 bytes. The subtraction happens
    /// before the shift, so pointers 10 bytes apart give 5.
    /// </summary>
    internal static unsafe long ConstStringIteratorDifference(std.af* s, std.af* _Right)
    {
      CheckStringIteratorCompat(s, _Right);
      return *(long*) s - *(long*) _Right >> 1;
    }

    /// <summary>
    /// Stores the character pointer first, then registers the string as the owning container.
    /// </summary>
    internal static unsafe std.af* InitConstStringIterator(std.af* s, char* _Parg, std._Container_base0* _Pstring)
    {
      *(char**) s = _Parg;
      SetIteratorBase((std._Iterator_base0*) s, (void*) _Pstring);
      return s;
    }

    internal static unsafe std.ag* InitStringIterator(std.ag* s, char* _Parg, std._Container_base0* _Pstring)
    {
      InitConstStringIterator((std.af*) s, _Parg, _Pstring);
      return s;
    }

    internal static unsafe char* PassCharPointer(char* _Val)
    {
      return _Val;
    }

    internal static unsafe char* ForwardCharPointer(char* _Val)
    {
      return PassCharPointer(_Val);
    }

    internal static unsafe char* CharAddress(std.ev* s, char* _Val)
    {
      return ForwardCharPointer(_Val);
    }

    /// <summary>
    /// Builds an iterator at the string's data pointer from lkd, and ties it to the string value
    /// read through lkf.
    /// </summary>
    internal static unsafe std.ag* StringBegin(std.ElementPointer* s, std.ag* t)
    {
      std.ez* stringValue = lkf((std.ex*) s);
      InitStringIterator(t, CharAddress(lki((std.ex*) s), lkd(stringValue)), (std._Container_base0*) stringValue);
      return t;
    }

    /// <summary>
    /// Always true: the character allocator carries no state.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool CharAllocatorsEqual(std.ey* A_0, std.ey* A_1)
    {
      return true;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool StringAllocatorsEqual(std.ev* _Left, std.ev* _Right)
    {
      return CharAllocatorsEqual((std.ey*) _Left, (std.ey*) _Right);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool StringAllocatorsDiffer(std.ev* _Left, std.ev* _Right)
    {
      return !StringAllocatorsEqual(_Left, _Right);
    }

    /// <summary>
    /// Does nothing, so this allocator is never propagated here.
    /// </summary>
    internal static unsafe void PropagateStringAllocator(std.ev* A_0, std.ev* A_1, std.DestroyTag A_2)
    {
    }

    internal static unsafe void PropagateStringAllocator(std.ev* _Left, std.ev* _Right)
    {
      std.DestroyTag tag = default (std.DestroyTag);
      PropagateStringAllocator(_Left, _Right, tag);
    }

    internal static unsafe void PropagateStringValueAllocator(std.ex* s, std.ev* _Al)
    {
      PropagateStringAllocator(lki(s), _Al);
    }

    internal static unsafe std.ElementPointer* AssignString(std.ElementPointer* s, std.ElementPointer* _Right)
    {
      // Copies from position 0 with count abu, through flc.
      return flc(s, _Right, 0UL, abu);
    }

    internal static unsafe std.ElementPointer* AssignStringFrom(std.ElementPointer* s, std.ElementPointer* _Right)
    {
      // Skips the copy when both point to the same string, so a string is never assigned from
      // itself.
      if ((nint) s != (nint) _Right)
        AssignString(s, _Right);
      return s;
    }

    /// <summary>
    /// Returns the cast pointer only when the input is non-null and fth accepts it against the
    /// descriptor from kdl; otherwise it returns null.
    /// </summary>
    internal static unsafe AcRxDictionary* AsRxDictionary(AcRxObject* inPtr)
    {
      AcRxDictionary* acRxDictionaryPtr;
      if (inPtr != null && fth(inPtr, kdl()))
        acRxDictionaryPtr = (AcRxDictionary*) inPtr;
      else
        acRxDictionaryPtr = (AcRxDictionary*) 0L;
      return acRxDictionaryPtr;
    }

    /// <summary>
    /// Same pattern as AsRxDictionary, checked against the descriptor from kdm.
    /// </summary>
    internal static unsafe AcEdCommandStack* AsCommandStack(AcRxObject* inPtr)
    {
      AcEdCommandStack* acEdCommandStackPtr;
      if (inPtr != null && fth(inPtr, kdm()))
        acEdCommandStackPtr = (AcEdCommandStack*) inPtr;
      else
        acEdCommandStackPtr = (AcEdCommandStack*) 0L;
      return acEdCommandStackPtr;
    }

    /// <summary>
    /// Same pattern as AsRxDictionary, checked against the descriptor from kdo.
    /// </summary>
    internal static unsafe AcRxDynamicLinker* AsDynamicLinker(AcRxObject* inPtr)
    {
      AcRxDynamicLinker* acRxDynamicLinkerPtr;
      if (inPtr != null && fth(inPtr, kdo()))
        acRxDynamicLinkerPtr = (AcRxDynamicLinker*) inPtr;
      else
        acRxDynamicLinkerPtr = (AcRxDynamicLinker*) 0L;
      return acRxDynamicLinkerPtr;
    }

    internal static unsafe void** GetPtrArraySlot(CPtrArray* s, long nIndex)
    {
      return (void**) ftk(s, nIndex);
    }

    /// <summary>
    /// Sends message 1280 with zero parameters, and waits for the window to handle it because
    /// SendMessage blocks.
    /// </summary>
    internal static unsafe void SendFolderRefresh(NewDSFolderHandler* s, HWND__* hwnd)
    {
      SendMessage(hwnd, 1280U, 0UL, 0L);
    }

    /// <summary>
    /// Posts 273 with wParam 2, which Win32 defines as WM_COMMAND with IDCANCEL. This asks the
    /// dialog to close as if Cancel were pressed, without waiting.
    /// </summary>
    internal static unsafe void CancelTaskDialog(TaskDialogCancelerHook* s, HWND__* hWnd)
    {
      PostMessageW(hWnd, 273U, 2UL, 0L);
    }

    internal static unsafe void ProcessWindowHandle(WpfWindowHook* s, HWND__* hWnd)
    {
      // Wraps the native handle in an IntPtr so the managed listener can take it.
      IntPtr hwnd = new IntPtr((void*) hWnd);
      CivilDataShortcut.Presentation.WpfWindowHookListener.ProcessWindow(hwnd);
    }

    internal static unsafe void CancelTaskDialogIfNeeded(TaskDialogSelectiveCancelerHook* s, HWND__* hWnd)
    {
      // Adds one to the title length for the terminator. A title of 5 characters gives 6, which is
      // doubled below to 12 bytes.
      int bufferLength = GetWindowTextLengthW(hWnd) + 1;
      ulong nRet = (ulong) bufferLength;
      ulong num1;
      // The byte count is doubled only when the doubling cannot overflow; otherwise it is set to
      // ulong.MaxValue.
      if (nRet <= 9223372036854775807UL)
        num1 = nRet * 2UL;
      else
        num1 = ulong.MaxValue;
      char* pstrText = (char*) kfa(num1);
      *(short*) pstrText = (short) 0;
      GetWindowTextW(hWnd, pstrText, bufferLength);
      // The managed checker decides from the title text; the cancel is posted only when it returns
      // true.
      if (!CivilDataShortcut.Presentation.TaskDialogChecker.NeedCancelTaskDialog(new string(pstrText)))
        return;
      PostMessageW(hWnd, 273U, 2UL, 0L);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool HwndIteratorsEqual(std.gk* s, std.gk* _Right)
    {
      CheckHwndIteratorCompat(s, _Right);
      int num;
      // Equal when both iterators hold the same HWND slot address.
      if (*(long*) s == *(long*) _Right)
        num = 1;
      else
        num = 0;
      return num != 0;
    }

    internal static unsafe HWND__** GetHwndIteratorPointer(std.fv* s)
    {
      return ConstHwndIteratorPointer((std.gk*) s);
    }

    internal static unsafe std.go* GetMapIteratorValue(std.gn* s)
    {
      // Gets the node's value through the tree iterator, then takes its address through gdh.
      return AddressOfMapValue(MapIteratorNodeValue(s));
    }

    [System.Security.SecuritySafeCritical]
    internal static unsafe CivilDataShortcut.DataShortcutProject GetDataShortcutProject(OpaqueRecord02* s)
    {
      // The record's first 8 bytes hold a GCHandle as an integer. The cast of Target throws
      // InvalidCastException if the handle holds another type.
      IntPtr hPtr = new IntPtr(*(long*) s);
      return (CivilDataShortcut.DataShortcutProject) ((GCHandle) hPtr).Target;
    }

    [DebuggerStepThrough]
    [System.Security.SecurityCritical]
    internal static unsafe OpaqueRecord02* SetDataShortcutProject(OpaqueRecord02* s, CivilDataShortcut.DataShortcutProject t)
    {
      // Replaces the handle's target in place. The handle value in the record stays the same, so
      // other readers of the record see the new object.
      IntPtr hPtr = new IntPtr(*(long*) s);
      GCHandle gcHandle = (GCHandle) hPtr;
      gcHandle.Target = (object) t;
      return s;
    }

    [System.Security.SecuritySafeCritical]
    internal static unsafe CivilDataShortcut.DataShortcut GetDataShortcut(OpaqueRecord01* s)
    {
      // Same handle layout as GetDataShortcutProject, but typed as DataShortcut.
      IntPtr hPtr = new IntPtr(*(long*) s);
      return (CivilDataShortcut.DataShortcut) ((GCHandle) hPtr).Target;
    }

    [DebuggerStepThrough]
    [System.Security.SecurityCritical]
    internal static unsafe OpaqueRecord01* SetDataShortcut(OpaqueRecord01* s, CivilDataShortcut.DataShortcut t)
    {
      // Same handle layout as SetDataShortcutProject; only the handle's target changes.
      IntPtr hPtr = new IntPtr(*(long*) s);
      GCHandle gcHandle = (GCHandle) hPtr;
      gcHandle.Target = (object) t;
      return s;
    }

    internal static unsafe std.ConstIterator* AdvanceConstIterator(std.ConstIterator* s)
    {
      // A const iterator has the same layout as a vector iterator, so it also steps by 32 bytes.
      AdvanceVectorIterator((std.VectorIterator*) s);
      return s;
    }

    internal static unsafe std.ElementPointer* ConstIteratorPointer(std.ConstIterator* s)
    {
      return ReadHeadPointer((std.VectorIterator*) s);
    }

    internal static unsafe std.ElementPointer* VectorElementAt(std.av* s, ulong _Pos)
    {
      // Adds _Pos × 32 to the begin word without a bounds check. Position 3 from 0x4000 gives
      // 0x4060.
      return (std.ElementPointer*) (*(long*) fjb((std.eu*) s) + (long) (_Pos * 32UL));
    }

    internal static unsafe std.ConstIterator* AssignConstIterator(std.av* s, std.ConstIterator* t)
    {
      // Points t at the word read through ljy, which ClearVector and AllocateVectorStorage treat
      // as the last element, and ties it to the proxy from lka.
      SetConstIterator(t, *(std.ElementPointer**) ljy((std.eu*) s), (std._Container_base0*) lka((std.eu*) s));
      return t;
    }

    internal static unsafe std.av* MoveConstructVector(std.av* s, std.av* _Right)
    {
      // Builds the storage with _Right's allocator first, then takes _Right's buffer.
      InitVectorStorage((std.eu*) s, ForwardElementAllocator(ljx((std.eu*) _Right)));
      std.AllocatorTag tag = default (std.AllocatorTag);
      MoveVectorData(s, ForwardVector(_Right), tag);
      return s;
    }

    internal static unsafe std.go* AddressOfMapValue(std.go* _Val)
    {
      return gdh(_Val);
    }

    internal static unsafe void CheckHwndIteratorCompat(std.gk* s, std.gk* A_0)
    {
    }

    internal static unsafe HWND__** ConstHwndIteratorPointer(std.gk* s)
    {
      return *(HWND__***) s;
    }

    internal static unsafe std.go* MapIteratorNodeValue(std.gn* s)
    {
      return TreeIteratorValue((std.ai*) s);
    }

    internal static unsafe std.fe* TreeComparator(std.gv* s)
    {
      return ToComparator((std.gx*) s);
    }

    internal static unsafe std.ElementPointer* NodeKey(std.gp* s, std.gw* _Pnode)
    {
      // The key sits at the start of the value, so the node's value from gdj is returned as its
      // key.
      return KeyFromValue(s, gdj(_Pnode));
    }

    internal static unsafe std.gn* FindLowerBoundIterator(std.gp* s, std.gn* t, std.ElementPointer* _Keyval)
    {
      // Builds an iterator at the lower-bound node for _Keyval, tied to the container from geb.
      gdy(t, FindLowerBoundNode(s, _Keyval), geb((std.gv*) s));
      return t;
    }

    internal static unsafe void MoveVectorData(std.av* s, std.av* _Right, std.AllocatorTag __unnamed001)
    {
      // Swaps the container proxies, then copies the three buffer pointers.
      SwapVectorProxy((std.eu*) s, (std.eu*) _Right);
      *(long*) fjb((std.eu*) s) = *(long*) fjb((std.eu*) _Right);
      *(long*) ljy((std.eu*) s) = *(long*) ljy((std.eu*) _Right);
      *(long*) fja((std.eu*) s) = *(long*) fja((std.eu*) _Right);
      *(long*) fjb((std.eu*) _Right) = 0L;
      *(long*) ljy((std.eu*) _Right) = 0L;
      *(long*) fja((std.eu*) _Right) = 0L;
    }

    internal static unsafe std.fe* ToComparator(std.gx* s)
    {
      return (std.fe*) s;
    }

    internal static unsafe std.go* TreeIteratorValue(std.ai* s)
    {
      // The iterator's first word is the node pointer, and gdi gets its value.
      return gdi(*(std.gw**) s);
    }

    internal static unsafe std.ElementPointer* KeyFromValue(std.gp* s, std.go* _Val)
    {
      return ValueAsKey(_Val);
    }

    internal static unsafe std.ElementAllocator* CopyElementAllocator(std.ElementAllocator* s, std.ElementAllocator* _Al)
    {
      ConstructElementAllocator(s, _Al);
      return s;
    }

    /// <summary>
    /// Exchanges the proxy objects read through lka, so any iterators follow the buffer that moved.
    /// </summary>
    internal static unsafe void SwapVectorProxy(std.eu* s, std.eu* _Right)
    {
      fzc((std._Container_base0*) lka(s), (std._Container_base0*) lka(_Right));
    }

    /// <summary>
    /// Does nothing: the allocator has no state to copy.
    /// </summary>
    internal static unsafe std.ElementAllocator* ConstructElementAllocator(std.ElementAllocator* s, std.ElementAllocator* A_0)
    {
      return s;
    }

    internal static unsafe int AppendWideBuffer(a.gy* _Destination, char* _Source)
    {
      // Appends within a 1024-character destination buffer.
      return wcscat_s((char*) _Destination, 1024UL, _Source);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool StringDiffersFromText(std.ElementPointer* _Left, char* _Right)
    {
      // True when fwu returns false for the pair.
      return !fwu(_Left, _Right);
    }

    internal static unsafe std.ha* InsertMapValue(std.gz* s, std.ha* t, std.gi* _Val)
    {
      // Forwards the entry to InsertMapNode, which fills t.
      InsertMapNode((std.gp*) s, t, ForwardMapEntry(_Val));
      return t;
    }

    internal static unsafe void ReplaceChars(std.ag _First, std.ag _Last, char* _Oldval, char* _Newval)
    {
      // Unwraps both iterators to raw pointers with frl, then has fxn replace the matching
      // characters in that range.
      fxn(frl(_First), frl(_Last), _Oldval, _Newval);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool StringsEqual(std.ElementPointer* _Left, std.ElementPointer* _Right)
    {
      // fia returns zero for equal strings.
      return fia(_Left, _Right) == 0;
    }

    internal static unsafe std.fv* InitHwndIteratorAtStart(std.fv* s, std.StringBuffer* _Cont)
    {
      // Builds the iterator at the buffer's start word.
      MakeHwndIteratorAtStart(_Cont, s);
      return s;
    }

    internal static unsafe std.fv* InitHwndIteratorAtCurrent(std.fv* s, std.StringBuffer* _Cont)
    {
      // Builds the iterator at the word read through ljp rather than at the start.
      MakeHwndIteratorAtCurrent(_Cont, s);
      return s;
    }

    internal static unsafe std.eh* ForwardElementAllocator(std.eh* _Arg)
    {
      return _Arg;
    }

    /// <summary>
    /// The one-then-variadic tag makes the allocator the first argument of the pair.
    /// </summary>
    internal static unsafe std.eu* InitVectorStorage(std.eu* s, std.eh* _Al)
    {
      std._One_then_variadic_args_t tag = default (std._One_then_variadic_args_t);
      InitVectorPair((std.et*) s, tag, ForwardElementAllocatorArg(_Al));
      return s;
    }

    internal static unsafe std.av* ForwardVector(std.av* _Arg)
    {
      return _Arg;
    }

    internal static unsafe std.ElementPointer* CopyRangeIntoStorage(std.av* s, std.VectorIterator _First, std.VectorIterator _Last, std.ElementPointer* _Ptr)
    {
      // Copies the iterator range into raw storage at _Ptr with the vector's allocator.
      return fxu(_First, _Last, _Ptr, ljx((std.eu*) s));
    }

    internal static unsafe std.gw* FindLowerBoundNode(std.gp* s, std.ElementPointer* _Keyval)
    {
      // Starts at the node read through gcy. The bound starts at the node from lln and is returned
      // unchanged when no key qualifies.
      std.gw* node = *(std.gw**) gcy(s);
      std.gw* bound = *(std.gw**) lln((std.gv*) s);
      // A zero flag from gcx marks a real node; the walk stops at the first node whose flag is not
      // zero.
      while (*gcx(node) == 0)
      {
        // When the node's key comes before the searched key, the bound lies under the child
        // reached through gcz.
        if (CompareKeys(s, NodeKey(s, node), _Keyval))
        {
          node = *(std.gw**) gcz(node);
        }
        else
        {
          // This node's key is not before the searched key, so it becomes the best bound so far.
          // The search goes on under the child reached through ged for a smaller one.
          bound = node;
          node = *(std.gw**) ged(node);
        }
      }
      return bound;
    }

    internal static unsafe std.eh* ConstructFromAllocator(std.eh* s, std.ElementAllocator* _Right)
    {
      ConstructElementAllocator((std.ElementAllocator*) s, ForwardAllocatorArg(_Right));
      return s;
    }

    internal static unsafe std.ElementPointer* ValueAsKey(std.go* _Val)
    {
      return (std.ElementPointer*) _Val;
    }

    internal static unsafe std.fv* MakeHwndIteratorAtCurrent(std.StringBuffer* s, std.fv* t)
    {
      // The buffer's current word holds the HWND slot address, and the base slot supplies the
      // container.
      InitHwndIterator(t, *(HWND__***) ljp((std.BufferProxy*) s), (std._Container_base0*) GetBufferBaseSlot((std.BufferProxy*) s));
      return t;
    }

    internal static unsafe std.fv* MakeHwndIteratorAtStart(std.StringBuffer* s, std.fv* t)
    {
      InitHwndIterator(t, *(HWND__***) GetBufferProxyStart((std.BufferProxy*) s), (std._Container_base0*) GetBufferBaseSlot((std.BufferProxy*) s));
      return t;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool CompareKeys(std.gp* s, std.ElementPointer* _Left, std.ElementPointer* _Right)
    {
      // Calls the stored comparator through foc; true means _Left comes before _Right.
      return foc(GetKeyComparator((std.gv*) s), _Left, _Right);
    }

    internal static unsafe std.fv* InitHwndIterator(std.fv* s, HWND__** _Parg, std._Container_base0* _Pvector)
    {
      InitConstHwndIterator((std.gk*) s, _Parg, _Pvector);
      return s;
    }

    internal static unsafe std.fe* GetKeyComparator(std.gv* s)
    {
      return AsComparator((std.gx*) s);
    }

    /// <summary>
    /// Stores the slot pointer, then registers the owning container.
    /// </summary>
    internal static unsafe std.gk* InitConstHwndIterator(std.gk* s, HWND__** _Parg, std._Container_base0* _Pvector)
    {
      *(HWND__***) s = _Parg;
      SetIteratorBase((std._Iterator_base0*) s, (void*) _Pvector);
      return s;
    }

    internal static unsafe std.fe* AsComparator(std.gx* s)
    {
      return (std.fe*) s;
    }

    internal static unsafe std.gi* ForwardMapEntry(std.gi* _Arg)
    {
      return _Arg;
    }

    internal static unsafe std.ha* InsertMapNode(std.gp* s, std.ha* t, std.gi* v)
    {
      // fxy builds a node from the entry, and fxz links it in with false, using the node's value
      // from gdj.
      std.gw* newNode = fxy((std.gv*) s, ForwardMapEntry(v));
      fxz(s, t, false, gdj(newNode), newNode);
      return t;
    }

    internal static unsafe std.fv* SeekHwndIterator(std.fv* _Iter, HWND__** _Right)
    {
      // Only moves the stored pointer; it keeps the same owner and does no range check.
      return SetHwndIteratorPointer(_Iter, _Right);
    }

    internal static unsafe std.eh* ForwardElementAllocatorArg(std.eh* _Arg)
    {
      return _Arg;
    }

    internal static unsafe std.et* InitVectorPair(std.et* s, std._One_then_variadic_args_t __unnamed000, std.eh* _Val1)
    {
      // Copies the allocator part first, then sets up the vector's data with fhu.
      CopyElementAllocatorHolder((std.eh*) s, ForwardElementAllocatorArg(_Val1));
      fhu((std.es*) s);
      return s;
    }

    internal static unsafe std.ElementAllocator* ForwardAllocatorArg(std.ElementAllocator* _Arg)
    {
      return _Arg;
    }

    internal static unsafe HWND__** ReadHwndIteratorPointer(std.fv* s)
    {
      return *(HWND__***) s;
    }

    internal static unsafe std.fv* SetHwndIteratorPointer(std.fv* s, HWND__** _Right)
    {
      *(HWND__***) s = _Right;
      return s;
    }

    internal static unsafe std.eh* CopyElementAllocatorHolder(std.eh* s, std.eh* _Right)
    {
      ConstructElementAllocator((std.ElementAllocator*) s, (std.ElementAllocator*) ForwardElementAllocator(_Right));
      return s;
    }

    internal static unsafe std.gn* IncrementMapIterator(std.gn* s)
    {
      IncrementTreeConstIterator((std.ai*) s);
      return s;
    }

    internal static unsafe void FreeTreeNode(std.gv* s, std.gw* _Pnode)
    {
      // Calls gcj on each of the node's three link fields first, then frees one node. The node's
      // value is not destroyed here, unlike in DestroyTreeNode.
      gcj(lld(s), gck(ged(_Pnode)));
      gcj(lld(s), gck(gda(_Pnode)));
      gcj(lld(s), gck(gcz(_Pnode)));
      gdl(lld(s), _Pnode, 1UL);
    }

    internal static unsafe void DestroyTreeNode(std.gp* s, std.gw* _Newnode)
    {
      // Destroys the node's value through gdg before freeing the node, for a node that was never
      // linked into the tree.
      gdg(lld((std.gv*) s), gdh(gdj(_Newnode)));
      gdl(lld((std.gv*) s), _Newnode, 1UL);
    }

    internal static unsafe std.ElementPointer* GetVectorIteratorPointer(std.VectorIterator* s)
    {
      return *(std.ElementPointer**) s;
    }

    internal static unsafe std.ai* IncrementTreeConstIterator(std.ai* s)
    {
      IncrementTreeIterator((std.hb*) s);
      return s;
    }

    /// <summary>
    /// Moves to the next node in key order. gdp marks a nil node, gec gives the child that holds
    /// larger keys, and gdq gives the parent.
    /// </summary>
    internal static unsafe std.hb* IncrementTreeIterator(std.hb* s)
    {
      std.gw** node = (std.gw**) s;
      // On a nil node, such as the head, the iterator moves to the node given by gdr.
      if (*gdp(*node) != 0)
      {
        *node = *(std.gw**) gdr(*node);
      }
      else if (*gdp(*(std.gw**) gec(*node)) == 0)
      {
        *node = gcu(*(std.gw**) gec(*node));
      }
      else
      {
        std.gw* parent;
        while (true)
        {
          // Climbs while the current node is that larger-keys child of its parent. The first
          // ancestor reached from its other side comes next.
          parent = *(std.gw**) gdq(*node);
          if (*gdp(parent) != 0 || *node != *(std.gw**) gec(parent))
            break;
          *node = parent;
        }
        // The current node is replaced by the parent found at the end of the climb.
        if (*gdp(*node) == 0)
          *node = parent;
      }
      return s;
    }

    internal static unsafe void ConstructMapValue(std.hc* s, std.go* _Ptr, std.gi* t)
    {
      // Builds the map value in place at _Ptr from the entry, through the node allocator.
      fyw((std.he*) s, _Ptr, ForwardMapEntry(t));
    }

    internal static unsafe std.go* ForwardMapValue(std.go* _Arg)
    {
      return _Arg;
    }

    internal static unsafe ulong MaxMapSize(std.gp* s)
    {
      std.NilTag nilTag = default (std.NilTag);
      // The tree's size limit comes from its node allocator.
      return NodeAllocatorMaxSize(GetNodeAllocator((std.gv*) s), nilTag);
    }

    internal static unsafe ulong NodeAllocatorMaxSize(std.hc* s, std.NilTag A_0)
    {
      return fyu((std.he*) s);
    }

    internal static unsafe std.hc* GetNodeAllocator(std.gv* s)
    {
      // Gets the node allocator part through llp and views it as std.hc.
      return ToNodeAllocator(llp((std.gx*) s));
    }

    internal static unsafe std.hc* ToNodeAllocator(std.hd* s)
    {
      return (std.hc*) s;
    }
}
