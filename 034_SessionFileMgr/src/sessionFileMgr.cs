/*
 * Declares the .NET-side contract for a session file manager, two COM-visible enums, and the
 * P/Invoke signatures that the rest of the program uses to call native code. ISessionFileMgrNet
 * groups view registration, document and reference enumeration, command execution and enabling,
 * icons, previews and event handlers behind one interface. InitialiseFlags is a bit set of display
 * options, and StdCommandsIds numbers the standard document commands. NativeMethods holds no
 * state. It only binds extern methods to Win32 libraries (comctl32, kernel32, user32, shell32,
 * gdi32) and to aaApi entry points in dmscli.dll, dmsgen.dll, dmawin.dll and dmactrl.dll. Several
 * of these calls come in pairs that must be used together, such as LoadLibrary, GetProcAddress and
 * FreeLibrary, or SHGetFileInfo and DestroyIcon.
 */
using System.Runtime.InteropServices;
using System.Xml.Serialization;
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Text;
using System.Collections;
using Microsoft.Win32;
using System.Collections.Generic;
using System.Runtime.Serialization.Formatters.Soap;
using aaCmdTarget;

namespace SessionFileMgr
{
    /// <summary>
    /// ComVisible(false) keeps this interface out of the exported COM type library, so only managed
    /// callers can use it, while the enums below stay visible to COM.
    /// </summary>
    [ComVisible(false)]
    public interface ISessionFileMgrNet
    {
        /// <summary>
        /// Views are passed in as ISFMCustomViewNet objects. ViewsList and SelectView then work
        /// with them, and SelectView identifies a view by its name string.
        /// </summary>
        void AddView(ISFMCustomViewNet sView);
        System.Collections.IEnumerable ViewsList();
        System.Collections.IEnumerable getDocumentsFiles();
        /// <summary>
        /// References are looked up by the owning document's Guid. The same Guid is the documentID
        /// that the ExecuteCommand overloads and getSupportedCategoriesIDs take.
        /// </summary>
        System.Collections.IEnumerable getDocumentReferences(System.Guid documentGuid);
        /// <summary>
        /// This overload targets a whole document. The execType argument is passed through as the
        /// CmdExecutionType value chosen by the caller.
        /// </summary>
        void ExecuteCommand(ISFMCommand cmd, System.Guid documentID, CmdExecutionType execType);
        /// <summary>
        /// This overload also carries a reference Guid and a long refelmid, so a command can
        /// address one reference of the document rather than the document itself.
        /// </summary>
        void ExecuteCommand(ISFMCommand cmd, System.Guid documentID, System.Guid referenceID, long refelmid, CmdExecutionType execType);
        /// <summary>
        /// Enablement is asked per command object. No document is passed, so any per-document state
        /// has to come from the implementation.
        /// </summary>
        Boolean IsCmdEnabled(ISFMCommand cmd);
        System.Collections.IEnumerable CommandList();
        /// <summary>
        /// Icons are keyed by StdCommandsIds, so each standard command can have its own image.
        /// </summary>
        System.Drawing.Image getCommandIcon(StdCommandsIds id);
        /// <summary>
        /// Lets a view report the document the user picked, as an ISFMDocInfo.
        /// </summary>
        void documentSelectedInView(ISFMDocInfo docinfo);
        /// <summary>
        /// The property name is spelled AppllicationID. Callers and implementers must use that
        /// exact spelling.
        /// </summary>
        string AppllicationID { get; }
        string getSupportedCategoriesIDs(System.Guid documentID);
        void SelectView(string sViewName);
        /// <summary>
        /// Handlers are added as ISFMCommandHandler objects. No remove member is declared on this
        /// interface.
        /// </summary>
        void AddEventHandler(ISFMCommandHandler evh);
        string GetName();
        /// <summary>
        /// The caller passes a file name and a desired size. bAllowIcon tells the implementation
        /// whether an icon may be returned in place of a real preview.
        /// </summary>
        System.Drawing.Image getPreview(string sFilename, bool bAllowIcon, System.Drawing.Size desiredSize);
    }

