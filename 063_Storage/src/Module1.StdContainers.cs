/*
 * Provides native-memory helpers for containers that are laid out as raw bytes: sized allocators,
 * vector growth and in-place push-back, and setup and teardown of node-based trees whose head node
 * links to itself. The vectors shown keep their start address at offset 0 and end-of-storage at
 * +8, and the push-back helpers treat +4 as the next free slot. The trees keep a head-node pointer
 * at offset 0 and an element count at +4. A node with a nonzero byte 13 is the head, and ClearTree
 * and EraseTree stop when they reach it. Text blocks hold a count at +16 and a value at +20 that
 * decides whether characters sit inline or behind a pointer at offset 0. Smaller wrappers free
 * FindDocuments result buffers with aaApi_Free and route property lookups by table number.
 */
using System.Runtime.InteropServices;

internal partial class Module1
{
    internal static unsafe void* AllocateAligned(uint _Bytes)
    {
        // The extra 35 bytes are 31 bytes of slack for rounding up to a multiple of 32 plus 4
        // bytes for the stored address. If the addition wraps past the uint range, num ends up at
        // or below _Bytes and cts is called.
        uint num = _Bytes + 35u;
        if (num <= _Bytes) Module1.cts();

        void* block = @new(num);

        if (block != null)
        {
            // Adding 35 and clearing the low five bits gives a multiple of 32 between 4 and 35
            // bytes past block, so the saved address and all _Bytes requested fit inside the num
            // bytes. Example: block 0x1004 gives 0x1027 & ~31 = 0x1020, and the raw address is
            // written at 0x101C.
            void* result = (void*)((uint)block + 35u & 4294967264u);
            *(int*)((byte*)result - 4) = (int)block;
            return result;
        }

        // Reached only when @new returned null; null is returned after the call.
        Module1._invalid_parameter_noinfo_noreturn();
        return null;
    }

    internal static unsafe char* AllocateChars(std.di* allocator, uint _Count)
    {
        if (_Count > 2147483647u) Module1.cts();
        uint num = _Count * 2u;
        void* result;
        if (num < 4096u)
        {
            if (num != 0u) result = @new(num);
            else result = null;
        }
        else result = Module1.AllocateAligned(num);
        return (char*)result;
    }

    internal static unsafe void DestroyBase(std.db* container)
    {
        Module1.ctc((std.dc*)container);
    }

    internal static unsafe void DestroyAutoRelease(AutoRelease* autoRelease)
    {
        Module1.ctc((std.dc*)autoRelease);
    }

    /// <summary>
    /// Sets only the int at offset 36 to zero and hands back the same pointer so the call can be
    /// chained.
    /// </summary>
    internal static unsafe AutoRelease* InitializeAutoRelease(AutoRelease* autoRelease)
    {
        *(int*)((byte*)autoRelease + 36) = 0;
        return autoRelease;
    }

    /// <summary>
    /// The destination size passed to mbstowcs_s is fixed at 1024 wide characters whatever
    /// _MaxCount is, so _Dest must have room for 1024 chars. The CRT error code is returned, zero
    /// on success.
    /// </summary>
    internal static unsafe int ConvertToWide(uint* _PtNumOfCharConverted, a.dt* _Dest, sbyte* _Source, uint _MaxCount)
    {
        return Module1.mbstowcs_s(_PtNumOfCharConverted, (char*)_Dest, 1024u, _Source, _MaxCount);
    }

    /// <summary>
    /// Puts the block into its empty state: count at +16 is zero, the value at +20 is 7, which is
    /// below 8 so Assign and AreEqual read the characters inline, and the first inline character is
    /// a zero terminator.
    /// </summary>
    internal static unsafe void InitializeEmpty(std.AssignableBlock* text)
    {
        *(int*)((byte*)text + 16) = 0;
        *(int*)((byte*)text + 20) = 7;
        *(short*)text = 0;
    }

    internal static unsafe void DestroyContainer(std.dc* container)
    {
        Module1.ctc(container);
    }

    /// <summary>
    /// Returns a fixed value; the text argument is not read.
    /// </summary>
    internal static unsafe uint GetMaxSize(std.AssignableBlock* text)
    {
        return 2147483646u;
    }

    /// <summary>
    /// Scans _Ptr up to its first zero character and passes the length without the terminator to
    /// djn. Example: "abc" gives 3. For "" the guard skips the loop and the length is 0.
    /// </summary>
    internal static unsafe std.AssignableBlock* AssignChars(std.AssignableBlock* text, char* _Ptr)
    {
        char* ptr = _Ptr;
        if (*(ptr) != 0) do ptr++; while ((*ptr) != 0);

        return djn(text, _Ptr, (uint)(ptr - _Ptr));
    }

    /// <summary>
    /// Copies _Right's characters into text through ctv. The identity check skips the copy when
    /// both pointers are the same block.
    /// </summary>
    internal static unsafe std.AssignableBlock* Assign(std.AssignableBlock* text, std.AssignableBlock* _Right)
    {
        if (text != _Right)
        {
            char* ptr = (char*)_Right;
            bool flag;
            // When the value at +20 is 8 or more, the characters live in a separate buffer whose
            // address is stored at offset 0; below 8 they are stored inline starting at offset 0.
            if (8u > *(uint*)((byte*)_Right + 20)) flag = false;
            else flag = true;
            if (flag) ptr = (char*)*(int*)_Right;
            // The count at +16 tells ctv how many characters to take from ptr.
            Module1.ctv(text, ptr, *(uint*)((byte*)_Right + 16));
        }

        return text;
    }

    internal static unsafe void DestroyValue(std.dj* value)
    {
    }

    internal static unsafe void DestroyValue(std.dh._Bxty* value)
    {
    }

