/*
 * Declares the native Windows, C runtime and ProjectWise API entry points that the OIDC sign-in
 * module calls, along with small helpers that manage the native memory, handles and locks around
 * those calls. Most helpers read their struct argument as raw memory at fixed offsets. In one
 * layout, an ownership flag byte sits at offset 0 and a pointer or handle at offset 4. In the
 * other, a pointer sits at offset 0 and a length at offset 4. The OidcHybridClient wrappers read
 * the proxy pointer stored first in the client and forward to the proxy functions.
 * FinishSignInThreadProc completes sign-in on a worker thread: it copies the results out, releases
 * the shared result block, cleans the processor and only then signals the caller's completion
 * event.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using Bentley.ProjectWise.Client.Oidc;
using Bentley.ProjectWise.Utils;
using FinishSignInArguments = Bentley.ProjectWise.Client.Oidc.OidcHybridClientProxy.FinishSignInArguments;
using FinishSignInResults = Bentley.ProjectWise.Client.Oidc.OidcHybridClientProxy.FinishSignInResults;

internal partial class OidcClientModule {

    /// <summary>
    /// These overlapped I/O imports (GetOverlappedResult, ReadFile, ResetEvent,
    /// WaitForMultipleObjects, ConnectNamedPipe, CreateNamedPipeW) all take raw handles and
    /// _OVERLAPPED pointers. The caller must keep each _OVERLAPPED block and its event alive until
    /// the operation it started has completed.
    /// </summary>
    [DllImport("KERNEL32.dll", EntryPoint = "GetOverlappedResult", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int GetOverlappedResult(void* hFile, _OVERLAPPED* lpOverlapped, uint* lpNumberOfBytesTransferred, int bWait);

    [DllImport("KERNEL32.dll", EntryPoint = "ReadFile", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int ReadFile(void* hFile, void* lpBuffer, uint nNumberOfBytesToRead, uint* lpNumberOfBytesRead, _OVERLAPPED* lpOverlapped);

    [DllImport("KERNEL32.dll", EntryPoint = "ResetEvent", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int ResetEvent(void* hEvent);

    /// <summary>
    /// Takes a count and a pointer to an array of handles. When bWaitAll is zero, the call returns
    /// as soon as any one handle is signalled, and the return value identifies which one.
    /// </summary>
    [DllImport("KERNEL32.dll", EntryPoint = "WaitForMultipleObjects", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe uint WaitForMultipleObjects(uint nCount, void** lpHandles, int bWaitAll, uint dwMilliseconds);

    [DllImport("KERNEL32.dll", EntryPoint = "ConnectNamedPipe", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int ConnectNamedPipe(void* hNamedPipe, _OVERLAPPED* lpOverlapped);

    /// <summary>
    /// lpSecurityAttributes is optional. The security-descriptor, ACL and SID imports that follow
    /// are the pieces from which such a _SECURITY_ATTRIBUTES block is assembled, and BuildAcl below
    /// uses two of them.
    /// </summary>
    [DllImport("KERNEL32.dll", EntryPoint = "CreateNamedPipeW", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* CreateNamedPipeW(char* lpName, uint dwOpenMode, uint dwPipeMode, uint nMaxInstances, uint nOutBufferSize, uint nInBufferSize, uint nDefaultTimeOut, _SECURITY_ATTRIBUTES* lpSecurityAttributes);

    [DllImport("ADVAPI32.dll", EntryPoint = "SetSecurityDescriptorDacl", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int SetSecurityDescriptorDacl(void* pSecurityDescriptor, int bDaclPresent, _ACL* pDacl, int bDaclDefaulted);

    [DllImport("ADVAPI32.dll", EntryPoint = "SetSecurityDescriptorOwner", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int SetSecurityDescriptorOwner(void* pSecurityDescriptor, void* pOwner, int bOwnerDefaulted);

    [DllImport("KERNEL32.dll", EntryPoint = "InitializeSecurityDescriptor", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int InitializeSecurityDescriptor(void* pSecurityDescriptor, uint dwRevision);

    [DllImport("ADVAPI32.dll", EntryPoint = "AddAccessAllowedAce", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int AddAccessAllowedAce(_ACL* pAcl, uint dwAceRevision, uint accessMask, void* pSid);

    [DllImport("ADVAPI32.dll", EntryPoint = "InitializeAcl", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int InitializeAcl(_ACL* pAcl, uint nAclLength, uint dwAclRevision);

    /// <summary>
    /// CopySid needs the destination size, which GetLengthSid supplies. IsValidSid can check a SID
    /// before its length is relied on.
    /// </summary>
    [DllImport("ADVAPI32.dll", EntryPoint = "CopySid", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int CopySid(uint nDestinationSidLength, void* pDestinationSid, void* pSourceSid);

    [DllImport("ADVAPI32.dll", EntryPoint = "GetLengthSid", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe uint GetLengthSid(void* pSid);

    [DllImport("ADVAPI32.dll", EntryPoint = "IsValidSid", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int IsValidSid(void* pSid);

    /// <summary>
    /// BuildAcl calls this when malloc fails. A caller that checks GetLastError after a false
    /// return then sees an error code set for that failure, not one left over from an earlier call.
    /// </summary>
    [DllImport("KERNEL32.dll", EntryPoint = "SetLastError", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void SetLastError(uint dwErrCode);

    /// <summary>
    /// malloc and free come from the C runtime so that blocks allocated here (BuildAcl) and blocks
    /// released by FreeOwnedBlock share one heap. These blocks must not be freed with FreeHGlobal,
    /// delete or FreeBlock.
    /// </summary>
    [DllImport("ucrtbase.dll", EntryPoint = "malloc", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* malloc(uint size);

    [DllImport("ucrtbase.dll", EntryPoint = "free", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void free(void* block);

    /// <summary>
    /// With a null or too-small buffer the call fails and reports the required size through
    /// returnLength.
    /// </summary>
    [DllImport("ADVAPI32.dll", EntryPoint = "GetTokenInformation", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int GetTokenInformation(void* tokenHandle, _TOKEN_INFORMATION_CLASS tokenInformationClass, void* tokenInformation, uint tokenInformationLength, uint* returnLength);

    /// <summary>
    /// GetCurrentProcess returns a pseudo-handle that needs no CloseHandle. OpenProcessToken writes
    /// a real handle through its void** argument, which ReceiveHandle is shaped to supply.
    /// </summary>
    [DllImport("KERNEL32.dll", EntryPoint = "GetCurrentProcess", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* GetCurrentProcess();

    [DllImport("ADVAPI32.dll", EntryPoint = "OpenProcessToken", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int OpenProcessToken(void* processHandle, uint desiredAccess, void** tokenHandle);

    /// <summary>
    /// These DMS data buffer accessors take the native buffer handle, a property id and a row
    /// index. GetNumericProperty and GetStringProperty below unwrap a CDmsBuffer to reach that
    /// handle.
    /// </summary>
    [DllImport("API.DLL", EntryPoint = "aaApi_DmsDataBufferGetNumericProperty", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int aaApi_DmsDataBufferGetNumericProperty(void* pbuffer, int lPropId, int ulIdx);

    [DllImport("API.DLL", EntryPoint = "aaApi_DmsDataBufferGetCount", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int aaApi_DmsDataBufferGetCount(void* pbuffer);

    [DllImport("API.DLL", EntryPoint = "aaApi_GetLastErrorId", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int aaApi_GetLastErrorId();

    [DllImport("API.DLL", EntryPoint = "aaApi_GetDatasourceUserIdProviders", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* aaApi_GetDatasourceUserIdProviders(char* datasourceName);

    [DllImport("API.DLL", EntryPoint = "aaApi_DmsDataBufferFree", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void aaApi_DmsDataBufferFree(void* pbuffer);

    [DllImport("API.DLL", EntryPoint = "aaApi_DmsDataBufferGetStringProperty", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe char* aaApi_DmsDataBufferGetStringProperty(void* pbuffer, int lPropId, int ulIdx);

    /// <summary>
    /// Formats a message identifier, such as a code from GetLastError, into lpBuffer, whose
    /// capacity is nSize characters.
    /// </summary>
    [DllImport("KERNEL32.dll", EntryPoint = "FormatMessageW", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe uint FormatMessageW(uint dwFlags, void* lpSource, uint dwMessageId, uint dwLanguageId, char* lpBuffer, uint nSize, sbyte** Arguments);

    [DllImport("KERNEL32.dll", EntryPoint = "GetLastError", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint GetLastError();

    [DllImport("API.DLL", EntryPoint = "aaApi_GetLastErrorDetail", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe char* aaApi_GetLastErrorDetail();

    [DllImport("API.DLL", EntryPoint = "aaApi_GetLastErrorMessage", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe char* aaApi_GetLastErrorMessage();

    [DllImport("KERNEL32.dll", EntryPoint = "WriteFile", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int WriteFile(void* hFile, void* lpBuffer, uint nNumberOfBytesToWrite, uint* lpNumberOfBytesWritten, _OVERLAPPED* lpOverlapped);

    [DllImport("KERNEL32.dll", EntryPoint = "DeleteFileW", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int DeleteFileW(char* lpFileName);

    [DllImport("KERNEL32.dll", EntryPoint = "RemoveDirectoryW", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int RemoveDirectoryW(char* lpPathName);

    [DllImport("KERNEL32.dll", EntryPoint = "CreateFileW", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* CreateFileW(char* lpFileName, uint dwDesiredAccess, uint dwShareMode, _SECURITY_ATTRIBUTES* lpSecurityAttributes, uint dwCreationDisposition, uint dwFlagsAndAttributes, void* hTemplateFile);

    [DllImport("KERNEL32.dll", EntryPoint = "CreateDirectoryW", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int CreateDirectoryW(char* lpPathName, _SECURITY_ATTRIBUTES* lpSecurityAttributes);

    [DllImport("KERNEL32.dll", EntryPoint = "MultiByteToWideChar", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int MultiByteToWideChar(uint codePage, uint flags, sbyte* multiByteText, int multiByteLength, char* wideText, int wideLength);

    [DllImport("api-ms-win-core-synch-l1-2-0", EntryPoint = "LeaveCriticalSection", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void LeaveCriticalSection(_RTL_CRITICAL_SECTION* lpCriticalSection);

    [DllImport("api-ms-win-core-synch-l1-2-0", EntryPoint = "EnterCriticalSection", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void EnterCriticalSection(_RTL_CRITICAL_SECTION* lpCriticalSection);

    [DllImport("api-ms-win-core-synch-l1-2-0", EntryPoint = "DeleteCriticalSection", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void DeleteCriticalSection(_RTL_CRITICAL_SECTION* lpCriticalSection);

    [DllImport("api-ms-win-core-synch-l1-2-0", EntryPoint = "InitializeCriticalSection", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void InitializeCriticalSection(_RTL_CRITICAL_SECTION* lpCriticalSection);

    [DllImport("Bentley.Client.System.dll", EntryPoint = "aaApi_GetResourceStringByTableName", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe char* aaApi_GetResourceStringByTableName(char* tableName, uint resourceId);

    /// <summary>
    /// The entry point is a decorated C++ name for a static factory member, so it must match the
    /// DLL export exactly. The call returns a native ILogger pointer.
    /// </summary>
    [DllImport("Bentley.Utilities.Internal.Logging.Impl.dll", EntryPoint = "?GetLogger@CTypedLoggerFactory@Internal@Logging@ProjectWise@Bentley@@SAPAVILogger@234@PB_W@Z", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe Bentley.ProjectWise.Logging.ILogger* GetLogger(char* loggerName);

    [DllImport("KERNEL32.dll", EntryPoint = "SetEvent", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int SetEvent(void* hEvent);

    [DllImport("KERNEL32.dll", EntryPoint = "CloseHandle", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int CloseHandle(void* hObject);

    /// <summary>
    /// When bManualReset is nonzero, the event stays signalled until ResetEvent is called.
    /// FinishSignInThreadProc signals its completion event through SetEvent.
    /// </summary>
    [DllImport("api-ms-win-core-synch-l1-2-0", EntryPoint = "CreateEventW", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* CreateEventW(_SECURITY_ATTRIBUTES* lpEventAttributes, int bManualReset, int bInitialState, char* lpName);

    [DllImport("USER32.dll", EntryPoint = "SetParent", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe HWND__* SetParent(HWND__* child, HWND__* newParent);

    [DllImport("KERNEL32.dll", EntryPoint = "Sleep", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void Sleep(uint milliseconds);

    /// <summary>
    /// These are native deallocators. delete takes the block together with its byte size and
    /// releases the 8-byte shared result block and the 12-byte proxy below. FreeBlock releases the
    /// blocks held by AutoReleasePointer.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void delete(void* block, uint size);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void FreeBlock(void* block);

    /// <summary>
    /// Releases the HGlobal block whose pointer is the first field of the MarshaledString. The
    /// pointer is left in place, so each allocation must be freed only once.
    /// </summary>
    internal static unsafe void FreeMarshaledString(MarshaledString* marshaled) {
        void* buffer = *(void**)marshaled;
        if (buffer != null) {
            Marshal.FreeHGlobal(new IntPtr(buffer));
        }
    }

    /// <summary>
    /// Fills a MarshaledBytes with the pointer at offset 0 and the byte count at offset 4. It
    /// returns the same pointer so the call can be used inline as an argument.
    /// </summary>
    internal static unsafe MarshaledBytes* MarshalBytes(MarshaledBytes* marshaled, byte[] bytes) {
        *(void**)marshaled = null;
        *(int*)((byte*)marshaled + 4) = 0;
        // Both fields are zeroed first, so a null array leaves {null, 0} and FreeMarshaledBytes
        // then does nothing. For example, a 5-byte array gives a 5-byte HGlobal block and a length
        // of 5.
        if (bytes != null) {
            IntPtr buffer = Marshal.AllocHGlobal(bytes.Length);
            *(void**)marshaled = buffer.ToPointer();
            Marshal.Copy(bytes, 0, buffer, bytes.Length);
            *(int*)((byte*)marshaled + 4) = bytes.Length;
        }
        return marshaled;
    }

    /// <summary>
    /// Must be paired with MarshalBytes, because the block came from AllocHGlobal. The pointer is
    /// not cleared afterwards.
    /// </summary>
    internal static unsafe void FreeMarshaledBytes(MarshaledBytes* marshaled) {
        void* buffer = *(void**)marshaled;
        if (buffer != null) {
            Marshal.FreeHGlobal(new IntPtr(buffer));
        }
    }

    /// <summary>
    /// Worker-thread entry point for finishing sign-in. All cleanup and the completion signal
    /// happen in the finally block, so they run even if FinishSignIn or ApplyFinishSignInResults
    /// throws.
    /// </summary>
    internal static unsafe void FinishSignInThreadProc(object data) {
        FinishSignInArguments arguments = null;
        try {
            // If data is of the wrong type, the cast throws before arguments is assigned. The
            // finally block then sees null and skips every cleanup step.
            arguments = (FinishSignInArguments)data;
            if (arguments != null) {
                // The results pointer is read from the first field of the shared block before
                // sign-in runs. The shared block is deleted in the finally block, so it cannot be
                // read afterwards.
                FinishSignInResults* results = *(FinishSignInResults**)arguments.results;
                arguments.processor.FinishSignIn(arguments.cancelEvent);
                // When the shared block holds a null results pointer, sign-in still runs but
                // nothing is copied back.
                if (results != null) {
                    ApplyFinishSignInResults(results, arguments.processor);
                }
            }
        } finally {
            if (arguments != null) {
                std.SharedResults* sharedResults = arguments.results;
                if (sharedResults != null) {
                    // The shared block's second field, at offset 4, is a reference count. It is
                    // released before the 8-byte block itself is deleted.
                    void* counter = *(void**)((byte*)sharedResults + 4);
                    if (counter != null) {
                        ReleaseReference(counter);
                    }
                    delete(sharedResults, 8u);
                }
                // Clean runs whether or not sign-in succeeded, so the processor is always reset
                // before waiters are woken.
                arguments.processor.Clean();
                void* completeEvent = arguments.completeEvent;
                // A value of -1 means no completion event was supplied. Signalling is the last
                // step, so a thread waiting on the event sees the results copied and the processor
                // already cleaned.
                if (completeEvent != (void*)(-1)) {
                    SetEvent(completeEvent);
                }
            }
        }
    }

    /// <summary>
    /// Destroys the proxy whose pointer is the first field of the client, then frees its 12-byte
    /// block. A client with a null proxy is left untouched.
    /// </summary>
    internal static unsafe void DestroyHybridClient(OidcHybridClient* client) {
        OidcHybridClientProxy* proxy = *(OidcHybridClientProxy**)client;
        if (proxy != null) {
            DestroyProxy(proxy);
            delete(proxy, 12u);
        }
    }

    /// <summary>
    /// Starts sign-in with the browser UI parented to parentWnd at the given position and size. It
    /// returns false when the client has no proxy; otherwise it returns the proxy's result.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool StartSignIn(OidcHybridClient* client, HWND__* parentWnd, int x, int y, int width, int height, char* datasource, char* providerName, [MarshalAs(UnmanagedType.U1)] bool cleanSession) {
        OidcHybridClientProxy* proxy = *(OidcHybridClientProxy**)client;
        if (proxy != null) {
            return ProxyStartSignIn(proxy, parentWnd, x, y, width, height, datasource, providerName, cleanSession);
        }
        return false;
    }

    /// <summary>
    /// Windowless overload: it forwards a null parent and a zero rectangle to the same proxy call.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool StartSignIn(OidcHybridClient* client, char* datasource, char* providerName, [MarshalAs(UnmanagedType.U1)] bool cleanSession) {
        OidcHybridClientProxy* proxy = *(OidcHybridClientProxy**)client;
        if (proxy != null) {
            return ProxyStartSignIn(proxy, null, 0, 0, 0, 0, datasource, providerName, cleanSession);
        }
        return false;
    }

    /// <summary>
    /// Passes the cancel and completion event handles through to the proxy. A client without a
    /// proxy returns false, and in that case nothing signals completeEvent.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool FinishSignIn(OidcHybridClient* client, void* cancelEvent, void* completeEvent) {
        OidcHybridClientProxy* proxy = *(OidcHybridClientProxy**)client;
        if (proxy != null) {
            return ProxyFinishSignIn(proxy, cancelEvent, completeEvent);
        }
        return false;
    }

    /// <summary>
    /// Like the other wrappers, this reads the proxy from the client's first field and returns
    /// false when it is null.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool CancelSignIn(OidcHybridClient* client) {
        OidcHybridClientProxy* proxy = *(OidcHybridClientProxy**)client;
        if (proxy != null) {
            return ProxyCancelSignIn(proxy);
        }
        return false;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool FinalizeSession(OidcHybridClient* client) {
        OidcHybridClientProxy* proxy = *(OidcHybridClientProxy**)client;
        if (proxy != null) {
            return ProxyFinalizeSession(proxy);
        }
        return false;
    }

    /// <summary>
    /// Shared release routine for holders laid out as an ownership flag byte at offset 0 and a
    /// malloc'd pointer at offset 4. The block is freed only when the flag is set, and the pointer
    /// is nulled in every case, so a second call does nothing.
    /// </summary>
    private static unsafe void FreeOwnedBlock(void* holder) {
        if (*(byte*)holder != 0) {
            void* block = *(void**)((byte*)holder + 4);
            if (block != null) {
                free(block);
            }
            *(byte*)holder = 0;
        }
        *(void**)((byte*)holder + 4) = null;
    }

    /// <summary>
    /// This wrapper and the SID, ACL, descriptor, attributes and process-token wrappers below all
    /// pass straight to FreeOwnedBlock. Whatever each of them holds behind its flag is therefore
    /// released with the C runtime free.
    /// </summary>
    internal static unsafe void FreeTokenInformationBuffer(TokenInformationBuffer* buffer) {
        FreeOwnedBlock(buffer);
    }

    /// <summary>
    /// Builds a one-entry ACL that grants the given SID access. The ACL is stored in acl, which
    /// owns the block from then on, even when a later step fails.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool BuildAcl(_SID* sid, AclBuffer* acl) {
        // + binds tighter than &, so this is (SID length + 23) with the low two bits cleared, a
        // multiple of four. For example, a 28-byte SID gives 51 & ~3 = 48 bytes.
        uint aclSize = GetLengthSid(sid) + 23u & ~3u;
        _ACL* newAcl = (_ACL*)malloc(aclSize);
        // Any block acl already held is freed only after the new allocation has been attempted.
        // The holder is then marked as owning the new pointer, even if that pointer is null.
        FreeOwnedBlock(acl);
        *(byte*)acl = 1;
        *(_ACL**)((byte*)acl + 4) = newAcl;
        // The code sets a Win32 error code here so that callers reading GetLastError see why the
        // call failed.
        if (newAcl == null) {
            SetLastError(8u);
            return false;
        }
        // On failure the block stays in acl, and FreeAclBuffer later frees it.
        if (InitializeAcl(newAcl, aclSize, 2u) == 0) {
            return false;
        }
        // The ACL pointer is read back from the holder, which at this point is the same block that
        // was just initialised.
        return AddAccessAllowedAce(*(_ACL**)((byte*)acl + 4), 2u, 0xF0000000u, sid) != 0;
    }

    internal static unsafe void FreeSidBuffer(SidBuffer* buffer) {
        FreeOwnedBlock(buffer);
    }

    internal static unsafe void FreeAclBuffer(AclBuffer* buffer) {
        FreeOwnedBlock(buffer);
    }

    internal static unsafe void FreeSecurityDescriptorBuffer(SecurityDescriptorBuffer* buffer) {
        FreeOwnedBlock(buffer);
    }

    internal static unsafe void FreeSecurityAttributesBuffer(SecurityAttributesBuffer* buffer) {
        FreeOwnedBlock(buffer);
    }

    internal static unsafe void FreeProcessTokenBuffer(ProcessTokenBuffer* buffer) {
        FreeOwnedBlock(buffer);
    }

    /// <summary>
    /// Closes any handle the holder already owned and marks it as owning. It returns the address of
    /// the handle slot, so a native call can write a new handle straight into it. Until that call
    /// writes to the slot, it holds -1.
    /// </summary>
    internal static unsafe void** ReceiveHandle(AutoHandle* handle) {
        CloseAutoHandle(handle);
        *(byte*)handle = 1;
        return (void**)((byte*)handle + 4);
    }

    /// <summary>
    /// Closes the handle only if the flag says it is owned, then resets the slot to -1 in every
    /// case. Calling it again is therefore harmless.
    /// </summary>
    internal static unsafe void CloseAutoHandle(AutoHandle* handle) {
        if (*(byte*)handle != 0) {
            CloseHandle(*(void**)((byte*)handle + 4));
            *(byte*)handle = 0;
        }
        *(void**)((byte*)handle + 4) = (void*)(-1);
    }

    /// <summary>
    /// The native buffer handle is stored at offset 4 of the CDmsBuffer. ulIdx is cast to int, so
    /// an index at or above 2^31 wraps to a negative value.
    /// </summary>
    internal static unsafe int GetNumericProperty(aac.CDmsBuffer* buffer, int lPropId, uint ulIdx) {
        return aaApi_DmsDataBufferGetNumericProperty(*(void**)((byte*)buffer + 4), lPropId, (int)ulIdx);
    }

    internal static unsafe char* GetStringProperty(aac.CDmsBuffer* buffer, int lPropId, uint ulIdx) {
        return aaApi_DmsDataBufferGetStringProperty(*(void**)((byte*)buffer + 4), lPropId, (int)ulIdx);
    }

    /// <summary>
    /// Returns true for a null pointer or a string whose first byte is zero.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNullOrEmpty(sbyte* text) {
        return text == null || *text == 0;
    }

    /// <summary>
    /// The CAutoLock's first field points to the critical section it entered. Leaving a critical
    /// section is only valid on the thread that entered it.
    /// </summary>
    internal static unsafe void ReleaseAutoLock(CAutoLock* autoLock) {
        LeaveCriticalSection(*(_RTL_CRITICAL_SECTION**)autoLock);
    }

    /// <summary>
    /// The _RTL_CRITICAL_SECTION is the first member of CAutoCriticalSection, so the wrapper's
    /// address is passed directly. The section must not be held or used afterwards.
    /// </summary>
    internal static unsafe void DestroyAutoCriticalSection(CAutoCriticalSection* criticalSection) {
        DeleteCriticalSection((_RTL_CRITICAL_SECTION*)criticalSection);
    }

    /// <summary>
    /// AutoReleaseString shares AutoReleasePointer's flag-and-pointer layout, so it is released the
    /// same way.
    /// </summary>
    internal static unsafe void FreeAutoReleaseString(AutoReleaseString* text) {
        FreeAutoReleasePointer((AutoReleasePointer*)text);
    }

    /// <summary>
    /// Same pattern as FreeOwnedBlock, but the block is released with FreeBlock instead of the C
    /// runtime free. Each holder must be released by the routine that matches its allocator.
    /// </summary>
    internal static unsafe void FreeAutoReleasePointer(AutoReleasePointer* pointer) {
        if (*(byte*)pointer != 0) {
            void* block = *(void**)((byte*)pointer + 4);
            if (block != null) {
                FreeBlock(block);
            }
            *(byte*)pointer = 0;
        }
        *(void**)((byte*)pointer + 4) = null;
    }
}