    /// <summary>
    /// Flags marks these values as combinable bits. For example, ShowToolBar | ShowPreview is
    /// 0x0001 | 0x0010 = 0x0011. GuidAttribute gives the enum a fixed identity in the COM type
    /// library.
    /// </summary>
    [GuidAttribute("76D51138-6C95-4116-9DE6-2BE2166DDF45")]
    [ComVisible(true)]
    [Flags]
    public enum InitialiseFlags
    {
        /// <summary>
        /// Each member is a distinct power of two, so a combined value can be tested with a bitwise
        /// AND. A new option needs the next free bit, 0x0040, or it will collide with an existing
        /// one.
        /// </summary>
        ShowToolBar = 0x0001,
        ShowFilterBar = 0x0002,
        ShowFlatView=0x0004,
        ShowReferenceView=0x0008,
        ShowPreview=0x0010,
        /// <summary>
        /// With every option set, the value is 0x003F.
        /// </summary>
        ShowRecentList=0x0020
    }

    /// <summary>
    /// These values are sequential rather than bit flags. Counting up from Invalid = 0 gives
    /// CheckOut = 1, Checkin = 2 and so on through ActivateDocumentReference = 19. Inserting a
    /// member in the middle renumbers every later one, which changes the integers COM clients see.
    /// </summary>
    [GuidAttribute("8559A8FC-2729-4078-B323-D7103D932DD9")]
    [ComVisible(true)]
    public enum StdCommandsIds
    {
        /// <summary>
        /// Zero is the default for an uninitialised field of this enum, so an unset command reads
        /// as Invalid.
        /// </summary>
        Invalid = 0,
        CheckOut,
        Checkin,
        CopyOut,
        RefreshCopy,
        PurgeCopy,
        Free,
        UpdateServerCopy,
        ActivateDoc,
        Close,
        ShowHistory,
        ShowProperties,
        Open,
        OpenReadonly,
        NewVersion,
        AttachAsReference,
        AddComment,
        SetFinalState,
        RemoveFinalState,
        ActivateDocumentReference
    };

    /// <summary>
    /// Only extern declarations live here. Methods returning IntPtr hand back native pointers or
    /// handles, which the caller must convert, for example with Marshal.PtrToStringUni for WCHAR*
    /// results.
    /// </summary>
    internal static class NativeMethods
    {
        /// <summary>
        /// The DLLVERSIONINFO struct is passed by ref so the native side can fill it in. Win32
        /// expects its cbSize field to be set before the call. The int result is an HRESULT, where
        /// 0 means success.
        /// </summary>
        [DllImport("comctl32.dll", EntryPoint = "DllGetVersion")]

        internal static extern int DllGetVersion(ref ListViewSortManager.DLLVERSIONINFO pdvi);

        /// <summary>
        /// Both image-list calls take an image-list index. GetImageList returns a native handle as
        /// IntPtr rather than a managed ImageList.
        /// </summary>
        [DllImport("dmawin.dll", EntryPoint = "aaApi_GetIconIndex",
            CharSet = CharSet.Unicode, ExactSpelling = false,
            CallingConvention = CallingConvention.StdCall)]
        public static extern int GetIconIndex(int ilistindex);

        [DllImport("dmawin.dll", EntryPoint = "aaApi_GetImageList",
            CharSet = CharSet.Unicode, ExactSpelling = false,
            CallingConvention = CallingConvention.StdCall)]
        public static extern System.IntPtr GetImageList(int ilistindex);

        /// <summary>
        /// Takes a native buffer pointer and returns a bool success flag.
        /// </summary>
        [DllImport("dmsgen.dll", EntryPoint = "aaApi_Free",
            CharSet = CharSet.Unicode, ExactSpelling = false,
            CallingConvention = CallingConvention.StdCall)]
        public static extern bool Free(System.IntPtr ppDataBuffer);