    /// <summary>
    /// Each DestroyTree overload passes the same tree address, retyped twice, to the routine for
    /// that tree type.
    /// </summary>
    internal static unsafe void DestroyTree(std.ey* tree)
    {
        czm((std.hk*)tree, (std.im*)tree);
    }

    internal static unsafe void DestroyTree(std.ew* tree)
    {
        czq((std.ho*)tree, (std.ip*)tree);
    }

    internal static unsafe void DestroyTree(std.ex* tree)
    {
        czo((std.hm*)tree, (std.io*)tree);
    }

    internal static unsafe void DestroyTree(std.ez* tree)
    {
        czk((std.hi*)tree, (std.il*)tree);
    }

    /// <summary>
    /// Chooses the lookup by table: -3 calls cuz and ignores useDescription, -2 calls cvd, -1 calls
    /// cvc, and any other value calls cum, which receives neither columnID nor useDescription. The
    /// routine fills propertyInfo, which is returned in every case so the call can be chained.
    /// </summary>
    internal static unsafe DocumentPropertyCollector.PropertyInfo* GetPropertyInfo(
        DocumentPropertyCollector* collector,
        DocumentPropertyCollector.PropertyInfo* propertyInfo,
        int table,
        int columnID,
        [MarshalAs(UnmanagedType.U1)] bool useDescription)
    {
        switch (table)
        {
            case -3:
                // Only this case converts columnID to unsigned, so a column id of -1 arrives at
                // cuz as 4294967295.
                Module1.cuz(
                    collector,
                    propertyInfo,
                    (uint)columnID);
                return propertyInfo;
            case -2:
                Module1.cvd(
                    collector,
                    propertyInfo,
                    columnID,
                    useDescription);
                return propertyInfo;
            case -1:
                Module1.cvc(
                    collector,
                    propertyInfo,
                    columnID,
                    useDescription);
                return propertyInfo;
            default:
                Module1.cum(collector, propertyInfo);
                return propertyInfo;
        }
    }

    internal static unsafe void DestroyTree(std.fg* tree)
    {
        czd((std.hc*)tree, (std.ie*)tree);
    }

    internal static unsafe void DestroyTree(std.fh* tree)
    {
        cza((std.ha*)tree, (std.ib*)tree);
    }

    internal static unsafe void DestroyTree(DocumentPropertyCollector.NameToIdMap* tree)
    {
        czg((std.he*)tree, (std.ij*)tree);
    }

    internal static unsafe void DestroyTree(std.fn* tree)
    {
        cyx((std.hy*)tree, (std.hz*)tree);
    }

    internal static unsafe void DestroyTree(std.fq* tree)
    {
        czw((std.iw*)tree, (std.ix*)tree);
    }

    /// <summary>
    /// Copies the text portion through eek first, then the byte at offset 24 and the int at offset
    /// 28, and returns target for chaining.
    /// </summary>
    internal static unsafe ColumnValue* AssignColumnValue(ColumnValue* target, ColumnValue* source)
    {
        eek((std.AssignableBlock*)target, (std.AssignableBlock*)source);
        *((byte*)target + 24) = *((byte*)source + 24);
        *(int*)((byte*)target + 28) = *(int*)((byte*)source + 28);
        return target;
    }

    /// <summary>
    /// Byte 0 says whether the header owns the buffer at offset 4. The buffer is freed only when
    /// that flag is set and the address is nonzero. The address field is zeroed in every case, so a
    /// second call finds the flag clear and frees nothing.
    /// </summary>
    internal static unsafe void Release(aac.FindDocumentsHeader* header)
    {
        if ((*(bool*)header))
        {
            uint num = *(uint*)((byte*)header + 4L);
            if (0u != num)
            {
                Module1.aaApi_Free((void*)num);
            }

            *(sbyte*)header = 0;
        }

        *(int*)((byte*)header + 4) = 0;
    }

    /// <summary>
    /// Releases any buffer the results object owns, then zeroes the address field, sets the
    /// ownership flag and returns the field's address for the caller to fill. Because the flag is
    /// already set, a later Release frees whatever was written there; if nothing was written, the
    /// field stays zero and Release skips the free.
    /// </summary>
    internal static unsafe _FINDDOC_RESULTS** ResetAndGetAddress(aac.fz* results)
    {
        if ((*(bool*)results))
        {
            uint num = *(uint*)((byte*)results + 4L);
            if (0u != num)
            {
                Module1.aaApi_Free((void*)num);
            }

            *(sbyte*)results = 0;
        }

        // The buffer address field follows the one-byte flag at offset 4.
        aac.fz* result = (aac.fz*)((byte*)results + 4);
        *(int*)result = 0;
        *(sbyte*)results = 1;
        return (_FINDDOC_RESULTS**)result;
    }

    /// <summary>
    /// Same release steps as the header overload: free only if owned and nonzero, clear the flag,
    /// always zero the address.
    /// </summary>
    internal static unsafe void Release(aac.fz* results)
    {
        if ((*(bool*)results))
        {
            uint num = *(uint*)((byte*)results + 4L);
            if (0u != num)
            {
                Module1.aaApi_Free((void*)num);
            }

            *(sbyte*)results = 0;
        }

        *(int*)((byte*)results + 4) = 0;
    }

    internal static unsafe void DestroyVector(std.fv* vector)
    {
        cxx(vector);
    }

    /// <summary>
    /// Capacity in 16-byte elements is (end-of-storage at +8 minus start at 0) shifted right by 4.
    /// Example: 0x2000 − 0x1000 = 4096 bytes gives 256, so Reserve(200) does nothing and
    /// Reserve(300) reaches cxf. Requests above 268435455 call cxd first.
    /// </summary>
    internal static unsafe void Reserve(std.NativeVector* vector, uint _Newcapacity)
    {
        if (_Newcapacity > (uint)(*(int*)((byte*)vector + 8) - *(int*)vector >> 4))
        {
            if (_Newcapacity > 268435455u) cxd();
            cxf(vector, _Newcapacity);
        }
    }

