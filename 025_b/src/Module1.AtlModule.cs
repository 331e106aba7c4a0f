/*
 * Gathers small native-interop helpers around ATL COM registration, a registry-script parser,
 * string and byte buffer holders, standard-library list and tree node plumbing, and calls into the
 * managed sheet-set manager. Most methods are thin forwards: casts and identity returns let typed
 * node, allocator or handle pointers reach the native routines that do the work, and exchange
 * helpers store a new pointer and hand back the old one. Buffer holders use one m_pData field in a
 * fixed order: set it to null, allocate, use, then free. Static fields gyv, gji and gkm are shared
 * state read or written here, and each sheet-set call first checks SheetSetMgr.Instance for null.
 */
using System;
using System.Runtime.InteropServices;
using ODMAManagedArx;

internal partial class Module1
{
    /// <summary>
    /// The body is empty, so a publish notification passed here has no effect.
    /// </summary>
    internal static unsafe void IgnorePublishNotification(AcPublishReactor* h, AcPublishSheetInfo* pInfo)
    {
    }

    /// <summary>
    /// Clears _Ptr in place and returns the same pointer, so a caller can reset a handle and use it
    /// in one expression; no other field is touched.
    /// </summary>
    internal static unsafe std.pj* ZeroPointerSlot(std.pj* h)
    {
        std.pj* p = h;
        p->_Ptr = null;
        return p;
    }

    /// <summary>
    /// Reinterprets the factory entry as a PreviewProvider and hands the query to ptc, returning
    /// ptc's HRESULT unchanged; the cast requires the object to really have that layout.
    /// </summary>
    internal static unsafe int QueryPreviewProvider(ATL.AtlFactoryEntry* h, _GUID* iid, void** ppvObject)
    {
        int HRESULT;

        HRESULT = ptc((PreviewProvider*)h, iid, ppvObject);

        return HRESULT;
    }

    /// <summary>
    /// Same forwarding shape as QueryPreviewProvider, but casts to CmdActivate and calls pta.
    /// </summary>
    internal static unsafe int QueryCmdActivate(ATL.AtlProxyTable* h, _GUID* iid, void** ppvObject)
    {
        int HRESULT;

        HRESULT = pta((CmdActivate*)h, iid, ppvObject);

        return HRESULT;
    }

    /// <summary>
    /// Same forwarding shape, casting to SfmCommandHandler and calling psx.
    /// </summary>
    internal static unsafe int QuerySfmCommandHandler(ATL.AtlClassMap* h, _GUID* iid, void** ppvObject)
    {
        int HRESULT;

        HRESULT = psx((SfmCommandHandler*)h, iid, ppvObject);

        return HRESULT;
    }

    /// <summary>
    /// Same forwarding shape, casting to CmdActivateReference and calling psv.
    /// </summary>
    internal static unsafe int QueryCmdActivateReference(ATL.AtlWindowHost* h, _GUID* iid, void** ppvObject)
    {
        int HRESULT;

        HRESULT = psv((CmdActivateReference*)h, iid, ppvObject);

        return HRESULT;
    }

    /// <summary>
    /// Although the handle type differs, this goes to the same pta call as QueryCmdActivate, so
    /// both return the same result for the same object.
    /// </summary>
    internal static unsafe int QueryActivateAlternate(ATL.AtlRegistryNode* h, _GUID* iid, void** ppvObject)
    {
        int HRESULT;

        HRESULT = pta((CmdActivate*)h, iid, ppvObject);

        return HRESULT;
    }

    /// <summary>
    /// A third route into pta with the CmdActivate layout; any change to pta affects
    /// QueryCmdActivate, QueryActivateAlternate and this method together.
    /// </summary>
    internal static unsafe int QueryActivateFallback(ATL.AtlThreadState* h, _GUID* iid, void** ppvObject)
    {
        int HRESULT;

        HRESULT = pta((CmdActivate*)h, iid, ppvObject);

        return HRESULT;
    }

    /// <summary>
    /// The list handle's _Myptr is the node that ngf writes into, and _Val is passed on through
    /// ForwardElementValue.
    /// </summary>
    internal static unsafe void ReplaceNodeValue(std.ListHandle* h, std.BucketRecord* _Val)
    {
        ngf(h, h->_Myptr, ForwardElementValue(_Val));
    }

    /// <summary>
    /// Builds an iterator in the caller's storage p from the handle's _Myptr, with null as the
    /// third argument to InitializeIterator, then returns p.
    /// </summary>
    internal static unsafe std.pj* InitializeFromHandle(std.ListHandle* h, std.pj* p)
    {
        InitializeIterator(p, h->_Myptr, null);
        std.pj* T = p;
        return T;
    }

    /// <summary>
    /// Returns h unchanged; the allocator argument is never read.
    /// </summary>
    internal static unsafe std.NodeBase* ForwardPointer(std.NodeBase* h, std.NodeBase* _Al)
    {
        std.NodeBase* p = h;
        return p;
    }

    /// <summary>
    /// _Val1 only passes through PassThroughPointer and is discarded, so the head is set up solely
    /// by kao on h.
    /// </summary>
    internal static unsafe std.NodeHead* ConstructFromPointer(std.NodeHead* h, std._One_then_variadic_args_t _Unnamed_0, std.NodeBase* _Val1)
    {
        PassThroughPointer(_Val1);
        kao((std.ListNode*)h);
        return h;
    }

    internal static unsafe std.NodeBase* PassThroughPointer(std.NodeBase* _Arg)
    {
        std.NodeBase* h = _Arg;
        return h;
    }

    /// <summary>
    /// Constructs an 8-byte pointer slot in place at _Obj and copies the pointer held in *h into
    /// it; PlaceNew does not allocate, so _Obj must already point at writable storage.
    /// </summary>
    internal static unsafe void CopyLinkIntoAllocation(std.BucketSlot** _Obj, std.BucketSlot** h)
    {
        *(std.BucketSlot**)PlaceNew(8UL, ToVoidBucket(ForwardBucketSlot(_Obj)), default) = *PassThroughPointerPointer(h);
    }

    /// <summary>
    /// Exchange: writes *_New_val into *_Val and returns the earlier *_Val. If *_Val holds A and
    /// *_New_val holds B, *_Val ends as B, A is returned, and *_New_val stays B.
    /// </summary>
    internal static unsafe std.BucketSlot* SwapPointerValues(std.BucketSlot** _Val, std.BucketSlot** _New_val)
    {
        std.BucketSlot* h;
        std.BucketSlot* p = *_Val;
        *_Val = *_New_val;
        h = p;
        return h;
    }