        /// <summary>
        /// Settings are keyed by an int. For the getter that follows, the caller supplies a
        /// StringBuilder, and lParamLength should not exceed the builder's capacity, because the
        /// native side writes into that buffer as UTF-16.
        /// </summary>
        [DllImport("dmscli.dll", EntryPoint = "aaApi_SetUserStringSetting",
            CharSet = CharSet.Unicode, ExactSpelling = false,
            CallingConvention = CallingConvention.StdCall)]
        public static extern bool SetUserStringSetting(int lParam, string lpctstrParam);

        /// Return Type: BOOL->int
        ///lParam: int
        ///lptstrParam: LPTSTR->WCHAR*
        ///lParamLength: int
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GetUserStringSetting",
            CharSet = CharSet.Unicode, ExactSpelling = false,
            CallingConvention = CallingConvention.StdCall)]
        public static extern bool GetUserStringSetting(int lParam, System.Text.StringBuilder lptstrParam, int lParamLength);

        /// <summary>
        /// The directory is passed as a Unicode string. Success is reported only through the bool
        /// result.
        /// </summary>
        [DllImport("dmscli.dll", EntryPoint = "aaApi_SetWorkingDirectory",
            CharSet = CharSet.Unicode, ExactSpelling = false,
            CallingConvention = CallingConvention.StdCall)]
        public static extern bool SetWorkingDirectory(string lpctstrParam);

        /// <summary>
        /// Returns a pointer to a native UTF-16 string, not a managed string.
        /// </summary>
        [DllImport("dmsgen.dll", EntryPoint = "aaApi_GetLastErrorMessage",
            CharSet = CharSet.Unicode, ExactSpelling = false,
            CallingConvention = CallingConvention.StdCall)]
        public static extern System.IntPtr GetLastErrorMessage();

        /// <summary>
        /// GetProcAddress accepts only an ANSI procedure name, so this binding uses CharSet.Ansi
        /// with ExactSpelling. It returns zero when the name is not found. The module handle comes
        /// from LoadLibrary below, which binds to LoadLibraryW because of CharSet.Unicode, and
        /// should be released with FreeLibrary once the procedure is no longer needed.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "GetProcAddress", ExactSpelling = true, CharSet = CharSet.Ansi)]
        internal static extern System.UIntPtr GetProcAddress(System.IntPtr hModule, string procName);

        // Return Type: bool
        [DllImport("kernel32.dll", EntryPoint = "FreeLibrary")]
        internal static extern bool FreeLibrary(System.IntPtr hModule);

        // Return Type: HINSTANCE__*
        //   LPCTSTR->WCHAR*
        [DllImport("kernel32.dll", EntryPoint = "LoadLibrary", CharSet = CharSet.Unicode)]
        internal static extern System.IntPtr LoadLibrary(string fileName);

        // Return Type: LRESULT->LONG_PTR->int
        //   HWND->HWND__*
        //   UINT
        //   WPARAM->UINT_PTR->unsigned int
        [DllImport("user32", EntryPoint = "SendMessage")]
        internal static extern System.IntPtr SendMessage(System.IntPtr Handle,
                                                int msg, System.IntPtr wParam, System.IntPtr lParam);

        /// <summary>
        /// This is a second binding to the same SendMessage export. It passes an HDITEM by ref, so
        /// a header-control message can read the struct and the native side can write results back
        /// into it. The distinct method name avoids clashing with the IntPtr overload above.
        /// </summary>
        [DllImport("user32", EntryPoint = "SendMessage")]
        internal static extern System.IntPtr SendMessage2(System.IntPtr Handle,
                                                int msg, System.IntPtr wParam, ref ListViewSortManager.HDITEM lParam);

        // Return Type: BOOL->int
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GUIDFreeDocument", CharSet = CharSet.Unicode)]
        public static extern bool GUIDFreeDocument(ref Guid pDocGuid, UInt32 userId);

        // Return Type: BOOL->int
        //   LPCGUID pDocGuid
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GUIDDeleteDocument", CharSet = CharSet.Unicode)]
        public static extern bool GUIDDeleteDocument(aaApi.AADMSDOCDELF ulFlags, ref Guid pDocGuid);

        // Return Type: BOOL->int
        //   LPCGUID pDocGuid
        //   LPTSTR->WCHAR*
        //   int
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GUIDGetDocumentFileName", CharSet = CharSet.Unicode)]
        public static extern bool GUIDGetDocumentFileName(ref Guid pDocGuid, System.Text.StringBuilder lptstrFileName, int lBufferSize);

        // Return Type: BOOL->int
        //   LPCGUID pDocGuid
        //   LPCTSTR->WCHAR*
        //   LPTSTR->WCHAR*
        //   int
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GUIDCheckOutDocument", CharSet = CharSet.Unicode)]
        public static extern bool GUIDCheckOutDocument(ref Guid pDocGuid, string lpctstrWorkdir, System.Text.StringBuilder lptstrFileName, int lBufferSize);

        // Return Type: BOOL->int
        //   LPCGUID pDocGuid
        //   LPCTSTR->WCHAR*
        //   LPTSTR->WCHAR*
        //   int
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GUIDCopyOutDocument", CharSet = CharSet.Unicode)]
        public static extern bool GUIDCopyOutDocument(ref Guid pDocGuid, string lpctstrWorkdir, System.Text.StringBuilder lptstrFileName, int lBufferSize);

        // Return Type: BOOL->int
        //   LPCGUID pDocGuid
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GUIDCheckInDocument", CharSet = CharSet.Unicode)]
        public static extern bool GUIDCheckInDocument(ref Guid pDocGuid);

        // Return Type: DOCID->INT_PTR->int
        //   LPCGUID pDocGuid
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GUIDSelectDocument", CharSet = CharSet.Unicode)]
        public static extern int GUIDSelectDocument(ref Guid pDocGuid);

        // Return Type: BOOL->int
        //   AAMONIKERF flags
        //   int
        //   DOCMONIKER*
        //   WCHAR**
        [DllImport("dmscli.dll", EntryPoint = "aaApi_MonikersToStrings", CharSet = CharSet.Unicode)]
        public static extern bool MonikersToStrings(int count, ref System.IntPtr monikers, out System.IntPtr strings, aaApi.AAMONIKERF flags);

        // Return Type: BOOL->int
        //   AAMONIKERF flags
        //   int
        //   DOCMONIKER*
        //   WCHAR**
        [DllImport("dmscli.dll", EntryPoint = "aaApi_StringsToMonikers", CharSet = CharSet.Unicode)]
        public static extern bool StringsToMonikers(int count, int[] monikers, string[] strings, aaApi.AAMONIKERF flags);

        // Return Type: BOOL->int
        //   HINTERNET
        [DllImport("dmscli.dll", EntryPoint = "aaApi_SetCurrentSession2", CharSet = CharSet.Unicode)]
        public static extern bool SetCurrentSession2(Int64 hSession);

        // Return Type: BOOL->int
        //   HINTERNET*
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GetCurrentSession2", CharSet = CharSet.Unicode)]

        public static extern bool GetCurrentSession2(out Int64 pSession);

        // Return Type: int
        //   int
        //   int
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GetDocumentNumericProperty", CharSet = CharSet.Unicode)]
        public static extern int GetDocumentNumericProperty(int lPropertyId, int lIndex);

        // Return Type: WCHAR*
        //   DOC_PROP->int
        //   int
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GetDocumentStringProperty", CharSet = CharSet.Unicode)]
        public static extern System.IntPtr GetDocumentStringProperty(aaApi.DOC_PROP lPropertyId, int lIndex);

        // Return Type: BOOL->int
        //   LPCGUID
        //   LPCTSTR->WCHAR*
        //   LPCTSTR->WCHAR*
        //   LPGUID
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GUIDNewDocumentVersion", CharSet = CharSet.Unicode)]
        public static extern bool GUIDNewDocumentVersion(aaApi.AADOCVERF flags, ref System.Guid pDocGuid, string docVersion, string comment, out Guid pVersionDocGuid);

        // Return Type: int
        //   LPCGUID
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GUIDSelectDocumentVersions", CharSet = CharSet.Unicode)]
        public static extern int GUIDSelectDocumentVersions(ref Guid pDocGuid);


        // Return Type: WCHAR*
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GetActiveDatasource", CharSet = CharSet.Unicode)]
        public static extern System.IntPtr GetActiveDatasource();

        // Return Type: BOOL->int
        //   int
        //   const GUID*
        //   AADOC_ITEM*
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GetDocumentIdsByGUIDs", CharSet = CharSet.Unicode)]
        public static extern bool GetDocumentIdsByGUIDs(int docCount, Guid[] docGuids, [Out] aaApi.AADOC_ITEM[] docIds);

        // Return Type: BOOL->int
        //   LPCGUID pDocGuid
        //   LPCTSTR->WCHAR*
        //   bool
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GUIDSetDocumentFinalStatus", CharSet = CharSet.Unicode)]
        public static extern bool GUIDSetDocumentFinalStatus(ref Guid pDocGuid, bool addFlag, string comment);

        // Return Type: WCHAR*
        //   int
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GetDocumentGuidFromMoniker", CharSet = CharSet.Unicode)]
        public static extern System.IntPtr GetDocumentGuidFromMoniker(int moniker);

        // Return Type: WCHAR*
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GetProjectGuidFromMoniker", CharSet = CharSet.Unicode)]
        public static extern System.IntPtr GetProjectGuidFromMoniker(int moniker);

        // Return Type: int
        //   LPCGUID pProjGuid
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GUIDSelectProject", CharSet = CharSet.Unicode)]
        public static extern int GUIDSelectProject(ref Guid pProjGuid);

        /// <summary>
        /// The id comes back as int, while GUIDFreeDocument above takes a UInt32 userId, so passing
        /// it on needs an explicit conversion.
        /// </summary>
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GetCurrentUserId", CharSet = CharSet.Unicode)]
        public static extern int GetCurrentUserId();

        // Return Type: WCHAR*
        [DllImport("dmsgen.dll", EntryPoint = "aaApi_GetWinCultureCode", CharSet = CharSet.Unicode)]
        public static extern System.IntPtr GetWinCultureCode();

        // Return Type: WCHAR*
        [DllImport("dmsgen.dll", EntryPoint = "aaApi_GetWinDotNetUICultureCodeAlloc", CharSet = CharSet.Unicode)]
        public static extern System.IntPtr GetWinDotNetUICultureCodeAlloc();

        /// <summary>
        /// The old version Guid goes in by ref, and the new version's Guid comes back through the
        /// out parameter pVersionDocGuid. Callers should read that parameter only when the call
        /// returns true.
        /// </summary>
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GUIDChangeDocumentVersion", CharSet = CharSet.Unicode)]
        public static extern bool GUIDChangeDocumentVersion(aaApi.AADOCVERF flags, ref System.Guid pDocGuid, ref System.Guid pOldVersionDocGuid, string docVersion, string comment, out System.Guid pVersionDocGuid);

        /// <summary>
        /// The returned handle is the himl argument that ExtractImageListIcon expects, together
        /// with a list index and an icon index.
        /// </summary>
        [DllImport("dmactrl.dll", EntryPoint = "aaApi_CreateImageListSet", CharSet = CharSet.Unicode)]
        public static extern System.IntPtr CreateImageListSet();

        // Return Type: HIMAGELIST
        //   HANDLE
        //   int
        //   int
        [DllImport("dmactrl.dll", EntryPoint = "aaApi_ExtractImageListIcon", CharSet = CharSet.Unicode)]
        public static extern System.IntPtr ExtractImageListIcon(System.IntPtr himl, int ilistindex, int iconindex);

        /// <summary>
        /// Unlike ExtractImageListIcon, this call identifies the list by an int index and not by a
        /// handle.
        /// </summary>
        [DllImport("dmawin.dll", EntryPoint = "aaApi_GetImageListIcon", CharSet = CharSet.Unicode)]
        public static extern System.IntPtr GetImageListIcon(int lImageList, int lIdxImage);

        /// <summary>
        /// Per Win32, cbSizeFileInfo should be the marshalled size of SHFILEINFO. Any hIcon it
        /// returns in the struct must later be released with DestroyIcon, declared next.
        /// </summary>
        [DllImport("shell32.dll", EntryPoint = "SHGetFileInfo", CharSet = CharSet.Unicode)]
        public static extern IntPtr SHGetFileInfo(string pszPath, uint dwFileAttributes, ref ShellIcon.SHFILEINFO psfi, uint cbSizeFileInfo, uint uFlags);

        /// <summary>
        /// Returns nonzero on success. Call it once per icon handle obtained from the shell or
        /// image-list calls.
        /// </summary>
        [DllImport("User32.dll", EntryPoint = "DestroyIcon")]
        public extern static int DestroyIcon(IntPtr hIcon);

        // Return Type: int
        //   IMalloc**
        [DllImport("shell32", EntryPoint = "SHGetMalloc", CharSet = CharSet.Auto)]
        internal static extern int SHGetMalloc(out ThumbnailExtractor.IMalloc ppMalloc);

        // Return Type: int
        //   IShellFolder**
        [DllImport("shell32", EntryPoint = "SHGetDesktopFolder", CharSet = CharSet.Auto)]
        internal static extern int SHGetDesktopFolder(out ThumbnailExtractor.IShellFolder ppshf);

        // Return Type: int
        //   PIDLIST_ABSOLUTE->_ITEMIDLIST*
        //   PWSTR->WCHAR*
        [DllImport("shell32", EntryPoint = "SHGetPathFromIDList", CharSet = CharSet.Unicode)]
        internal static extern int SHGetPathFromIDList(System.IntPtr pidl, System.Text.StringBuilder pszPath);

        // Return Type: BOOL->int
        //   HGDIOBJ->HANDLE
        [DllImport("gdi32", EntryPoint = "DeleteObject", CharSet = CharSet.Auto)]
        internal static extern int DeleteObject(System.IntPtr hObject);

        /// <summary>
        /// count should match the length of projectGuids. The monikers come back as one native
        /// pointer, not as a managed array.
        /// </summary>
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GetProjectMonikersByGuids", CharSet = CharSet.Unicode)]
        public static extern bool GetProjectMonikersByGuids(int count, Guid[] projectGuids, out System.IntPtr monikers);

        /// <summary>
        /// Works the same way as the project version above, but for documents.
        /// </summary>
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GetDocumentMonikersByGuids", CharSet = CharSet.Unicode)]
        public static extern bool GetDocumentMonikersByGuids(int count, Guid[] documentGuids, out System.IntPtr monikers);

        /// <summary>
        /// docGuids carries [Out], so the marshaller copies results back into the array the caller
        /// supplies. The array must be allocated with at least docCount elements before the call,
        /// just like the docIds array of GetDocumentIdsByGUIDs.
        /// </summary>
        [DllImport("dmscli.dll", EntryPoint = "aaApi_GetDocumentGUIDsByIds", CharSet = CharSet.Unicode)]
        public static extern bool GetDocumentGUIDsByIds(int docCount, aaApi.AADOC_ITEM[] docIds, [Out] Guid[] docGuids);

    };
}