    internal static unsafe void DestroyVector(std.fu* vector)
    {
        cxb(vector);
    }

    internal static unsafe void DestroyVector(std.NativeVector* vector)
    {
        cxe(vector);
    }

    /// <summary>
    /// When the next free slot at +4 differs from end-of-storage at +8, cuf constructs a copy of
    /// _Val in place and the slot advances one 32-byte element. When they are equal the vector is
    /// full, and cyu receives the current end position and the value.
    /// </summary>
    internal static unsafe void PushBack(std.fr* vector, ColumnValue* _Val)
    {
        ColumnValue** ptr = (ColumnValue**)((byte*)vector + 4);
        uint val = *(uint*)ptr;
        if (val != *(uint*)((byte*)vector + 8))
        {
            ColumnValue** ptr2 = ptr;
            cuf((ColumnValue*)*(int*)ptr2, _Val);
            *(int*)ptr2 = *(int*)ptr2 + 32;
            return;
        }

        cyu(vector, (ColumnValue*)val, _Val);
    }

    internal static unsafe void DestroyVector(std.fl* vector)
    {
        cxj(vector);
    }

    /// <summary>
    /// Stores the node that czn returns in result's first field and returns result for chaining.
    /// </summary>
    internal static unsafe std.fd* LowerBound(std.gr* list, std.fd* result, std.AssignableBlock* _Keyval)
    {
        *(int*)result = (int)czn(list, _Keyval);
        return result;
    }

    /// <summary>
    /// Same push-back pattern for 32-byte FindItemsTableJoinCondition elements, using dam to
    /// construct in place and czs when full.
    /// </summary>
    internal static unsafe void PushBack(std.eu* vector, FindItemsTableJoinCondition* _Val)
    {
        FindItemsTableJoinCondition** ptr = (FindItemsTableJoinCondition**)((byte*)vector + 4);
        uint val = *(uint*)ptr;
        if (val != *(uint*)((byte*)vector + 8))
        {
            FindItemsTableJoinCondition** ptr2 = ptr;
            dam((FindItemsTableJoinCondition*)*(int*)ptr2, _Val);
            *(int*)ptr2 = *(int*)ptr2 + 32;
            return;
        }

        czs(vector, (FindItemsTableJoinCondition*)val, _Val);
    }

    /// <summary>
    /// Same pattern with 40-byte elements, using cvm in place and czu when full.
    /// </summary>
    internal static unsafe void PushBack(std.gw* vector, ViewColumnDescription* _Val)
    {
        ViewColumnDescription** ptr = (ViewColumnDescription**)((byte*)vector + 4);
        uint val = *(uint*)ptr;
        if (val != *(uint*)((byte*)vector + 8))
        {
            ViewColumnDescription** ptr2 = ptr;
            cvm((ViewColumnDescription*)*(int*)ptr2, _Val);
            *(int*)ptr2 = *(int*)ptr2 + 40;
            return;
        }

        czu(vector, (ViewColumnDescription*)val, _Val);
    }

    /// <summary>
    /// Same pattern with 32-byte elements, using dan in place and czv when full.
    /// </summary>
    internal static unsafe void PushBack(std.es* vector, FindItemsPropertyDescription* _Val)
    {
        FindItemsPropertyDescription** ptr = (FindItemsPropertyDescription**)((byte*)vector + 4);
        uint val = *(uint*)ptr;
        if (val != *(uint*)((byte*)vector + 8))
        {
            FindItemsPropertyDescription** ptr2 = ptr;
            dan(
                (FindItemsPropertyDescription*)*(int*)ptr2,
                _Val);
            *(int*)ptr2 = *(int*)ptr2 + 32;
            return;
        }

        czv(vector, (FindItemsPropertyDescription*)val, _Val);
    }

    /// <summary>
    /// The iterator's only written field is the node pointer; the list argument is not stored. The
    /// other MakeIterator overloads do the same.
    /// </summary>
    internal static unsafe std.hp* MakeIterator(std.hp* iterator, std.hd* _Pnode, std.he* _Plist)
    {
        *(int*)iterator = (int)_Pnode;
        return iterator;
    }

    /// <summary>
    /// Returns the container's own address retyped, so the allocator object shares the container's
    /// address.
    /// </summary>
    internal static unsafe std.hr* GetAllocator(std.NativeVector* vector)
    {
        return (std.hr*)vector;
    }

    /// <summary>
    /// Leaves the tree with a fresh self-linked head from BuyHeadNode and a count of 0. The other
    /// ConstructTree overloads that take _Parg do the same for their node types.
    /// </summary>
    internal static unsafe std.fq* ConstructTree(std.fq* tree)
    {
        *(int*)tree = 0;
        *(int*)((byte*)tree + 4) = 0;
        *(int*)tree = (int)BuyHeadNode((std.ix*)tree);
        return tree;
    }

    internal static unsafe void CopyConstruct(std.er* vector, _GUID* _Val)
    {
        cwu(vector, _Val);
    }

    internal static unsafe std.hu* MakeIterator(std.hu* iterator, std.hb* _Pnode, std.hc* _Plist)
    {
        *(int*)iterator = (int)_Pnode;
        return iterator;
    }

    internal static unsafe std.fm* MakeIterator(std.fm* iterator, ViewColumnTemplate* _Parg, std._Container_base0* _Pvector)
    {
        *(int*)iterator = (int)_Parg;
        return iterator;
    }