    /// <summary>
    /// Negates IsEqualHandle; the int T step only feeds the one-byte bool that is marshalled back.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqualHandle(std.pj* h, std.pj* _Right)
    {
        int T;

        if (!IsEqualHandle(h, _Right))
        {
            T = 1;
        }
        else
        {
            T = 0;
        }
        bool p = T != 0;
        return p;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEqualHandle(std.pj* h, std.pj* _Right)
    {
        int T;

        // Equality is identity of the node pointer alone, so two handles that both hold null
        // compare equal.
        if (h->_Ptr == _Right->_Ptr)
        {
            T = 1;
        }
        else
        {
            T = 0;
        }
        bool p = T != 0;
        return p;
    }

    internal static unsafe std.BucketRecord* GetDataOffsetPointer(std.pj* h)
    {
        // The element starts 0x10 (16) bytes past the start of the node _Ptr points to, so _Ptr
        // must be a real node, not null.
        std.BucketRecord* p = (std.BucketRecord*)((byte*)h->_Ptr + 0x10L);
        return p;
    }

    internal static unsafe void AllocateAndAssignNode(std.NodeBase* _Unnamed_0, std.BucketRecord* _Ptr, std.BucketRecord* h)
    {
        // Constructs a 32-byte element in place at _Ptr through rpc, using h as the source; the
        // node parameter is not used.
        rpc((std.BucketRecord*)PlaceNew(32UL, ToVoidPointer(_Ptr), default), ForwardElementPointer(h));
    }

    /// <summary>
    /// Same exchange contract as SwapPointerValues: store the new pointer, return the old one.
    /// </summary>
    internal static unsafe std.BucketSlot* ExchangeNodePointers(std.BucketSlot** _Val, std.BucketSlot** _New_val)
    {
        std.BucketSlot* h;
        std.BucketSlot* p = *_Val;
        *_Val = *_New_val;
        h = p;
        return h;
    }

    /// <summary>
    /// Exchange for 64-bit values: *_Val receives *_New_val and its earlier value is returned.
    /// </summary>
    internal static unsafe ulong ExchangeUnsignedValues(ulong* _Val, ulong* _New_val)
    {
        ulong h;
        ulong p = *_Val;
        *_Val = *_New_val;
        h = p;
        return h;
    }

    internal static unsafe std.BucketSlot** PassThroughPointerPointer(std.BucketSlot** _Arg)
    {
        std.BucketSlot** h = _Arg;
        return h;
    }

    /// <summary>
    /// Same as SwapPointerValues, but the new value is read through an untyped pointer and cast to
    /// the slot type.
    /// </summary>
    internal static unsafe std.BucketSlot* ExchangeVoidPointer(std.BucketSlot** _Val, void** _New_val)
    {
        std.BucketSlot* h;
        std.BucketSlot* p = *_Val;
        *_Val = (std.BucketSlot*)*_New_val;
        h = p;
        return h;
    }

    /// <summary>
    /// Reports one type-info entry. A null pctinfo returns a negative failure HRESULT and nothing
    /// is written; h is never read.
    /// </summary>
    internal static unsafe int GetTypeInfoCountAds(ATL.ads* h, uint* pctinfo)
    {
        int HRESULT;

        if (pctinfo == null)
        {
            HRESULT = -2147467261;
        }
        else
        {
            *pctinfo = 1;
            HRESULT = 0;
        }
        return HRESULT;
    }

    /// <summary>
    /// Same behavior as GetTypeInfoCountAds for another interface type.
    /// </summary>
    internal static unsafe int GetTypeInfoCountAdt(ATL.adt* h, uint* pctinfo)
    {
        int HRESULT;

        if (pctinfo == null)
        {
            HRESULT = -2147467261;
        }
        else
        {
            *pctinfo = 1;
            HRESULT = 0;
        }
        return HRESULT;
    }

    /// <summary>
    /// Same behavior as GetTypeInfoCountAds for another interface type.
    /// </summary>
    internal static unsafe int GetTypeInfoCountAdu(ATL.adu* h, uint* pctinfo)
    {
        int HRESULT;

        if (pctinfo == null)
        {
            HRESULT = -2147467261;
        }
        else
        {
            *pctinfo = 1;
            HRESULT = 0;
        }
        return HRESULT;
    }

    /// <summary>
    /// Same behavior as GetTypeInfoCountAds for another interface type.
    /// </summary>
    internal static unsafe int GetTypeInfoCountAdv(ATL.adv* h, uint* pctinfo)
    {
        int HRESULT;

        if (pctinfo == null)
        {
            HRESULT = -2147467261;
        }
        else
        {
            *pctinfo = 1;
            HRESULT = 0;
        }
        return HRESULT;
    }

    /// <summary>
    /// Adds a reference through llw on the IUnknown view and returns the same pointer, so a caller
    /// can add a reference and assign in one step.
    /// </summary>
    internal static unsafe IDispatch* AddRefDispatch(IDispatch* h)
    {
        llw((IUnknown*)h);
        return h;
    }

    /// <summary>
    /// Builds a managed string from the native string before the call; with no manager instance the
    /// update is skipped without any error.
    /// </summary>
    internal static unsafe void UpdateSheetSetServerCopy(std.BucketRecord* sDBName)
    {
        if (null != SheetSetMgr.Instance)
        {
            SheetSetMgr.Instance.UpdateServerCopy(new string(GetCharHandle(sDBName)));
        }
    }

    internal static unsafe AcGePoint3d* CopyExtentsToPoint(AcDbExtents* h, AcGePoint3d* p)
    {
        // The cast makes nid read the point stored at the very start of the extents; the copy goes
        // into p, which is returned.
        nid(p, (AcGePoint3d*)h);
        AcGePoint3d* T = p;
        return T;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNullBstr(ATL.CComBSTR* h)
    {
        int T;

        if (h->m_str == null)
        {
            T = 1;
        }
        else
        {
            T = 0;
        }
        bool p = T != 0;
        return p;
    }

    /// <summary>
    /// Returns a new BSTR with the same byte length as the source, or null when the source is null;
    /// the caller owns the copy and must free it. Copying by byte length keeps any embedded zero
    /// characters.
    /// </summary>
    internal static unsafe char* CloneBstrString(ATL.CComBSTR* h)
    {
        char* p;

        if (IsNullBstr(h))
        {
            p = null;
        }
        else if (h->m_str != null)
        {
            p = SysAllocStringByteLen(h->m_str, SysStringByteLen(h->m_str));
        }
        else
        {
            p = SysAllocStringByteLen(null, 0);
        }
        return p;
    }

    /// <summary>
    /// Stores the flag in the shared static gyv; nothing in this file reads it back.
    /// </summary>
    internal static void SetDstReopening([MarshalAs(UnmanagedType.U1)] bool bDSTReopening)
    {
        gyv = bDSTReopening;
    }

    /// <summary>
    /// Placement form: returns _Where unchanged and ignores the size and tag, so each construction
    /// through it depends on caller storage of at least the stated size.
    /// </summary>
    internal static unsafe void* PlaceNew(ulong _Unnamed_0, void* _Where, d.__clr_placement_new_t _Unnamed_2)
    {
        void* h = _Where;
        return h;
    }

    internal static void NoOpInitialize()
    {
    }

    /// <summary>
    /// Forwards to nin with the entry viewed as a CAtlModule.
    /// </summary>
    internal static unsafe void ExitAtlModule(ATL.AtlCacheEntry* h)
    {
        nin((ATL.CAtlModule*)h);
    }

    /// <summary>
    /// Returns the same negative failure HRESULT every time without touching the registry, so
    /// resource-ID registration through this path never succeeds.
    /// </summary>
    internal static unsafe int RegisterModuleByResourceId(ATL.CComModule* h, uint nResID, int bRegister, ATL._ATL_REGMAP_ENTRY* pMapEntries)
    {
        int HRESULT;

        HRESULT = -2147467259;
        return HRESULT;
    }

    /// <summary>
    /// Same fixed failure as RegisterModuleByResourceId, for the resource-name form.
    /// </summary>
    internal static unsafe int RegisterModuleByResourceName(ATL.CComModule* h, char* lpszRes, int bRegister, ATL._ATL_REGMAP_ENTRY* pMapEntries)
    {
        int HRESULT;

        HRESULT = -2147467259;
        return HRESULT;
    }

    /// <summary>
    /// Resource-ID registration that does real work, delegated to nja on the CAtlModule view.
    /// </summary>
    internal static unsafe int RegisterAtlModuleById(ATL.CComModule* h, uint nResID, int bRegister, ATL._ATL_REGMAP_ENTRY* pMapEntries)
    {
        int HRESULT;

        HRESULT = nja((ATL.CAtlModule*)h, nResID, bRegister, pMapEntries);
        return HRESULT;
    }

    internal static unsafe IRegistrarBase* AddRefRegistrar(IRegistrarBase* h)
    {
        llw((IUnknown*)h);
        return h;
    }

    /// <summary>
    /// Runs njd on the vector and returns it; the stored key and value strings are freed only by
    /// DestroyExpansionVectorPairs.
    /// </summary>
    internal static unsafe ATL.CExpansionVector* ClearExpansionVector(ATL.CExpansionVector* h)
    {
        njd((ATL.adz*)h);
        return h;
    }

    /// <summary>
    /// Fails with the same negative HRESULT on every call and never writes *ppvObject.
    /// </summary>
    internal static unsafe int QueryRegObjectInterface(ATL.CRegObject* h, _GUID* iid, void** ppvObject)
    {
        int HRESULT;

        HRESULT = -2147467263;
        return HRESULT;
    }

    /// <summary>
    /// Returns a fixed 1, and ReleaseRegObject returns a fixed 0, so reference counting does not
    /// control this object's lifetime.
    /// </summary>
    internal static unsafe uint AddRefRegObject(ATL.CRegObject* h)
    {
        uint T;

        T = 1;
        return T;
    }

    internal static unsafe uint ReleaseRegObject(ATL.CRegObject* h)
    {
        uint T;

        T = 0;
        return T;
    }

    /// <summary>
    /// Forwards to njo without freeing the element strings; use DestroyExpansionVectorPairs when
    /// the vector owns them.
    /// </summary>
    internal static unsafe void DestroyExpansionVector(ATL.adz* h)
    {
        njo(h);
    }

    /// <summary>
    /// For each index below njm's count, pdp frees the key from njn and the value from nkw; njo
    /// then runs on the vector. The count is read again on each pass, and the method returns 0 in
    /// every case.
    /// </summary>
    internal static unsafe int DestroyExpansionVectorPairs(ATL.CExpansionVector* h)
    {
        int HRESULT;
        for (int T = 0; T < njm((ATL.adz*)h); T++)
        {
            pdp(*njn((ATL.adz*)h, T));
            pdp(*nkw((ATL.adz*)h, T));
        }
        njo((ATL.adz*)h);
        HRESULT = 0;
        return HRESULT;
    }

    /// <summary>
    /// Sizes come in characters and are turned into bytes: maxSize 10 gives 20 bytes, and "abc"
    /// needs (3 + 1) * 2 = 8 bytes including the terminator. The result is true only when
    /// SecureMemoryCopy returns 0.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool CopyStringSecure(char* dest, ulong maxSize, char* src)
    {
        int T;

        if (0 == SecureMemoryCopy(dest, maxSize * 2, src, ((ulong)(ocslen(src) + 1)) * 2))
        {
            T = 1;
        }
        else
        {
            T = 0;
        }
        bool p = T != 0;
        return p;
    }

    /// <summary>
    /// Clears m_pData without freeing it, so any earlier buffer stays with whoever holds it.
    /// </summary>
    internal static unsafe ATL.AtlHandleSlot* ResetCStringHolder(ATL.AtlHandleSlot* h)
    {
        ATL.AtlHandleSlot* p = h;
        p->m_pData = null;
        return p;
    }

    /// <summary>
    /// pdp frees the buffer first, then the field is cleared, so a later release or detach finds no
    /// buffer.
    /// </summary>
    internal static unsafe void ReleaseStringHolder(ATL.AtlHandleSlot* h)
    {
        pdp(h->m_pData);
        h->m_pData = null;
    }

    /// <summary>
    /// Disposal is only a release through ReleaseStringHolder.
    /// </summary>
    internal static unsafe void DisposeStringHolder(ATL.AtlHandleSlot* h)
    {
        ReleaseStringHolder(h);
    }

    /// <summary>
    /// Stores the pointer as given; a buffer already in m_pData is overwritten, not freed.
    /// </summary>
    internal static unsafe void AttachStringBuffer(ATL.AtlHandleSlot* h, char* p)
    {
        h->m_pData = p;
    }

    /// <summary>
    /// Returns the slot address unchanged; the size argument is ignored.
    /// </summary>
    internal static unsafe void* GetBufferAddress(ulong _Unnamed_0, char** p)
    {
        void* h = p;
        return h;
    }

    /// <summary>
    /// The body is empty, so neither the buffer nor the slot is touched.
    /// </summary>
    internal static unsafe void NoOpFreeBuffer(void* buffer, char** slot)
    {
    }

    /// <summary>
    /// Copies the pointer value in *_t into h-&gt;_t; the slot _t keeps its value.
    /// </summary>
    internal static unsafe ATL.adz.aea* AssignStringBufferPointer(ATL.adz.aea* h, char** _t)
    {
        h->_t = *_t;
        return h;
    }

    /// <summary>
    /// Passes ownership of the buffer to the caller and leaves the holder empty, so a later
    /// ReleaseStringHolder will not free it.
    /// </summary>
    internal static unsafe char* DetachStringBuffer(ATL.AtlHandleSlot* h)
    {
        char* p;
        char* T = h->m_pData;
        h->m_pData = null;
        p = T;
        return p;
    }

    /// <summary>
    /// Returns lp unchanged; the second argument is not used.
    /// </summary>
    internal static unsafe char* T2COLE_EX(char* lp, uint _Unnamed_1)
    {
        char* h = lp;
        return h;
    }

    internal static unsafe ATL.aec* InitializeCStringBuffer(ATL.aec* h)
    {
        ATL.aec* p = h;
        p->m_pData = null;
        return p;
    }

    /// <summary>
    /// Frees m_pData but leaves the pointer in place, so InitializeCStringBuffer or a new
    /// allocation must follow before the holder is freed again.
    /// </summary>
    internal static unsafe void FreeCStringBuffer(ATL.aec* h)
    {
        FreeMemory(h->m_pData);
    }

    /// <summary>
    /// Allocates with malloc. On null, ThrowOnFailedHResult gets a failure HRESULT before m_pData
    /// is assigned. A buffer already held is not freed first.
    /// </summary>
    internal static unsafe void AllocateCStringBytes(ATL.aec* h, ulong nBytes)
    {
        char* p = (char*)AllocateRawMemory(nBytes);
        if (p == null)
        {
            ThrowOnFailedHResult(-2147024882);
        }
        h->m_pData = p;
    }

    /// <summary>
    /// Passes the element count and a width of 2 bytes per character to nmf, then allocates through
    /// nkm; 5 characters send (5, 2) to nmf.
    /// </summary>
    internal static unsafe char* GetCStringBufferForElements(ATL.aec* h, ulong nElements)
    {
        char* p = nkm(h, nmf(nElements, 2UL));
        return p;
    }

    /// <summary>
    /// Reads the thread's last Win32 error and turns it into an HRESULT with HRESULT_FROM_WIN32.
    /// </summary>
    internal static int GetLastErrorHResult()
    {
        int HRESULT;
        uint nLastError = GetLastError();

        HRESULT = HRESULT_FROM_WIN32(nLastError);
        return HRESULT;
    }

    /// <summary>
    /// Copies the shared flag gji to the caller; a null pointer returns a negative failure HRESULT
    /// and nothing is written.
    /// </summary>
    internal static unsafe int GetEnabledFlag(bool* pbEnabled)
    {
        int HRESULT;

        if (pbEnabled == null)
        {
            HRESULT = -2147467261;
        }
        else
        {
            *pbEnabled = gji;
            HRESULT = 0;
        }
        return HRESULT;
    }

    internal static unsafe int DeleteCriticalSectionSafe(ATL.CComSafeDeleteCriticalSection* h)
    {
        int HRESULT;

        HRESULT = EnterSection((ATL.CComCriticalSection*)h);
        return HRESULT;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsCaseInsensitiveEqual(char* k1, char* k2)
    {
        bool p;

        // lstrcmpiW compares without regard to case, and zero means the strings match.
        if (lstrcmpiW(k1, k2) == 0)
        {
            p = true;
        }
        else
        {
            p = false;
        }
        return p;
    }

    /// <summary>
    /// nkv returns -1 when the key is absent, which gives null. Otherwise the value at that index
    /// is returned directly, not copied, so the vector still owns it.
    /// </summary>
    internal static unsafe char* LookupRegistryValueByKey(ATL.adz* h, char** key)
    {
        char* p;
        int nRetVal = nkv(h, key);
        if (nRetVal == -1)
        {
            p = null;
        }
        else
        {
            p = *nkw(h, nRetVal);
        }
        return p;
    }

    internal static unsafe char* OLE2CT_EX(char* lp, uint _Unnamed_1)
    {
        char* h = lp;
        return h;
    }

    /// <summary>
    /// The product is formed in 64 bits so it cannot wrap: 70000 * 70000 = 4,900,000,000 exceeds
    /// 4,294,967,295, so the error HRESULT returns and *piResult is untouched, while 65535 * 65537
    /// = 4,294,967,295 fits exactly.
    /// </summary>
    internal static unsafe int MultiplyUnsignedChecked(uint* piResult, uint iLeft, uint iRight)
    {
        int HRESULT;
        ulong tRes = (ulong)iLeft * iRight;

        if (tRes > 0x00FFFFFFFF)
        {
            HRESULT = HRESULT_FROM_WIN32(534);
        }
        else
        {
            *piResult = (uint)tRes;
            HRESULT = 0;
        }
        return HRESULT;
    }

    /// <summary>
    /// A zero size succeeds and copies nothing, even with null pointers. A null destination returns
    /// 22 (EINVAL). A null source or a destination smaller than the source zeroes the whole
    /// destination, then returns 22 or 34 (ERANGE). Otherwise the bytes are copied and 0 returns.
    /// </summary>
    internal static unsafe int SecureMemoryCopy(void* _Destination, ulong _DestinationSize, void* _Source, ulong _SourceSize)
    {
        int HRESULT = default;

        bool T;
        if (_SourceSize == 0)
        {
            HRESULT = 0;
        }
        else
        {
            if (_Destination != null)
            {
                T = true;
            }
            else
            {
                T = false;
            }

            int T2;
            int T3;
            if (Convert.ToInt32(T) == 0)
            {
                *_errno() = 22;
                _invalid_parameter_noinfo();
                HRESULT = 22;
            }
            else if (_Source == null || _DestinationSize < _SourceSize)
            {
                // Wipes the destination so it holds no partial or stale data when the copy is
                // refused.
                memset(_Destination, 0, _DestinationSize);

                if (_Source != null)
                {
                    T2 = Convert.ToInt32(true);
                }
                else
                {
                    T2 = 0;
                }
                if (T2 == 0)
                {
                    *_errno() = 22;
                    _invalid_parameter_noinfo();
                    HRESULT = 22;
                }
                else
                {
                    if (_DestinationSize >= _SourceSize)
                    {
                        T3 = Convert.ToInt32(true);
                    }
                    else
                    {
                        T3 = 0;
                    }
                    if (T3 == 0)
                    {
                        *_errno() = 34;
                        _invalid_parameter_noinfo();
                        HRESULT = 34;
                    }
                    else
                    {
                        HRESULT = 22;
                    }
                }
            }
            else
            {
                // The full copy runs only when both pointers are non-null and the destination is
                // at least as large as the source.
                memcpy(_Destination, _Source, _SourceSize);
                HRESULT = 0;
            }
        }
        return HRESULT;
    }

    /// <summary>
    /// Sends any nonzero result from SecureMemoryCopy to AfxCrtErrorCheck, which raises the
    /// matching exception.
    /// </summary>
    internal static unsafe void SecureMemoryCopyOrThrow(void* _S1, ulong _S1max, void* _S2, ulong _N)
    {
        AfxCrtErrorCheck(SecureMemoryCopy(_S1, _S1max, _S2, _N));
    }

    /// <summary>
    /// Forwards to nle with a count of one character.
    /// </summary>
    internal static unsafe int ParseBufferTokenAdvance(ATL.CRegParser.CParseBuffer* h, char* pch)
    {
        int HRESULT;
        int cChar = 1;

        HRESULT = nle(h, pch, cChar);
        return HRESULT;
    }

    internal static unsafe int DeleteRegistryValue(ATL.CRegKey* h, char* lpszValue)
    {
        int HRESULT;

        // The Win32 status from RegDeleteValueW is returned as is, not converted to an HRESULT.
        HRESULT = RegDeleteValueW(h->m_hKey, lpszValue);
        return HRESULT;
    }

    /// <summary>
    /// Returns the first occurrence of ch, or null when lpsz is null or ch never appears. Searching
    /// for the terminator itself gives null, because the loop stops before comparing it.
    /// </summary>
    internal static unsafe char* FindCharacterInString(char* lpsz, [MarshalAs(UnmanagedType.U2)] char ch)
    {
        char* p;

        char* lpszRet = null;

        if (lpsz == null)
        {
            p = null;
        }
        else
        {
            while (lpsz[0] != 0)
            {
                if (lpsz[0] == ch)
                {
                    lpszRet = lpsz;
                    break;
                }
                // CharNextW decides how far each step moves, rather than a fixed one char.
                lpsz = CharNextW(lpsz);
            }
            p = lpszRet;
        }
        return p;
    }

    /// <summary>
    /// Compares the text, ignoring case, against the four shared strings in order, writes the
    /// matching type code to *vt and returns 1. No match writes 0 and returns 0, so 0 here means
    /// not recognized; vt must be non-null.
    /// </summary>
    internal static unsafe int ParseValueType(char* szValueType, ushort* vt)
    {
        int HRESULT;

        if (lstrcmpiW(szValueType, gjt) == 0)
        {
            *vt = 8;
            HRESULT = 1;
        }
        else if (lstrcmpiW(szValueType, gju) == 0)
        {
            *vt = 16392;
            HRESULT = 1;
        }
        else if (lstrcmpiW(szValueType, gjv) == 0)
        {
            *vt = 19;
            HRESULT = 1;
        }
        else if (lstrcmpiW(szValueType, gjw) == 0)
        {
            *vt = 17;
            HRESULT = 1;
        }
        else
        {
            *vt = 0;
            HRESULT = 0;
        }
        return HRESULT;
    }

    /// <summary>
    /// A null value returns 13 without touching the registry. Otherwise the data size counts the
    /// terminator, in bytes: "abc" gives (3 + 1) * 2 = 8. The Win32 status returns unconverted.
    /// </summary>
    internal static unsafe int SetRegistryStringValue(ATL.CRegKey* h, char* pszValueName, char* pszValue, uint dwType)
    {
        int HRESULT;

        bool T;
        if (pszValue != null)
        {
            T = true;
        }
        else
        {
            T = false;
        }
        int T2;
        if (Convert.ToInt32(T) == 0)
        {
            T2 = 13;
        }
        else
        {
            T2 = RegSetValueExW(h->m_hKey, pszValueName, default, dwType, (byte*)pszValue, ((uint)wcslen(pszValue) + 1) * 2);
        }
        HRESULT = T2;
        return HRESULT;
    }

    /// <summary>
    /// Same null-first setup as InitializeCStringBuffer, for the aef holder.
    /// </summary>
    internal static unsafe ATL.aef* InitializeAtlBuffer(ATL.aef* h)
    {
        ATL.aef* p = h;
        p->m_pData = null;
        return p;
    }

    /// <summary>
    /// Frees m_pData and leaves the pointer set, as FreeCStringBuffer does.
    /// </summary>
    internal static unsafe void FreeAtlBuffer(ATL.aef* h)
    {
        FreeMemory(h->m_pData);
    }

    /// <summary>
    /// Same allocate-then-check order as AllocateCStringBytes.
    /// </summary>
    internal static unsafe void AllocateAtlBuffer(ATL.aef* h, ulong nBytes)
    {
        char* p = (char*)AllocateRawMemory(nBytes);
        if (p == null)
        {
            ThrowOnFailedHResult(-2147024882);
        }
        h->m_pData = p;
    }

    /// <summary>
    /// Passes a width of 2 bytes per element to nmf, then allocates through nlt.
    /// </summary>
    internal static unsafe char* GetAtlBufferForElements(ATL.aef* h, ulong nElements)
    {
        char* p = nlt(h, nmf(nElements, 2UL));
        return p;
    }

    internal static unsafe char* GetAtlBufferPointer(ATL.aef* h)
    {
        char* p = h->m_pData;
        return p;
    }

    internal static unsafe ATL.aeg* InitializeAtlByteBuffer(ATL.aeg* h)
    {
        ATL.aeg* p = h;
        p->m_pData = null;
        return p;
    }

    internal static unsafe void FreeAtlByteBuffer(ATL.aeg* h)
    {
        FreeMemory(h->m_pData);
    }

    /// <summary>
    /// Thin wrapper over malloc, which can return null; callers check for that.
    /// </summary>
    internal static unsafe void* AllocateRawMemory(ulong nBytes)
    {
        void* p = malloc(nBytes);
        return p;
    }

    /// <summary>
    /// Byte-buffer form of the same allocate, check, then store order.
    /// </summary>
    internal static unsafe void AllocateByteBuffer(ATL.aeg* h, ulong nBytes)
    {
        byte* p = (byte*)AllocateRawMemory(nBytes);
        if (p == null)
        {
            ThrowOnFailedHResult(-2147024882);
        }
        h->m_pData = p;
    }

    /// <summary>
    /// A zero left factor returns 0 at once, so the division below never divides by zero. With
    /// tLeft 2 and tRight ulong.MaxValue, ulong.MaxValue / 2 is below tRight, so the error returns
    /// and *ptResult is untouched.
    /// </summary>
    internal static unsafe int MultiplyUInt64Checked(ulong* ptResult, ulong tLeft, ulong tRight)
    {
        int HRESULT;

        if (tLeft == 0)
        {
            *ptResult = 0;
            HRESULT = 0;
        }
        else if ((ulong.MaxValue / tLeft) < tRight)
        {
            HRESULT = HRESULT_FROM_WIN32(534);
        }
        else
        {
            *ptResult = tLeft * tRight;
            HRESULT = 0;
        }

        return HRESULT;
    }

    /// <summary>
    /// One byte per element, so nmf receives (nElements, 1) before nmd allocates.
    /// </summary>
    internal static unsafe byte* GetByteBufferForElements(ATL.aeg* h, ulong nElements)
    {
        byte* p = nmd(h, nmf(nElements, 1UL));
        return p;
    }

    /// <summary>
    /// Maps '0' to '9' onto 0 to 9 and both cases of 'A' to 'F' onto 10 to 15: 'c' gives 12. Any
    /// other character gives 0, which looks the same as '0'.
    /// </summary>
    internal static byte HexDigitValue([MarshalAs(UnmanagedType.U2)] char ch)
    {
        byte p;
        switch (ch)
        {
            case '0':
            case '1':
            case '2':
            case '3':
            case '4':
            case '5':
            case '6':
            case '7':
            case '8':
            case '9':
                p = (byte)(ch - '0');
                break;

            case 'A':
            case 'B':
            case 'C':
            case 'D':
            case 'E':
            case 'F':
                p = (byte)(ch - 'A' + 10);
                break;
            case 'a':
            case 'b':
            case 'c':
            case 'd':
            case 'e':
            case 'f':
                p = (byte)(ch - 'a' + 10);
                break;
            default:
                p = 0;
                break;
        }

        return p;
    }

    internal static unsafe byte* GetByteBufferPointer(ATL.aeg* h)
    {
        byte* p = h->m_pData;
        return p;
    }

    /// <summary>
    /// Codes 0 and 80 pass through; 12 raises a memory exception; all others, including 22 and 34,
    /// raise an invalid-argument exception. The code is returned only when no exception is raised.
    /// </summary>
    internal static int AfxCrtErrorCheck(int error)
    {
        switch (error)
        {
            case 0:
                break;
            case 12: /*ENOMEM*/
                AfxThrowMemoryException();
                break;
            case 80: /*STRUNCATE*/
                break;
            case 34: /*ERANGE*/
            case 22: /*EINVAL*/
                AfxThrowInvalidArgException();
                break;
            default:
                AfxThrowInvalidArgException();
                break;
        }
        return error;
    }

    /// <summary>
    /// Copies with wcsncpy_s and sends the result through AfxCrtErrorCheck, so only 0 or 80 comes
    /// back.
    /// </summary>
    internal static unsafe int SecureWideStringCopy(char* _Dest, ulong _SizeInChars, char* _Source, ulong _Count)
    {
        int p = AfxCrtErrorCheck(wcsncpy_s(_Dest, _SizeInChars, _Source, _Count));
        return p;
    }

    internal static unsafe HKEY__* GetRegistryKeyHandle(ATL.CRegKey* h)
    {
        HKEY__* p = h->m_hKey;
        return p;
    }

    internal static unsafe void CloseRegistryKey(ATL.CRegKey* h)
    {
        // Forwards to nmt with the registry key object.
        nmt(h);
    }

    internal static int ConvertWin32ErrorToHResult(uint nError)
    {
        int HRESULT;

        HRESULT = HRESULT_FROM_WIN32(nError);
        return HRESULT;
    }

    internal static unsafe int GetParserErrorCode(ATL.CRegParser* h, uint error)
    {
        int HRESULT;

        // Ignores the error argument and returns the same negative HRESULT every time.
        HRESULT = -2147352567;
        return HRESULT;
    }

    /// <summary>
    /// Returns 1 for tab, line feed, carriage return and space, and 0 for any other character; h is
    /// not read.
    /// </summary>
    internal static unsafe int IsWhitespaceChar(ATL.CRegParser* h, [MarshalAs(UnmanagedType.U2)] char ch)
    {
        int T;
        switch (ch)
        {
            case '\t':
            case '\n':
            case '\r':
            case ' ':
                T = 1;
                break;

            default:
                T = 0;
                break;
        }
        return T;
    }

    internal static unsafe char* GetCStringBufferPointer(ATL.aec* h)
    {
        char* p = h->m_pData;
        return p;
    }

    /// <summary>
    /// Name-based form of RegisterAtlModuleById, also delegated to nja.
    /// </summary>
    internal static unsafe int RegisterAtlModuleByName(ATL.CComModule* h, char* lpszRes, int bRegister, ATL._ATL_REGMAP_ENTRY* pMapEntries)
    {
        int HRESULT;

        HRESULT = nja((ATL.CAtlModule*)h, lpszRes, bRegister, pMapEntries);
        return HRESULT;
    }

    internal static unsafe void RaiseExceptionWrapper(uint dwExceptionCode, uint dwExceptionFlags)
    {
        // No exception arguments are passed: the count is the default and the array is null.
        RaiseException(dwExceptionCode, dwExceptionFlags, default, null);
    }

    /// <summary>
    /// For reason 1, returns 0 at once when gkm is set. Otherwise nnk sets up the module with the
    /// object map, instance and library ID, and a negative result runs nnq and returns 0. Reason 0
    /// runs nnq. Every other path returns 1.
    /// </summary>
    internal static unsafe int ModuleDllMain(ATL.CComModule* h, HINSTANCE__* hInstance, uint dwReason, void* reserved, ATL._ATL_OBJMAP_ENTRY30* pObjMap, _GUID* pLibID)
    {
        if (dwReason == 1)
        {
            if (gkm)
            {
                return 0;
            }

            if (nnk(h, pObjMap, hInstance, pLibID) < 0)
            {
                nnq(h);
                return 0;
            }
        }
        else if (dwReason == 0)
        {
            nnq(h);
        }

        return 1;
    }

    internal static unsafe void ClearTreeNodes(std.ael* h)
    {
        ClearTreeNodeTree((std.aex*)h);
    }

    /// <summary>
    /// Climbs two parent windows from hTree, then goes down to child 30130 and its child 30140; the
    /// result depends on that exact window nesting.
    /// </summary>
    internal static unsafe HWND__* GetNestedDialogItem(HWND__* hTree)
    {
        HWND__* p;
        HWND__* hwndParent = GetParent(hTree);
        HWND__* hwndGrantParent = GetParent(hwndParent);
        HWND__* hwndGrantGrantParent = GetDlgItem(hwndGrantParent, 30130);
        p = GetDlgItem(hwndGrantGrantParent, 30140);
        return p;
    }

    internal static unsafe std.aev* GetTreeHeadNode(std.aeu* h)
    {
        std.aev* p = WrapTreeNode(GetTreeValueNode(h));
        return p;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqualTreeIterator(std.aew* h, std.aew* _Right)
    {
        int T;

        if (!IsTreeIteratorEqual(h, _Right))
        {
            T = 1;
        }
        else
        {
            T = 0;
        }
        bool p = T != 0;
        return p;
    }

    /// <summary>
    /// Writes into p an iterator for the node that ntu returns for _Keyval, tied to the tree's list
    /// head.
    /// </summary>
    internal static unsafe std.aeu* LowerBoundTreeNode(std.aex* h, std.aeu* p, int* _Keyval)
    {
        pua(p, ntu(h, _Keyval), GetTreeListHead(h));
        std.aeu* T = p;
        return T;
    }

    /// <summary>
    /// The head's first pointer-sized field is read as the starting node for the iterator.
    /// </summary>
    internal static unsafe std.aeu* GetTreeHeadIterator(std.aex* h, std.aeu* p)
    {
        std.NativeBlock16Part062* T = GetTreeListHead(h);
        pua(p, *(std.aey**)T, T);
        std.aeu* T2 = p;
        return T2;
    }

    /// <summary>
    /// Passes the list head and the allocator view of the same object to ntv.
    /// </summary>
    internal static unsafe void ClearTreeNodeTree(std.aex* h)
    {
        std.NativeBlock16Part062* p = GetTreeListHead(h);
        ntv(p, GetTreeAllocator(h));
    }

    internal static unsafe std.aev* WrapTreeNode(std.aev* _Val)
    {
        std.aev* h = IdentityTreeValue(_Val);
        return h;
    }

    internal static unsafe std.aev* GetTreeValueNode(std.aeu* h)
    {
        std.aev* p = GetTreeNodeValuePointer((std.aew*)h);
        return p;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsTreeIteratorEqual(std.aew* h, std.aew* _Right)
    {
        int T;

        // Iterators are equal only when they hold the same node pointer.
        if (h->_Ptr == _Right->_Ptr)
        {
            T = 1;
        }
        else
        {
            T = 0;
        }
        bool p = T != 0;
        return p;
    }

    /// <summary>
    /// Stores the node, then registers the iterator with _Plist through iio.
    /// </summary>
    internal static unsafe std.NativeBlock8Part040* InitializeIteratorFromNode(std.NativeBlock8Part040* h, std.aey* _Pnode, std.NativeBlock16Part062* _Plist)
    {
        std.NativeBlock8Part040* p = h;
        p->_Ptr = _Pnode;
        iio((std._Iterator_base0*)p, _Plist);
        return p;
    }

    internal static unsafe std.NativeBlock16Part062* GetTreeListHead(std.aex* h)
    {
        std.NativeBlock16Part062* p = IdentityTreeList((std.NativeBlock16Part062*)h);
        return p;
    }

    internal static unsafe std.afb* GetTreeAllocator(std.aex* h)
    {
        std.afb* p = CastToTreeAllocator((std.afd*)h);
        return p;
    }

    internal static unsafe std.aev* GetTreeNodeValuePointer(std.aew* h)
    {
        // A tree node's value starts 32 bytes past the node start.
        std.aev* p = (std.aev*)((byte*)h->_Ptr + 32);
        return p;
    }

    internal static unsafe std.afb* CastToTreeAllocator(std.afd* h)
    {
        std.afb* p = (std.afb*)h;
        return p;
    }

    internal static unsafe void AppendStringToTreeEntry(std.it* _Unnamed_0, std.BucketRecord* _Ptr, a.ls* h)
    {
        // Constructs a 32-byte string element in place at _Ptr from h through hzk; the first
        // argument is not used.
        hzk((std.BucketRecord*)PlaceNew(32UL, ToVoidPointer(_Ptr), default), (char*)ForwardLs(h));
    }

    internal static unsafe int CopyWideStringBuffer(a.om* _Destination, char* _Source, ulong _Count)
    {
        // Destination capacity is fixed at 520 characters whatever the real size of _Destination,
        // and the wcsncpy_s result is returned without AfxCrtErrorCheck.
        int p = wcsncpy_s((char*)_Destination, 520, _Source, _Count);
        return p;
    }

    internal static unsafe std.aev* IdentityTreeValue(std.aev* _Val)
    {
        std.aev* h = _Val;
        return h;
    }

    internal static unsafe std.NativeBlock16Part062* IdentityTreeList(std.NativeBlock16Part062* _Val)
    {
        std.NativeBlock16Part062* h = _Val;
        return h;
    }

    /// <summary>
    /// _Val1 only passes through an identity call; ConstructTreeSentinel does the setup, using the
    /// tag that iez returns.
    /// </summary>
    internal static unsafe std.afg* InitializeTreeWithAllocator(std.afg* h, std._One_then_variadic_args_t _Unnamed_0, std.afc* _Val1, std._Zero_then_variadic_args_t* _Unnamed_3)
    {
        IdentityIteratorPointer(_Val1);
        ConstructTreeSentinel((std.afd*)h, *iez(_Unnamed_3));
        return h;
    }

    internal static unsafe std.NativeBlock16Part062* GetTreeListRoot(std.aex* h)
    {
        std.NativeBlock16Part062* p = IdentityTreeListNode((std.NativeBlock16Part062*)h);
        return p;
    }

    internal static unsafe std.aey* AllocateTreeNodeBlock(std.afb* h, ulong _Count)
    {
        // Requests CheckedByteCountFor72(_Count) bytes from ibv, at 72 bytes per node.
        std.aey* p = (std.aey*)ibv(CheckedByteCountFor72(_Count));
        return p;
    }

    internal static unsafe std.afd* ConstructTreeSentinel(std.afd* h, std._Zero_then_variadic_args_t _unnamed_)
    {
        IdentityTreeAllocator((std.afb*)h);
        // nuq sets up the head on the sentinel viewed as a list head.
        nuq((std.NativeBlock16Part062*)h);
        return h;
    }

    internal static unsafe int* IdentityIntPointer2(int* _Arg)
    {
        int* h = _Arg;
        return h;
    }

    internal static unsafe std.afc* IdentityIteratorPointer(std.afc* _Arg)
    {
        std.afc* h = _Arg;
        return h;
    }

    internal static unsafe void CopyTreeIteratorIntoAllocation(std.aey** _Obj, std.aey** h)
    {
        *(std.aey**)PlaceNew(8UL, CastToVoidPointer(IdentityTreeIteratorPointer(_Obj)), default) = *PassThroughTreeIteratorPointer(h);
    }

    internal static unsafe std.NativeBlock16Part062* IdentityTreeListNode(std.NativeBlock16Part062* _Val)
    {
        std.NativeBlock16Part062* h = _Val;
        return h;
    }

    internal static unsafe int* IdentityIntPointerWithTag(int* _Val, a.afl* _unnamed_)
    {
        int* h = _Val;
        return h;
    }

    /// <summary>
    /// Strict less-than on the ints pointed to; the comparator h is not used, and equal values give
    /// false both ways.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsLessThanIntPointer(std.afc* h, int* _Left, int* _Right)
    {
        int T;

        if (*_Left < *_Right)
        {
            T = 1;
        }
        else
        {
            T = 0;
        }
        bool p = T != 0;
        return p;
    }

    internal static unsafe std.afc* GetTreeSentinelFromList(std.aex* h)
    {
        std.afc* p = CastToTreeSentinel((std.afg*)h);
        return p;
    }

    internal static unsafe void DeallocateTreeNodes(std.afb* _Al, std.aey* _Ptr, ulong _Count)
    {
        // Frees _Count * 72 bytes, so the count must match the one used in AllocateTreeNodeBlock.
        ibt(_Ptr, _Count * 72);
    }

    internal static unsafe std.afb* IdentityTreeAllocator(std.afb* h)
    {
        return h;
    }

    internal static unsafe std.afc* CastToTreeSentinel(std.afg* h)
    {
        std.afc* p = (std.afc*)h;
        return p;
    }

    internal static unsafe std.afb* GetTreeListRootHandle(std.aex* h)
    {
        std.afb* p = CastToTreeAllocatorFromList((std.afd*)h);
        return p;
    }

    internal static unsafe ulong GetMaxNodeCount(std.afb* _Unnamed_0)
    {
        ulong T;
        // A fixed upper bound; the allocator argument plays no part.
        T = 256204778801521550;
        return T;
    }

    internal static unsafe void DeallocateTreeNodeBlock(std.afb* h, std.aey* _Ptr, ulong _Count)
    {
        // Same size rule as DeallocateTreeNodes: _Count * 72 bytes go to ibt.
        ibt(_Ptr, _Count * 72);
    }

    internal static unsafe std.afb* CastToTreeAllocatorFromList(std.afd* h)
    {
        std.afb* p = (std.afb*)h;
        return p;
    }

    internal static unsafe std.aeu* IdentityTreeNodePointer(std.aeu* _Arg)
    {
        std.aeu* h = _Arg;
        return h;
    }

    internal static unsafe int* CastValueToIntPointer(std.aev* _Val)
    {
        // Reinterprets a node value as its leading int.
        int* h = (int*)_Val;
        return h;
    }

    /// <summary>
    /// Exchange: stores *_New_val in *_Val and returns the earlier node pointer.
    /// </summary>
    internal static unsafe std.aey* ExchangeTreeIterators(std.aey** _Val, std.aey** _New_val)
    {
        std.aey* h;
        std.aey* p = *_Val;
        *_Val = *_New_val;
        h = p;
        return h;
    }

    internal static unsafe void NoOpDestroyTreeIterator(std.aey** _Obj)
    {
    }

    internal static unsafe std.aey** IdentityTreeIteratorPointer(std.aey** _Val)
    {
        std.aey** h = _Val;
        return h;
    }

    internal static unsafe void* CastToVoidPointer(std.aey** _It)
    {
        void* h = _It;
        return h;
    }

    internal static unsafe std.aey** PassThroughTreeIteratorPointer(std.aey** _Arg)
    {
        std.aey** h = _Arg;
        return h;
    }

    internal static unsafe void DestroyTreeNodeValue(std.afb* _Unnamed_0, std.aev* _Ptr)
    {
        // Destroys the value in place through pud with 0 as the second argument.
        pud(_Ptr, 0);
    }

    internal static unsafe std.aey* ExchangeTreeIteratorPointers(std.aey** _Val, void** _New_val)
    {
        std.aey* h;
        std.aey* p = *_Val;
        *_Val = (std.aey*)*_New_val;
        h = p;
        return h;
    }

    internal static unsafe std.aey** ForwardTreeIteratorPointer(std.aey** _Arg)
    {
        std.aey** h = _Arg;
        return h;
    }

    internal static unsafe void ConstructTreeNodeWithValue(std.afb* _Unnamed_0, std.aev* _Ptr, int* h, a.ls* p)
    {
        // Places a 40-byte value at _Ptr, built by nvy from the int at h and the forwarded p.
        nvy((std.aev*)PlaceNew(40UL, CastToVoidPointerFromNode(_Ptr), default), IdentityIntPointer2(h), ForwardLs(p));
    }

    /// <summary>
    /// Same slot copy as CopyTreeIteratorIntoAllocation, but the source goes through
    /// ForwardTreeIteratorPointer.
    /// </summary>
    internal static unsafe void CopyTreeIteratorIntoNode(std.aey** _Obj, std.aey** h)
    {
        *(std.aey**)PlaceNew(8UL, CastToVoidPointer(IdentityTreeIteratorPointer(_Obj)), default) = *ForwardTreeIteratorPointer(h);
    }

    internal static unsafe std.aey** ForwardTreeIteratorPointerAlt(std.aey** _Arg)
    {
        std.aey** h = _Arg;
        return h;
    }

    internal static unsafe void* CastToVoidPointerFromNode(std.aev* _It)
    {
        void* h = _It;
        return h;
    }

    internal static unsafe void UpdateSheetLayoutForSheet(std.BucketRecord* sSheetPath, std.BucketRecord* sLayoutODMAID, std.BucketRecord* sNewLayoutPath)
    {
        if (null != SheetSetMgr.Instance)
        {
            // Converts all three native strings to managed strings before the call.
            SheetSetMgr.Instance.setNewLayoutForSheet(new string(GetCharHandle(sSheetPath)), new string(GetCharHandle(sLayoutODMAID)), new string(GetCharHandle(sNewLayoutPath)));
        }
    }

    /// <summary>
    /// Returns 0 when there is no manager, the same result as a database with no properties.
    /// </summary>
    internal static unsafe int GetSheetPropertiesCountFor(std.BucketRecord* sDBName)
    {
        int p;
        if (null == SheetSetMgr.Instance)
        {
            p = 0;
        }
        else
        {
            p = SheetSetMgr.Instance.getSheetPropertiesCount(new string(GetCharHandle(sDBName)));
        }

        return p;
    }

    internal static void NotifySheetOpenRequired([MarshalAs(UnmanagedType.U1)] bool bOpenRequired)
    {
        if (null != SheetSetMgr.Instance)
        {
            SheetSetMgr.Instance.IsNeedToOpenNewSheet(bOpenRequired);
        }
    }

    /// <summary>
    /// Takes raw wide C strings instead of BucketRecord; both are copied into managed strings, so
    /// each must be null-terminated.
    /// </summary>
    internal static unsafe void AddDocumentOdmaPair(char* documentPath, char* documentODMAID)
    {
        if (null != SheetSetMgr.Instance)
        {
            SheetSetMgr.Instance.AddFileNameToODMAidPair(new string(documentPath), new string(documentODMAID));
        }
    }
}
