/*
 * Thin native-interop helpers: most read or write the first 8 bytes of a native object as a
 * pointer or integer, offset it by a fixed element size, compare two such values, or forward
 * straight to another routine. A group of them keeps a GCHandle pointer in the first 8 bytes of a
 * native slot, so managed objects can be reached from that slot. The handle is created by dfo, its
 * target is replaced by the Set methods and read by the Get methods, and FreeGCHandle releases it.
 * The remaining methods register exit callbacks, wrap Win32 and drawing-database calls, decide
 * whether to dismiss a dialog by its title, and build two ribbon panels.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Permissions;
using System.Windows.Forms;


internal unsafe partial class Module1
{
  internal static unsafe void delete(void* A_0, void* A_1)
  {
  }

  /// <summary>
  /// Reads the first 8 bytes of t as the string value and hands it to SysFreeString. The field
  /// itself is not cleared afterwards, so the same object must not be released twice.
  /// </summary>
  internal static unsafe void cpb(ATL.CComBSTR* t)
  {

    SysFreeString(*(long*)t);
  }

  internal static int _AfxInitManaged()
  {
    // Always reports 0 and has no side effects.
    return 0;
  }

  internal static unsafe void cqk()
  {
    // Registers cql through _atexit_m, so cql runs at process or module exit rather than now.
    _atexit_m((delegate*<void>)(&cql));
  }

  /// <summary>
  /// Writes 0 into all 8 bytes of the id and returns the same pointer, so a call can be chained
  /// into an expression.
  /// </summary>
  internal static unsafe AcDbObjectId* SetNullObjectId(AcDbObjectId* t)
  {
    *(long*)t = 0L;
    return t;
  }

  internal static unsafe std.bo* cqr(std.bo* t, std.bo* A_0)
  {
    // Returns t unchanged and never reads A_0.
    return t;
  }

  internal static unsafe void cqs(std.bs* t)
  {
    cqy(t);
  }

  internal static unsafe std.bp* cqv(std.bp* t, std.bp* _Right)
  {
    // The self-assignment guard skips the copy when both pointers are the same object. Otherwise
    // cqu receives the full range from position 0 to ulong.MaxValue.
    if ((void*)t != _Right)
    {
      cqu(t, _Right, (ulong)0ul, ulong.MaxValue);
    }
    return t;
  }

  internal static unsafe void crc(std.dp._Bxty* t)
  {
  }

  internal static unsafe void crh(std.em* t, char** _Ptr)
  {
  }

  internal static unsafe void crp(std.eg* t)
  {

    // Passes the pointer stored in the first 8 bytes of t to cqp with the arguments 1 and 64.
    // Other methods below use the same pattern with different last arguments.
    cqp((ulong)(*(ulong*)t), (ulong)1ul, (ulong)64ul);
  }

  internal static unsafe std.ba* crs(std.dc* t, std.ba* v)
  {

    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  internal static unsafe int DeleteFile(char* lpFileName)
  {
    // Forwards to DeleteFileW and returns its nonzero-on-success result unchanged.
    return DeleteFileW(lpFileName);
  }

  internal static unsafe char* wcsstr(char* _String, char* _SubStr)
  {
    // Forwards to fdv and returns whatever pointer it yields.
    return fdv(_String, _SubStr);
  }

  internal static unsafe void CancelTaskDialog(TaskDialogCancelerHook* t, HWND__* hWnd)
  {
    // PostMessageW queues message 273 with wParam 2 and lParam 0 and returns at once, so the
    // window handles it later on its own thread. The hook argument t is ignored, so every window
    // passed in receives the message.
    PostMessageW(hWnd, 273u, (ulong)2ul, 0L);
  }

  internal static unsafe void ProcessWindowHandle(WpfWindowHook* t, HWND__* hWnd)
  {
    // Wraps the native window handle in an IntPtr so the managed listener can be handed the same
    // window.
    var windowHandle = new System.IntPtr((void*)hWnd);
    CivilDataShortcut.Presentation.WpfWindowHookListener.ProcessWindow(windowHandle);
  }

  internal static unsafe void CancelTaskDialogIfNeeded(TaskDialogSelectiveCancelerHook* t, HWND__* hWnd)
  {
    char* text;
    ulong charCount;
    // The +1 leaves room for the terminating null. For a 10-character title, bufferLength is 11,
    // charCount is 11 and byteCount is 22.
    int bufferLength = GetWindowTextLengthW(hWnd) + 1;
    charCount = (ulong)bufferLength;
    ulong byteCount;
    // Doubling any value above 2^63-1 would overflow a ulong. Such counts therefore saturate to
    // ulong.MaxValue instead of wrapping to a small size.
    if (charCount <= 9223372036854775807ul)
    {
      byteCount = charCount * 2ul;
    }
    else
    {
      byteCount = ulong.MaxValue;
    }
    text = (char*)eet(byteCount);
    *(short*)text = 0;
    GetWindowTextW(hWnd, text, bufferLength);
    // new string(char*) reads up to the first null, so only the title text reaches the checker. If
    // the checker accepts it, the same message that CancelTaskDialog sends is posted.
    if (CivilDataShortcut.Presentation.TaskDialogChecker.NeedCancelTaskDialog(new string(text)))
    {
      PostMessageW(hWnd, 273u, (ulong)2ul, 0L);
    }

  }

  internal static unsafe std.ev* ctu(std.eq* t)
  {
    // Treats the first 8 bytes as an address and returns the location 32 bytes past it. The same
    // +32 step appears in several accessors below.
    return (std.ev*)((long)(*(ulong*)t) + 32L);
  }

  [SecuritySafeCritical]
  internal static unsafe CivilDataShortcut.DataShortcutProject GetDataShortcutProject(cr* t)
  {
    // The slot holds the pointer of a GCHandle made by dfo. Converting IntPtr.Zero back to a
    // GCHandle throws InvalidOperationException, so this fails after FreeGCHandle has zeroed the
    // slot.
    var handlePtr = new System.IntPtr((long)(*(ulong*)t));
    System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePtr;
    // A null target yields null. A target of another type throws InvalidCastException.
    return (CivilDataShortcut.DataShortcutProject)handle.Target;
  }

  [SecurityCritical]
  [DebuggerStepThrough]
  internal static unsafe cr* SetDataShortcutProject(cr* v, CivilDataShortcut.DataShortcutProject t)
  {
    var handlePtr = new System.IntPtr((long)(*(ulong*)v));
    System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePtr;
    // Replaces the target in place. The handle pointer in the slot stays the same, so any other
    // reader of the slot sees the new object.
    handle.Target = (object)t;
    return v;
  }

  [SecuritySafeCritical]
  internal static unsafe CivilDataShortcut.DataShortcut GetDataShortcut(ct* t)
  {
    var handlePtr = new System.IntPtr((long)(*(ulong*)t));
    System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePtr;
    // Same pattern as GetDataShortcutProject, but the target is cast to DataShortcut.
    return (CivilDataShortcut.DataShortcut)handle.Target;
  }

  [SecurityCritical]
  [DebuggerStepThrough]
  internal static unsafe ct* SetDataShortcut(ct* v, CivilDataShortcut.DataShortcut t)
  {
    var handlePtr = new System.IntPtr((long)(*(ulong*)v));
    System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePtr;
    // Keeps the existing handle and only swaps the object it refers to.
    handle.Target = (object)t;
    return v;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool cua(std.jh* t, std.jh* _Right)
  {
    // Returns true when the first 8 bytes of the two iterators differ. The nested byte casts
    // reduce to a plain inequality test.
    return (byte)((*(long*)t != *(long*)_Right ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe std.bp* cub(std.ji* t)
  {
    // Returns the stored 8-byte value as a std.bp pointer.
    return (std.bp*)(*(ulong*)t);
  }

  internal static unsafe std.ji* cud(std.bs* t, std.ji* v)
  {
    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  internal static unsafe std.ji* cue(std.ji* t)
  {
    *(long*)t = *(long*)t + 32L;
    return t;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool cug(std.bp* _Left, char* _Right)
  {
    // True when crz returns nonzero. cvj below is the exact negation for the same argument types.
    return (byte)((crz(_Left, _Right) != 0 ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe int* cuy(std.dg* t)
  {
    return (int*)(*(ulong*)t);
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool cva(std.dg* t, std.dg* _Right)
  {
    // Compares the raw 8-byte values of the two positions and returns true when they differ.
    return (byte)((*(long*)t != (long)(*(ulong*)_Right) ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe std.di* cvc(std.dh* t, std.di* v)
  {
    *(long*)v = *(long*)t;
    return v;
  }

  internal static unsafe int GetClassName(HWND__* hWnd, char* lpClassName, int nMaxCount)
  {
    // Forwards to GetClassNameW, which returns the number of characters copied, or 0 on failure.
    return GetClassNameW(hWnd, lpClassName, nMaxCount);
  }

  internal static unsafe long SendMessage(HWND__* hWnd, uint Msg, ulong wParam, long lParam)
  {
    // Forwards to SendMessageW, which waits for the target window to process the message, unlike
    // the PostMessageW calls above.
    return SendMessageW(hWnd, Msg, wParam, lParam);
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool cvj(std.bp* _Left, char* _Right)
  {
    // True only when crz returns 0.
    return (byte)((crz(_Left, _Right) == 0 ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe void cvk(std.dz* t)
  {

    // Same cqp pattern as crp, with 96 as the last argument.
    cqp((ulong)(*(ulong*)t), 1ul, (ulong)96ul);
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool cvn(std.bf* t, std.bf* _Right)
  {
    return (byte)((*(long*)t != (long)(*(ulong*)_Right) ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe std.eq* cvs(std.cq* t, std.eq* v)
  {
    *(long*)v = *(long*)t;
    return v;
  }

  internal static unsafe void cvx(std.dh* t)
  {
    cvw(t);
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool cvy(std.jt* t, std.jt* _Right)
  {
    return (byte)((*(long*)t != (long)(*(ulong*)_Right) ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe std.jt* cwa(std.jw* t, std.jt* v)
  {
    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  internal static unsafe std.eu* cwe(std.eo* t)
  {
    // Address 32 bytes past the stored pointer. cwq below computes the identical result for the
    // same type.
    return (std.eu*)((long)(*(ulong*)t) + 32L);
  }

  [SecurityCritical]
  [DebuggerStepThrough]
  internal static unsafe void FreeGCHandle(cm* t)
  {
    // Ends the lifetime of the handle created by dfo. The slot is zeroed afterwards so that a
    // later Get fails on the zero handle instead of using a freed one.
    var handlePtr = new System.IntPtr((long)(*(ulong*)t));
    System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePtr;
    handle.Free();
    *(long*)t = 0L;
  }

  internal static unsafe byte* cwg(std.cn* t, ulong _Pos)
  {
    // Byte-sized indexing with no bounds check. For _Pos 5 the result is base+5.
    return (byte*)((long)(*(ulong*)t) + (long)_Pos);
  }

  internal static unsafe void cwh(std.cn* t)
  {
    cwr(t);
  }

  internal static unsafe uint* cwj(std.dd* t, ulong _Pos)
  {
    // Scales the index by 4 bytes with no bounds check. For _Pos 3 the result is base+12.
    return (uint*)((long)(_Pos * 4ul) + (long)(*(ulong*)t));
  }

  internal static unsafe int* cwl(std.dh* t, ulong _Pos)
  {
    return (int*)((long)(_Pos * 4ul) + (long)(*(ulong*)t));
  }

  internal static unsafe std.bp* cwm(std.bs* t, ulong _Pos)
  {
    // Scales by 32 bytes per element. For _Pos 2 the result is base+64.
    return (std.bp*)((long)(_Pos * 32ul) + (long)(*(ulong*)t));
  }

  internal static unsafe void cwo(std.jz* t)
  {

    cqp((ulong)(*(ulong*)t), (ulong)1ul, (ulong)40ul);
  }

  internal static unsafe std.eu* cwq(std.eo* t)
  {
    return (std.eu*)((long)(*(ulong*)t) + 32L);
  }

  internal static unsafe AcDbObjectId* cxb(bn* t, int A_0)
  {
    // A_0 is a signed int scaled by 8. For index 4 the result is base+32, and a negative index
    // addresses memory before the base.
    return (AcDbObjectId*)((long)A_0 * 8L + (long)(*(ulong*)t));
  }

  internal static unsafe bn* cxc(bn* t)
  {
    // Calls czi with 0 and returns t for chaining.
    czi(t, 0);
    return t;
  }

  internal static unsafe std.ka* cxd(std.jw* t, std.ka* v, AcDbHandle* _Val)
  {
    var nil = default(std._Nil);
    // Forwards with false and a default std._Nil, and hands back v after cxh has filled it.
    cxh(t, v, (bool)false, _Val, nil);
    return v;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool cug(std.bp* _Left, std.bp* _Right)
  {
    // Same test as the char* overload of cug, applied to two std.bp operands.
    return (byte)((crz(_Left, _Right) != 0 ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool cvj(std.bp* _Left, std.bp* _Right)
  {
    return (byte)((crz(_Left, _Right) == 0 ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe uint GetUInt32Value(DwgRWFiler* t, int index)
  {
    // Looks the value up under the tag "UInt32". A missing value yields the sentinel
    // uint.MaxValue.
    var value = cyx(t, "UInt32", index);
    if (null != value)
    {
      // Convert.ToUInt32 throws OverflowException if the value is negative or larger than
      // uint.MaxValue.
      return System.Convert.ToUInt32(value);
    }
    return uint.MaxValue;
  }

  internal static unsafe Acad.ErrorStatus OpenBlockTableRecord(AcDbBlockTableIterator* t, AcDbBlockTableRecord** pRecord, AcDb.OpenMode openMode, [MarshalAs(UnmanagedType.U1)] bool openErasedRec)
  {
    // The block-table iterator is passed to cxv as a symbol-table iterator, and its status is
    // returned unchanged.
    return cxv((AcDbSymbolTableIterator*)t, pRecord, openMode, openErasedRec);
  }

  internal static unsafe Acad.ErrorStatus OpenBlockTable(AcDbDatabase* t, AcDbBlockTable** pTable, AcDb.OpenMode mode)
  {
    // Forwards to efr and returns its status unchanged.
    return efr(t, pTable, mode);
  }

  internal static unsafe std.eo* cxy(std.cl* t, std.eo* v)
  {
    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool cxz(std.be* t, std.be* _Right)
  {
    return (byte)((*(long*)t != (long)(*(ulong*)_Right) ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe AcDbHandle* CreateHandle(AcDbHandle* t, ulong value)
  {
    *(long*)t = (long)value;
    return t;
  }

  internal static unsafe void cyr(std.dd* t)
  {
    cyq(t);
  }

  [SecuritySafeCritical]
  internal static unsafe System.Collections.Generic.List<DwgField> GetFieldListFromHandle(cm* t)
  {
    var handlePtr = new System.IntPtr((long)(*(ulong*)t));
    System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePtr;
    // Same GCHandle read as dfm. It throws if the slot was zeroed by FreeGCHandle.
    return (System.Collections.Generic.List<DwgField>)handle.Target;
  }

  internal static unsafe string GetStringValue(DwgRWFiler* t, int index)
  {
    // A missing value gives string.Empty. A value of another type makes the cast throw
    // InvalidCastException.
    var value = cyx(t, "String", index);
    if (value != null)
    {
      return (string)value;
    }
    return string.Empty;
  }

  internal static unsafe uint HandleToUInt32(AcDbHandle* t)
  {
    // Reads only the first 4 of the handle's 8 bytes. On little-endian x64, a handle created from
    // 0x100000005 gives 5.
    return (uint)(*(int*)t);
  }

  internal static unsafe std.bp* fds(std.bp* t, std.bp* _Right)
  {
    // Skips self-assignment. Otherwise crd runs with true and 0 before csj copies from _Right, and
    // that order must be kept.
    if ((void*)t != _Right)
    {
      crd(t, (bool)true, (ulong)0ul);
      csj(t, _Right);
    }
    return t;
  }

  internal static unsafe std.bp* csl(std.bp* t, [MarshalAs(UnmanagedType.U2)] char _Ch)
  {
    // Forwards to csk with a count of 1 for the single character.
    return csk(t, (ulong)1ul, _Ch);
  }

  internal static unsafe ulong* czd(std.da* t, ulong _Pos)
  {
    // Scales by 8 bytes per element with no bounds check.
    return (ulong*)((long)(_Pos * 8ul) + (long)(*(ulong*)t));
  }

  internal static unsafe Acad.ErrorStatus acdbOpenObject(AcDbObject** pObj, AcDbObjectId id, AcDb.OpenMode mode, [MarshalAs(UnmanagedType.U1)] bool openErased)
  {
    // Forwards with a trailing 0L as the final argument. acdbOpenAcDbObject below does the same.
    return acdbOpenObject(pObj, id, mode, openErased, 0L);
  }

  internal static unsafe DataType* czg(std.co* t, ulong _Pos)
  {
    // Each DataType element is 4 bytes apart.
    return (DataType*)((long)(_Pos * 4ul) + (long)(*(ulong*)t));
  }

  internal static unsafe void** czh(std.cy* t, ulong _Pos)
  {
    return (void**)((long)(_Pos * 8ul) + (long)(*(ulong*)t));
  }

  internal static unsafe void czm(bn* t)
  {
    czo(t, 0);
  }

  internal static unsafe std.cz* czq(std.cy* t, std.cz* v)
  {
    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool czs(std.cx* t, std.cx* _Right)
  {
    return (byte)((*(long*)t != (long)(*(ulong*)_Right) ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe void** czu(std.cx* t)
  {
    // Returns the stored address as a pointer to void pointers.
    return (void**)(*(ulong*)t);
  }

  internal static unsafe void czw(std.ed* t)
  {
  }

  internal static unsafe void czx(std.cy* t, void** _First, void** _Last)
  {
  }

  internal static unsafe void czz(std.cy* t)
  {
    czy(t);
  }

  internal static unsafe void dac(std.co* t)
  {
    dab(t);
  }

  internal static unsafe void daf(std.da* t)
  {
    dae(t);
  }

  internal static unsafe Acad.ErrorStatus acdbOpenAcDbObject(AcDbObject** pObj, AcDbObjectId id, AcDb.OpenMode mode, [MarshalAs(UnmanagedType.U1)] bool openErasedObject)
  {
    return acdbOpenObject(pObj, id, mode, openErasedObject, 0L);
  }

  internal static unsafe void dah()
  {
    // Defers dai to exit through _atexit_m. The dp* registrars below do the same with their own
    // callbacks.
    _atexit_m((delegate*<void>)(&dai));
  }

  internal static unsafe void dal(CivilPluginServices* t)
  {
    // egs runs before egr, and that order is kept on every call.
    egs();
    egr();
  }

  internal static void dam()
  {
  }

  internal static unsafe void LoadCivilPluginServices(CivilPluginServices* t)
  {
    // CreatePanel decides whether the buttons are added. When it returns false, nothing in this
    // block runs for that panel.
    if (ODMAManagedArx.PWRibbon.Instance.CreatePanel(CivilDataShortcut.LocalizedStrings.DSProject))
    {
      // The arguments are the panel name, button label, description, command string, and two
      // identifier strings.
      ODMAManagedArx.PWRibbon.Instance.AddButtonToPanel(CivilDataShortcut.LocalizedStrings.DSProject, CivilDataShortcut.LocalizedStrings.Open, CivilDataShortcut.LocalizedStrings.OpenProjectDescription, "dsopenproject", "ID_Open", "ID_DSOpen");
      ODMAManagedArx.PWRibbon.Instance.AddButtonToPanel(CivilDataShortcut.LocalizedStrings.DSProject, CivilDataShortcut.LocalizedStrings.Import, CivilDataShortcut.LocalizedStrings.ImportProjectDescription, "dsimport", "ID_DMSImport", "ID_DSImport");
      ODMAManagedArx.PWRibbon.Instance.AddButtonToPanel(CivilDataShortcut.LocalizedStrings.DSProject, CivilDataShortcut.LocalizedStrings.Export, CivilDataShortcut.LocalizedStrings.ExportProjectDescription, "dsexport", "ID_DMSExport", "ID_DSExport");
      ODMAManagedArx.PWRibbon.Instance.AddButtonToPanel(CivilDataShortcut.LocalizedStrings.DSProject, CivilDataShortcut.Presentation.LocalizedStrings.RepairAllDsReferences, CivilDataShortcut.Presentation.LocalizedStrings.RepairAllDsReferencesDescription, "dsrepair", "ID_Attach", "ID_DSRepair");
      // Runs only after all four buttons exist, then restores the panel position.
      ODMAManagedArx.PWRibbon.Instance.ValidatePanelState(CivilDataShortcut.LocalizedStrings.DSProject);
      ODMAManagedArx.PWRibbon.Instance.RestoreIntegrationPanelPlace();
    }

    // The second panel is independent of the first. It is built whenever its own CreatePanel call
    // succeeds.
    if (ODMAManagedArx.PWRibbon.Instance.CreatePanel(CivilDataShortcut.LocalizedStrings.CatalogsPanel))
    {
      ODMAManagedArx.PWRibbon.Instance.AddButtonToPanel(CivilDataShortcut.LocalizedStrings.CatalogsPanel, CivilDataShortcut.LocalizedStrings.SavePipeNetworkCatalogBtn, CivilDataShortcut.LocalizedStrings.SavePipeNetworkCatalogBtnDescription, "pipesave", "ID_Save", "ID_SavePipes");
      ODMAManagedArx.PWRibbon.Instance.AddButtonToPanel(CivilDataShortcut.LocalizedStrings.CatalogsPanel, CivilDataShortcut.LocalizedStrings.ImportPipeNetworkCatalogBtn, CivilDataShortcut.LocalizedStrings.ImportPipeNetworkCatalogBtnDescription, "pipeimport", "ID_DMSImport", "ID_ImportPipes");
      ODMAManagedArx.PWRibbon.Instance.ValidatePanelState(CivilDataShortcut.LocalizedStrings.CatalogsPanel);
      ODMAManagedArx.PWRibbon.Instance.RestoreIntegrationPanelPlace();
    }

  }

  internal static unsafe std.ko* dba(std.kn* t)
  {
    return (std.ko*)((long)(*(ulong*)t) + 32L);
  }

  internal static unsafe std.kn* dbb(std.kq* t, std.kn* v)
  {
    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  internal static unsafe std.ks* dbd(std.kr* t)
  {
    return (std.ks*)((long)(*(ulong*)t) + 32L);
  }

  internal static unsafe std.kr* dbf(std.ku* t, std.kr* v)
  {
    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool dbg(std.kv* t, std.kv* _Right)
  {
    return (byte)((*(long*)t != (long)(*(ulong*)_Right) ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe ReferenceElementDefinition* dbi(std.kv* t)
  {
    return (ReferenceElementDefinition*)(*(ulong*)t);
  }

  internal static unsafe ReferenceElementDefinition* dbk(std.kw* t)
  {
    return (ReferenceElementDefinition*)(*(ulong*)t);
  }

  internal static unsafe ReferenceElementDefinition* dbl(std.kw* t)
  {
    return (ReferenceElementDefinition*)(*(ulong*)t);
  }

  internal static unsafe std.kw* dbn(std.kx* t, std.kw* v)
  {
    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  internal static unsafe void dbo(std.kx* t)
  {
    dbv(t);
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool dbt(std.kp* t, std.kp* _Right)
  {
    // Returns true when the positions are equal, the opposite sense of the inequality helpers
    // around it.
    return (byte)(*(long*)t == (long)(*(ulong*)_Right) ? 1 : 0) != (byte)0;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool dbu(std.kt* t, std.kt* _Right)
  {
    return (byte)(*(long*)t == (long)(*(ulong*)_Right) ? 1 : 0) != (byte)0;
  }

  internal static unsafe void dci(std.dy* t)
  {

    // Same cqp pattern, with 144 as the last argument.
    cqp((ulong)(*(ulong*)t), (ulong)1ul, (ulong)144ul);
  }

  internal static unsafe void ddc(std.cp* t)
  {
    ddb(t);
  }

  internal static unsafe HWND__** dde(std.cp* t, ulong _Pos)
  {
    // Scales by 8 bytes, the size of one window-handle pointer on x64.
    return (HWND__**)((long)(_Pos * 8ul) + (long)(*(ulong*)t));
  }

  internal static unsafe AcDb.FilerType ddj(DwgRWFiler* t)
  {

    // Always reports kCopyFiler, regardless of the filer's state.
    return AcDb.FilerType.kCopyFiler;
  }

  internal static unsafe Acad.ErrorStatus dfi(DwgRWFiler* t, long nOffset, int nMethod)
  {

    return Acad.ErrorStatus.eNotImplementedYet;
  }

  [SecuritySafeCritical]
  internal static unsafe System.Collections.Generic.List<DwgField> dfm(cm* t)
  {
    var handlePtr = new System.IntPtr((long)(*(ulong*)t));
    System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePtr;
    // Reads the field list through the GCHandle in the first 8 bytes. It is identical to
    // GetFieldListFromHandle.
    return (System.Collections.Generic.List<DwgField>)handle.Target;
  }

  [SecurityCritical]
  [DebuggerStepThrough]
  internal static unsafe cm* dfn(cm* v, System.Collections.Generic.List<DwgField> t)
  {
    var handlePtr = new System.IntPtr((long)(*(ulong*)v));
    System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePtr;
    // Replaces the referenced list without changing the handle pointer.
    handle.Target = (object)t;
    return v;
  }

  [SecuritySafeCritical]
  [DebuggerStepThrough]
  internal static unsafe cm* dfo(cm* t)
  {
    // Allocates a normal GCHandle with no target and stores its pointer in the slot. The Set
    // methods fill the target later, and FreeGCHandle must eventually release it.
    var handle = GCHandle.Alloc((object)null);
    *(long*)t = (long)((IntPtr)handle).ToPointer();
    return t;
  }

  internal static unsafe AcGeScale3d* dfr(AcGeScale3d* t, double[] coords)
  {
    // coords needs at least three elements, or an IndexOutOfRangeException is thrown. Extra
    // elements are ignored, and a null array throws.
    ehe(t, coords[0], coords[1], coords[2]);
    return t;
  }

  internal static unsafe AcGeVector3d* dfs(AcGeVector3d* t, double[] coords)
  {
    // The same three-element requirement as dfr.
    ehf(t, coords[0], coords[1], coords[2]);
    return t;
  }

  internal static unsafe AcGePoint3d* dfu(AcGePoint3d* t, double[] coords)
  {
    // The same three-element requirement as dfr.
    ehh(t, coords[0], coords[1], coords[2]);
    return t;
  }

  internal static unsafe AcString* dfy(AcString* t, char* pwsz)
  {
    return ehk(t, pwsz);
  }

  internal static unsafe AcDbObjectId* dft(AcDbObjectId* t, nuint ptr)
  {
    *(long*)t = 0L;
    *(long*)t = (long)((ulong)(UIntPtr)ptr);
    return t;
  }

  internal static unsafe void dhu(SetWorkingFolderCmdHandler* t)
  {
    // Passes the handler as its CmdUIHandlerBase base to ejh.
    ejh((CmdUIHandlerBase*)t);
  }

  internal static unsafe ReferenceElementDefinition* dii(std.kv* t)
  {
    return (ReferenceElementDefinition*)(*(ulong*)t);
  }

  internal static unsafe std.ma* dij(std.lz* t)
  {
    return (std.ma*)((long)(*(ulong*)t) + 32L);
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool dik(std.lw* t, std.lw* _Right)
  {
    return (byte)((*(long*)t != (long)(*(ulong*)_Right) ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe std.lz* din(std.mb* t, std.lz* v)
  {
    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  internal static unsafe _TREEITEM** dir(std.bx* t, ulong _Pos)
  {
    return (_TREEITEM**)((long)(_Pos * 8ul) + (long)(*(ulong*)t));
  }

  internal static unsafe std.kv* dis(std.kx* t, std.kv* v)
  {
    // Fills v through dbm and returns it.
    dbm(t, v);
    return v;
  }

  internal static unsafe std.kv* dit(std.kx* t, std.kv* v)
  {
    // Resolves to the std.kv overload of dbn, which copies the raw 8 bytes.
    dbn(t, v);
    return v;
  }

  internal static unsafe void div(std.me* t)
  {

    cqp((ulong)(*(ulong*)t), (ulong)1ul, (ulong)48ul);
  }

  internal static unsafe void dix(std.dt* t)
  {

    cqp((ulong)(*(ulong*)t), (ulong)1ul, (ulong)72ul);
  }

  internal static unsafe void diz(std.dw* t)
  {

    cqp((ulong)(*(ulong*)t), (ulong)1ul, (ulong)72ul);
  }

  internal static unsafe std.kv* dbn(std.kx* t, std.kv* v)
  {
    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool dko(std.cf* t, std.cf* _Right)
  {
    return (byte)((*(long*)t != (long)(*(ulong*)_Right) ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe std.ce* dkq(std.cd* t)
  {
    return (std.ce*)((long)(*(ulong*)t) + 32L);
  }

  internal static unsafe std.cd* dks(std.cg* t, std.cd* v)
  {
    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  internal static unsafe void dlc(std.bx* t)
  {
    dlb(t);
  }

  internal static unsafe std.dj* dli(std.dj* t)
  {
    *(long*)t = *(long*)t + -2L;
    return t;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool dml(std.cj* t, std.cj* _Right)
  {
    return (byte)((*(long*)t != (long)(*(ulong*)_Right) ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe std.ch* dmm(std.ck* t, std.ch* v)
  {
    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  internal static unsafe std.ci* dmn(std.ch* t)
  {
    return (std.ci*)((long)(*(ulong*)t) + 32L);
  }

  internal static unsafe void dna(std.la* t)
  {

    cqp((ulong)(*(ulong*)t), (ulong)1ul, (ulong)256ul);
  }

  internal static unsafe void dnc(std.ld* t)
  {

    cqp((ulong)(*(ulong*)t), (ulong)1ul, (ulong)56ul);
  }

  internal static unsafe void dok(std.de* t, PalleteDialogHook** _First, PalleteDialogHook** _Last)
  {
  }

  internal static unsafe void dol(std.ei* t)
  {
  }

  internal static unsafe void doq(AcApDocManagerReactor* t)
  {
  }

  internal static unsafe void dov(AcRxObject* t)
  {
  }

  internal static unsafe void dow(AcRxEventReactor* t)
  {
  }

  internal static unsafe void dox(AcEditorReactor* t)
  {
  }

  internal static unsafe void doy(AcEditorReactor* t, char* A_0, int A_1)
  {
  }

  internal static unsafe void doz(AcEditorReactor* t, int A_0, int A_1)
  {
  }

  internal static unsafe void dpa(AcEditorReactor* t, int A_0)
  {
  }

  internal static unsafe void dpb(AcEditorReactor* t, int A_0)
  {
  }

  internal static unsafe void dpc(AcEditorReactor* t)
  {
  }

  internal static void dpd()
  {
  }

  internal static unsafe void dpg()
  {
    _atexit_m((delegate*<void>)(&dph));
  }

  internal static unsafe void dpi()
  {
    _atexit_m((delegate*<void>)(&dpj));
  }

  internal static unsafe void dpk()
  {
    _atexit_m((delegate*<void>)(&dpl));
  }

  internal static unsafe void dpm()
  {
    _atexit_m((delegate*<void>)(&dpn));
  }

  internal static unsafe void dpo()
  {
    _atexit_m((delegate*<void>)(&dpp));
  }

  internal static unsafe void dpu()
  {
    _atexit_m((delegate*<void>)(&dpv));
  }

  internal static unsafe ATL.nf* dqv(ATL.ne* t)
  {
    return (ATL.nf*)(*(ulong*)t);
  }

  internal static unsafe IReferenceInfo2** dqw(ATL.ne* t)
  {
    // Reinterprets t itself, not its contents, so the interface pointer is the first field of t.
    return (IReferenceInfo2**)(t);
  }

  internal static unsafe ATL.na* dqx(ATL.na* t)
  {
    *(long*)t = 0L;
    // Clears the stored 8 bytes and returns t.
    return t;
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool dqy(std.mq* t, std.mq* _Right)
  {
    return (byte)((*(long*)t != (long)(*(ulong*)_Right) ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe DmsRefInfo* dra(std.mq* t)
  {
    return (DmsRefInfo*)(*(ulong*)t);
  }

  internal static unsafe DmsRefInfo* drb(std.mq* t)
  {
    return (DmsRefInfo*)(*(ulong*)t);
  }

  internal static unsafe std.ni* drc(std.nh* t)
  {
    return (std.ni*)((long)(*(ulong*)t) + 32L);
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool drd(std.mr* t, std.mr* _Right)
  {
    return (byte)((*(long*)t != (long)(*(ulong*)_Right) ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe std.nh* drg(std.nj* t, std.nh* v)
  {
    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  internal static unsafe std.nl* dri(std.nk* t)
  {
    return (std.nl*)((long)(*(ulong*)t) + 32L);
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool drj(std.ms* t, std.ms* _Right)
  {
    return (byte)((*(long*)t != (long)(*(ulong*)_Right) ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe std.nl* drl(std.ms* t)
  {
    return (std.nl*)((long)(*(ulong*)t) + 32L);
  }

  internal static unsafe std.ms* drm(std.ms* t)
  {
    *(long*)t = 0L;
    return t;
  }

  internal static unsafe std.nk* drp(std.nm* t, std.nk* v)
  {
    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  internal static unsafe IODMFolderMan2** drs(ATL.nn* t)
  {
    // As with dqw, the address of t is returned as the address of the interface pointer.
    return (IODMFolderMan2**)(t);
  }

  internal static unsafe ATL.np* dru(ATL.no* t)
  {
    return (ATL.np*)(*(ulong*)t);
  }

  internal static unsafe ISatellitesMan** drv(ATL.no* t)
  {
    return (ISatellitesMan**)(t);
  }

  internal static unsafe IPWDocManager** drx(ATL.nq* t)
  {
    return (IPWDocManager**)(t);
  }

  internal static unsafe ATL.ns* drz(ATL.nr* t)
  {
    return (ATL.ns*)(*(ulong*)t);
  }

  internal static unsafe IwpsWOdm_DocRelation3** dsa(ATL.nr* t)
  {
    return (IwpsWOdm_DocRelation3**)(t);
  }

  internal static unsafe IDocManPWExtensions** dsc(ATL.cb* t)
  {
    return (IDocManPWExtensions**)(t);
  }

  internal static unsafe std.mq* dsf(std.nc* t, std.mq* v)
  {
    // Fills v through dsh and returns it.
    dsh(t, v);
    return v;
  }

  internal static unsafe std.mq* dsg(std.nc* t, std.mq* v)
  {
    // Overload resolution picks the std.mq overload of dsi, which copies the raw 8 bytes.
    dsi(t, v);
    return v;
  }

  internal static unsafe std.ng* dsi(std.nc* t, std.ng* v)
  {
    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  internal static unsafe void dsj(std.nc* t)
  {
    dsy(t);
  }

  internal static unsafe void dss(std.nz* t)
  {

    cqp((ulong)(*(ulong*)t), (ulong)1ul, (ulong)88ul);
  }

  internal static unsafe void dsv(std.oa* t)
  {

    cqp((ulong)(*(ulong*)t), (ulong)1ul, (ulong)72ul);
  }

  internal static unsafe std.mq* dsi(std.nc* t, std.mq* v)
  {
    *(long*)v = (long)(*(ulong*)t);
    return v;
  }

  internal static unsafe void dtd(std.ny* t)
  {
  }

  internal static unsafe void dti(std.nc* t, DmsRefInfo* _First, DmsRefInfo* _Last)
  {
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool cug(char* _Left, std.bp* _Right)
  {
    // Swaps the operands so crz always gets the std.bp first. The result is the same nonzero test
    // as the other cug overloads.
    return (byte)((crz(_Right, _Left) != 0 ? 1 : 0) != 0 ? 1 : 0) != (byte)0;
  }

  internal static unsafe DmsRefInfo* dud(DmsRefInfo* _First, DmsRefInfo* _Last, DmsRefInfo* _Dest, std.nx* _Al)
  {
    var anyTag = default(std._Any_tag);
    var iteratorTag = default(std._General_ptr_iterator_tag);
    // The default tag values only select which dum overload runs. The range, destination and
    // allocator pass through unchanged.
    return dum(_First, _Last, _Dest, _Al, iteratorTag, anyTag);
  }
}
