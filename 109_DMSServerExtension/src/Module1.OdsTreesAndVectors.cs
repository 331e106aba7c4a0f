/*
 * Gives managed code typed access to native memory: owner-flagged buffers, three-slot vectors,
 * red-black tree nodes and reference-counted class and instance records, all reached by fixed byte
 * offsets with 4-byte pointer slots. Buffers wrapped by the InitOwned methods keep an owner byte
 * at offset 0 and the pointer at offset 4, and the matching Release method frees through one
 * allocator only when that byte is set, then zeroes the slot. Vectors keep begin, end and
 * capacity-end at offsets 4, 8 and 12, so the Size, At, Allocate and Tidy methods must agree on
 * element width. Tree nodes keep left, parent and right links at 0, 4 and 8, and an iterator holds
 * one node pointer that is compared directly or stepped by a helper. Reference records carry their
 * count at offset 0; the Copy methods raise it, and the Release methods lower it and destroy the
 * record at zero.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Bentley.EC.Persistence.Operations;
using Bentley.ECSystem.Operations;

internal partial class Module1 {

  /// <summary>
  /// Frees only when the owner byte at offset 0 is set and the pointer at offset 4 is non-zero,
  /// passing it to cgi. The pointer slot is zeroed in every case, so a borrowed buffer is dropped
  /// without being freed and a second call does nothing.
  /// </summary>
  internal unsafe static void ReleaseOwnedIntBuffer(Bentley.ProjectWise.Utils.kd* e)
  {
    if (*(byte*) e != 0) {
      uint s = (uint) *(int*) ((nint)e + 4);
      if (0u != s)
        cgi((void*) s);
      *(sbyte*) e = 0;
    }
    *(int*) ((nint)e + 4) = 0;
  }

  /// <summary>
  /// Hands the storage at offset 4 to delete, then zeroes begin, end and capacity-end so the vector
  /// reads as empty with size 0.
  /// </summary>
  internal unsafe static void TidyGuidVector(std.ke* e)
  {
    uint s = (uint) *(int*) ((nint)e + 4);
    if (s != 0u)
      delete((void*) s);
    *(int*) ((nint)e + 4) = 0;
    *(int*) ((nint)e + 8) = 0;
    *(int*) ((nint)e + 12) = 0;
  }

  /// <summary>
  /// Element count is the byte span from begin to end divided by 16, the size of one GUID; begin
  /// 0x1000 and end 0x1030 give 0x30 &gt;&gt; 4 = 3.
  /// </summary>
  internal unsafe static uint GuidVectorSize(std.ke* e)
  {
    return (uint) ((*(int*) ((nint)e + 8) - *(int*) ((nint)e + 4)) >> 4);
  }

  /// <summary>
  /// No bounds check: position 2 yields begin + 32, and a position at or past the size addresses
  /// memory beyond the used elements.
  /// </summary>
  internal unsafe static _GUID* GuidVectorAt(std.ke* e, uint _Pos)
  {
    return (_GUID*) ((int) (_Pos * 16u) + *(int*) ((nint)e + 4));
  }

  /// <summary>
  /// Same teardown as TidyGuidVector, for a vector of 4-byte ints.
  /// </summary>
  internal unsafe static void TidyIntVector(std.kf* e)
  {
    uint s = (uint) *(int*) ((nint)e + 4);
    if (s != 0u)
      delete((void*) s);
    *(int*) ((nint)e + 4) = 0;
    *(int*) ((nint)e + 8) = 0;
    *(int*) ((nint)e + 12) = 0;
  }

  /// <summary>
  /// Records ownership as 1 for a non-null ptr and 0 for null, stores the pointer in the slot at
  /// offset 4, and returns the wrapper so calls can chain.
  /// </summary>
  internal unsafe static Bentley.ProjectWise.Utils.kb* InitOwnedPointerArray(Bentley.ProjectWise.Utils.kb* e, void** ptr)
  {
    *(sbyte*) e = (sbyte) (ptr != null ? 1 : 0);
    *(int*) ((nint)e + 4) = (int) ptr;
    return e;
  }

  /// <summary>
  /// Stride is 4 bytes per pointer, so index 3 gives the stored address plus 12; the index is not
  /// range-checked.
  /// </summary>
  internal unsafe static void** PointerArrayAt(Bentley.ProjectWise.Utils.kg* e, int iIdx)
  {
    return (void**) (iIdx * 4 + *(int*) ((nint)e + 4));
  }

  /// <summary>
  /// Returns the raw pointer without touching the owner byte, so the wrapper still decides whether
  /// it gets freed.
  /// </summary>
  internal unsafe static void** PointerArrayData(Bentley.ProjectWise.Utils.kg* e)
  {
    return (void**) *(int*) ((nint)e + 4);
  }

  /// <summary>
  /// Same ownership rule as InitOwnedPointerArray, for an array of document items.
  /// </summary>
  internal unsafe static Bentley.ProjectWise.Utils.kc* InitOwnedDocItemArray(Bentley.ProjectWise.Utils.kc* e, _AADOC_ITEM* ptr)
  {
    *(sbyte*) e = (sbyte) (ptr != null ? 1 : 0);
    *(int*) ((nint)e + 4) = (int) ptr;
    return e;
  }

  /// <summary>
  /// Document items lie 8 bytes apart, so index 2 gives base + 16.
  /// </summary>
  internal unsafe static _AADOC_ITEM* DocItemArrayAt(Bentley.ProjectWise.Utils.kh* e, int iIdx)
  {
    return (_AADOC_ITEM*) (iIdx * 8 + *(int*) ((nint)e + 4));
  }

  internal unsafe static _AADOC_ITEM* DocItemArrayData(Bentley.ProjectWise.Utils.kh* e)
  {
    return (_AADOC_ITEM*) *(int*) ((nint)e + 4);
  }

  internal unsafe static Bentley.ProjectWise.Utils.kd* InitOwnedIntBuffer(Bentley.ProjectWise.Utils.kd* e, int* ptr)
  {
    *(sbyte*) e = (sbyte) (ptr != null ? 1 : 0);
    *(int*) ((nint)e + 4) = (int) ptr;
    return e;
  }

  /// <summary>
  /// Ints lie 4 bytes apart, so index 5 gives base + 20.
  /// </summary>
  internal unsafe static int* IntBufferAt(Bentley.ProjectWise.Utils.ki* e, int iIdx)
  {
    return (int*) (iIdx * 4 + *(int*) ((nint)e + 4));
  }

  internal unsafe static int* IntBufferData(Bentley.ProjectWise.Utils.ki* e)
  {
    return (int*) *(int*) ((nint)e + 4);
  }

  /// <summary>
  /// Zeroes begin, end and capacity-end, giving an empty vector with no storage that
  /// TidyGuidPtrVector can release with no effect.
  /// </summary>
  internal unsafe static std.kj* ConstructGuidPtrVector(std.kj* e)
  {
    *(int*) ((nint)e + 4) = 0;
    *(int*) ((nint)e + 8) = 0;
    *(int*) ((nint)e + 12) = 0;
    return e;
  }

  internal unsafe static void TidyGuidPtrVector(std.kj* e)
  {
    uint s = (uint) *(int*) ((nint)e + 4);
    if (s != 0u)
      delete((void*) s);
    *(int*) ((nint)e + 4) = 0;
    *(int*) ((nint)e + 8) = 0;
    *(int*) ((nint)e + 12) = 0;
  }

  /// <summary>
  /// Each slot holds one 4-byte pointer, so position 3 gives begin + 12.
  /// </summary>
  internal unsafe static _GUID** GuidPtrVectorAt(std.kj* e, uint _Pos)
  {
    return (_GUID**) ((int) (_Pos * 4u) + *(int*) ((nint)e + 4));
  }

  /// <summary>
  /// Each entry is a 4-byte string pointer; the result is the address of that entry, not of the
  /// characters.
  /// </summary>
  internal unsafe static char** StringArrayAt(Bentley.ProjectWise.Utils.iu* e, int iIdx)
  {
    return (char**) (iIdx * 4 + *(int*) ((nint)e + 4));
  }

  /// <summary>
  /// The iterator is a bare address in its first 4 bytes, returned here as a pointer to the current
  /// slot.
  /// </summary>
  internal unsafe static void** PointerIteratorValue(std.js* e)
  {
    return (void**) *(int*) e;
  }

  /// <summary>
  /// Moves forward one pointer slot by adding 4 to the stored address, then returns the same
  /// iterator.
  /// </summary>
  internal unsafe static std.js* PointerIteratorIncrement(std.js* e)
  {
    *(int*) e = *(int*) e + 4;
    return e;
  }

  /// <summary>
  /// Same steps as TidyIntVector.
  /// </summary>
  internal unsafe static void ReleaseIntVector(std.kf* e)
  {
    uint s = (uint) *(int*) ((nint)e + 4);
    if (s != 0u)
      delete((void*) s);
    *(int*) ((nint)e + 4) = 0;
    *(int*) ((nint)e + 8) = 0;
    *(int*) ((nint)e + 12) = 0;
  }

  /// <summary>
  /// Writes the single pointer value read from _Val into _Count consecutive slots from _Ptr and
  /// returns the address just past the last one: _Count 3 returns _Ptr + 12, and 0 writes nothing
  /// and returns _Ptr. The vector argument e is not read.
  /// </summary>
  internal unsafe static _GUID** FillGuidPtrs(std.kj* e, _GUID** _Ptr, uint _Count, _GUID** _Val)
  {
    _GUID** s = _Ptr;
    for (uint t = _Count; t > 0u; t--) {
      *(int*) s = *(int*) _Val;
      s = (_GUID**) ((nint)s + 4);
    }
    return (_GUID**) ((int) (_Count * 4u) + (nint)_Ptr);
  }

  /// <summary>
  /// The count is ignored; the whole block goes to delete.
  /// </summary>
  internal unsafe static void DeallocateGuids(std.fc* e, _GUID* _Ptr, uint count)
  {
    delete((void*) _Ptr);
  }

  /// <summary>
  /// Resets the vector to empty first, so a false return still leaves zeroed slots. On success
  /// begin and end both point at the new block, giving size 0, and capacity-end at block + 4 ×
  /// _Capacity; capacity 5 puts it 20 bytes past begin.
  /// </summary>
  [return: MarshalAs(UnmanagedType.U1)]
  internal unsafe static bool AllocateIntVector(std.kf* e, uint _Capacity)
  {
    *(int*) ((nint)e + 4) = 0;
    *(int*) ((nint)e + 8) = 0;
    *(int*) ((nint)e + 12) = 0;
    // A zero request allocates nothing and reports false.
    if (_Capacity == 0u)
      return false;
    // 1073741823 is the largest count whose byte size, count × 4, still fits in 32 bits; anything
    // larger goes to bon before allocation.
    if (1073741823u < _Capacity)
      bon();
    int* s = boo((std.gy*) e, _Capacity);
    *(int*) ((nint)e + 4) = (int) s;
    *(int*) ((nint)e + 8) = (int) s;
    *(int*) ((nint)e + 12) = (int) ((int) _Capacity * 4 + (nint)s);
    return true;
  }

  /// <summary>
  /// Int counterpart of FillGuidPtrs: copies *_Val into _Count ints and returns _Ptr + 4 × _Count.
  /// </summary>
  internal unsafe static int* FillInts(std.kf* e, int* _Ptr, uint _Count, int* _Val)
  {
    int* s = _Ptr;
    for (uint t = _Count; t > 0u; t--) {
      *s = *_Val;
      s = (int*) ((nint)s + 4);
    }
    return (int*) ((int) (_Count * 4u) + (nint)_Ptr);
  }

  /// <summary>
  /// The count is ignored; the whole block goes to delete.
  /// </summary>
  internal unsafe static void DeallocateInts(std.gy* e, int* _Ptr, uint count)
  {
    delete((void*) _Ptr);
  }

  internal unsafe static void DeallocateGuidPtrs(std.kk* e, _GUID** _Ptr, uint count)
  {
    delete((void*) _Ptr);
  }

  /// <summary>
  /// Copies the half-open pointer range [_First, _Last) to _Ptr and returns the address just past
  /// the copy; 0x100 to 0x10C is 3 pointers, 12 bytes, ending at _Ptr + 12. memmove_s tolerates
  /// overlapping ranges, and the destination size passed equals the byte count.
  /// </summary>
  internal unsafe static _GUID** CopyGuidPtrs(std.kj* e, _GUID** _First, _GUID** _Last, _GUID** _Ptr)
  {
    uint count = (uint) (int) (((nint)_Last - (nint)_First) >> 2);
    int bytes = (int) count * 4;
    nint end = bytes + (nint)_Ptr;
    // An empty range skips the copy but still returns _Ptr.
    if (count > 0u)
      memmove_s((void*) _Ptr, (uint) bytes, (void*) _First, (uint) bytes);
    return (_GUID**) end;
  }

  /// <summary>
  /// _Dest marks the end of the destination: the block lands in the bytes just before it, and the
  /// returned start is _Dest minus the byte count, so 3 pointers give _Dest − 12.
  /// </summary>
  internal unsafe static _GUID** CopyGuidPtrsBackward(_GUID** _First, _GUID** _Last, _GUID** _Dest)
  {
    int count = (int) (((nint)_Last - (nint)_First) >> 2);
    int bytes = count * 4;
    _GUID** start = (_GUID**) ((nint)_Dest - bytes);
    if (count > 0)
      memmove_s((void*) start, (uint) bytes, (void*) _First, (uint) bytes);
    return start;
  }

  /// <summary>
  /// Each argument is the address of a node pointer, so each is dereferenced once to reach its
  /// node. The name starts 4 bytes into each node, and wcsicmp compares the two ignoring case,
  /// giving a negative, zero or positive result. Two element addresses in and an int out is the
  /// shape of a C-style comparator.
  /// </summary>
  internal unsafe static int CompareTreeNodeNames(void* pLeft, void* pRight)
  {
    int left = *(int*) pLeft;
    odstreenode* right = (odstreenode*) *(int*) pRight;
    return wcsicmp((char*) (left + 4), (char*) ((nint)right + 4));
  }

  /// <summary>
  /// Returns false for exactly the values 3, 4, 8, 9 and 10; every other value, including zero and
  /// negatives, is accepted.
  /// </summary>
  [return: MarshalAs(UnmanagedType.U1)]
  internal static bool IsNativeIdTypeAllowed(int nativeIdType)
  {
    switch (nativeIdType) {
      case 3:
      case 4:
      case 8:
      case 9:
      case 10:
        return false;
      default:
        return true;
    }
  }

  /// <summary>
  /// Teardown is delegated to bsd on the same address; the other Destroy…Tree methods follow this
  /// pattern with their own helper.
  /// </summary>
  internal unsafe static void DestroyGuidTree(std.la* e)
  {
    bsd((std.kq*) e);
  }

  /// <summary>
  /// Same release rule as ReleaseOwnedIntBuffer, for document id arrays freed through cgi.
  /// </summary>
  internal unsafe static void ReleaseOwnedDocIdArray(Bentley.ProjectWise.Utils.lb* e)
  {
    if (*(byte*) e != 0) {
      uint s = (uint) *(int*) ((nint)e + 4);
      if (0u != s)
        cgi((void*) s);
      *(sbyte*) e = 0;
    }
    *(int*) ((nint)e + 4) = 0;
  }

  /// <summary>
  /// Release goes through aaApi_Free, so only memory from that allocator belongs in this wrapper.
  /// </summary>
  internal unsafe static void ReleaseAaApiBuffer(Bentley.ProjectWise.AAApi.Utils.lc* e)
  {
    if (*(byte*) e != 0) {
      uint s = (uint) *(int*) ((nint)e + 4);
      if (0u != s)
        aaApi_Free((void*) s);
      *(sbyte*) e = 0;
    }
    *(int*) ((nint)e + 4) = 0;
  }

  internal unsafe static void ReleaseAaApiArray(Bentley.ProjectWise.AAApi.Utils.ld* e)
  {
    if (*(byte*) e != 0) {
      uint s = (uint) *(int*) ((nint)e + 4);
      if (0u != s)
        aaApi_Free((void*) s);
      *(sbyte*) e = 0;
    }
    *(int*) ((nint)e + 4) = 0;
  }

  /// <summary>
  /// Release goes through dmsFree, so only memory from that allocator belongs in this wrapper.
  /// </summary>
  internal unsafe static void ReleaseDmsBuffer(Bentley.ProjectWise.DmsApi.Utils.le* e)
  {
    if (*(byte*) e != 0) {
      uint s = (uint) *(int*) ((nint)e + 4);
      if (0u != s)
        dmsFree((void*) s);
      *(sbyte*) e = 0;
    }
    *(int*) ((nint)e + 4) = 0;
  }

  /// <summary>
  /// Zeroes the eight ints at offsets 0 to 28, including the reference count at offset 0 that
  /// ReleaseClassInfo decrements.
  /// </summary>
  internal unsafe static DMSServerExtension.OdsClassInfo* ConstructOdsClassInfo(DMSServerExtension.OdsClassInfo* e)
  {
    *(int*) e = 0;
    *(int*) ((nint)e + 4) = 0;
    *(int*) ((nint)e + 8) = 0;
    *(int*) ((nint)e + 12) = 0;
    *(int*) ((nint)e + 16) = 0;
    *(int*) ((nint)e + 20) = 0;
    *(int*) ((nint)e + 24) = 0;
    *(int*) ((nint)e + 28) = 0;
    // The embedded item vector starts at offset 32, so its begin, end and capacity-end are record
    // offsets 36, 40 and 44; its first 4 bytes are left as they were.
    std.cg* items = (std.cg*) ((nint)e + 32);
    *(int*) ((nint)items + 4) = 0;
    *(int*) ((nint)items + 8) = 0;
    *(int*) ((nint)items + 12) = 0;
    return e;
  }

  /// <summary>
  /// Release uses the C runtime free, so only malloc-family memory belongs in this wrapper.
  /// </summary>
  internal unsafe static void ReleaseMallocBuffer(Bentley.ProjectWise.Utils.lg* e)
  {
    if (*(byte*) e != 0) {
      uint s = (uint) *(int*) ((nint)e + 4);
      if (0u != s)
        free((void*) s);
      *(sbyte*) e = 0;
    }
    *(int*) ((nint)e + 4) = 0;
  }

  internal unsafe static void DestroyUintTree(std.lh* e)
  {
    bsm((std.ku*) e);
  }

  internal unsafe static void DestroyRecordTree(std.li* e)
  {
    bst((std.kv*) e);
  }

  internal unsafe static void DestroyInstanceTree(std.lj* e)
  {
    bsz((std.kw*) e);
  }

  /// <summary>
  /// The instance reference sits 8 bytes into the entry. When the count at offset 0 of the
  /// referenced record reaches zero, bvq runs on the record before delete releases it. The
  /// reference slot is zeroed either way.
  /// </summary>
  internal unsafe static void ReleaseInstanceEntry(std.ll* e)
  {
    Bentley.ProjectWise.Utils.lk* x = (Bentley.ProjectWise.Utils.lk*) ((nint)e + 8);
    uint t = (uint) *(int*) x;
    if (0u != t) {
      Bentley.ProjectWise.Utils.lw* s = (Bentley.ProjectWise.Utils.lw*) t;
      // InterlockedDecrement returns the new count atomically, so only the call that takes it to
      // zero destroys the record.
      if (0 == InterlockedDecrement((int*) s) && s != null) {
        bvq((DMSServerExtension.OdsInstanceInfo*) s);
        delete((void*) s);
      }
    }
    *(int*) x = 0;
  }

  /// <summary>
  /// Same release steps as ReleaseInstanceEntry, for a map value whose reference also sits at
  /// offset 8.
  /// </summary>
  internal unsafe static void ReleaseInstanceMapValue(std.lm* e)
  {
    Bentley.ProjectWise.Utils.lk* x = (Bentley.ProjectWise.Utils.lk*) ((nint)e + 8);
    uint t = (uint) *(int*) x;
    if (0u != t) {
      Bentley.ProjectWise.Utils.lw* s = (Bentley.ProjectWise.Utils.lw*) t;
      if (0 == InterlockedDecrement((int*) s) && s != null) {
        bvq((DMSServerExtension.OdsInstanceInfo*) s);
        delete((void*) s);
      }
    }
    *(int*) x = 0;
  }

  /// <summary>
  /// Tests run in a fixed order and the first match wins; anything else, including null because an
  /// is test on null is false, yields None.
  /// </summary>
  internal static DMSServerExtension.OdsOperationExecutor.OperType GetOperationType(ECOperation op)
  {
    if (op is InsertOperation)
      return DMSServerExtension.OdsOperationExecutor.OperType.Insert;
    if (op is InsertOrUpdateOperation)
      return DMSServerExtension.OdsOperationExecutor.OperType.InsertOrUpdate;
    if (op is UpdateOperation)
      return DMSServerExtension.OdsOperationExecutor.OperType.Update;
    if (op is DeleteOperation)
      return DMSServerExtension.OdsOperationExecutor.OperType.Delete;
    if (op is ObtainLockOperation)
      return DMSServerExtension.OdsOperationExecutor.OperType.ObtainLock;
    if (op is ManageLockOperation)
      return DMSServerExtension.OdsOperationExecutor.OperType.ManageLock;
    return DMSServerExtension.OdsOperationExecutor.OperType.None;
  }

  internal unsafe static void DestroyIntTree(std.lq* e)
  {
    bti((std.kt*) e);
  }

  /// <summary>
  /// The end position is the tree's head node, read from offset 4 of the tree; UintTreeEnd,
  /// InstanceTreeEnd and IntTreeEnd do the same.
  /// </summary>
  internal unsafe static std.kq.iterator* GuidTreeEnd(std.kq* e, std.kq.iterator* s)
  {
    *(int*) s = *(int*) ((nint)e + 4);
    return s;
  }

  /// <summary>
  /// Byte span divided by 4: begin 0x2000 and end 0x2014 give 5 ints.
  /// </summary>
  internal unsafe static uint IntVectorSize(std.kf* e)
  {
    return (uint) ((*(int*) ((nint)e + 8) - *(int*) ((nint)e + 4)) >> 2);
  }

  internal unsafe static Bentley.ProjectWise.Utils.lb* InitOwnedDocIdArray(Bentley.ProjectWise.Utils.lb* e, dms_docid_stc* ptr)
  {
    *(sbyte*) e = (sbyte) (ptr != null ? 1 : 0);
    *(int*) ((nint)e + 4) = (int) ptr;
    return e;
  }

  /// <summary>
  /// Document ids lie 8 bytes apart, so index 4 gives base + 32.
  /// </summary>
  internal unsafe static dms_docid_stc* DocIdArrayAt(Bentley.ProjectWise.Utils.lr* e, int iIdx)
  {
    return (dms_docid_stc*) (iIdx * 8 + *(int*) ((nint)e + 4));
  }

  /// <summary>
  /// Stepping is done by btz on the same iterator viewed as a const iterator.
  /// </summary>
  internal unsafe static std.kq.iterator* GuidTreeIteratorIncrement(std.kq.iterator* e)
  {
    btz((std.kq.const_iterator*) e);
    return e;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal unsafe static bool GuidTreeIteratorNotEqual(std.kq.const_iterator* e, std.kq.const_iterator* _Right)
  {
    // Two iterators are equal only when they hold the same node pointer.
    return *(int*) e != *(int*) _Right;
  }

  /// <summary>
  /// Prepares the wrapper to receive a new array through an out-pointer. Any owned array is
  /// released with aaApi_Free, the slot is zeroed, and the owner byte is set to 1 before the slot
  /// address is returned. If the caller writes nothing, the slot stays 0 and a later release skips
  /// the free.
  /// </summary>
  internal unsafe static odstreenode*** ResetTreeNodeArrayForOutput(Bentley.ProjectWise.Utils.lt* e)
  {
    if (*(byte*) e != 0) {
      uint t = (uint) *(int*) ((nint)e + 4);
      if (0u != t)
        aaApi_Free((void*) t);
      *(sbyte*) e = 0;
    }
    Bentley.ProjectWise.Utils.lt* s = (Bentley.ProjectWise.Utils.lt*) ((nint)e + 4);
    *(int*) s = 0;
    *(sbyte*) e = 1;
    return (odstreenode***) s;
  }

  /// <summary>
  /// Returns the address of the value slot at offset 4, not its contents, so callers can write
  /// through it.
  /// </summary>
  internal unsafe static void** GetValueAddress(Bentley.ProjectWise.Utils.jf* e)
  {
    return (void**) ((nint)e + 4);
  }

  /// <summary>
  /// Same out-pointer preparation as ResetTreeNodeArrayForOutput, but an owned array is released
  /// with dmsFree.
  /// </summary>
  internal unsafe static int** ResetIntArrayForOutput(Bentley.ProjectWise.Utils.lu* e)
  {
    if (*(byte*) e != 0) {
      uint t = (uint) *(int*) ((nint)e + 4);
      if (0u != t)
        dmsFree((void*) t);
      *(sbyte*) e = 0;
    }
    Bentley.ProjectWise.Utils.lu* s = (Bentley.ProjectWise.Utils.lu*) ((nint)e + 4);
    *(int*) s = 0;
    *(sbyte*) e = 1;
    return (int**) s;
  }

  /// <summary>
  /// Copies the record pointer and, when it is non-null, atomically raises the count at offset 0,
  /// so both holders must later release their reference.
  /// </summary>
  [SpecialName]
  internal unsafe static Bentley.ProjectWise.Utils.lf* CopyClassInfoRef(Bentley.ProjectWise.Utils.lf* e, Bentley.ProjectWise.Utils.lf* refPtr)
  {
    int s = *(int*) refPtr;
    *(int*) e = s;
    if (0 != s)
      InterlockedIncrement((int*) s);
    return e;
  }

  /// <summary>
  /// A null pointer is skipped; otherwise ReleaseClassInfo drops one reference. The slot is cleared
  /// in both cases.
  /// </summary>
  internal unsafe static void ReleaseClassInfoRef(Bentley.ProjectWise.Utils.lf* e)
  {
    uint s = (uint) *(int*) e;
    if (0u != s)
      ReleaseClassInfo((Bentley.ProjectWise.Utils.lv*) s);
    *(int*) e = 0;
  }

  /// <summary>
  /// Returns the record without changing its count.
  /// </summary>
  internal unsafe static DMSServerExtension.OdsClassInfo* GetClassInfo(Bentley.ProjectWise.Utils.lf* e)
  {
    return (DMSServerExtension.OdsClassInfo*) *(int*) e;
  }

  internal unsafe static ods_pck* GetOdsPackage(Bentley.ProjectWise.Utils.lx* e)
  {
    return (ods_pck*) *(int*) ((nint)e + 4);
  }

  internal unsafe static std.ku.iterator* UintTreeEnd(std.ku* e, std.ku.iterator* s)
  {
    *(int*) s = *(int*) ((nint)e + 4);
    return s;
  }

  internal unsafe static std.kw.iterator* InstanceTreeEnd(std.kw* e, std.kw.iterator* s)
  {
    *(int*) s = *(int*) ((nint)e + 4);
    return s;
  }

  /// <summary>
  /// Same sharing rule as CopyClassInfoRef, for instance records.
  /// </summary>
  [SpecialName]
  internal unsafe static Bentley.ProjectWise.Utils.lk* CopyInstanceInfoRef(Bentley.ProjectWise.Utils.lk* e, Bentley.ProjectWise.Utils.lk* refPtr)
  {
    int s = *(int*) refPtr;
    *(int*) e = s;
    if (0 != s)
      InterlockedIncrement((int*) s);
    return e;
  }

  /// <summary>
  /// Same destroy-at-zero steps as ReleaseInstanceEntry, applied directly to this reference slot.
  /// </summary>
  internal unsafe static void ReleaseInstanceInfoRef(Bentley.ProjectWise.Utils.lk* e)
  {
    uint t = (uint) *(int*) e;
    if (0u != t) {
      Bentley.ProjectWise.Utils.lw* s = (Bentley.ProjectWise.Utils.lw*) t;
      if (0 == InterlockedDecrement((int*) s) && s != null) {
        bvq((DMSServerExtension.OdsInstanceInfo*) s);
        delete((void*) s);
      }
    }
    *(int*) e = 0;
  }

  internal unsafe static DMSServerExtension.OdsInstanceInfo* GetInstanceInfo(Bentley.ProjectWise.Utils.lk* e)
  {
    return (DMSServerExtension.OdsInstanceInfo*) *(int*) e;
  }

  /// <summary>
  /// Node values start 12 bytes in, after the left, parent and right links.
  /// </summary>
  internal unsafe static std.lm* InstanceTreeIteratorValue(std.kw.iterator* e)
  {
    return (std.lm*) (*(int*) e + 12);
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal unsafe static bool InstanceTreeIteratorNotEqual(std.kw.const_iterator* e, std.kw.const_iterator* _Right)
  {
    return *(int*) e != *(int*) _Right;
  }

  internal unsafe static std.ln* ConstructInstanceRefVector(std.ln* e)
  {
    *(int*) ((nint)e + 4) = 0;
    *(int*) ((nint)e + 8) = 0;
    *(int*) ((nint)e + 12) = 0;
    return e;
  }

  /// <summary>
  /// The live elements [begin, end) go to byb before delete releases the block, because byb
  /// receives addresses inside that block and must run while it is still allocated.
  /// </summary>
  internal unsafe static void TidyInstanceRefVector(std.ln* e)
  {
    uint s = (uint) *(int*) ((nint)e + 4);
    if (s != 0u) {
      byb((Bentley.ProjectWise.Utils.lk*) s, (Bentley.ProjectWise.Utils.lk*) *(int*) ((nint)e + 8), (std.mc*) e, new std._Nonscalar_ptr_iterator_tag());
      delete((void*) *(int*) ((nint)e + 4));
    }
    *(int*) ((nint)e + 4) = 0;
    *(int*) ((nint)e + 8) = 0;
    *(int*) ((nint)e + 12) = 0;
  }

  /// <summary>
  /// Each element is a 4-byte reference, so position 2 gives begin + 8; there is no bounds check.
  /// </summary>
  internal unsafe static Bentley.ProjectWise.Utils.lk* InstanceRefVectorAt(std.ln* e, uint _Pos)
  {
    return (Bentley.ProjectWise.Utils.lk*) ((int) (_Pos * 4u) + *(int*) ((nint)e + 4));
  }

  internal unsafe static Bentley.ProjectWise.Utils.lk* InstanceRefVectorAtConst(std.ln* e, uint _Pos)
  {
    return (Bentley.ProjectWise.Utils.lk*) ((int) (_Pos * 4u) + *(int*) ((nint)e + 4));
  }

  /// <summary>
  /// Sets the node pointer to 0, a position that compares unequal to any real node.
  /// </summary>
  internal unsafe static std.ku.iterator* ResetUintTreeIterator(std.ku.iterator* e)
  {
    *(int*) e = 0;
    return e;
  }

  /// <summary>
  /// The value is the 4-byte uint at offset 12 of the node.
  /// </summary>
  internal unsafe static uint* UintTreeIteratorValue(std.ku.const_iterator* e)
  {
    return (uint*) (*(int*) e + 12);
  }

  internal unsafe static std.ku.const_iterator* UintTreeIteratorIncrement(std.ku.const_iterator* e)
  {
    btf(e);
    return e;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal unsafe static bool UintTreeIteratorNotEqual(std.ku.const_iterator* e, std.ku.const_iterator* _Right)
  {
    return *(int*) e != *(int*) _Right;
  }

  internal unsafe static void** GetValueAddress(Bentley.ProjectWise.Utils.jg* e)
  {
    return (void**) ((nint)e + 4);
  }

  internal unsafe static std.kt.iterator* IntTreeEnd(std.kt* e, std.kt.iterator* s)
  {
    *(int*) s = *(int*) ((nint)e + 4);
    return s;
  }

  internal unsafe static std.kt.const_iterator* IntTreeIteratorIncrement(std.kt.const_iterator* e)
  {
    btk(e);
    return e;
  }

  /// <summary>
  /// The int vector follows the 16-byte GUID key, so its begin, end and capacity-end sit 20, 24 and
  /// 28 bytes into the pair. Its storage is deleted and those slots are zeroed, and the key is left
  /// untouched.
  /// </summary>
  internal unsafe static void DestroyGuidIntsPair(std.ls* e)
  {
    std.kf* s = (std.kf*) ((nint)e + 16);
    uint t = (uint) *(int*) ((nint)s + 4);
    if (t != 0u)
      delete((void*) t);
    *(int*) ((nint)s + 4) = 0;
    *(int*) ((nint)s + 8) = 0;
    *(int*) ((nint)s + 12) = 0;
  }

  /// <summary>
  /// The key here is a 4-byte int, so the reference vector starts at offset 4 and its slots at 8,
  /// 12 and 16. Elements go to byb before the storage is deleted, as in TidyInstanceRefVector.
  /// </summary>
  internal unsafe static void DestroyIntInstancesPair(std.mb* e)
  {
    std.ln* s = (std.ln*) ((nint)e + 4);
    uint t = (uint) *(int*) ((nint)s + 4);
    if (t != 0u) {
      byb((Bentley.ProjectWise.Utils.lk*) t, (Bentley.ProjectWise.Utils.lk*) *(int*) ((nint)s + 8), (std.mc*) s, new std._Nonscalar_ptr_iterator_tag());
      delete((void*) *(int*) ((nint)s + 4));
    }
    *(int*) ((nint)s + 4) = 0;
    *(int*) ((nint)s + 8) = 0;
    *(int*) ((nint)s + 12) = 0;
  }

  internal unsafe static _GUID* GuidNodeValue(std.me._Node* _Pnode)
  {
    return (_GUID*) ((nint)_Pnode + 12);
  }

  internal unsafe static std.kq.const_iterator* GuidTreeConstIteratorIncrement(std.kq.const_iterator* e)
  {
    btz(e);
    return e;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal unsafe static bool GuidTreeIteratorEqual(std.kq.const_iterator* e, std.kq.const_iterator* _Right)
  {
    return *(int*) e == *(int*) _Right;
  }

  internal unsafe static std.me._Node* GuidTreeIteratorNode(std.kq.const_iterator* e)
  {
    return (std.me._Node*) *(int*) e;
  }

  /// <summary>
  /// The node value is a single 4-byte uint at offset 12, so the color byte follows at 16 and the
  /// nil flag at 17.
  /// </summary>
  internal unsafe static sbyte* UintNodeIsNil(std.mf._Node* _Pnode)
  {
    return (sbyte*) ((nint)_Pnode + 17);
  }

  internal unsafe static std.mf._Node** UintNodeLeft(std.mf._Node* _Pnode)
  {
    return (std.mf._Node**) _Pnode;
  }

  internal unsafe static std.mf._Node** UintNodeRight(std.mf._Node* _Pnode)
  {
    return (std.mf._Node**) ((nint)_Pnode + 8);
  }

  /// <summary>
  /// The head node is read from offset 4 of the tree, and the head's parent slot at head + 4 holds
  /// the root.
  /// </summary>
  internal unsafe static std.mf._Node** UintTreeRoot(std.ku* e)
  {
    return (std.mf._Node**) (*(int*) ((nint)e + 4) + 4);
  }

  /// <summary>
  /// Record node values fill 32 bytes from offset 12, which puts the color byte at 44 and the nil
  /// flag at 45.
  /// </summary>
  internal unsafe static sbyte* RecordNodeIsNil(std.mg._Node* _Pnode)
  {
    return (sbyte*) ((nint)_Pnode + 45);
  }

  internal unsafe static std.mg._Node** RecordNodeLeft(std.mg._Node* _Pnode)
  {
    return (std.mg._Node**) _Pnode;
  }

  internal unsafe static std.mg._Node** RecordNodeRight(std.mg._Node* _Pnode)
  {
    return (std.mg._Node**) ((nint)_Pnode + 8);
  }

  internal unsafe static std.mg._Node** RecordTreeRoot(std.kv* e)
  {
    return (std.mg._Node**) (*(int*) ((nint)e + 4) + 4);
  }

  /// <summary>
  /// Instance node values fill 12 bytes from offset 12, which puts the color byte at 24 and the nil
  /// flag at 25.
  /// </summary>
  internal unsafe static sbyte* InstanceNodeIsNil(std.mh._Node* _Pnode)
  {
    return (sbyte*) ((nint)_Pnode + 25);
  }

  internal unsafe static std.mh._Node** InstanceNodeLeft(std.mh._Node* _Pnode)
  {
    return (std.mh._Node**) _Pnode;
  }

  internal unsafe static std.mh._Node** InstanceNodeRight(std.mh._Node* _Pnode)
  {
    return (std.mh._Node**) ((nint)_Pnode + 8);
  }

  internal unsafe static std.mh._Node** InstanceTreeRoot(std.kw* e)
  {
    return (std.mh._Node**) (*(int*) ((nint)e + 4) + 4);
  }

  /// <summary>
  /// Orders int pairs by first member, then by second. (1, 5) before (1, 7) is true, (2, 0) before
  /// (1, 9) is false, and equal pairs give false. The second members are compared only when neither
  /// first member is less than the other.
  /// </summary>
  [return: MarshalAs(UnmanagedType.U1)]
  internal unsafe static bool PairLess(std.kz* e, std.kn* _Left, std.kn* _Right)
  {
    int leftFirst = *(int*) _Left;
    int rightFirst = *(int*) _Right;
    return leftFirst < rightFirst
      || (!(rightFirst < leftFirst) && *(int*) ((nint)_Left + 4) < *(int*) ((nint)_Right + 4));
  }

  /// <summary>
  /// Same sequence as AllocateIntVector, with 4-byte reference elements: slots are zeroed, zero
  /// capacity returns false, counts above 1073741823 go to bva, and bvc supplies the block.
  /// </summary>
  [return: MarshalAs(UnmanagedType.U1)]
  internal unsafe static bool AllocateInstanceRefVector(std.ln* e, uint _Capacity) {
    *(int*) ((nint)e + 4) = 0;
    *(int*) ((nint)e + 8) = 0;
    *(int*) ((nint)e + 12) = 0;
    if (_Capacity == 0)
      return false;
    if (1073741823 < _Capacity)
      bva();
    Bentley.ProjectWise.Utils.lk* s = bvc((std.mc*) e, _Capacity);
    *(int*) ((nint)e + 4) = (int) s;
    *(int*) ((nint)e + 8) = (int) s;
    *(int*) ((nint)e + 12) = (int) ((int) _Capacity * 4 + (nint) s);
    return true;
  }

  /// <summary>
  /// Same steps as TidyInstanceRefVector.
  /// </summary>
  internal unsafe static void ReleaseInstanceRefVector(std.ln* e)
  {
    uint s = (uint) *(int*) ((nint)e + 4);
    if (s != 0u) {
      byb((Bentley.ProjectWise.Utils.lk*) s, (Bentley.ProjectWise.Utils.lk*) *(int*) ((nint)e + 8), (std.mc*) e, new std._Nonscalar_ptr_iterator_tag());
      delete((void*) *(int*) ((nint)e + 4));
    }
    *(int*) ((nint)e + 4) = 0;
    *(int*) ((nint)e + 8) = 0;
    *(int*) ((nint)e + 12) = 0;
  }

  internal unsafe static int* IntNodeValue(std.mi._Node* _Pnode)
  {
    return (int*) ((nint)_Pnode + 12);
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal unsafe static bool IntTreeIteratorEqual(std.kt.const_iterator* e, std.kt.const_iterator* _Right)
  {
    return *(int*) e == *(int*) _Right;
  }

  internal unsafe static std.mi._Node* IntTreeIteratorNode(std.kt.const_iterator* e)
  {
    return (std.mi._Node*) *(int*) e;
  }

  /// <summary>
  /// The GUID node value is a 16-byte key plus a 16-byte vector from offset 12, which puts the nil
  /// flag at 45.
  /// </summary>
  internal unsafe static sbyte* GuidNodeIsNil(std.me._Node* _Pnode)
  {
    return (sbyte*) ((nint)_Pnode + 45);
  }

  internal unsafe static std.me._Node** GuidNodeLeft(std.me._Node* _Pnode)
  {
    return (std.me._Node**) _Pnode;
  }

  internal unsafe static std.me._Node** GuidNodeParent(std.me._Node* _Pnode)
  {
    return (std.me._Node**) ((nint)_Pnode + 4);
  }

  internal unsafe static std.me._Node** GuidNodeRight(std.me._Node* _Pnode)
  {
    return (std.me._Node**) ((nint)_Pnode + 8);
  }

  /// <summary>
  /// The rightmost node is kept in the head node's right link, at head + 8.
  /// </summary>
  internal unsafe static std.me._Node** GuidTreeRightmost(std.kq* e)
  {
    return (std.me._Node**) (*(int*) ((nint)e + 4) + 8);
  }

  /// <summary>
  /// The key is the first member, so the pair's address is also the key's address.
  /// </summary>
  internal unsafe static _GUID* GuidPairKey(std.ls* _Val)
  {
    return (_GUID*) _Val;
  }

  internal unsafe static void DeallocateGuidNode(std.mk* e, std.me._Node* _Ptr, uint count)
  {
    delete((void*) _Ptr);
  }

  internal unsafe static std.kq.const_iterator* GuidTreeIteratorDecrement(std.kq.const_iterator* e)
  {
    bvx(e);
    return e;
  }

  /// <summary>
  /// Drops one reference and returns the new count. At zero it deletes the storage of the item
  /// vector embedded at offset 32, zeroes that vector's slots, then deletes the record.
  /// ReleaseClassInfoRef tests for null before calling this.
  /// </summary>
  internal unsafe static int ReleaseClassInfo(Bentley.ProjectWise.Utils.lv* e)
  {
    int t = InterlockedDecrement((int*) e);
    if (0 == t && e != null) {
      std.cg* items = (std.cg*) ((nint)e + 32);
      uint s = (uint) *(int*) ((nint)items + 4);
      if (s != 0u)
        delete((void*) s);
      *(int*) ((nint)items + 4) = 0;
      *(int*) ((nint)items + 8) = 0;
      *(int*) ((nint)items + 12) = 0;
      delete((void*) e);
    }
    return t;
  }

  internal unsafe static sbyte* UintNodeColor(std.mf._Node* _Pnode)
  {
    return (sbyte*) ((nint)_Pnode + 16);
  }

  internal unsafe static std.mf._Node** UintNodeParent(std.mf._Node* _Pnode)
  {
    return (std.mf._Node**) ((nint)_Pnode + 4);
  }

  internal unsafe static void DeallocateUintNode(std.ml* e, std.mf._Node* _Ptr, uint count)
  {
    delete((void*) _Ptr);
  }

  internal unsafe static sbyte* RecordNodeColor(std.mg._Node* _Pnode)
  {
    return (sbyte*) ((nint)_Pnode + 44);
  }

  internal unsafe static std.mg._Node** RecordNodeParent(std.mg._Node* _Pnode)
  {
    return (std.mg._Node**) ((nint)_Pnode + 4);
  }

  internal unsafe static void DeallocateRecordNode(std.mm* e, std.mg._Node* _Ptr, uint count)
  {
    delete((void*) _Ptr);
  }

  internal unsafe static sbyte* InstanceNodeColor(std.mh._Node* _Pnode)
  {
    return (sbyte*) ((nint)_Pnode + 24);
  }

  internal unsafe static std.mh._Node** InstanceNodeParent(std.mh._Node* _Pnode)
  {
    return (std.mh._Node**) ((nint)_Pnode + 4);
  }

  internal unsafe static void DeallocateInstanceNode(std.mn* e, std.mh._Node* _Ptr, uint count)
  {
    delete((void*) _Ptr);
  }

  /// <summary>
  /// Passes [_First, _Last) to byb and leaves the storage block allocated.
  /// </summary>
  internal unsafe static void DestroyInstanceRefRange(std.ln* e, Bentley.ProjectWise.Utils.lk* _First, Bentley.ProjectWise.Utils.lk* _Last)
  {
    byb(_First, _Last, (std.mc*) e, new std._Nonscalar_ptr_iterator_tag());
  }

  internal unsafe static void DeallocateInstanceRefs(std.mc* e, Bentley.ProjectWise.Utils.lk* _Ptr, uint count)
  {
    delete((void*) _Ptr);
  }

  /// <summary>
  /// The int node value is a 4-byte key plus a 16-byte vector from offset 12, which puts the nil
  /// flag at 33.
  /// </summary>
  internal unsafe static sbyte* IntNodeIsNil(std.mi._Node* _Pnode)
  {
    return (sbyte*) ((nint)_Pnode + 33);
  }

  internal unsafe static std.mi._Node** IntNodeLeft(std.mi._Node* _Pnode)
  {
    return (std.mi._Node**) _Pnode;
  }

  internal unsafe static std.mi._Node** IntNodeParent(std.mi._Node* _Pnode)
  {
    return (std.mi._Node**) ((nint)_Pnode + 4);
  }

  internal unsafe static std.mi._Node** IntNodeRight(std.mi._Node* _Pnode)
  {
    return (std.mi._Node**) ((nint)_Pnode + 8);
  }

  internal unsafe static std.mi._Node** IntTreeRightmost(std.kt* e)
  {
    return (std.mi._Node**) (*(int*) ((nint)e + 4) + 8);
  }

  /// <summary>
  /// The int key is the first member, so the pair's address is the key's address.
  /// </summary>
  internal unsafe static int* IntPairKey(std.mb* _Val)
  {
    return (int*) _Val;
  }

  internal unsafe static void DeallocateIntNode(std.mp* e, std.mi._Node* _Ptr, uint count)
  {
    delete((void*) _Ptr);
  }

  /// <summary>
  /// Stepping backward is delegated to bwh on the same iterator.
  /// </summary>
  internal unsafe static std.kt.const_iterator* IntTreeIteratorDecrement(std.kt.const_iterator* e)
  {
    bwh(e);
    return e;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal unsafe static bool IteratorNotEqual(std.kp* e, std.kp* _Right)
  {
    // True exactly when the two stored node pointers differ; the nested conversions only invert
    // the equality test.
    return (byte)((byte) ((*(int*) e == *(int*) _Right) ? 1 : 0) == 0 ? 1 : 0) != 0;
  }
}