    internal static unsafe std.hv* MakeIterator(std.hv* iterator, std.gx* _Pnode, std.gy* _Plist)
    {
        *(int*)iterator = (int)_Pnode;
        return iterator;
    }

    internal static unsafe std.hw* MakeIterator(std.hw* iterator, std.gz* _Pnode, std.ha* _Plist)
    {
        *(int*)iterator = (int)_Pnode;
        return iterator;
    }

    internal static unsafe std.hz* GetAllocator(std.eb* tree)
    {
        return (std.hz*)tree;
    }

    /// <summary>
    /// The identity check matters: without it ClearTree would empty the source before dab copies
    /// from it. Otherwise the tree is emptied and dab copies _Right's contents into it.
    /// </summary>
    internal static unsafe std.eb* AssignTree(std.eb* tree, std.eb* _Right)
    {
        if (tree != _Right)
        {
            ClearTree(tree);
            std.eb._Copy_tag tag = default(std.eb._Copy_tag);
            dab(tree, _Right, tag);
        }

        return tree;
    }

    internal static unsafe std.eb* ConstructTree(
        std.eb* tree,
        std.ia* _Parg)
    {
        *(int*)tree = 0;
        *(int*)((byte*)tree + 4) = 0;
        *(int*)tree = (int)BuyHeadNode((std.hz*)tree);
        return tree;
    }

    internal static unsafe std.gf* ConstructTree(std.gf* tree, std.ic* _Parg)
    {
        *(int*)tree = 0;
        *(int*)((byte*)tree + 4) = 0;
        *(int*)tree = (int)BuyHeadNode((std.ib*)tree);
        return tree;
    }

    /// <summary>
    /// Builds an empty tree, then swaps it with _Right. The result is that tree takes over _Right's
    /// nodes and count, and _Right ends up with a new empty head and a count of 0.
    /// </summary>
    internal static unsafe std.gg* ConstructTree(std.gg* tree, std.gg* _Right)
    {
        *(int*)tree = 0;
        *(int*)((byte*)tree + 4) = 0;
        *(int*)tree = (int)BuyHeadNode((std.ie*)tree);
        Swap(tree, _Right);
        return tree;
    }

    internal static unsafe std.gg* ConstructTree(std.gg* tree, std.ia* _Parg)
    {
        *(int*)tree = 0;
        *(int*)((byte*)tree + 4) = 0;
        *(int*)tree = (int)BuyHeadNode((std.ie*)tree);
        return tree;
    }

    internal static unsafe std.ig* MakeIterator(std.ig* iterator, std.hh* _Pnode, std.hi* _Plist)
    {
        *(int*)iterator = (int)_Pnode;
        return iterator;
    }

    internal static unsafe std.ih* MakeIterator(std.ih* iterator, std.hl* _Pnode, std.hm* _Plist)
    {
        *(int*)iterator = (int)_Pnode;
        return iterator;
    }

    internal static unsafe std.ii* MakeIterator(std.ii* iterator, std.hj* _Pnode, std.hk* _Plist)
    {
        *(int*)iterator = (int)_Pnode;
        return iterator;
    }

    internal static unsafe std.ix* GetAllocator(std.ek* tree)
    {
        return (std.ix*)tree;
    }

    internal static unsafe void DestroyRange(
        std.fu* vector,
        _ItemPropertyReference* _First,
        _ItemPropertyReference* _Last)
    {
    }

    internal static unsafe void DestroyRange(std.NativeVector* vector, _ItemReference* _First, _ItemReference* _Last)
    {
    }

