/*
 * Reads and writes native structures through fixed byte offsets, so every field is reached by
 * pointer arithmetic rather than by declared members. One group of helpers manages small owner
 * records, which hold a flag byte at offset 0 and a 32-bit pointer at offset 4, and vector-like
 * records, which hold begin, last and end words at offsets 4, 8 and 12. Another group gives access
 * to tree nodes through left, parent and right links at offsets 0, 4 and 8, plus per-type colour,
 * nil-flag and value offsets. Other helpers bridge to managed code: they keep strings and buffers
 * alive through GCHandles stored as ints, validate text against a target type, and save and
 * restore the active datasource around work.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;

internal unsafe partial class Module1
{
    /// <summary>
    /// Returns whatever cge yields for the field 12 bytes into the exception object; the offset is
    /// fixed, so it only works on objects laid out with that field there.
    /// </summary>
    internal static sbyte* LogicErrorWhat(std.logic_error* e) => cge((std.bs*)((byte*)e + 12));

    /// <summary>
    /// Orders identifiers by their DisplayLabel's CompareTo, which makes it usable as a Comparison
    /// delegate when sorting a list of repository identifiers by label.
    /// </summary>
    internal static int CompareByDisplayLabel(Bentley.ECSystem.Repository.RepositoryIdentifier x, Bentley.ECSystem.Repository.RepositoryIdentifier y) => x.DisplayLabel.CompareTo(y.DisplayLabel);

    /// <summary>
    /// An owner record has a flag byte at offset 0 and a pointer at offset 4. The pointer is
    /// released through dmsFree only when the flag is set and the pointer is non-zero, and the flag
    /// is then cleared. The pointer word is zeroed in every case, so a record that did not own its
    /// pointer just forgets it without freeing.
    /// </summary>
    internal static void FreeDmsOwnedPointer(Bentley.ProjectWise.DmsApi.Utils.em* e)
    {
        if (*(byte*)e != 0)
        {
            var ptr = (uint)((int*)e)[1];
            if (0u != ptr)
            {
                dmsFree((void*)ptr);
            }
            *(sbyte*)e = 0;
        }
        *(int*)((nint)e + 4) = 0;
    }

    /// <summary>
    /// Same flag-then-pointer release as the dmsFree variant, but a set flag with a non-zero
    /// pointer is passed to cgi instead; the record always ends up with a zero pointer.
    /// </summary>
    internal static void FreeOwnedPointer(Bentley.ProjectWise.Utils.ez* e)
    {
        if (*(byte*)e != 0)
        {
            var ptr = (uint)((int*)e)[1];
            if (0u != ptr)
            {
                cgi((void*)ptr);
            }
            *(sbyte*)e = 0;
        }
        *(int*)((nint)e + 4) = 0;
    }

    /// <summary>
    /// Identical release rule for another owner record type: dmsFree runs only for a set flag with
    /// a non-zero pointer, and the pointer word is zeroed afterwards.
    /// </summary>
    internal static void FreeDmsOwnedPointer(Bentley.ProjectWise.DmsApi.Utils.fa* e)
    {
        if (*(byte*)e != 0)
        {
            var ptr = (uint)((int*)e)[1];
            if (0u != ptr)
            {
                dmsFree((void*)ptr);
            }
            *(sbyte*)e = 0;
        }
        *(int*)((nint)e + 4) = 0;
    }

    /// <summary>
    /// Lexicographic byte order over the 16 raw bytes: the first differing byte decides, and equal
    /// GUIDs give false. For example, bytes 01 02 ... against 01 05 ... return true at the second
    /// byte. This is raw memory order, not the numeric order of the GUID's fields.
    /// </summary>
    internal static bool GuidLessThan(_GUID* obGuid1, _GUID* obGuid2)
    {
        var left = (byte*)obGuid1;
        var right = (byte*)obGuid2;
        for (uint remaining = 16u; remaining > 0u; remaining--, left++, right++)
        {
            if (*left != *right)
            {
                return *left < *right;
            }
        }
        return false;
    }

    /// <summary>
    /// Same release rule again: dmsFree runs only for an owned non-zero pointer, and the pointer
    /// slot is cleared whatever the flag held.
    /// </summary>
    internal static void FreeDmsOwnedPointer(Bentley.ProjectWise.DmsApi.Utils.fz* e)
    {
        if (*(byte*)e != 0)
        {
            var ptr = (uint)((int*)e)[1];
            if (0u != ptr)
            {
                dmsFree((void*)ptr);
            }
            *(sbyte*)e = 0;
        }
        *(int*)((nint)e + 4) = 0;
    }

    /// <summary>
    /// Releases any owned pointer through cgi first, then takes ownership of text by setting the
    /// flag to 1. The flag is set even when text is null, which is harmless on the next release
    /// because null pointers are skipped.
    /// </summary>
    internal static void ResetOwnedPointer(Bentley.ProjectWise.Utils.ce* e, char* text)
    {
        if (*(byte*)e != 0)
        {
            var ptr = (uint)((int*)e)[1];
            if (0u != ptr)
            {
                cgi((void*)ptr);
            }
            *(sbyte*)e = 0;
        }
        *(sbyte*)e = 1;
        *(int*)((nint)e + 4) = (int)text;
    }
    
    /// <summary>
    /// Frees the buffer whose start sits at offset 4, then zeroes the begin, last and end words at
    /// 4, 8 and 12 so the record reads as empty and a second call frees nothing.
    /// </summary>
    internal static void TidyVectorStorage(std.fn* e)
    {
        var ptr = (uint)((int*)e)[1];
        if (ptr != 0u)
        {
            delete((void*)ptr);
        }
        *(int*)((nint)e + 4) = 0;
        *(int*)((nint)e + 8) = 0;
        *(int*)((nint)e + 12) = 0;
    }

    internal static void TidyVectorStorage(std.fl* e)
    {
        var ptr = (uint)((int*)e)[1];
        if (ptr != 0u)
        {
            delete((void*)ptr);
        }
        *(int*)((nint)e + 4) = 0;
        *(int*)((nint)e + 8) = 0;
        *(int*)((nint)e + 12) = 0;
    }
    
    /// <summary>
    /// Copies the head-node pointer stored at offset 4 of the container into the caller's iterator
    /// and returns that same iterator for chaining.
    /// </summary>
    internal static std.fw.iterator* GetTreeHead(std.fw* e, std.fw.iterator* result)
    {
        *(int*)result = *(int*)((nint)e + 4);
        return result;
    }

    /// <summary>
    /// Two iterators are equal exactly when they hold the same node pointer; the nodes' values are
    /// never compared.
    /// </summary>
    internal static bool IteratorsEqual(std.fw.const_iterator* e, std.fw.const_iterator* _Right) => *(int*)e == *(int*)_Right;

    /// <summary>
    /// Writes _Count copies of *_Val as 4-byte words starting at _Ptr. A zero count writes nothing
    /// and returns _Ptr.
    /// </summary>
    internal static uint* FillElements(std.fm* e, uint* _Ptr, uint _Count, uint* _Val)
    {
        uint* result;
        uint num = _Count;
        result = _Ptr;
        if (0u < _Count)
        {
            do
            {
                *(int*)result = *(int*)_Val;
                num -= 1u;
                result = (uint*)((byte*)result + 4);
            }
            while (num > 0u);
        }
        // The result is one past the last written element; for example, _Count 3 returns _Ptr plus
        // 12 bytes.
        return (uint*)((byte*)_Ptr + _Count * 4u);
    }
    
    /// <summary>
    /// The element count is ignored; the block is released through delete by its start address
    /// only.
    /// </summary>
    internal static void Deallocate(std.gc* e, uint* _Ptr, uint unusedCount) => delete((void*)_Ptr);

    /// <summary>
    /// For this node type the nil flag sits at byte 29 and the colour at byte 28; a non-zero nil
    /// flag marks the sentinel that ends traversal.
    /// </summary>
    internal static sbyte* NodeIsNil(std.fb._Node* _Pnode) => (sbyte*)((byte*)_Pnode + 29);

    internal static std.fb._Node** NodeLeft(std.fb._Node* _Pnode) => (std.fb._Node**)((byte*)_Pnode + 0);

    internal static std.fb._Node** NodeRight(std.fb._Node* _Pnode) => (std.fb._Node**)((byte*)_Pnode + 8);

    /// <summary>
    /// Follows the head pointer at offset 4, then returns the address of the head's slot at offset
    /// 4, which is where the root link is kept; callers can read or overwrite the root through it.
    /// </summary>
    internal static std.fb._Node** TreeRoot(std.er* e) => (std.fb._Node**)(*(byte**)((byte*)e + 4) + 4);

    /// <summary>
    /// Keys of this ordering are GUIDs, compared with GuidLessThan, so two keys are equivalent only
    /// when all 16 bytes match.
    /// </summary>
    internal static bool KeyLess(std.et* e, _GUID* _Left, _GUID* _Right) => GuidLessThan(_Left, _Right);
    
    /// <summary>
    /// The stored int value begins at the fourth 32-bit word of the node, byte 12, just past the
    /// three link words.
    /// </summary>
    internal static int* NodeValue(std.gi._Node* _Pnode) => &((int*)_Pnode)[3];

    internal static bool KeyLess(std.fy* e, int* _Left, int* _Right) => *_Left < *_Right;

    internal static std.gi._Node* IteratorNode(std.fw.const_iterator* e) => *(std.gi._Node**)e;

    internal static void Deallocate(std.ge* e, byte* _Ptr, uint unusedCount) => delete((void*)_Ptr);

    internal static sbyte* NodeColor(std.fb._Node* _Pnode) => (sbyte*)((byte*)_Pnode + 28);

    internal static std.fb._Node** NodeParent(std.fb._Node* _Pnode) => (std.fb._Node**)((byte*)_Pnode + 4);

    internal static bool IteratorsDiffer(std.fr* e, std.fr* _Right) => *(int*)e != *(int*)_Right;
    
    internal static void Deallocate(std.gg* e, _CompactPropertyReference* _Ptr, uint unusedCount) => delete((void*)_Ptr);

    /// <summary>
    /// For this node type the colour byte is at 20 and the nil flag at 21, just after the 4-byte
    /// value at 12.
    /// </summary>
    internal static sbyte* NodeIsNil(std.gi._Node* _Pnode) => (sbyte*)((byte*)_Pnode + 21);

    internal static std.gi._Node** NodeLeft(std.gi._Node* _Pnode) => (std.gi._Node**)((byte*)_Pnode + 0);

    internal static std.gi._Node** NodeParent(std.gi._Node* _Pnode) => (std.gi._Node**)((byte*)_Pnode + 4);

    internal static std.gi._Node** NodeRight(std.gi._Node* _Pnode) => (std.gi._Node**)((byte*)_Pnode + 8);

    /// <summary>
    /// Returns the address of the head node's slot at offset 8, where the rightmost node is kept,
    /// letting callers reach the largest element without walking the tree.
    /// </summary>
    internal static std.gi._Node** TreeRightmost(std.fw* e) => (std.gi._Node**)(*(byte**)((byte*)e + 4) + 8);

    internal static int* KeyOf(std.gb* _Val) => (int*)_Val;

    internal static void Deallocate(std.gk* e, std.gi._Node* _Ptr, uint unusedCount) => delete((void*)_Ptr);
    
    /// <summary>
    /// Advances the iterator in place through ayy and returns the same pointer, so calls can be
    /// chained; stepping backward through ayx works the same way.
    /// </summary>
    internal static std.fw.const_iterator* IteratorNext(std.fw.const_iterator* e) { ayy(e); return e; }
    
    internal static std.fw.const_iterator* IteratorPrevious(std.fw.const_iterator* e) { ayx(e); return e; }
    
    internal static bool IteratorsDiffer(std.fu* e, std.fu* _Right) => *(int*)e != *(int*)_Right;

    /// <summary>
    /// Byte version of the fill: each of the _Count bytes from _Ptr gets *_Val, and the result is
    /// _Ptr plus _Count.
    /// </summary>
    internal static byte* FillElements(std.fn* e, byte* _Ptr, uint _Count, byte* _Val)
    {
        byte* result;
        uint num = _Count;
        result = _Ptr;
        if (0u < _Count)
        {
            do
            {
                *result = *_Val;
                num -= 1u;
                result = (byte*)((byte*)result + 1);
            }
            while (num > 0u);
        }
        return (byte*)((byte*)_Ptr + _Count);
    }
    
    internal static void Deallocate(std.fh* e, std.fb._Node* _Ptr, uint unusedCount) => delete((void*)_Ptr);

    internal static sbyte* NodeColor(std.gi._Node* _Pnode) => (sbyte*)((byte*)_Pnode + 20);

    internal static std.gi._Node** TreeRoot(std.fw* e) => (std.gi._Node**)(*(byte**)((byte*)e + 4) + 4);

    /// <summary>
    /// Frees a whole subtree. The loop stops at the first node whose nil flag at byte 21 is set, so
    /// sentinels are never deleted.
    /// </summary>
    internal static void EraseSubtree(std.fw* e, std.gi._Node* _Rootnode)
    {
        var ptr = _Rootnode;
        while (*(sbyte*)((byte*)ptr + 21) == 0)
		{
            // The subtree at offset 8 is erased recursively before the current node goes; the
            // subtree at offset 0 is handled by the loop instead, which limits recursion to one
            // side.
            EraseSubtree(e, *(std.gi._Node**)((byte*)ptr + 8));
            // The next node is read before delete, because the node's memory cannot be read once
            // it is released.
            ptr = *(std.gi._Node**)((byte*)ptr + 0);
            delete((void*)_Rootnode);
            _Rootnode = ptr;
        }
    }

    /// <summary>
    /// Forwards to azp with the container cast to its allocator type and returns azp's result.
    /// </summary>
    internal static uint* UninitializedCopy(std.fm* e, std.ft _First, std.ft _Last, uint* _Ptr) => azp(_First, _Last, _Ptr, (std.gc*)e);

    internal static uint* UninitializedCopy(std.fm* e, uint* _First, uint* _Last, uint* _Ptr)
	{
        // The byte distance shifted right by 2 gives the element count; for example, 12 bytes
        // gives 3 elements.
        uint num = (uint)(int)((byte*)_Last - (byte*)_First >> 2);
        int num2 = (int)num * 4;
        var ptr = (uint*)(num2 + (byte*)_Ptr);
        if (num > 0u)
		{
            // memmove_s is given the same size for destination capacity and count, and it allows
            // overlapping ranges.
            memmove_s((void*)_Ptr, (uint)num2, (void*)_First, (uint)num2);
        }
        return ptr;
    }

    /// <summary>
    /// Copies [_First, _Last) so that it ends at _Dest and returns the new start. For example, 2
    /// elements with _Dest at p+16 fill p+8 to p+16 and return p+8. memmove allows shifting within
    /// one buffer toward higher addresses.
    /// </summary>
    internal static uint* CopyBackward(uint* _First, uint* _Last, uint* _Dest)
	{
        var num = (int)((byte*)_Last - (byte*)_First >> 2);
        var num2 = num * 4;
        var ptr = (uint*)((byte*)_Dest - num2);
        if (num > 0)
		{
            memmove_s(ptr, (uint)num2, (void*)_First, (uint)num2);
        }
        return ptr;
    }

    /// <summary>
    /// Byte version of the copy: the length is the raw pointer difference, and the result is one
    /// past the last destination byte; an empty range returns _Ptr untouched.
    /// </summary>
    internal static byte* UninitializedCopy(std.fn* e, byte* _First, byte* _Last, byte* _Ptr)
	{
        var num = (uint)(int)((byte*)_Last - (byte*)_First);
        var ptr = (byte*)(num + (byte*)_Ptr);
        if (0u < num)
		{
            memmove_s((void*)_Ptr, (uint)num, (void*)_First, (uint)num);
        }
        return ptr;
    }

    internal static byte* CopyBackward(byte* _First, byte* _Last, byte* _Dest)
	{
        var num = (int)((byte*)_Last - (byte*)_First);
        var ptr = (byte*)((byte*)_Dest - num);
        if (num > 0)
		{
            memmove_s(ptr, (uint)num, (void*)_First, (uint)num);
        }
        return ptr;
    }
    
    /// <summary>
    /// Swapping a byte with itself is skipped, so identical addresses leave the value unchanged.
    /// </summary>
    internal static void SwapValues(sbyte* _Left, sbyte* _Right)
    {
        if (_Left != _Right)
        {
            var b = *_Left;
            *_Left = *_Right;
            *_Right = b;
        }
    }

    /// <summary>
    /// Reverses bytes in place by moving both ends inward. For "abc", _Last drops to 'c', then 'a'
    /// and 'c' swap, then both pointers meet at 'b' and the loop stops, giving "cba".
    /// </summary>
    internal static void ReverseRange(std.fn* e, byte* _First, byte* _Last)
    {
        while (_First != _Last)
        {
            _Last = (byte*)_Last - 1;
            // This check catches odd-length ranges, where the pointers meet on the middle byte,
            // and stops before they cross.
            if (_First == _Last)
            {
                break;
            }

            var b = *_First;
            *_First = *_Last;
            *_Last = b;
            _First = (byte*)_First + 1;
        }
    }

    /// <summary>
    /// Moving raw bytes is the same as copying them, so this does the same memmove_s as the copy
    /// and returns _Ptr plus the length.
    /// </summary>
    internal static byte* UninitializedMove(std.fn* e, byte* _First, byte* _Last, byte* _Ptr)
	{
        var num = (uint)(int)((byte*)_Last - (byte*)_First);
        var ptr = (byte*)(num + (byte*)_Ptr);
        if (num > 0u)
		{
            memmove_s((void*)_Ptr, (uint)num, (void*)_First, (uint)num);
        }
        return ptr;
    }
    
    internal static void delete(void* p0, void* p1) {}

    /// <summary>
    /// Compares all 16 bytes and returns 1 when they match and 0 at the first difference, as an int
    /// rather than a bool.
    /// </summary>
    internal static int IsEqualGUID(_GUID* rguid1, _GUID* rguid2)
    {
        var left = (byte*)rguid1;
        var right = (byte*)rguid2;
        for (uint index = 0u; index < 16u; index++)
        {
            if (left[index] != right[index])
            {
                return 0;
            }
        }
        return 1;
    }

    /// <summary>
    /// Checks whether the text can stand for a value of the given type. It returns false for a null
    /// type or a failed numeric parse. Numbers are parsed with the given culture, so "1,5" passes
    /// as a double under a culture that uses the comma as its decimal separator. Numeric text is
    /// never changed.
    /// </summary>
    internal static bool TryValidateValue(Type type, ref string value, CultureInfo cultureInfo)
    {
        if (null == type)
        {
            return false;
        }
        else if (typeof(int) == type)
        {
            int intValue;
            return int.TryParse(value, NumberStyles.Integer, cultureInfo, out intValue);
        }
        else if (typeof(long) == type)
        {
            long longValue;
            return long.TryParse(value, NumberStyles.Integer, cultureInfo, out longValue);
        }
        else if (typeof(float) == type)
        {
            float floatValue;
            return float.TryParse(value, NumberStyles.Float, cultureInfo, out floatValue);
        }
        else if (typeof(double) == type)
        {
            double doubleValue;
            return double.TryParse(value, NumberStyles.Float, cultureInfo, out doubleValue);
        }
        else if (typeof(bool) == type)
        {
            bool boolValue;
            // bool.TryParse accepts only "True" or "False" in any case. Other text is instead
            // rewritten to "True" or "False", for example "1" or "yes" to "True" and "0", null or
            // "" to "False". Bool input therefore always passes.
            if (!bool.TryParse(value, out boolValue))
            {
                boolValue = !string.IsNullOrEmpty(value) && "0" != value;
                value = boolValue.ToString();
            }
            return true;
        }
        else
        {
            // Types other than the four numerics and bool are accepted as they are, without any
            // check.
            return true;
        }
    }

    internal static void Destroy(std.fo* e) => bal((std.gr*)e);

    internal static std.gr.iterator* GetTreeHead(std.gr* e, std.gr.iterator* result)
    {
        *(int*)result = *(int*)((nint)e + 4);
        return result;
    }

    /// <summary>
    /// Frees the buffer at offset 4 and clears all three words, so the record is reset to empty.
    /// </summary>
    internal static void TidyVectorStorage(std.gu* e)
    {
        var ptr = (uint)((int*)e)[1];
        if (ptr != 0u)
        {
            delete((void*)ptr);
        }
        *(int*)((nint)e + 4) = 0;
        *(int*)((nint)e + 8) = 0;
        *(int*)((nint)e + 12) = 0;
    }
    
    /// <summary>
    /// For this node type the colour byte is at 16 and the nil flag at 17, directly after the three
    /// link words and one 4-byte value.
    /// </summary>
    internal static sbyte* NodeIsNil(std.gx._Node* _Pnode) => (sbyte*)&((byte*)_Pnode)[17];

    internal static std.gx._Node** NodeLeft(std.gx._Node* _Pnode) => (std.gx._Node**)((byte*)_Pnode + 0);

    internal static std.gx._Node** NodeRight(std.gx._Node* _Pnode) => (std.gx._Node**)((byte*)_Pnode + 8);

    internal static std.gx._Node** TreeRoot(std.gr* e) => (std.gx._Node**)(*(byte**)((byte*)e + 4) + 4);

    /// <summary>
    /// Releases the buffer at offset 4 the same way the tidy helper does and leaves begin, last and
    /// end at zero.
    /// </summary>
    internal static void ReleaseVectorStorage(std.gu* e)
    {
        var ptr = (uint)((int*)e)[1];
        if (ptr != 0u)
        {
            delete((void*)ptr);
        }
        *(int*)((nint)e + 4) = 0;
        *(int*)((nint)e + 8) = 0;
        *(int*)((nint)e + 12) = 0;
    }
    
    internal static sbyte* NodeColor(std.gx._Node* _Pnode) => (sbyte*)((byte*)_Pnode + 16);

    internal static std.gx._Node** NodeParent(std.gx._Node* _Pnode) => (std.gx._Node**)((byte*)_Pnode + 4);

    internal static void Deallocate(std.he* e, std.gx._Node* _Ptr, uint unusedCount) => delete((void*)_Ptr);

    /// <summary>
    /// The three words are zeroed first so that a zero capacity leaves a valid empty record and
    /// returns false.
    /// </summary>
    internal static bool AllocateStorage(std.gu* e, uint _Capacity)
    {
        *(int*)((nint)e + 4) = 0;
        *(int*)((nint)e + 8) = 0;
        *(int*)((nint)e + 12) = 0;
        bool result;
        if (_Capacity == 0u)
        {
            result = false;
        }
        else
        {
            // Capacities above 214748364 go through bbd before any allocation is tried.
            if (214748364u < _Capacity)
            {
                bbd();
            }
            var ptr = bbe((std.gv*)e, _Capacity);
            *(_DMSAUDTOBJECT**)((nint)e + 4) = ptr;
            *(_DMSAUDTOBJECT**)((nint)e + 8) = ptr;
            *(_DMSAUDTOBJECT**)((nint)e + 12) = (_DMSAUDTOBJECT*)((int)_Capacity * 20 + (byte*)ptr);
            result = true;
        }
        return result;
    }
    
    internal static void Deallocate(std.gv* e, _DMSAUDTOBJECT* _Ptr, uint unusedCount) => delete((void*)_Ptr);
    
    internal static bool IteratorsDiffer(std.gr.const_iterator* e, std.gr.const_iterator* _Right) => *(int*)e != *(int*)_Right;
    
    /// <summary>
    /// Erases this tree's subtree the same way as the other variant, recursing through offset 8,
    /// looping through offset 0 and stopping at a node whose byte 17 is set.
    /// </summary>
    internal static void EraseSubtree(std.gr* e, std.gx._Node* _Rootnode)
    {
        var ptr = _Rootnode;
        while (*(sbyte*)&((byte*)ptr)[17] == 0)
        {
            EraseSubtree(e, *(std.gx._Node**)((byte*)ptr + 8));
            ptr = *(std.gx._Node**)((byte*)ptr + 0);
            delete((void*)_Rootnode);
            _Rootnode = ptr;
        }
    }

    /// <summary>
    /// Releases an owned non-zero pointer through cgi, clears the flag, and always zeroes the
    /// pointer slot.
    /// </summary>
    internal static void FreeOwnedPointer(Bentley.ProjectWise.Utils.bx* e)
    {
        if (*(byte*)e != 0)
        {
            var ptr = (uint)((int*)e)[1];
            if (0u != ptr)
            {
                cgi((void*)ptr);
            }
            *(sbyte*)e = 0;
        }
        *(int*)((nint)e + 4) = 0;
    }

    /// <summary>
    /// Marks ownership only for a non-null text, so a record built from null carries flag 0 and its
    /// release will not call cgi.
    /// </summary>
    internal static Bentley.ProjectWise.Utils.bx* InitOwnedPointer(Bentley.ProjectWise.Utils.bx* e, char* text)
    {
        int num;
        if (null == text)
        {
            num = 0;
        }
        else
        {
            num = 1;
        }
        int num2 = num;
        *(sbyte*)e = (sbyte)num2;
        *(int*)((nint)e + 4) = (int)text;
        return e;
    }
    
    internal static void Destroy(std.go* e) => bbz((std.hf*)e);

    internal static std.hf.iterator* GetTreeHead(std.hf* e, std.hf.iterator* result)
    {
        *(int*)result = *(int*)((nint)e + 4);
        return result;
    }

    internal static std.hg.iterator* GetTreeHead(std.hg* e, std.hg.iterator* result)
    {
        *(int*)result = *(int*)((nint)e + 4);
        return result;
    }
    
    /// <summary>
    /// The GUID value starts at byte 12 and takes 16 bytes, which puts the colour byte at 32 and
    /// the nil flag at 33.
    /// </summary>
    internal static _GUID* NodeValue(std.hj._Node* _Pnode) => (_GUID*)&((byte*)_Pnode)[12];

    internal static int* NodeValue(std.hk._Node* _Pnode) => &((int*)_Pnode)[3];
    
    internal static bool IteratorsEqual(std.hf.const_iterator* e, std.hf.const_iterator* _Right) => *(int*)e == *(int*)_Right;

    internal static std.hj._Node* IteratorNode(std.hf.const_iterator* e) => *(std.hj._Node**)e;

    internal static bool IteratorsEqual(std.hg.const_iterator* e, std.hg.const_iterator* _Right) => *(int*)e == *(int*)_Right;

    internal static std.hk._Node* IteratorNode(std.hg.const_iterator* e) => *(std.hk._Node**)e;

    /// <summary>
    /// A non-zero byte 33 marks the sentinel for this GUID-keyed node type.
    /// </summary>
    internal static sbyte* NodeIsNil(std.hj._Node* _Pnode) => (sbyte*)((byte*)_Pnode + 33);

    internal static std.hj._Node** NodeLeft(std.hj._Node* _Pnode) => (std.hj._Node**)((byte*)_Pnode + 0);

    internal static std.hj._Node** NodeParent(std.hj._Node* _Pnode) => (std.hj._Node**)((byte*)_Pnode + 4);

    internal static std.hj._Node** NodeRight(std.hj._Node* _Pnode) => (std.hj._Node**)((byte*)_Pnode + 8);
    
    internal static std.hj._Node** TreeRightmost(std.hf* e) => (std.hj._Node**)(*(byte**)((byte*)e + 4) + 8);
    
    internal static _GUID* KeyOf(std.hh* _Val) => (_GUID*)_Val;
    
    internal static void Deallocate(std.hm* e, std.hj._Node* _Ptr, uint unusedCount) => delete((void*)_Ptr);

    /// <summary>
    /// This int-keyed node type uses the same colour and nil offsets, 32 and 33, as the GUID-keyed
    /// one.
    /// </summary>
    internal static sbyte* NodeIsNil(std.hk._Node* _Pnode) => (sbyte*)((byte*)_Pnode + 33);

    internal static std.hk._Node** NodeLeft(std.hk._Node* _Pnode) => (std.hk._Node**)((byte*)_Pnode + 0);

    internal static std.hk._Node** NodeParent(std.hk._Node* _Pnode) => (std.hk._Node**)((byte*)_Pnode + 4);

    internal static std.hk._Node** NodeRight(std.hk._Node* _Pnode) => (std.hk._Node**)((byte*)_Pnode + 8);

    internal static std.hk._Node** TreeRightmost(std.hg* e) => (std.hk._Node**)(*(byte**)((byte*)e + 4) + 8);

    internal static int* KeyOf(std.hi* _Val) => (int*)_Val;

    internal static void Deallocate(std.ho* e, std.hk._Node* _Ptr, uint unusedCount) => delete((void*)_Ptr);

    internal static std.hf.const_iterator* IteratorNext(std.hf.const_iterator* e) { bds(e); return e; }

    internal static std.hf.const_iterator* IteratorPrevious(std.hf.const_iterator* e) { bdr(e); return e; }

    internal static std.hg.const_iterator* IteratorNext(std.hg.const_iterator* e) { bdu(e); return e; }

    internal static std.hg.const_iterator* IteratorPrevious(std.hg.const_iterator* e) { bdt(e); return e; }

    internal static sbyte* NodeColor(std.hj._Node* _Pnode) => (sbyte*)((byte*)_Pnode + 32);

    internal static std.hj._Node** TreeRoot(std.hf* e) => (std.hj._Node**)(*(byte**)((byte*)e + 4) + 4);

    internal static sbyte* NodeColor(std.hk._Node* _Pnode) => (sbyte*)((byte*)_Pnode + 32);

    internal static std.hk._Node** TreeRoot(std.hg* e) => (std.hk._Node**)(*(byte**)((byte*)e + 4) + 4);
    
    /// <summary>
    /// Recursively frees every real node below _Rootnode in a tree whose nil flag sits at byte 33,
    /// reading each node's offset 0 link before deleting it.
    /// </summary>
    internal static void EraseSubtree(std.hf* e, std.hj._Node* _Rootnode)
    {
        var ptr = _Rootnode;
        while (*(sbyte*)((byte*)ptr + 33) == 0)
        {
            EraseSubtree(e, *(std.hj._Node**)((byte*)ptr + 8));
            ptr = *(std.hj._Node**)((byte*)ptr + 0);
            delete((void*)_Rootnode);
            _Rootnode = ptr;
        }
    }

    internal static void EraseSubtree(std.hg* e, std.hk._Node* _Rootnode)
    {
        var ptr = _Rootnode;
        while (*(sbyte*)((byte*)ptr + 33) == 0)
        {
            EraseSubtree(e, *(std.hk._Node**)((byte*)ptr + 8));
            ptr = *(std.hk._Node**)((byte*)ptr + 0);
            delete((void*)_Rootnode);
            _Rootnode = ptr;
        }
    }

    /// <summary>
    /// A non-zero byte at offset 4 makes this return null straight away. Otherwise the string held
    /// by the GCHandle at offset 8 is converted once to unmanaged UTF-16, and the pointer is cached
    /// at offset 16 so later calls reuse it. This method never frees that buffer.
    /// </summary>
    internal static char* ToWideString(DMSServerExtension.ScopedString* e)
    {
        if (*(byte*)&((int*)e)[1] != 0)
        {
            return null;
        }
        // A zero cache word means no conversion has happened yet, so the first call pays for the
        // allocation and copy.
        if (0 == *(int*)((byte*)e + 16))
        {
            var intPtr = new IntPtr(*(int*)((byte*)e + 8));
            var gchandle = (GCHandle)intPtr;
            IntPtr intPtr2;
            intPtr2 = Marshal.StringToHGlobalUni((string)gchandle.Target);
            *(int*)((byte*)e + 16) = (int)intPtr2.ToPointer();
        }
        return *(char**)((byte*)e + 16);
    }

    internal static void FreeOwnedPointer(Bentley.ProjectWise.Utils.hq* e)
    {
        if (*(byte*)e != 0)
        {
            var ptr = (uint)((int*)e)[1];
            if (0u != ptr)
            {
                cgi((void*)ptr);
            }
            *(sbyte*)e = 0;
        }
        *(int*)((nint)e + 4) = 0;
    }

    /// <summary>
    /// Allocates a normal GCHandle with no target and stores it as an int in the slot; this must
    /// run before the target is set or read.
    /// </summary>
    [DebuggerStepThrough]
    internal static hr* InitHandle(hr* e)
    {
        var intPtr = (IntPtr)GCHandle.Alloc(null);
        *(int*)e = (int)intPtr.ToPointer();
        return e;
    }

    /// <summary>
    /// Frees the handle and zeroes the slot. The slot must not be read again until it is
    /// re-initialised, because converting a zero IntPtr back to a GCHandle throws.
    /// </summary>
    [DebuggerStepThrough]
    internal static void FreeHandle(hr* e)
    {
        var intPtr = new IntPtr(*(int*)e);
        GCHandle gchandle = (GCHandle)intPtr;
        gchandle.Free();
        *(int*)e = 0;
    }

    /// <summary>
    /// Replaces the handle's target with t and keeps it reachable for the garbage collector until
    /// the handle is freed.
    /// </summary>
    [DebuggerStepThrough]
    internal static hr* SetHandleTarget(hr* e, string t)
    {
        var intPtr = new IntPtr(*(int*)e);
        GCHandle gchandle = (GCHandle)intPtr;
        gchandle.Target = t;
        return e;
    }

    /// <summary>
    /// Casts the target back to string; an unset target yields null, and a non-string target throws
    /// InvalidCastException.
    /// </summary>
    internal static string GetHandleTarget(hr* e)
    {
        var intPtr = new IntPtr(*(int*)e);
        var gchandle = (GCHandle)intPtr;
        return (string)gchandle.Target;
    }
    
    /// <summary>
    /// Same ownership rule as the other owner records, but an owned non-zero pointer is released
    /// with free.
    /// </summary>
    internal static void FreeHeapOwnedPointer(Bentley.ProjectWise.Utils.hu* e)
    {
        if (*(byte*)e != 0)
        {
            var ptr = (uint)((int*)e)[1];
            if (0u != ptr)
            {
                free((void*)ptr);
            }
            *(sbyte*)e = 0;
        }
        *(int*)((nint)e + 4) = 0;
    }
    
    internal static void Destroy(std.eo* e) => bey((std.er*)e);

    /// <summary>
    /// Adapts the native find-document callback signature. The handle argument is ignored, and
    /// userData is treated as a FindDocsContext pointer that goes to beu along with the reason and
    /// result, so the caller must pass that context.
    /// </summary>
    internal static int FindDocCallback(ulong* unusedHandle, uint dwReason, _FINDDOC_RESULT* result, void* userData) => beu((DMSServerExtension.FindDocsContext*)userData, dwReason, result);
    
    /// <summary>
    /// Frees the GCHandle stored in this slot and zeroes it; converting a zero slot back to a
    /// GCHandle afterwards throws.
    /// </summary>
    [DebuggerStepThrough]
    internal static void FreeHandle(ey* e)
    {
        var intPtr = new IntPtr(*(int*)e);
        GCHandle gchandle = (GCHandle)intPtr;
        gchandle.Free();
        *(int*)e = 0;
    }

    /// <summary>
    /// Recovers the managed find-document buffer from the GCHandle in the slot; the cast throws if
    /// the target is another type.
    /// </summary>
    internal static DMSServerExtension.DmsFindDocBuffer GetHandleTarget(ey* e)
    {
        var intPtr = new IntPtr(*(int*)e);
        var gchandle = (GCHandle)intPtr;
        return (DMSServerExtension.DmsFindDocBuffer)gchandle.Target;
    }

    /// <summary>
    /// Frees every non-sentinel node of this tree type, whose nil flag is at byte 29, by recursing
    /// through offset 8 and looping through offset 0.
    /// </summary>
    internal static void EraseSubtree(std.er* e, std.fb._Node* _Rootnode)
    {
        var ptr = _Rootnode;
        while (*(sbyte*)((byte*)ptr + 29) == 0)
        {
            EraseSubtree(e, *(std.fb._Node**)((byte*)ptr + 8));
            ptr = *(std.fb._Node**)((byte*)ptr + 0);
            delete((void*)_Rootnode);
            _Rootnode = ptr;
        }
    }
    
    /// <summary>
    /// Does nothing unless the ready flag at offset 4 was set by CaptureActiveDatasource, so
    /// Capture must run first.
    /// </summary>
    internal static void RestoreActiveDatasource(Bentley.ProjectWise.AAApi.Utils.CDatasourceContextRestorer* e)
    {
        if (*(byte*)((int*)e + 1) != 0)
        {
            var num = (uint)((int*)e)[0];
            // Reactivation is skipped when the saved handle is still active, which avoids a
            // needless activation call.
            if (aaApi_GetActiveDatasource() != (int)num)
            {
                aaApi_ActivateDatasourceByHandle(num);
            }
        }
    }

    /// <summary>
    /// Saves the current active datasource handle at offset 0 and sets the ready flag, so a later
    /// restore can switch back to it.
    /// </summary>
    internal static Bentley.ProjectWise.AAApi.Utils.CDatasourceContextRestorer* CaptureActiveDatasource(Bentley.ProjectWise.AAApi.Utils.CDatasourceContextRestorer* e)
    {
        *(int*)e = aaApi_GetActiveDatasource();
        *(sbyte*)((byte*)e + 4) = 1;
        return e;
    }
    
    internal static void Destroy(std.hz* e) => bfx((std.hw*)e);

    /// <summary>
    /// Element count of 4-byte ints: (last - begin) shifted right by 2; for example, begin 0x1000
    /// and last 0x100C give 3.
    /// </summary>
    internal static uint VectorSize(std.cg* e) => (uint)(*(int*)((byte*)e + 8) - *(int*)((byte*)e + 4) >> 2);

    /// <summary>
    /// No bounds check is made; _Pos must be below VectorSize, or the address falls outside the
    /// stored elements.
    /// </summary>
    internal static int* VectorElementAt(std.cg* e, uint _Pos) => (int*)(*(byte**)((byte*)e + 4) + _Pos * 4u);

    internal static std.hw.iterator* GetTreeHead(std.hw* e, std.hw.iterator* result)
    {
        *(int*)result = *(int*)((nint)e + 4);
        return result;
    }

    /// <summary>
    /// Int-valued nodes of this type keep the value at byte 12, the colour at 24 and the nil flag
    /// at 25.
    /// </summary>
    internal static sbyte* NodeIsNil(std.ic._Node* _Pnode) => (sbyte*)&((byte*)_Pnode)[25];

    internal static int* NodeValue(std.ic._Node* _Pnode) => &((int*)_Pnode)[3];

    internal static std.ic._Node** NodeRight(std.ic._Node* _Pnode) => (std.ic._Node**)((byte*)_Pnode + 8);

    internal static std.ic._Node** TreeRightmost(std.hw* e) => (std.ic._Node**)(*(byte**)((byte*)e + 4) + 8);

    internal static int* KeyOf(std.ib* _Val) => (int*)_Val;

    internal static std.hw.const_iterator* IteratorNext(std.hw.const_iterator* e) { bgo(e); return e; }

    internal static std.hw.const_iterator* IteratorPrevious(std.hw.const_iterator* e) { bgn(e); return e; }

    internal static bool IteratorsEqual(std.hw.const_iterator* e, std.hw.const_iterator* _Right) => *(int*)e == *(int*)_Right;

    internal static std.ic._Node* IteratorNode(std.hw.const_iterator* e) => *(std.ic._Node**)e;

    /// <summary>
    /// Fills _Count ints with *_Val and returns _Ptr plus _Count elements; a zero count writes
    /// nothing.
    /// </summary>
    internal static int* FillElements(std.cg* e, int* _Ptr, uint _Count, int* _Val)
    {
        int* result;
        uint num = _Count;
        result = _Ptr;
        if (0u < _Count)
        {
            do
            {
                *(int*)result = *_Val;
                num -= 1u;
                result = (int*)((byte*)result + 4);
            }
            while (num > 0u);
        }
        return (int*)((byte*)_Ptr + _Count * 4u);
    }

    internal static sbyte* NodeColor(std.ic._Node* _Pnode) => (sbyte*)((byte*)_Pnode + 24);

    internal static std.ic._Node** NodeLeft(std.ic._Node* _Pnode) => (std.ic._Node**)((byte*)_Pnode + 0);

    internal static std.ic._Node** NodeParent(std.ic._Node* _Pnode) => (std.ic._Node**)((byte*)_Pnode + 4);

    /// <summary>
    /// Returns the address of the head node's offset 4 slot, where this tree keeps its root link.
    /// </summary>
    internal static std.ic._Node** TreeRoot(std.hw* e) => (std.ic._Node**)(*(byte**)((byte*)e + 4) + 4);
}
