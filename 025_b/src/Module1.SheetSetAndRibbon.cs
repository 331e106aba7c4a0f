internal partial class Module1 {
    /// <summary>
    /// Forwards a template change for one sheet subset to the managed sheet-set manager. Both
    /// native strings are copied into managed strings through GetCharHandle. When no manager
    /// instance exists, the call does nothing and the caller gets no signal that the change was
    /// skipped.
    /// </summary>
    internal static unsafe void SetSheetSubsetTemplate(std.BucketRecord* sPathInTree, std.BucketRecord* sTemplateODMAId, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool
 bChangeNested) {
        // Casting to object forces a reference comparison, so no operator overload on the manager
        // type can change the outcome of the null test.
        if (null == (object)ODMAManagedArx.SheetSetMgr.Instance) {
        } else {
            ODMAManagedArx.SheetSetMgr.Instance.SetTemplateForSheetSubset(new string(GetCharHandle(
                        sPathInTree)), new string(GetCharHandle(sTemplateODMAId)), bChangeNested);
        }
    }
    /// <summary>
    /// Works like SetSheetSubsetTemplate but sends a new path and a folder id. bChangeNested is
    /// passed through unchanged, so the manager decides how nested subsets are treated. A missing
    /// manager again makes this a silent no-op.
    /// </summary>
    internal static unsafe void SetSheetSubsetPath(std.BucketRecord* sPathInTree, std.BucketRecord* sNewPath, std.BucketRecord* sFolderODMAId, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool bChangeNested) {
        if (null == (object)ODMAManagedArx.SheetSetMgr.Instance) {
        } else {
            ODMAManagedArx.SheetSetMgr.Instance.SetPathForSheetSubset(new string(GetCharHandle(
                        sPathInTree)), new string(GetCharHandle(sNewPath)), new string(GetCharHandle(sFolderODMAId)), bChangeNested);
        }
    }
    /// <summary>
    /// Closes and deletes a sheet-set database named by a null-terminated wide string, converted
    /// with new string(char*). Availability is tested through IsSheetSetMgrAvailable rather than a
    /// direct null test on Instance.
    /// </summary>
    internal static unsafe void CloseAndDeleteDatabase(char* tcDBName) {
        if (!IsSheetSetMgrAvailable()) {
        } else {
            ODMAManagedArx.SheetSetMgr.Instance.CloseDeleteDatabase(new string(tcDBName));
        }
    }
    /// <summary>
    /// Checked downcast: returns the same pointer typed as an Xrecord when IsKindOf confirms the
    /// runtime class against the Xrecord descriptor, otherwise null. A null input short-circuits
    /// before IsKindOf, so that check never receives null.
    /// </summary>
    internal static unsafe AcDbXrecord* AsXrecord(AcRxObject* inPtr) {
        AcDbXrecord* result;
        if (inPtr != null && IsKindOf(inPtr, GetXrecordDesc())) {
            result = (AcDbXrecord*)inPtr;
        } else {
            result = null;
        }
        AcDbXrecord* record = result;
        return record;
    }
    /// <summary>
    /// Opens the view table of the database in the requested mode. On success the table pointer is
    /// written to *pTable, and the status from GetViewTable is returned unchanged so callers must
    /// check it before using *pTable.
    /// </summary>
    internal static unsafe Acad.ErrorStatus OpenViewTable(AcDbDatabase* database, AcDbViewTable** pTable, AcDb.OpenMode mode) {
        Acad.ErrorStatus status = GetViewTable(database, pTable, mode);
        return status;
    }
    /// <summary>
    /// Checked downcast to a view table record, following the same rule as AsXrecord: null for a
    /// null input or for any object whose runtime class is not a view table record.
    /// </summary>
    internal static unsafe AcDbViewTableRecord* AsViewTableRecord(AcRxObject* inPtr) {
        AcDbViewTableRecord* result;
        if (inPtr != null && IsKindOf(inPtr, GetViewTableRecordDesc())) {
            result = (AcDbViewTableRecord*)inPtr;
        } else {
            result = null;
        }
        AcDbViewTableRecord* record = result;
        return record;
    }
    /// <summary>
    /// Opens the record the iterator is currently on. A true openErasedRec lets erased records be
    /// opened too. The status from GetSymbolTableRecord is passed straight back, and *pRecord is
    /// only meaningful when that status reports success.
    /// </summary>
    internal static unsafe Acad.ErrorStatus OpenSymbolTableRecord(AcDbSymbolTableIterator* iterator, AcDbSymbolTableRecord** pRecord, AcDb.OpenMode openMode, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool
 openErasedRec) {
        Acad.ErrorStatus status = GetSymbolTableRecord(iterator, pRecord, openMode, openErasedRec);
        return status;
    }
    /// <summary>
    /// Only the window handle is released. The dialog pointer is part of the signature but is not
    /// read.
    /// </summary>
    internal static unsafe void ReleaseDialogWindow(SheetSetManagerDialog* dialog, HWND__* hWnd) {
        ReleaseWindowHandle(hWnd);
    }
    /// <summary>
    /// Placement allocation: no memory is obtained and the caller's storage at _Where is returned,
    /// so an object is built in place there. The size and tag arguments are ignored, so _Where must
    /// already be large enough.
    /// </summary>
    internal static unsafe void* PlaceNew(ulong size, void* _Where, NativeSupport.__clr_placement_new_t
 tag) {
        void* result = _Where;
        return result;
    }
    /// <summary>
    /// Returns its argument unchanged and has no other effect.
    /// </summary>
    internal static unsafe ATL.CAtlReleaseManagedClassFactories* GetManagedFactories(ATL.CAtlReleaseManagedClassFactories* self) {
        return self;
    }
    /// <summary>
    /// Copy assignment that copies nothing. The target keeps its current contents and is returned
    /// for chaining.
    /// </summary>
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe std.CopyAssignTarget* CopyAssign(std.CopyAssignTarget* self, std.CopyAssignTarget* other) {
        return self;
    }
    /// <summary>
    /// Releases the vector's elements and storage through TidyVector.
    /// </summary>
    internal static unsafe void DisposeVectorBase(std.NativeBlock24M* self) {
        TidyVector(self);
    }
    /// <summary>
    /// Takes ownership of the held buffer. It reads the pointer in the holder's first eight bytes,
    /// clears that slot and returns the pointer, which makes the caller responsible for freeing the
    /// buffer.
    /// </summary>
    internal static unsafe sbyte* DetachString(msclr.interop.details.ManagedStringHolder* self) {
        sbyte* result;
        sbyte* text = *(sbyte**)self;
        *(long*)self = 0L;
        result = text;
        return result;
    }
    /// <summary>
    /// Reads the held buffer pointer without touching the holder, so ownership stays with the
    /// holder.
    /// </summary>
    internal static unsafe sbyte* PeekString(msclr.interop.details.ManagedStringHolder* self) {
        sbyte* text = *(sbyte**)self;
        return text;
    }
    /// <summary>
    /// Frees the held buffer with DeleteArray but leaves the stored pointer as it was. The holder
    /// must not be freed or detached again after this.
    /// </summary>
    internal static unsafe void FreeString(msclr.interop.details.ManagedStringHolder* self) {
        DeleteArray(*(sbyte**)self);
    }
    /// <summary>
    /// Allocates _size bytes with NewArray and stores the new pointer in the holder's first slot,
    /// overwriting whatever pointer it held before. The bytes are not initialised here. For
    /// example, _size 16 gives a fresh 16-byte buffer that FreeString or DetachString later
    /// handles.
    /// </summary>
    internal static unsafe msclr.interop.details.ManagedStringHolder* AssignString(msclr.interop.details.ManagedStringHolder* self, ulong
 _size) {
        sbyte* buffer = (sbyte*)NewArray(_size);
        *(sbyte**)self = buffer;
        return self;
    }
    /// <summary>
    /// Reinterprets the vector frame as its allocator. The allocator view starts at the frame's own
    /// address, so the returned pointer equals self.
    /// </summary>
    internal static unsafe std.VectorAllocator* GetVectorAllocator(std.NativeBlock24M* self) {
        std.VectorAllocator* allocator = AsAllocatorBase((std.VectorAllocatorBase*)self);
        return allocator;
    }
    /// <summary>
    /// Destroys each element in [_First, _Last) with the vector's allocator. Storage is not
    /// released here; FreeBuffer does that separately, and it must run after this so destroyed
    /// elements are not left in freed memory.
    /// </summary>
    internal static unsafe void DeallocateRange(std.NativeBlock24M* self, VariableStorage.PWVariableToStore* _First, VariableStorage.PWVariableToStore* _Last) {
        DestroyRange(_First, _Last, GetVectorAllocator(self));
    }
    /// <summary>
    /// Releases storage for _Count elements at an 80-byte stride, the same stride VariableAt and
    /// ConstructVariable use. For example, _Count 4 passes 320 bytes to DeallocateBytes. The
    /// allocator argument itself is not read.
    /// </summary>
    internal static unsafe void FreeBuffer(std.VectorAllocator* self, VariableStorage.PWVariableToStore* _Ptr, ulong
 _Count) {
        DeallocateBytes((void*)_Ptr, _Count * 80ul);
    }
    internal static unsafe std.VectorAllocator* AsAllocatorBase(std.VectorAllocatorBase* self) {
        std.VectorAllocator* allocator = (std.VectorAllocator*)self;
        return allocator;
    }
    /// <summary>
    /// Initialises the allocator-plus-proxy header at the start of a vector by resetting the
    /// allocator part and then the proxy part at the same address. The tag only selects this
    /// overload.
    /// </summary>
    internal static unsafe std.VectorAllocatorBase* InitAllocator(std.VectorAllocatorBase* self, std._Zero_then_variadic_args_t tag) {
        ResetAllocatorBase((std.VectorAllocator*)self);
        InitVectorProxy((std.VectorProxy*)self);
        return self;
    }
    /// <summary>
    /// The allocator keeps no state, so there is nothing to reset and the same pointer is returned.
    /// </summary>
    internal static unsafe std.VectorAllocator* ResetAllocatorBase(std.VectorAllocator* self) {
        return self;
    }
    /// <summary>
    /// Returns the element pointer as it is. GetVariableFromIterator uses it to turn an iterator's
    /// raw slot into an element address.
    /// </summary>
    internal static unsafe VariableStorage.PWVariableToStore* GetFirstElement(VariableStorage.PWVariableToStore* _Ptr) {
        VariableStorage.PWVariableToStore* result = _Ptr;
        return result;
    }
    /// <summary>
    /// Destroys one element through DestructVariable with a flag of 0. The allocator argument is
    /// not used.
    /// </summary>
    internal static unsafe void FreeElements(std.VectorAllocator* allocator, VariableStorage.PWVariableToStore*
 _Ptr) {
        DestructVariable(_Ptr, 0u);
    }
    internal static void RaiseDmsUpdateEvent() {
        DmsOnOffProvider.RaiseUpdateEvent();
    }
    /// <summary>
    /// Forwards to PWRibbonControl. This class keeps no ribbon state of its own, and ShowRibbon and
    /// UninitialiseRibbon follow the same pattern.
    /// </summary>
    internal static void InitializeRibbon() {
        PWRibbonControl.Initialize();
    }
    /// <summary>
    /// Installs a new CommandHandlerProvider as the global handler provider each time it runs,
    /// replacing any instance set earlier.
    /// </summary>
    internal static void RegisterCommandHandlerProvider() {
        ODMAManagedArx.ManagedServices.CommandHandlerProvider =
            (ODMAManagedArx.ICommandHandlerProvider)new CommandHandlerProvider();
    }
    /// <summary>
    /// Hands a new XrefUpdater to the sheet-set manager. SheetSetMgr.Instance is dereferenced
    /// directly here, so it must be non-null when this is called.
    /// </summary>
    internal static void RegisterXrefPathUpdater() {
        ODMAManagedArx.SheetSetMgr.Instance.setXrefPathUpdater((ODMAManagedArx.IXrefPathUpdater)
                                                                                                 new
                                                                                                 XrefUpdater());
    }
    internal static void ShowRibbon() {
        PWRibbonControl.Show(true);
    }
    internal static void UninitialiseRibbon() {
        PWRibbonControl.Uninitialise();
    }
    /// <summary>
    /// Passes the flag straight through: true asks the underlay form processor to disable the
    /// publish save confirmation, and false turns it back on.
    /// </summary>
    internal static void SetPublishSaveConfirmation([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool bDisable) {
        ODMAManagedArx.UnderlayFormProcessor.Instance.DisablePublishSaveConfirmation(bDisable);
    }
    /// <summary>
    /// Converts the native dialog id to a managed string and forwards the replacement result id.
    /// The restore flag is passed through unchanged to AcadUtils.
    /// </summary>
    internal static unsafe void OverrideTaskDialogResult(char* dialogId, int newDlgResultId, [System.Runtime
.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool restore) {
        ODMAManagedArx.Utils.AcadUtils.OverrideTaskDialogResult(new string(dialogId),
            newDlgResultId, restore);
    }
    /// <summary>
    /// Wraps the native window handle in an IntPtr so the managed underlay form processor can test
    /// it. The processor's answer is returned unchanged.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime
.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsFormRecognized(HWND__* hwnd) {
        bool recognized;
        nint handle = new System.IntPtr((void*)hwnd);
        recognized = ODMAManagedArx.UnderlayFormProcessor.Instance.IsFormRecognized(handle);
        return recognized;
    }
    /// <summary>
    /// Uses the same handle wrapping as IsFormRecognized and then asks the processor to handle the
    /// form. No recognition test is made here.
    /// </summary>
    internal static unsafe void ProcessUnderlayForm(HWND__* hwnd) {
        nint handle = new System.IntPtr((void*)hwnd);
        ODMAManagedArx.UnderlayFormProcessor.Instance.ProcessForm(handle);
    }
    internal static void AttachRibbonHook() {
        ODMAManagedArx.DrawingCompare.Hooks.AttachRibbonHook();
    }
    /// <summary>
    /// Reads the string data pointer stored in the block's first eight bytes. Nothing is copied.
    /// </summary>
    internal static unsafe std.BucketRecord* GetWideStringPtr(std.NativeBlock8Part109* self) {
        std.BucketRecord* record = *(std.BucketRecord**)self;
        return record;
    }
    /// <summary>
    /// Starts a COM pointer owner empty by clearing its interface slot through ZeroComPtr.
    /// </summary>
    internal static unsafe ATL.AtlRefCounter* InitComPtrOwner(ATL.AtlRefCounter* self) {
        ZeroComPtr((ATL.AtlLinkEntry*)self);
        return self;
    }
    /// <summary>
    /// Reads the raw interface pointer in the first slot without changing any reference count.
    /// </summary>
    internal static unsafe ATL.ComPtrTarget* GetComPtrTarget(ATL.AtlLinkEntry* self) {
        ATL.ComPtrTarget* target = *(ATL.ComPtrTarget**)self;
        return target;
    }
    /// <summary>
    /// Returns the address of the interface slot, so a call that writes an IXMLDOMNamedNodeMap
    /// pointer can fill the owner directly.
    /// </summary>
    internal static unsafe IXMLDOMNamedNodeMap** AsComPtrArray(ATL.AtlLinkEntry* self) {
        IXMLDOMNamedNodeMap** map = (IXMLDOMNamedNodeMap**)self;
        return map;
    }
    /// <summary>
    /// Returns the current interface pointer. No AddRef is made, so the owner still holds the
    /// reference.
    /// </summary>
    internal static unsafe IXMLDOMNamedNodeMap* GetNamedNodeMap(ATL.AtlLinkEntry* self) {
        IXMLDOMNamedNodeMap* map = *(IXMLDOMNamedNodeMap**)self;
        return map;
    }
    /// <summary>
    /// Chains to InitComNodeProxy, which clears the interface slot, so the owner starts out holding
    /// no node.
    /// </summary>
    internal static unsafe ATL.ComPtrOwnerBase* InitComNodeOwner(ATL.ComPtrOwnerBase* self) {
        InitComNodeProxy((ATL.AtlSlotCounter*)self);
        return self;
    }
    internal static unsafe ATL.AtlSlotCounter* InitComNodeProxy(ATL.AtlSlotCounter* self) {
        ZeroComNodePtr((ATL.AtlHeaderBlock*)self);
        return self;
    }
    internal static unsafe ATL.ComNodeTarget* GetComNodeTarget(ATL.AtlHeaderBlock* self) {
        ATL.ComNodeTarget* target = *(ATL.ComNodeTarget**)self;
        return target;
    }
    /// <summary>
    /// Returns the address of the node slot, so an out parameter of type IXMLDOMNode** can fill it
    /// directly.
    /// </summary>
    internal static unsafe IXMLDOMNode** AsComNodeArray(ATL.AtlHeaderBlock* self) {
        IXMLDOMNode** nodes = (IXMLDOMNode**)self;
        return nodes;
    }
    internal static unsafe IXMLDOMNode* GetComNode(ATL.AtlHeaderBlock* self) {
        IXMLDOMNode* node = *(IXMLDOMNode**)self;
        return node;
    }
    /// <summary>
    /// Frees the map's head node through the map's allocator. Both the node list and the allocator
    /// are views of the map's own address.
    /// </summary>
    internal static unsafe void ClearMapHead(std.MapBase* self) {
        std.NativeBlock16Part058* nodes = GetNodeList(self);
        FreeMapHead(nodes, GetAllocatorFromMap(self));
    }
    /// <summary>
    /// Returns true unless _Right is less than self, so the result holds when self's value is at
    /// most _Right's. For example, 5 and 5 give true, and 6 and 5 give false.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsNotEqualOperand(std.RelationalOperand* self, std.RelationalOperand* _Right) {
        int flag;
        if (!IsLessOperand(_Right, self)) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }
    internal static unsafe ATL.AtlLinkEntry* ZeroComPtr(ATL.AtlLinkEntry* self) {
        *(long*)self = 0L;
        return self;
    }
    internal static unsafe ATL.AtlHeaderBlock* ZeroComNodePtr(ATL.AtlHeaderBlock* self) {
        *(long*)self = 0L;
        return self;
    }
    /// <summary>
    /// Compares the first eight bytes of each operand as unsigned values after ResetIteratorState
    /// runs. For example, 3 against 7 gives true and 7 against 3 gives false.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsLessOperand(std.RelationalOperand* self, std.RelationalOperand* _Right) {
        ResetIteratorState(self, _Right);
        int flag;
        // The unsigned cast keeps values with the top bit set ordered above smaller ones instead
        // of reading as negative.
        if ((ulong)(*(long*)self) < (ulong)(*(long*)_Right)) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }
    /// <summary>
    /// Builds a list in two steps: the first member is initialised from _Val1 through InitNodeRef,
    /// and the allocator-plus-node-list part is initialised with the forwarded tag.
    /// </summary>
    internal static unsafe std.ListBase* InitListWithValue(std.ListBase* self, std._One_then_variadic_args_t tag, std.ListNodeRef* _Val1, std
._Zero_then_variadic_args_t* args) {
        InitNodeRef(_Val1);
        InitVectorBase((std.MapAllocatorBase*)self, *ForwardArgs(args));
        return self;
    }
    /// <summary>
    /// Prepares the allocator view and then initialises the node list at the same address.
    /// </summary>
    internal static unsafe std.MapAllocatorBase* InitVectorBase(std.MapAllocatorBase* self, std._Zero_then_variadic_args_t tag) {
        AsVectorAllocatorBase((std.MapAllocator*)self);
        InitNodeList((std.NativeBlock16Part058*)self);
        return self;
    }
    /// <summary>
    /// Placement-constructs an 8-byte node pointer at _Obj and copies into it the pointer held at
    /// source. Nothing is allocated.
    /// </summary>
    internal static unsafe void CopyListNode(std.MapNode** _Obj, std.MapNode** source) {
        *(long*)@new(8ul, AsPointerToNodeRef(AsNodeRefVal(_Obj))) = *(long*)AsNodeRef(source);
    }
    internal static unsafe std.MapAllocator* AsVectorAllocatorBase(std.MapAllocator* self) {
        return self;
    }
    /// <summary>
    /// The predicate is passed by value and returned unchanged.
    /// </summary>
    internal static std.CharEqualsPredicate CopyValue(std.CharEqualsPredicate _Val) {
        std.CharEqualsPredicate result = _Val;
        return result;
    }
    /// <summary>
    /// Returns true when CompareChars reports zero for the range [_First2, _Last2) against the
    /// sequence starting at _First1. _Pred is not consulted, and _First1 must have at least as many
    /// characters as the range.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool EqualsSequence(char* _First1, char* _First2, char* _Last2, std.CharEqualsPredicate _Pred) {
        int flag;
        if (CompareChars(_First2, _Last2, _First1) == 0) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }
    /// <summary>
    /// Repositions the iterator at the character pointer held in *_UIt through SetStringIterator.
    /// </summary>
    internal static unsafe void AdvanceIteratorTo(std.RelationalOperand* _It, char** _UIt) {
        SetStringIterator(_It, *AsCharRef(_UIt));
    }
    /// <summary>
    /// Same test as EqualsSequence, but done through CompareCharsAlt.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool EqualsSequenceAlt(char* _First1, char* _First2, char* _Last2, std.CharEqualsPredicate _Pred) {
        int flag;
        if (CompareCharsAlt(_First2, _Last2, _First1) == 0) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }
    internal static unsafe std.MapNode** AsNodeRef(std.MapNode** _Arg) {
        std.MapNode** result = _Arg;
        return result;
    }
    /// <summary>
    /// Compares two UTF-16 code units by their raw 16-bit values, so no case folding or
    /// normalisation is applied: 'A' and 'a' are unequal. CharEqualsAlt applies the same rule.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool CharEquals(std.CharEqualsPredicate* self, char* _Left, char* _Right) {
        int flag;
        if (*(ushort*)_Left == *(ushort*)_Right) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }
    internal static unsafe char** AsCharRef(char** _Arg) {
        char** result = _Arg;
        return result;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool CharEqualsAlt(std.CharEqualsPredicate* self, char* _Left, char* _Right) {
        int flag;
        if (*(ushort*)_Left == *(ushort*)_Right) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }
    /// <summary>
    /// Clears the node pointer, leaving an iterator that is not on any node.
    /// </summary>
    internal static unsafe std.NativeBlock8Part036* InitNodeIterator(std.NativeBlock8Part036* self) {
        *(long*)self = 0L;
        return self;
    }
    /// <summary>
    /// Looks up _Keyval with FindMapNode and wraps the node found, together with the map's node
    /// list, in result. The same result pointer is returned so calls can be chained, and whatever
    /// FindMapNode yields for a missing key is passed through unchanged.
    /// </summary>
    internal static unsafe std.MapIterator* FindMapIterator(std.MapBase* self, std.MapIterator* result, HWND__** _Keyval) {
        InitMapIterator(result, FindMapNode(self, _Keyval), GetNodeList(self));
        std.MapIterator* iterator = result;
        return iterator;
    }
    /// <summary>
    /// Two head references match when their stored pointers are equal. This tests identity, not the
    /// contents of the nodes.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsSameHandle(std.MapHeadRef* self, std.MapHeadRef* _Right) {
        int flag;
        if (*(long*)self == *(long*)_Right) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsNotSameHandle(std.MapHeadRef* self, std.MapHeadRef* _Right) {
        int flag;
        if (!IsSameHandle(self, _Right)) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }
    /// <summary>
    /// Builds an iterator from the first pointer stored in the map's node list and ties it to that
    /// list.
    /// </summary>
    internal static unsafe std.MapIterator* GetMapIteratorTarget(std.MapBase* self, std.MapIterator* result) {
        std.NativeBlock16Part058* nodes = GetNodeList(self);
        InitMapIterator(result, *(std.MapNode**)nodes, nodes);
        std.MapIterator* iterator = result;
        return iterator;
    }
    /// <summary>
    /// The stored value lives 32 bytes past the node address. For example, a node stored as 4096
    /// gives a value at 4128. Every value accessor here goes through this offset, so a change to
    /// the node layout must change it too.
    /// </summary>
    internal static unsafe std.MapIteratorTarget* GetMapHeadOffset(std.MapHeadRef* self) {
        std.MapIteratorTarget* target = (std.MapIteratorTarget*)(*(long*)self + 32L);
        return target;
    }
    /// <summary>
    /// The iterator's first slot holds the node pointer just as a head reference does, so the same
    /// 32-byte offset applies.
    /// </summary>
    internal static unsafe std.MapIteratorTarget* GetMapHeadFromIterator(std.MapIterator* self) {
        std.MapIteratorTarget* target = GetMapHeadOffset((std.MapHeadRef*)self);
        return target;
    }
    internal static unsafe void NoOpRange(std.NativeBlock8Part036* _First, std.NativeBlock8Part036* _Last) {
    }
    internal static unsafe std.NativeBlock8Part036* AsIterator(std.NativeBlock8Part036* _It) {
        std.NativeBlock8Part036* result = _It;
        return result;
    }
    /// <summary>
    /// Stores the new pointer in *_Val and returns the old one. For example, with *_Val = A and
    /// *_New_val = B, the slot ends holding B and A is returned. *_New_val is left as it was.
    /// </summary>
    internal static unsafe std.MapNode* SwapNodeValue(std.MapNode** _Val, std.MapNode** _New_val) {
        std.MapNode* result;
        std.MapNode* previous = *_Val;
        *(long*)_Val = *(long*)_New_val;
        result = previous;
        return result;
    }
    /// <summary>
    /// Two iterators are equal when their stored node pointers are equal; IsNotSameIterator is the
    /// exact negation.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsSameIterator(std.NativeBlock8Part036* self, std.NativeBlock8Part036* _Right) {
        int flag;
        if (*(long*)self == *(long*)_Right) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsNotSameIterator(std.NativeBlock8Part036* self, std.NativeBlock8Part036* _Right) {
        int flag;
        if (!IsSameIterator(self, _Right)) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }
    internal static unsafe void NoOpNodeFree(std.NativeBlock16Part058* self, std.MapNode* _Ptr) {
    }
    /// <summary>
    /// Releases _Count nodes at 88 bytes each. For example, 2 nodes pass 176 bytes to
    /// DeallocateBytes. FreeMapNodes uses the same stride.
    /// </summary>
    internal static unsafe void FreeMapBuffer(std.MapAllocator* _Al, std.MapNode* _Ptr, ulong _Count) {
        DeallocateBytes((void*)_Ptr, _Count * 88ul);
    }
    /// <summary>
    /// The key sits at the start of the key-value pair, so a pointer to the pair also serves as a
    /// pointer to its window-handle key.
    /// </summary>
    internal static unsafe HWND__** AsHandleArray(std.MapKeyValue* _Val) {
        HWND__** result = (HWND__**)_Val;
        return result;
    }
    internal static unsafe std.NativeBlock16Part058* AsMapNodeList(std.NativeBlock16Part058* _Val) {
        std.NativeBlock16Part058* result = _Val;
        return result;
    }
    /// <summary>
    /// Returns the node list view, which lies at the map's own address.
    /// </summary>
    internal static unsafe std.NativeBlock16Part058* GetMapNodeList(std.MapBase* self) {
        std.NativeBlock16Part058* nodes = AsMapNodeList((std.NativeBlock16Part058*)self);
        return nodes;
    }
    internal static unsafe std.ListNodeRef* AsListNodeRef(std.ListBase* self) {
        std.ListNodeRef* nodeRef = (std.ListNodeRef*)self;
        return nodeRef;
    }
    internal static unsafe std.ListNodeRef* GetListNodeRef(std.MapBase* self) {
        std.ListNodeRef* nodeRef = AsListNodeRef((std.ListBase*)self);
        return nodeRef;
    }
    internal static unsafe HWND__** AsHandleArrayAlt(std.MapIteratorTarget* _Val) {
        HWND__** result = (HWND__**)_Val;
        return result;
    }
    /// <summary>
    /// Returns a fixed upper limit on the node count. The allocator argument is not read.
    /// </summary>
    internal static unsafe ulong GetMaxSizeMap(std.MapAllocator* allocator) {
        ulong maxSize = 209622091746699450ul;
        return maxSize;
    }
    internal static unsafe std.MapAllocator* AsMapAllocator(std.MapAllocatorBase* self) {
        std.MapAllocator* allocator = (std.MapAllocator*)self;
        return allocator;
    }
    internal static unsafe std.MapAllocator* GetMapAllocator(std.MapBase* self) {
        std.MapAllocator* allocator = AsMapAllocator((std.MapAllocatorBase*)self);
        return allocator;
    }
    /// <summary>
    /// Performs the same exchange as SwapNodeValue, except the new value comes from a void pointer
    /// slot. The previous node pointer is returned.
    /// </summary>
    internal static unsafe std.MapNode* SwapNodePointer(std.MapNode** _Val, void** _New_val) {
        std.MapNode* result;
        std.MapNode* previous = *_Val;
        *(long*)_Val = *(long*)_New_val;
        result = previous;
        return result;
    }
    /// <summary>
    /// Allocates raw storage for _Count nodes, with the byte count taken from
    /// GetFontDescriptorAllocSize. The nodes are not constructed here.
    /// </summary>
    internal static unsafe std.MapNode* AllocateMapNodes(std.MapAllocator* self, ulong _Count) {
        std.MapNode* nodes = (std.MapNode*)AllocateBytes(GetFontDescriptorAllocSize(_Count));
        return nodes;
    }
    internal static unsafe void* AsMapIteratorPointer(std.MapIteratorTarget* _It) {
        void* result = (void*)_It;
        return result;
    }
    internal static unsafe DocumentDescriptor* AsDocumentDescriptor(DocumentDescriptor* _Arg) {
        DocumentDescriptor* result = _Arg;
        return result;
    }
    /// <summary>
    /// Placement-constructs a 56-byte key-value pair at _Ptr from value. The storage at _Ptr must
    /// already exist, since nothing is allocated.
    /// </summary>
    internal static unsafe void ConstructMapEntry(std.MapAllocator* allocator, std.MapIteratorTarget* _Ptr, std.MapKeyValue* value) {
        ConstructMapValue((std.MapIteratorTarget*)@new(56ul, AsMapIteratorPointer(_Ptr)), AsMapKeyArg(value));
    }
    internal static unsafe void* AsPointerToNodeRef(std.MapNode** _It) {
        void* result = (void*)_It;
        return result;
    }
    internal static unsafe std.MapNode** AsNodeRefVal(std.MapNode** _Val) {
        std.MapNode** result = _Val;
        return result;
    }
    internal static unsafe std.MapNode** AsNodeRefArg(std.MapNode** _Arg) {
        std.MapNode** result = _Arg;
        return result;
    }
    /// <summary>
    /// Same in-place pointer copy as CopyListNode, reached through AsNodeRefArg.
    /// </summary>
    internal static unsafe void CopyMapNodeRef(std.MapNode** _Obj, std.MapNode** source) {
        *(long*)@new(8ul, AsPointerToNodeRef(AsNodeRefVal(_Obj))) = *(long*)AsNodeRefArg(source);
    }
    internal static unsafe std.MapAllocator* AsAllocatorFromFrame(std.MapAllocatorBase* self) {
        std.MapAllocator* allocator = (std.MapAllocator*)self;
        return allocator;
    }
    internal static unsafe std.MapAllocator* GetAllocatorFromMap(std.MapBase* self) {
        std.MapAllocator* allocator = AsAllocatorFromFrame((std.MapAllocatorBase*)self);
        return allocator;
    }
    /// <summary>
    /// Uses the same 88-byte stride as FreeMapBuffer, so 3 nodes release 264 bytes.
    /// </summary>
    internal static unsafe void FreeMapNodes(std.MapAllocator* self, std.MapNode* _Ptr, ulong _Count) {
        DeallocateBytes((void*)_Ptr, _Count * 88ul);
    }
    internal static unsafe void NoOpNodeRelease(std.MapNode** _Obj) {
    }
    /// <summary>
    /// Destroys the value at _Ptr through DestructMapValue with a flag of 0. The allocator is not
    /// read.
    /// </summary>
    internal static unsafe void DestroyMapNode(std.MapAllocator* allocator, std.MapIteratorTarget* _Ptr) {
        DestructMapValue(_Ptr, 0u);
    }
    internal static unsafe std.MapIteratorTarget* AsMapValue(std.MapIteratorTarget* _Val) {
        std.MapIteratorTarget* result = _Val;
        return result;
    }
    internal static unsafe std.MapNode** AsNodeRefArgAlt(std.MapNode** _Arg) {
        std.MapNode** result = _Arg;
        return result;
    }
    internal static unsafe std.MapIterator* AsIteratorArg(std.MapIterator* _Arg) {
        std.MapIterator* result = _Arg;
        return result;
    }
    /// <summary>
    /// Positions the iterator on _Pnode and ties it to _Plist through AdoptContainer. Both steps
    /// are needed so the iterator records both its node and the list that owns it.
    /// </summary>
    internal static unsafe std.NativeBlock8Part036* InitNodeIterator(std.NativeBlock8Part036* self, std.MapNode* _Pnode, std.NativeBlock16Part058* _Plist) {
        *(std.MapNode**)self = _Pnode;
        AdoptContainer((std._Iterator_base0*)self, (void*)_Plist);
        return self;
    }
    internal static unsafe std.NativeBlock16Part058* AsNodeListVal(std.NativeBlock16Part058* _Val) {
        std.NativeBlock16Part058* result = _Val;
        return result;
    }
    internal static unsafe std.NativeBlock16Part058* GetNodeList(std.MapBase* self) {
        std.NativeBlock16Part058* nodes = AsNodeListVal((std.NativeBlock16Part058*)self);
        return nodes;
    }
    internal static unsafe std.MapKeyValue* AsMapKeyArg(std.MapKeyValue* _Arg) {
        std.MapKeyValue* result = _Arg;
        return result;
    }
    /// <summary>
    /// Inserts _Val into the map through EmplaceMapValue. That call fills result, and result is
    /// then returned.
    /// </summary>
    internal static unsafe std.MapIteratorBox* CreateMapIteratorBox(std.MapBaseProxy* self, std.MapIteratorBox* result, std.MapKeyValue* _Val) {
        EmplaceMapValue((std.MapBase*)self, result, AsMapKeyArg(_Val));
        std.MapIteratorBox* box = result;
        return box;
    }
    internal static unsafe DocumentDescriptor* AsDocumentDescriptorArg(DocumentDescriptor* _Arg) {
        DocumentDescriptor* result = _Arg;
        return result;
    }
    /// <summary>
    /// Clears the VARIANT with VariantClear, which releases any value it holds and leaves it empty.
    /// The HRESULT is returned to the caller.
    /// </summary>
    internal static unsafe int ClearVariant(ATL.CComVariant* self) {
        int hr = VariantClear((tagVARIANT*)self);
        return hr;
    }
    /// <summary>
    /// Performs the same clear, but the HRESULT is discarded, so a failure is not reported.
    /// </summary>
    internal static unsafe void ReleaseVariant(ATL.CComVariant* self) {
        int hr = ClearVariant(self);
    }
    /// <summary>
    /// Zeroes 24 bytes and then calls VariantInit to mark the value empty. Any value held before is
    /// dropped without VariantClear, so this must only be used on storage that holds nothing yet.
    /// </summary>
    internal static unsafe ATL.CComVariant* ResetVariant(ATL.CComVariant* self) {
        memset((void*)self, 0, 24ul);
        VariantInit((tagVARIANT*)self);
        return self;
    }
    /// <summary>
    /// Reads the element pointer in the iterator's first slot.
    /// </summary>
    internal static unsafe VariableStorage.PWVariableToStore* GetVariableFirst(std.NativeBlock8Part120* self) {
        VariableStorage.PWVariableToStore* variable = *(VariableStorage.PWVariableToStore**)self;
        return variable;
    }
    /// <summary>
    /// The NoOpListCompare call has no effect. Equality is decided only by the stored pointers.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsSameListIterator(std.NativeBlock8Part106* self, std.NativeBlock8Part106* _Right) {
        NoOpListCompare(self, _Right);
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
    /// Finds the node at _Pos as the base pointer stored first in the block plus _Pos times 40. For
    /// example, _Pos 3 gives base plus 120. There is no bounds check.
    /// </summary>
    internal static unsafe std.NativeBlock40D* ListNodeAt(std.NativeBlock24U* self, ulong _Pos) {
        std.NativeBlock40D* node;
        std.ListProxyBase* proxy = (std.ListProxyBase*)self;
        node = (std.NativeBlock40D*)(*(long*)proxy + (long)(_Pos * 40ul));
        return node;
    }
    internal static unsafe void ClearListProxy(std.NativeBlock24U* self) {
        TidyList(self);
    }
    /// <summary>
    /// Finds the element at _Pos as the base pointer plus _Pos times 80. For example, _Pos 2 gives
    /// base plus 160. There is no bounds check, so the caller must keep _Pos below the element
    /// count.
    /// </summary>
    internal static unsafe VariableStorage.PWVariableToStore* VariableAt(std.NativeBlock24M* self, ulong _Pos) {
        VariableStorage.PWVariableToStore* variable;
        std.VectorProxy* proxy = (std.VectorProxy*)self;
        variable = (VariableStorage.PWVariableToStore*)(*(long*)proxy + (long)(_Pos * 80ul));
        return variable;
    }
    /// <summary>
    /// Builds an iterator on the first element, whose pointer is stored first in the vector, and
    /// ties it to the vector through InitVariableIterator.
    /// </summary>
    internal static unsafe std.NativeBlock8Part120* GetVariableIterator(std.NativeBlock24M* self, std.NativeBlock8Part120* result) {
        std.VectorProxy* proxy = (std.VectorProxy*)self;
        InitVariableIterator(result, *(VariableStorage.PWVariableToStore**)proxy, (std
._Container_base0*)AsVariableProxy(proxy));
        std.NativeBlock8Part120* iterator = result;
        return iterator;
    }
    /// <summary>
    /// Adds _Val to the vector through PushVariable.
    /// </summary>
    internal static unsafe void InsertVariable(std.NativeBlock24M* self, VariableStorage.PWVariableToStore* _Val) {
        PushVariable(self, _Val);
    }
    internal static unsafe void NoOpListCompare(std.NativeBlock8Part106* self, std.NativeBlock8Part106* _Right) {
    }
    /// <summary>
    /// Stores the element pointer in the iterator and then ties the iterator to its vector through
    /// AdoptContainer.
    /// </summary>
    internal static unsafe std.NativeBlock8Part106* InitListIterator(std.NativeBlock8Part106* self, VariableStorage.PWVariableToStore* _Parg, std._Container_base0*
 _Pvector) {
        *(VariableStorage.PWVariableToStore**)self = _Parg;
        AdoptContainer((std._Iterator_base0*)self, (void*)_Pvector);
        return self;
    }
    internal static unsafe void NoOpVariableRange(std.NativeBlock24M* self, VariableStorage.PWVariableToStore* first, VariableStorage.PWVariableToStore* last) {
    }
    internal static unsafe std.ListAllocator* AsListAllocatorCast(std.NativeBlock24U* self) {
        std.ListAllocator* allocator = AsListAllocator((std.ListAllocatorBase*)self);
        return allocator;
    }
    /// <summary>
    /// Destroys each node in [_First, _Last) through DestroyListRange, using the list's allocator.
    /// </summary>
    internal static unsafe void InsertListRange(std.NativeBlock24U* self, std.NativeBlock40D* _First, std.NativeBlock40D* _Last) {
        DestroyListRange(_First, _Last, AsListAllocatorCast(self));
    }
    /// <summary>
    /// Releases _Count list nodes at 40 bytes each, the same stride ListNodeAt uses. For example, 5
    /// nodes release 200 bytes.
    /// </summary>
    internal static unsafe void FreeListNodes(std.ListAllocator* self, std.NativeBlock40D* _Ptr, ulong _Count) {
        DeallocateBytes((void*)_Ptr, _Count * 40ul);
    }
    internal static unsafe std.ListAllocator* AsListAllocator(std.ListAllocatorBase* self) {
        std.ListAllocator* allocator = (std.ListAllocator*)self;
        return allocator;
    }
    /// <summary>
    /// Dereferences the iterator through GetVariableFromIterator. GetVariableValueAlt does exactly
    /// the same.
    /// </summary>
    internal static unsafe VariableStorage.PWVariableToStore* GetVariableValue(std.NativeBlock8Part120* _It) {
        VariableStorage.PWVariableToStore* variable = GetVariableFromIterator(_It);
        return variable;
    }
    internal static unsafe VariableStorage.PWVariableToStore* GetVariableValueAlt(std.NativeBlock8Part120* _It) {
        VariableStorage.PWVariableToStore* variable = GetVariableFromIterator(_It);
        return variable;
    }
    /// <summary>
    /// Clears the allocator part and then initialises the list proxy base, both at the same
    /// address.
    /// </summary>
    internal static unsafe std.ListAllocatorBase* InitListProxy(std.ListAllocatorBase* self, std._Zero_then_variadic_args_t
 tag) {
        ClearListAllocator((std.ListAllocator*)self);
        InitListProxyBase((std.ListProxyBase*)self);
        return self;
    }
    internal static unsafe std.VectorProxy* AsVariableProxy(std.VectorProxy* _Val) {
        std.VectorProxy* result = _Val;
        return result;
    }
    internal static unsafe VariableStorage.PWVariableToStore* AsVariablePointer(VariableStorage.PWVariableToStore*
 _Arg) {
        VariableStorage.PWVariableToStore* result = _Arg;
        return result;
    }
    /// <summary>
    /// Placement-constructs an 80-byte element at _Ptr as a copy of source through
    /// CopyConstructVariable. The storage must already be allocated.
    /// </summary>
    internal static unsafe void ConstructVariable(std.VectorAllocator* allocator, VariableStorage.PWVariableToStore* _Ptr, VariableStorage
.PWVariableToStore* source) {
        CopyConstructVariable((VariableStorage.PWVariableToStore*)@new(80ul, AsVoidVariablePointer(_Ptr)), AsVariablePointer(source));
    }
    /// <summary>
    /// Dereferences the iterator: the pointer in its first slot is passed through GetFirstElement,
    /// which returns it unchanged.
    /// </summary>
    internal static unsafe VariableStorage.PWVariableToStore* GetVariableFromIterator(std.NativeBlock8Part120* self) {
        VariableStorage.PWVariableToStore* variable = GetFirstElement(*(VariableStorage.PWVariableToStore**)self);
        return variable;
    }
    internal static unsafe std.ListAllocator* ClearListAllocator(std.ListAllocator* self) {
        return self;
    }
    /// <summary>
    /// Picks a new capacity that grows by half but is never below _Newsize. For example, capacity
    /// 10 grows to 15: _Newsize 12 gives 15, and _Newsize 20 gives 20. Capacity 0 grows to 0, so
    /// _Newsize always wins for an empty vector.
    /// </summary>
    internal static unsafe ulong ComputeGrowth(std.NativeBlock24M* self, ulong _Newsize) {
        ulong result;
        ulong capacity = GetCapacity(self);
        ulong grown;
        ulong maxSize = GetMaxSize(self);
        // Written as a subtraction so the test itself cannot overflow. When adding half would pass
        // maxSize, the result is clamped to maxSize.
        if (capacity > maxSize - capacity / 2ul) {
            result = maxSize;
        } else {
            grown = capacity + capacity / 2ul;
            if (grown < _Newsize) {
                result = _Newsize;
            } else {
                result = grown;
            }
        }
        return result;
    }
    /// <summary>
    /// Move-constructs [_First, _Last) into _Dest with the vector's allocator and returns the end
    /// of the destination range.
    /// </summary>
    internal static unsafe VariableStorage.PWVariableToStore* MoveVariables(std.NativeBlock24M* self, VariableStorage.PWVariableToStore* _First, VariableStorage.PWVariableToStore* _Last, VariableStorage.PWVariableToStore* _Dest) {
        VariableStorage.PWVariableToStore* end = MoveConstructRange(_First, _Last, _Dest, GetVectorAllocator(self));
        return end;
    }
    /// <summary>
    /// Allocates raw storage for _Count elements, sized by ComputeSlotBytes. No element is
    /// constructed.
    /// </summary>
    internal static unsafe VariableStorage.PWVariableToStore* AllocateVariables(std.VectorAllocator* self, ulong _Count) {
        VariableStorage.PWVariableToStore* variables = (VariableStorage.PWVariableToStore*)AllocateBytes(ComputeSlotBytes(_Count));
        return variables;
    }
    internal static unsafe std.VectorAllocator* GetVectorAllocatorFromFrame(std.NativeBlock24M* self) {
        std.VectorAllocator* allocator = AsAllocatorBase2((std.VectorAllocatorBase*)self);
        return allocator;
    }
    /// <summary>
    /// Performs the same move as MoveVariables but discards the end pointer. The tag only selects
    /// this overload.
    /// </summary>
    internal static unsafe void MoveVariablesAlt(std.NativeBlock24M* self, VariableStorage.PWVariableToStore* _First, VariableStorage.PWVariableToStore* _Last, VariableStorage.PWVariableToStore* _Dest, std.AllocTag tag) {
        MoveConstructRange(_First, _Last, _Dest, GetVectorAllocator(self));
    }
    /// <summary>
    /// Returns a fixed upper limit on the element count. The allocator argument is not read.
    /// </summary>
    internal static unsafe ulong MaxVariableCount(std.VectorAllocator* allocator) {
        ulong maxCount = 230584300921369395ul;
        return maxCount;
    }
    internal static unsafe std.VectorAllocator* AsAllocatorBase2(std.VectorAllocatorBase* self) {
        std.VectorAllocator* allocator = (std.VectorAllocator*)self;
        return allocator;
    }
    internal static unsafe void NoOpVariableIteratorRange(std.NativeBlock8Part120* _First, std.NativeBlock8Part120* _Last) {
    }
    /// <summary>
    /// Points the iterator at the element whose pointer is held in *_UIt.
    /// </summary>
    internal static unsafe void AssignListIterator(std.NativeBlock8Part120* _It, VariableStorage.PWVariableToStore** _UIt) {
        SetListIteratorValue((std.NativeBlock8Part106*)_It, *AsIteratorRef(_UIt));
    }
    internal static unsafe void* AsVoidVariablePointer(VariableStorage.PWVariableToStore* _It) {
        void* result = (void*)_It;
        return result;
    }
    internal static unsafe std.NativeBlock40D* AsListNodeValue(std.NativeBlock40D* _Ptr) {
        std.NativeBlock40D* result = _Ptr;
        return result;
    }
    /// <summary>
    /// Destroys one list node through DestructListNode with a flag of 0. The allocator is not read.
    /// </summary>
    internal static unsafe void FreeListNode(std.ListAllocator* allocator, std.NativeBlock40D* _Ptr) {
        DestructListNode(_Ptr, 0u);
    }
    internal static unsafe VariableStorage.PWVariableToStore* GetVariableIteratorValue(VariableStorage.PWVariableToStore**
 _It) {
        VariableStorage.PWVariableToStore* variable = *_It;
        return variable;
    }
    /// <summary>
    /// Writes the element pointer into the iterator's first slot.
    /// </summary>
    internal static unsafe void SetListIteratorValue(std.NativeBlock8Part106* self, VariableStorage.PWVariableToStore* _It) {
        *(VariableStorage.PWVariableToStore**)self = AsVariableRef(_It);
    }
    internal static unsafe VariableStorage.PWVariableToStore** AsIteratorRef(VariableStorage.PWVariableToStore** _Arg) {
        VariableStorage.PWVariableToStore** result = _Arg;
        return result;
    }
    internal static unsafe VariableStorage.PWVariableToStore* AsVariableArg(VariableStorage.PWVariableToStore*
 _Arg) {
        VariableStorage.PWVariableToStore* result = _Arg;
        return result;
    }
    internal static unsafe VariableStorage.PWVariableToStore* AsVariableRef(VariableStorage.PWVariableToStore* _Ptr) {
        VariableStorage.PWVariableToStore* result = _Ptr;
        return result;
    }
    internal static unsafe VariableStorage.PWVariableToStore* AsVariableArgAlt(VariableStorage.PWVariableToStore* _Arg) {
        VariableStorage.PWVariableToStore* result = _Arg;
        return result;
    }
    /// <summary>
    /// Placement-constructs an 80-byte element at _Ptr from source through MoveConstructVariable.
    /// As with ConstructVariable, the storage must already exist.
    /// </summary>
    internal static unsafe void ConstructVariableAlt(std.VectorAllocator* allocator, VariableStorage.PWVariableToStore* _Ptr, VariableStorage
.PWVariableToStore* source) {
        MoveConstructVariable((VariableStorage.PWVariableToStore*)@new(80ul, AsVoidVariablePointer(_Ptr)), AsVariableArgAlt(source));
    }
    /// <summary>
    /// _localtime64 converts the time to local broken-down time. The result points to runtime-owned
    /// storage that later calls overwrite, or is null when the time cannot be converted.
    /// </summary>
    internal static unsafe tm* GetLocalTime(long* _Time) {
        tm* local = _localtime64(_Time);
        return local;
    }
    /// <summary>
    /// _time64 returns the current time in seconds since the Unix epoch and also stores it in
    /// *_Time when that pointer is not null.
    /// </summary>
    internal static unsafe long GetCurrentTime64(long* _Time) {
        long now = _time64(_Time);
        return now;
    }
    /// <summary>
    /// Returns true when there is no manager or no database descriptor matches the path. Otherwise
    /// it returns whatever LockFromCreateFile reports, so only a matched descriptor can produce
    /// false.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool HandleBeforeDstModification(char* lpFileName) {
        ODMAManagedArx.SheetSetDBDescriptor descriptor = null;
        bool result = true;
        if (null != (object)ODMAManagedArx.SheetSetMgr.Instance) {
            descriptor = ODMAManagedArx.SheetSetMgr.Instance.getDatabaseDescrByFilePath(new string(lpFileName));
            if (null != (object)descriptor) {
                result = descriptor.LockFromCreateFile();
            }
        }
        return result;
    }
    /// <summary>
    /// Negation of AreEqualForwardIterators.
    /// </summary>
    [return: System.Runtime
.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsNotEqualIterator(std.NativeBlock8Part111* self, std.NativeBlock8Part111* _Right) {
        int flag;
        if (!AreEqualForwardIterators(self, _Right)) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }
    /// <summary>
    /// Reads the pointer held in the iterator's first slot.
    /// </summary>
    internal static unsafe ulong* GetHandleValue(std.NativeBlock8Part111* self) {
        ulong* value = *(ulong**)self;
        return value;
    }
    /// <summary>
    /// Starts the IReferenceInfo2 holder empty by clearing its slot through ZeroInitHandleA.
    /// </summary>
    internal static unsafe ATL.AtlMessageRoute* ClearReferenceHolder(ATL.AtlMessageRoute* self) {
        ZeroInitHandleA((ATL.AtlStateNode*)self);
        return self;
    }
    internal static unsafe ATL.ReferenceTarget* GetReferenceTarget(ATL.AtlStateNode* self) {
        ATL.ReferenceTarget* target = *(ATL.ReferenceTarget**)self;
        return target;
    }
    internal static unsafe IReferenceInfo2** AsReferenceInfoArray(ATL.AtlStateNode* self) {
        IReferenceInfo2** references = (IReferenceInfo2**)self;
        return references;
    }
    /// <summary>
    /// Starts the document relation holder empty by clearing its slot through ZeroInitHandleB.
    /// </summary>
    internal static unsafe ATL.AtlChainLink* ClearDocRelationHolder(ATL.AtlChainLink* self) {
        ZeroInitHandleB((ATL.AtlTrailerBlock*)self);
        return self;
    }
    internal static unsafe ATL.DocRelationTarget* GetDocRelationTarget(ATL.AtlTrailerBlock* self) {
        ATL.DocRelationTarget* target = *(ATL.DocRelationTarget**)self;
        return target;
    }
    internal static unsafe IwpsWOdm_DocRelation3** AsDocRelationArray(ATL.AtlTrailerBlock* self) {
        IwpsWOdm_DocRelation3** relations = (IwpsWOdm_DocRelation3**)self;
        return relations;
    }
    /// <summary>
    /// Yields the object id through DereferenceObjectIterator, reading the same address through the
    /// object-iterator view.
    /// </summary>
    internal static unsafe AcDbObjectId* GetObjectIdFromNode(std.NativeBlock8Part114* self) {
        AcDbObjectId* id = DereferenceObjectIterator((std.NativeBlock8Part100*)self);
        return id;
    }
    /// <summary>
    /// Negation of AreEqualObjectIterators.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsNotEqualObjectId(std.NativeBlock8Part100* self, std.NativeBlock8Part100* _Right) {
        int flag;
        if (!AreEqualObjectIterators(self, _Right)) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }
    /// <summary>
    /// Returns a pointer to the value of the node the iterator points at, through
    /// GetNodeValuePointer.
    /// </summary>
    internal static unsafe std.TreeIteratorTarget* GetTreeIteratorTarget(std.TreeIteratorRef* self) {
        std.TreeIteratorTarget* target = GetNodeValuePointer((std.TreeIteratorCompare*)self);
        return target;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsNotEqualTreeIterator(std.TreeIteratorCompare* self, std.TreeIteratorCompare* _Right) {
        int flag;
        if (!AreEqualNodeIterators(self, _Right)) {
            flag = 1;
        } else {
            flag = 0;
        }
        bool result = flag != 0;
        return result;
    }
    /// <summary>
    /// Builds an iterator from the first pointer stored in the tree's head block and ties it to
    /// that head.
    /// </summary>
    internal static unsafe std.TreeIteratorRef* CreateTreeIteratorBox(std.TreeBaseProxy* self, std.TreeIteratorRef* result) {
        std.NativeBlock16Part056* head = GetNodeAllocatorBase(self);
        InitTreeIterator(result, *(long*)head, head);
        std.TreeIteratorRef* iterator = result;
        return iterator;
    }
    /// <summary>
    /// Frees the tree's head with the allocator returned by GetNodeAllocatorTail.
    /// </summary>
    internal static unsafe void ResetTreeHead(std.TreeBaseProxy* self) {
        std.NativeBlock16Part056* head = GetNodeAllocatorBase(self);
        FreeTreeHead(head, GetNodeAllocatorTail(self));
    }
    /// <summary>
    /// Dereferences the element iterator through DereferenceIterator at the same address.
    /// </summary>
    internal static unsafe ReferenceElementDefinition* GetReferenceElement(std.NativeBlock8Part119*
 self) {
        ReferenceElementDefinition* element = DereferenceIterator((std.NativeBlock8Part105*)self);
        return element;
    }
}