    internal static unsafe _ItemPropertyReference* Allocate(std.hq* allocator, uint _Count)
    {
        if (_Count > 268435455u) Module1.cts();
        void* result;
        if (_Count * 16u < 4096u)
        {
            if (_Count * 16u != 0u) result = @new(_Count * 16u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 16u);
        return (_ItemPropertyReference*)result;
    }

    internal static unsafe _ItemReference* Allocate(std.hr* allocator, uint _Count)
    {
        if (_Count > 268435455u) Module1.cts();
        void* result;
        if (_Count * 16u < 4096u)
        {
            if (_Count * 16u != 0u) result = @new(_Count * 16u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 16u);
        return (_ItemReference*)result;
    }

    internal static unsafe std.ht* MakeIterator(std.ht* iterator, std.jb* _Pnode, std.iw* _Plist)
    {
        *(int*)iterator = (int)_Pnode;
        return iterator;
    }

    internal static unsafe std.hx* MakeIterator(std.hx* iterator, std.ja* _Pnode, std.hy* _Plist)
    {
        *(int*)iterator = (int)_Pnode;
        return iterator;
    }

    /// <summary>
    /// Exchanges only the head pointers and the counts. The nodes themselves are not touched.
    /// </summary>
    internal static unsafe void Swap(std.gg* tree, std.gg* _Right)
    {
        std.hb* head = (std.hb*)*(int*)tree;
        *(int*)tree = *(int*)_Right;
        *(int*)_Right = (int)head;
        uint size = *(uint*)((byte*)tree + 4);
        *(int*)((byte*)tree + 4) = *(int*)((byte*)_Right + 4);
        *(int*)((byte*)_Right + 4) = (int)size;
    }

    /// <summary>
    /// Overwrites the head pointer with a new head without reading the old value.
    /// </summary>
    internal static unsafe void AllocateHead(std.gp* tree)
    {
        *(int*)tree = (int)BuyHeadNode((std.il*)tree);
    }

    internal static unsafe void AllocateHead(std.gq* tree)
    {
        *(int*)tree = (int)BuyHeadNode((std.im*)tree);
    }

    internal static unsafe void AllocateHead(std.gr* tree)
    {
        *(int*)tree = (int)BuyHeadNode((std.io*)tree);
    }

    internal static unsafe void AllocateHead(std.gs* tree)
    {
        *(int*)tree = (int)BuyHeadNode((std.ip*)tree);
    }

    internal static unsafe void DestroyRange(std.fv* vector, int* _First, int* _Last)
    {
    }

    /// <summary>
    /// The root is the head's +4 link. Each pass recursively erases the subtree at the node's +8
    /// link, steps to its +0 link and frees the node with dey. The loop stops at a node whose byte
    /// 13 is nonzero, which is the head. Afterwards the head's three links point back to itself and
    /// the count is zero, the same state BuyHeadNode creates.
    /// </summary>
    internal static unsafe void ClearTree(std.eb* tree)
    {
        std.ja* ptr = (std.ja*)*(int*)tree;
        std.ja* ptr2 = (std.ja*)*(int*)((byte*)ptr + 4);
        // In an empty tree the root link is the head itself, whose byte 13 is 1, so the loop is
        // skipped and only the reset runs.
        if ((*((byte*)ptr2 + 13) == 0))
        {
            do
            {
                EraseTree((std.hy*)tree, (std.hz*)tree, (std.ja*)*(int*)((byte*)ptr2 + 8));
                std.ja* erased = ptr2;
                // The +0 link is read before dey releases the node, because the node's memory is
                // gone after that call.
                ptr2 = (std.ja*)*(int*)ptr2;
                dey((std.hz*)tree, erased);
            }
            while ((*((byte*)ptr2 + 13) == 0));
        }

        *(int*)((byte*)ptr + 4) = (int)ptr;
        *(int*)ptr = (int)ptr;
        *(int*)((byte*)ptr + 8) = (int)ptr;
        *(int*)((byte*)tree + 4) = 0;
    }

    /// <summary>
    /// Allocates one node, links its fields at 0, 4 and 8 to itself, and sets bytes 12 and 13 to 1.
    /// A byte 13 of 1 is what the erase loops stop on. The remaining BuyHeadNode overloads do the
    /// same for their node sizes.
    /// </summary>
    internal static unsafe std.ja* BuyHeadNode(std.hz* _Al)
    {
        std.ja* ptr = Allocate(_Al, 1u);
        *(int*)ptr = (int)ptr;
        *(int*)((byte*)ptr + 4) = (int)ptr;
        *(int*)((byte*)ptr + 8) = (int)ptr;
        *((byte*)ptr + 12) = 1;
        *((byte*)ptr + 13) = 1;
        return ptr;
    }

    internal static unsafe std.gz* BuyHeadNode(std.ib* _Al)
    {
        std.gz* ptr = Allocate(_Al, 1u);
        *(int*)ptr = (int)ptr;
        *(int*)((byte*)ptr + 4) = (int)ptr;
        *(int*)((byte*)ptr + 8) = (int)ptr;
        *((byte*)ptr + 12) = 1;
        *((byte*)ptr + 13) = 1;
        return ptr;
    }

    internal static unsafe std.hb* BuyHeadNode(std.ie* _Al)
    {
        std.hb* ptr = Allocate(_Al, 1u);
        *(int*)ptr = (int)ptr;
        *(int*)((byte*)ptr + 4) = (int)ptr;
        *(int*)((byte*)ptr + 8) = (int)ptr;
        *((byte*)ptr + 12) = 1;
        *((byte*)ptr + 13) = 1;
        return ptr;
    }

    internal static unsafe std.hd* BuyHeadNode(std.ij* _Al)
    {
        std.hd* ptr = Allocate(_Al, 1u);
        *(int*)ptr = (int)ptr;
        *(int*)((byte*)ptr + 4) = (int)ptr;
        *(int*)((byte*)ptr + 8) = (int)ptr;
        *((byte*)ptr + 12) = 1;
        *((byte*)ptr + 13) = 1;
        return ptr;
    }

    internal static unsafe std.hf* BuyHeadNode(std.ik* _Al)
    {
        std.hf* ptr = Allocate(_Al, 1u);
        *(int*)ptr = (int)ptr;
        *(int*)((byte*)ptr + 4) = (int)ptr;
        *(int*)((byte*)ptr + 8) = (int)ptr;
        *((byte*)ptr + 12) = 1;
        *((byte*)ptr + 13) = 1;
        return ptr;
    }

    internal static unsafe std.hh* BuyHeadNode(std.il* _Al)
    {
        std.hh* ptr = Allocate(_Al, 1u);
        *(int*)ptr = (int)ptr;
        *(int*)((byte*)ptr + 4) = (int)ptr;
        *(int*)((byte*)ptr + 8) = (int)ptr;
        *((byte*)ptr + 12) = 1;
        *((byte*)ptr + 13) = 1;
        return ptr;
    }

    internal static unsafe std.hj* BuyHeadNode(std.im* _Al)
    {
        std.hj* ptr = Allocate(_Al, 1u);
        *(int*)ptr = (int)ptr;
        *(int*)((byte*)ptr + 4) = (int)ptr;
        *(int*)((byte*)ptr + 8) = (int)ptr;
        *((byte*)ptr + 12) = 1;
        *((byte*)ptr + 13) = 1;
        return ptr;
    }

    internal static unsafe std.hl* BuyHeadNode(std.io* _Al)
    {
        std.hl* ptr = Allocate(_Al, 1u);
        *(int*)ptr = (int)ptr;
        *(int*)((byte*)ptr + 4) = (int)ptr;
        *(int*)((byte*)ptr + 8) = (int)ptr;
        *((byte*)ptr + 12) = 1;
        *((byte*)ptr + 13) = 1;
        return ptr;
    }

    internal static unsafe std.hn* BuyHeadNode(std.ip* _Al)
    {
        std.hn* ptr = Allocate(_Al, 1u);
        *(int*)ptr = (int)ptr;
        *(int*)((byte*)ptr + 4) = (int)ptr;
        *(int*)((byte*)ptr + 8) = (int)ptr;
        *((byte*)ptr + 12) = 1;
        *((byte*)ptr + 13) = 1;
        return ptr;
    }

    internal static unsafe std.jb* BuyHeadNode(std.ix* _Al)
    {
        std.jb* ptr = Allocate(_Al, 1u);
        *(int*)ptr = (int)ptr;
        *(int*)((byte*)ptr + 4) = (int)ptr;
        *(int*)((byte*)ptr + 8) = (int)ptr;
        *((byte*)ptr + 12) = 1;
        *((byte*)ptr + 13) = 1;
        return ptr;
    }

    /// <summary>
    /// Recurses on the +8 link and loops along the +0 link, so call depth grows only with chains of
    /// +8 links. Passing the head, whose byte 13 is set, does nothing.
    /// </summary>
    internal static unsafe void EraseTree(std.hy* tree, std.hz* _Al, std.ja* _Rootnode)
    {
        if (*((byte*)_Rootnode + 13) == 0)
        {
            do
            {
                EraseTree(tree, _Al, (std.ja*)*(int*)((byte*)_Rootnode + 8));
                std.ja* ptr = _Rootnode;
                // The next node is taken before dey frees the current one.
                _Rootnode = (std.ja*)*(int*)_Rootnode;
                dey(_Al, ptr);
            }
            while (*((byte*)_Rootnode + 13) == 0);
        }
    }

    /// <summary>
    /// Capacity in 16-byte elements, grown by half: the result is the larger of 1.5 × capacity and
    /// _Newsize. Example: capacity 10 gives 15, so a request for 12 returns 15 and a request for 20
    /// returns 20. A capacity of 0 returns _Newsize.
    /// </summary>
    internal static unsafe uint CalculateGrowth(std.fu* vector, uint _Newsize)
    {
        uint num = (uint)(*(int*)((byte*)vector + 8) - *(int*)vector >> 4);
        uint num2 = num >> 1;
        // Written as a subtraction so that num + num2 is never computed when it would pass the
        // element limit; in that case the requested size is returned unchanged.
        if (num > 268435455u - num2) return _Newsize;
        uint num3 = num2 + num;
        uint result;
        if (num3 < _Newsize)
        {
            result = _Newsize;
        }
        else
        {
            result = num3;
        }

        return result;
    }

    internal static unsafe uint CalculateGrowth(std.NativeVector* vector, uint _Newsize)
    {
        uint num = (uint)(*(int*)((byte*)vector + 8) - *(int*)vector >> 4);
        uint num2 = num >> 1;
        if (num > 268435455u - num2) return _Newsize;
        uint num3 = num2 + num;
        uint result;
        if (num3 < _Newsize)
        {
            result = _Newsize;
        }
        else
        {
            result = num3;
        }

        return result;
    }

    /// <summary>
    /// Same growth rule for 32-byte elements: shift by 5 and a limit of 134217727.
    /// </summary>
    internal static unsafe uint CalculateGrowth(std.fr* vector, uint _Newsize)
    {
        uint num = (uint)(*(int*)((byte*)vector + 8) - *(int*)vector >> 5);
        uint num2 = num >> 1;
        if (num > 134217727u - num2) return _Newsize;
        uint num3 = num2 + num;
        uint result;
        if (num3 < _Newsize)
        {
            result = _Newsize;
        }
        else
        {
            result = num3;
        }

        return result;
    }

    internal static unsafe ColumnValue* Allocate(std.hs* allocator, uint _Count)
    {
        if (_Count > 134217727u) Module1.cts();
        void* result;
        if (_Count * 32u < 4096u)
        {
            if (_Count * 32u != 0u) result = @new(_Count * 32u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 32u);
        return (ColumnValue*)result;
    }

    internal static unsafe std.ja* Allocate(std.hz* allocator, uint _Count)
    {
        if (_Count > 107374182u) Module1.cts();
        void* result;
        if (_Count * 40u < 4096u)
        {
            if (_Count * 40u != 0u) result = @new(_Count * 40u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 40u);
        return (std.ja*)result;
    }

    /// <summary>
    /// 28-byte nodes; 153391689 × 28 = 4294967292 keeps the total within uint.
    /// </summary>
    internal static unsafe std.gz* Allocate(std.ib* allocator, uint _Count)
    {
        if (_Count > 153391689u) Module1.cts();
        void* result;
        if (_Count * 28u < 4096u)
        {
            if (_Count * 28u != 0u) result = @new(_Count * 28u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 28u);
        return (std.gz*)result;
    }

    /// <summary>
    /// 48-byte nodes; 89478485 × 48 = 4294967280. The next two 48-byte overloads use the same
    /// limit.
    /// </summary>
    internal static unsafe std.hb* Allocate(std.ie* allocator, uint _Count)
    {
        if (_Count > 89478485u) Module1.cts();
        void* result;
        if (_Count * 48u < 4096u)
        {
            if (_Count * 48u != 0u) result = @new(_Count * 48u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 48u);
        return (std.hb*)result;
    }

    internal static unsafe std.hd* Allocate(std.ij* allocator, uint _Count)
    {
        if (_Count > 89478485u) Module1.cts();
        void* result;
        if (_Count * 48u < 4096u)
        {
            if (_Count * 48u != 0u) result = @new(_Count * 48u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 48u);
        return (std.hd*)result;
    }

    /// <summary>
    /// 24-byte nodes; 178956970 × 24 = 4294967280.
    /// </summary>
    internal static unsafe std.hf* Allocate(std.ik* allocator, uint _Count)
    {
        if (_Count > 178956970u) Module1.cts();
        void* result;
        if (_Count * 24u < 4096u)
        {
            if (_Count * 24u != 0u) result = @new(_Count * 24u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 24u);
        return (std.hf*)result;
    }

    internal static unsafe std.hh* Allocate(std.il* allocator, uint _Count)
    {
        if (_Count > 89478485u) Module1.cts();
        void* result;
        if (_Count * 48u < 4096u)
        {
            if (_Count * 48u != 0u) result = @new(_Count * 48u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 48u);
        return (std.hh*)result;
    }

    internal static unsafe std.hj* Allocate(std.im* allocator, uint _Count)
    {
        if (_Count > 153391689u) Module1.cts();
        void* result;
        if (_Count * 28u < 4096u)
        {
            if (_Count * 28u != 0u) result = @new(_Count * 28u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 28u);
        return (std.hj*)result;
    }

    /// <summary>
    /// 44-byte nodes; 97612893 × 44 = 4294967292.
    /// </summary>
    internal static unsafe std.hl* Allocate(std.io* allocator, uint _Count)
    {
        if (_Count > 97612893u) Module1.cts();
        void* result;
        if (_Count * 44u < 4096u)
        {
            if (_Count * 44u != 0u) result = @new(_Count * 44u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 44u);
        return (std.hl*)result;
    }

    /// <summary>
    /// 36-byte nodes; 119304647 × 36 = 4294967292.
    /// </summary>
    internal static unsafe std.hn* Allocate(std.ip* allocator, uint _Count)
    {
        if (_Count > 119304647u) Module1.cts();
        void* result;
        if (_Count * 36u < 4096u)
        {
            if (_Count * 36u != 0u) result = @new(_Count * 36u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 36u);
        return (std.hn*)result;
    }

    /// <summary>
    /// 20-byte nodes; 214748364 × 20 = 4294967280.
    /// </summary>
    internal static unsafe std.jb* Allocate(std.ix* allocator, uint _Count)
    {
        if (_Count > 214748364u) Module1.cts();
        void* result;
        if (_Count * 20u < 4096u)
        {
            if (_Count * 20u != 0u) result = @new(_Count * 20u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 20u);
        return (std.jb*)result;
    }

    /// <summary>
    /// Same growth rule for 8-byte elements: shift by 3 and a limit of 536870911.
    /// </summary>
    internal static unsafe uint CalculateGrowth(std.gu* vector, uint _Newsize)
    {
        uint num = (uint)(*(int*)((byte*)vector + 8) - *(int*)vector >> 3);
        uint num2 = num >> 1;
        if (num > 536870911u - num2) return _Newsize;
        uint num3 = num2 + num;
        uint result;
        if (num3 < _Newsize)
        {
            result = _Newsize;
        }
        else
        {
            result = num3;
        }

        return result;
    }

    internal static unsafe void DestroyRange(std.gu* vector, std.gv* _First, std.gv* _Last)
    {
    }

    internal static unsafe std.gv* Allocate(std.iq* allocator, uint _Count)
    {
        if (_Count > 536870911u) Module1.cts();
        void* result;
        if (_Count * 8u < 4096u)
        {
            if (_Count * 8u != 0u) result = @new(_Count * 8u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 8u);
        return (std.gv*)result;
    }

    internal static unsafe uint CalculateGrowth(std.eu* vector, uint _Newsize)
    {
        uint num = (uint)(*(int*)((byte*)vector + 8) - *(int*)vector >> 5);
        uint num2 = num >> 1;
        if (num > 134217727u - num2) return _Newsize;
        uint num3 = num2 + num;
        uint result;
        if (num3 < _Newsize)
        {
            result = _Newsize;
        }
        else
        {
            result = num3;
        }

        return result;
    }

    internal static unsafe FindItemsTableJoinCondition* Allocate(std.ir* allocator, uint _Count)
    {
        if (_Count > 134217727u) Module1.cts();
        void* result;
        if (_Count * 32u < 4096u)
        {
            if (_Count * 32u != 0u) result = @new(_Count * 32u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 32u);
        return (FindItemsTableJoinCondition*)result;
    }

    internal static unsafe uint CalculateGrowth(std.et* vector, uint _Newsize)
    {
        uint num = (uint)(*(int*)((byte*)vector + 8) - *(int*)vector >> 4);
        uint num2 = num >> 1;
        if (num > 268435455u - num2) return _Newsize;
        uint num3 = num2 + num;
        uint result;
        if (num3 < _Newsize)
        {
            result = _Newsize;
        }
        else
        {
            result = num3;
        }

        return result;
    }

    internal static unsafe void DestroyRange(std.et* vector, FindItemsTableJoin* _First, FindItemsTableJoin* _Last)
    {
    }

    internal static unsafe FindItemsTableJoin* Allocate(std.it* allocator, uint _Count)
    {
        if (_Count > 268435455u) Module1.cts();
        void* result;
        if (_Count * 16u < 4096u)
        {
            if (_Count * 16u != 0u) result = @new(_Count * 16u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 16u);
        return (FindItemsTableJoin*)result;
    }

    internal static unsafe uint CalculateGrowth(std.gw* vector, uint _Newsize)
    {
        // Divides by 40 because that element size is not a power of two. Example: 400 bytes of
        // storage give capacity 10, and growth yields 15.
        uint num = (uint)((*(int*)((byte*)vector + 8) - *(int*)vector) / 40);
        uint num2 = num >> 1;
        if (num > 107374182u - num2) return _Newsize;
        uint num3 = num2 + num;
        uint result;
        if (num3 < _Newsize)
        {
            result = _Newsize;
        }
        else
        {
            result = num3;
        }

        return result;
    }

    /// <summary>
    /// Calls dgy with 0 on each 40-byte element from _First up to, but not including, _Last; equal
    /// pointers do nothing. The loop tests only for equality, so _Last must be a whole number of
    /// 40-byte steps past _First.
    /// </summary>
    internal static unsafe void DestroyRange(std.gw* vector, ViewColumnDescription* _First, ViewColumnDescription* _Last)
    {
        ViewColumnDescription* ptr = _First;
        if (_First != _Last)
        {
            do
            {
                dgy(ptr, 0u);
                ptr = (ViewColumnDescription*)((byte*)ptr + 40);
            }
            while (ptr != _Last);
        }
    }

    internal static unsafe ViewColumnDescription* Allocate(std.iu* allocator, uint _Count)
    {
        if (_Count > 107374182u) Module1.cts();
        void* result;
        if (_Count * 40u < 4096u)
        {
            if (_Count * 40u != 0u) result = @new(_Count * 40u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 40u);
        return (ViewColumnDescription*)result;
    }

    internal static unsafe uint CalculateGrowth(std.es* vector, uint _Newsize)
    {
        uint num = (uint)(*(int*)((byte*)vector + 8) - *(int*)vector >> 5);
        uint num2 = num >> 1;
        if (num > 134217727u - num2) return _Newsize;
        uint num3 = num2 + num;
        uint result;
        if (num3 < _Newsize)
        {
            result = _Newsize;
        }
        else
        {
            result = num3;
        }

        return result;
    }

    internal static unsafe FindItemsPropertyDescription* Allocate(std.iv* allocator, uint _Count)
    {
        if (_Count > 134217727u) Module1.cts();
        void* result;
        if (_Count * 32u < 4096u)
        {
            if (_Count * 32u != 0u) result = @new(_Count * 32u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 32u);
        return (FindItemsPropertyDescription*)result;
    }

    /// <summary>
    /// Same growth rule for 4-byte elements: shift by 2 and a limit of 1073741823.
    /// </summary>
    internal static unsafe uint CalculateGrowth(std.fv* vector, uint _Newsize)
    {
        uint num = (uint)(*(int*)((byte*)vector + 8) - *(int*)vector >> 2);
        uint num2 = num >> 1;
        if (num > 1073741823u - num2) return _Newsize;
        uint num3 = num2 + num;
        uint result;
        if (num3 < _Newsize)
        {
            result = _Newsize;
        }
        else
        {
            result = num3;
        }

        return result;
    }

    internal static unsafe int* Allocate(std.iy* allocator, uint _Count)
    {
        if (_Count > 1073741823u) Module1.cts();
        void* result;
        if (_Count * 4u < 4096u)
        {
            if (_Count * 4u != 0u) result = @new(_Count * 4u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 4u);
        return (int*)result;
    }

    internal static unsafe uint CalculateGrowth(std.ev* vector, uint _Newsize)
    {
        uint num = (uint)(*(int*)((byte*)vector + 8) - *(int*)vector >> 2);
        uint num2 = num >> 1;
        if (num > 1073741823u - num2) return _Newsize;
        uint num3 = num2 + num;
        uint result;
        if (num3 < _Newsize)
        {
            result = _Newsize;
        }
        else
        {
            result = num3;
        }

        return result;
    }

    internal static unsafe void DestroyRange(std.ev* vector, uint* _First, uint* _Last)
    {
    }

    internal static unsafe uint* Allocate(std.iz* allocator, uint _Count)
    {
        if (_Count > 1073741823u) Module1.cts();
        void* result;
        if (_Count * 4u < 4096u)
        {
            if (_Count * 4u != 0u) result = @new(_Count * 4u);
            else result = null;
        }
        else result = Module1.AllocateAligned(_Count * 4u);
        return (uint*)result;
    }

    /// <summary>
    /// Each side's characters are taken inline or from the pointer at offset 0, depending on its
    /// own value at +20. The counts at +16 are compared first, so djd runs only when the lengths
    /// match. Example: "ab" against "abc" returns false without calling djd.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool AreEqual(std.AssignableBlock* text, std.AssignableBlock* _Right)
    {
        char* right = (char*)_Right;
        if (8u <= *(uint*)((byte*)_Right + 20)) right = (char*)*(int*)_Right;
        char* left = (char*)text;
        if (8u <= *(uint*)((byte*)text + 20)) left = (char*)*(int*)text;
        uint val = *(uint*)((byte*)text + 16);
        return val == *(uint*)((byte*)_Right + 16) && djd(left, right, val) == 0;
    }

    /// <summary>
    /// The ka and kb overloads free through FreeNode, and the kc and kd overloads hand off to ddm
    /// and ddn.
    /// </summary>
    internal static unsafe void DestroyNode(std.ka* node)
    {
        FreeNode((std.jr*)node);
    }

    internal static unsafe void DestroyNode(std.kb* node)
    {
        FreeNode((std.jt*)node);
    }

    internal static unsafe void DestroyNode(std.kc* node)
    {
        ddm((std.jv*)node);
    }

    internal static unsafe void DestroyNode(std.kd* node)
    {
        ddn((std.jx*)node);
    }

    /// <summary>
    /// Reads the address at offset 4 and deletes it with a size of 48 bytes; an address of zero
    /// means there is nothing to free.
    /// </summary>
    internal static unsafe void FreeNode(std.jr* node)
    {
        uint num = *(uint*)((byte*)node + 4L);
        if (num != 0u) Module1.delete((void*)num, 48u);
    }

    internal static unsafe void FreeNode(std.jt* node)
    {
        uint num = *(uint*)((byte*)node + 4L);
        if (num != 0u) Module1.delete((void*)num, 48u);
    }
}
