/*
 * Declares the state and the native entry points that managed code in Module1 uses to call into
 * unmanaged code. The static fields are pinned at fixed addresses so native code can hold pointers
 * to them. Each method is an extern with no managed body, so a call goes straight from the caller
 * through the marshaller to a native routine and back. The routines cover memory and exception
 * helpers, locale and character-stream objects that receive their object pointer through ThisCall,
 * and aaApi_ functions that work on data-buffer handles, documents, projects, environments,
 * errors, windows and progress controls. The only ordering these signatures show is that a handle
 * or pointer returned by one call is the value a later call takes.
 */
using ATL;
using b;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;

internal partial class Module1
{
	/// <summary>
	/// FixedAddressValueType makes the runtime keep a value-type static at one address for its
	/// whole lifetime, so a pointer taken to it with &amp; stays valid across garbage collections
	/// and can be given to native code. It is applied to all eleven fields here.
	/// </summary>
	[FixedAddressValueType]
	internal static Progress ProgressPrimary;

	/// <summary>
	/// Holds 0, the default for a static int, until some code assigns it. Because it is pinned,
	/// native code given its address sees every later store.
	/// </summary>
	[FixedAddressValueType]
	internal static int StepCount;

	/// <summary>
	/// Has the same type and the same pinning as ProgressPrimary, so a pointer to either one fits
	/// any parameter that takes a pointer to Progress.
	/// </summary>
	[FixedAddressValueType]
	internal static Progress ProgressSecondary;

	/// <summary>
	/// A signed 32-bit value starting at 0, so it can also hold negative numbers. Comparing it with
	/// StepCount or StepLimit needs no cast because all three are int.
	/// </summary>
	[FixedAddressValueType]
	internal static int StepIndex;

	/// <summary>
	/// Another pinned Progress field, kept separate from the other three so each has its own fixed
	/// address.
	/// </summary>
	[FixedAddressValueType]
	internal static Progress ProgressTertiary;

	/// <summary>
	/// Starts false. A C# bool takes one byte, so native code reading it through a pointer should
	/// read a single byte, where zero means false.
	/// </summary>
	[FixedAddressValueType]
	internal static bool IsInitialized;

	/// <summary>
	/// The fourth pinned Progress field, with the same lifetime and address rules as the others.
	/// </summary>
	[FixedAddressValueType]
	internal static Progress ProgressQuaternary;

	/// <summary>
	/// Each slot this points to holds a delegate*&lt;void&gt;, a function pointer that takes no
	/// arguments and returns nothing, so *p can be called as (*p)(). The field starts null, and
	/// dereferencing it before it is set faults.
	/// </summary>
	[FixedAddressValueType]
	internal static unsafe delegate*<void>* __onexitend_app_domain;

	/// <summary>
	/// An untyped pointer that starts null. It has to be cast to a concrete pointer type before it
	/// can be read or written.
	/// </summary>
	[FixedAddressValueType]
	internal static unsafe void* ExitHandlerContext;

	/// <summary>
	/// A signed int with default 0. If it is used as an upper bound, a limit of 0 lets a loop
	/// written as i &lt; StepLimit run zero times.
	/// </summary>
	[FixedAddressValueType]
	internal static int StepLimit;

	/// <summary>
	/// Unsigned, so in an unchecked context 0u - 1 wraps to 4294967295 rather than becoming -1. Any
	/// code that counts down on this field has to test for zero first.
	/// </summary>
	[FixedAddressValueType]
	internal static uint __exit_list_size_app_domain;

	/// <summary>
	/// Same type as __onexitend_app_domain. Subtracting two pointers of this type that point into
	/// the same slot array gives a count of slots, not of bytes: if the end pointer lies 24 bytes
	/// past the begin pointer on a 64-bit process, end - begin is 3.
	/// </summary>
	[FixedAddressValueType]
	internal static unsafe delegate*<void>* __onexitbegin_app_domain;

	/// <summary>
	/// Calls the named KERNEL32 export, which reverses EncodePointer in the same process, so
	/// DecodePointer(EncodePointer(p)) gives back p. Passing a value that was never encoded gives a
	/// meaningless pointer. The ReliabilityContract says the call can run inside a constrained
	/// execution region and is expected to succeed without corrupting state.
	/// </summary>
	[DllImport("KERNEL32.dll", EntryPoint = "DecodePointer")]
	[SuppressUnmanagedCodeSecurity]
	[SecurityCritical]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	public static extern unsafe void* DecodePointer(void* _Ptr);

	/// <summary>
	/// The named KERNEL32 export that combines a pointer with a per-process secret value. A pointer
	/// stored in encoded form has to go through DecodePointer before it can be called or
	/// dereferenced.
	/// </summary>
	[DllImport("KERNEL32.dll", EntryPoint = "EncodePointer")]
	[SecurityCritical]
	[SuppressUnmanagedCodeSecurity]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	public static extern unsafe void* EncodePointer(void* _Ptr);

	/// <summary>
	/// Takes no arguments and returns nothing, so any effect it has happens in native code.
	/// SetLastError = true makes the marshaller save the thread's last error after the call, where
	/// Marshal.GetLastWin32Error can read it. An EntryPoint written as # followed by a number
	/// selects the export by ordinal instead of by name.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void ThrowBadAlloc();

	/// <summary>
	/// Has no DllImport, so no library or export name is given here. MethodImplOptions.Unmanaged
	/// marks the body as native, and PreserveSig keeps the signature exactly as written with no
	/// HRESULT-to-exception rewriting. The result is a pointer to 16-bit chars, which the caller
	/// can turn into a string with new string(ptr).
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* LoadTextResourceString(uint p0);

	/// <summary>
	/// Cdecl means the caller removes the arguments from the stack after the call. The byte count
	/// is a uint, so a single call can describe at most 4294967295 bytes, and a negative int count
	/// has to be cast before it can be passed.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1003")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* memmove(void* p0, void* p1, uint p2);

	/// <summary>
	/// The argument is a pointer to 8-bit values. A C# string cannot be passed directly, so the
	/// caller has to supply bytes, for example from a byte array pinned with fixed.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1005")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void ThrowLengthError(sbyte* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* @new(uint p0);

	/// <summary>
	/// The overload with two parameters. The one-parameter Deallocate declared later is a separate
	/// native routine, and C# chooses between them only by the number of arguments.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void Deallocate(void* p0, uint p1);

	/// <summary>
	/// The pointer type ties this routine to the same __std_exception_data layout that
	/// __std_exception_copy takes.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1012")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void __std_exception_destroy(__std_exception_data* p0);

	/// <summary>
	/// Both parameters are __std_exception_data pointers, so the compiler will not catch it if the
	/// two arguments are swapped.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1013")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void __std_exception_copy(__std_exception_data* p0, __std_exception_data* p1);

	/// <summary>
	/// Uses StdCall, unlike the Cdecl routines around it, so the callee removes the arguments. The
	/// second parameter is typed as _s__ThrowInfo*, while the first is left untyped.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1014")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void _CxxThrowException(void* p0, _s__ThrowInfo* p1);

	/// <summary>
	/// Takes an untyped pointer and an int and returns nothing. Its pointer parameter has the same
	/// type as the first parameter of __CxxRegisterExceptionObject.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1015")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void __CxxUnregisterExceptionObject(void* p0, int p1);

	/// <summary>
	/// Takes no arguments and returns a signed 32-bit value.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1016")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int __CxxQueryExceptionSize();

	/// <summary>
	/// Takes one untyped pointer and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1017")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int __CxxDetectRethrow(void* p0);

	/// <summary>
	/// Both parameters are untyped pointers, so nothing stops them from being passed in the wrong
	/// order.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1018")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int __CxxRegisterExceptionObject(void* p0, void* p1);

	/// <summary>
	/// Takes three untyped pointers with an int placed between the second and the third, and
	/// returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1019")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3);

	/// <summary>
	/// The first parameter is a pointer, so the callee can write a uint back into storage the
	/// caller provides. The destination is char* (16-bit units) and the source is sbyte* (8-bit
	/// units), so a buffer of 64 chars takes 128 bytes while 64 sbytes take 64 bytes.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1020")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int mbstowcs_s(uint* p0, char* p1, uint p2, sbyte* p3, uint p4);

	/// <summary>
	/// Takes no arguments and returns nothing.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1022")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _invalid_parameter_noinfo_noreturn();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void delete(void* p0, uint p1);

	/// <summary>
	/// ThisCall passes the first argument as the object pointer (in ECX on 32-bit x86) and the rest
	/// on the stack, and on 64-bit targets it falls back to the platform's single convention. The
	/// caller provides the std._Lockit storage itself, such as the address of a local, and gets
	/// back a pointer of the same type.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1024")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std._Lockit* LockitConstruct(std._Lockit* p0, int p1);

	/// <summary>
	/// ThisCall with no other arguments, so the std._Lockit pointer is the only thing passed.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1025")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void LockitDestruct(std._Lockit* p0);

	/// <summary>
	/// Takes a std.locale.id pointer as its object pointer and returns an unsigned index, so the
	/// result can never be negative.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1026")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe uint GetLocaleIdIndex(std.locale.id* p0);

	/// <summary>
	/// A Cdecl call with no object pointer. It returns a std.locale._Locimp pointer, the same type
	/// InitLocale returns.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1027")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.locale._Locimp* GetGlobalLocale();

	/// <summary>
	/// The first parameter is a pointer to a pointer, so the callee can store a std.locale.facet*
	/// into a variable the caller owns. The caller passes &amp;local, where local is a facet
	/// pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1029")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe uint GetFacetCategory(std.locale.facet** p0, std.locale* p1);

	/// <summary>
	/// Both the argument and the result are marshalled as U2, one 16-bit UTF-16 unit, so 'A'
	/// crosses as 0x0041. A character outside the Basic Multilingual Plane is two units and would
	/// need two calls. The std.md pointer is the object pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1030")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U2)]
	internal static extern unsafe char ToLowerChar(std.md* p0, [MarshalAs(UnmanagedType.U2)] char p1);

	/// <summary>
	/// The value is a uint, so a negative int has to be cast first: (uint)-1 becomes 4294967295.
	/// The uint after the buffer and the trailing int are passed through unchanged.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1032")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int _ultow_s(uint p0, char* p1, uint p2, int p3);

	/// <summary>
	/// The same shape as _ultow_s, except that the value is a signed int, so -1 is passed as it is.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1033")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int _ltow_s(int p0, char* p1, uint p2, int p3);

	/// <summary>
	/// StdCall, with one untyped pointer and an int result.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1034")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_Free(void* p0);

	/// <summary>
	/// The bool is marshalled as U1, one byte where true is 1 and false is 0, rather than the
	/// default four-byte form.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1039")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.locale._Locimp* InitLocale([MarshalAs(UnmanagedType.U1)] bool p0);

	/// <summary>
	/// Takes two std.AssignableBlock pointers and a one-byte bool, and returns a
	/// std.AssignableBlock pointer. The two block arguments have the same type, so swapping them
	/// still compiles.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.AssignableBlock* tmsUtil_reFormatOdbcTimeAsDateTime(std.AssignableBlock* p0, std.AssignableBlock* p1, [MarshalAs(UnmanagedType.U1)] bool p2);

	/// <summary>
	/// Takes a 64-bit unsigned value first, so sizes above 4294967295 can be passed without loss,
	/// followed by two ints, a char buffer and a uint.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1041")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_FormatUsedMemorySizeForDisplay(ulong p0, int p1, int p2, char* p3, uint p4);

	/// <summary>
	/// Takes a pointer to 16-bit chars and returns a 32-bit int, as _wtoi declared later does.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1043")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int _wtol(char* p0);

	/// <summary>
	/// The int* lets the callee report an int back to the caller. The _FINDDOC_RESULTS** lets it
	/// store a results pointer into the caller's variable, so the caller passes &amp;results where
	/// results is a _FINDDOC_RESULTS*.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1046")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_FindItemsToBuffer(_SearchContext* p0, void* p1, int* p2, _FINDDOC_RESULTS** p3);

	/// <summary>
	/// Takes nine parameters and returns an untyped pointer.
	/// aaApi_SQueryCriDataBufferAddUnrestrictedLengthCriterion has exactly the same parameter list,
	/// so calling one in place of the other would still compile.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1047")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* aaApi_SQueryCriDataBufferAddCriterion(void* p0, int p1, int p2, _GUID* p3, char* p4, int p5, int p6, int p7, char* p8);

	/// <summary>
	/// Takes an int and two 16-bit strings. The two char* arguments have the same type, so the
	/// compiler cannot tell if they are in the wrong order.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1049")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_SetLastError(int p0, char* p1, char* p2);

	/// <summary>
	/// Takes a _GUID pointer, a char buffer and an int, and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1050")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int StringFromGUID2(_GUID* p0, char* p1, int p2);

	/// <summary>
	/// Fills a caller-supplied char buffer, with an int before and after it, and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1051")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_GetProjectTypeString(int p0, char* p1, int p2);

	/// <summary>
	/// Takes a char* and an int and returns a char*, which the caller can read as a 16-bit string.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1090")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* aaApi_DocumentStatusBeautify(char* p0, int p1);

	/// <summary>
	/// Takes no arguments, uses StdCall and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetDescriptionUsage();

	/// <summary>
	/// Takes an untyped handle, an int, a char buffer and an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_RetrieveViewColumnDisplayName(void* p0, int p1, char* p2, int p3);

	/// <summary>
	/// The enum parameters _eDataType_t and _eAlign_t are passed as their underlying integer
	/// values. The method takes an untyped handle and returns an untyped pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1268")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* aaApi_AddViewColumnToDataBuffer(void* p0, _GUID* p1, char* p2, _eDataType_t p3, char* p4, _eAlign_t p5, int p6);

	/// <summary>
	/// The same shape as _ltow_s: a signed int value, then a buffer, a uint and an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1270")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int _itow_s(int p0, char* p1, uint p2, int p3);

	/// <summary>
	/// Takes five ints and returns an untyped handle. The same void* type is what the
	/// aaApi_DmsDataBuffer functions take, so the compiler will accept such a handle anywhere a
	/// void* is expected.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1293")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* aaApi_SelectEnvAttrGuiDefsDataBuffer(int p0, int p1, int p2, int p3, int p4);

	/// <summary>
	/// Takes a handle plus two ints and returns an int. aaApi_DmsDataBufferGetStringProperty has
	/// the same parameters but returns a char*.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_DmsDataBufferGetNumericProperty(void* p0, int p1, int p2);

	/// <summary>
	/// Returns a pointer to 16-bit chars, which the caller can copy into a managed string with new
	/// string(ptr).
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* aaApi_DmsDataBufferGetStringProperty(void* p0, int p1, int p2);

	/// <summary>
	/// Takes just the handle and returns a signed count, so a negative result can be told apart
	/// from a count of zero.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_DmsDataBufferGetCount(void* p0);

	/// <summary>
	/// Takes a single int and returns an untyped handle of the same type the other data-buffer
	/// calls take.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* aaApi_SelectColumnsByTableDataBuffer(int p0);

	/// <summary>
	/// Takes one handle and returns nothing.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void aaApi_DmsDataBufferFree(void* p0);

	/// <summary>
	/// Fills a char buffer whose size is passed as a uint.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_GetLocationNodeIdentifier(char* p0, uint p1);

	/// <summary>
	/// Takes no arguments and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetCurrentUserId();

	/// <summary>
	/// Takes a pointer to 8-bit values, like ThrowLengthError.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void ThrowOutOfRange(sbyte* p0);

	/// <summary>
	/// Takes no arguments, uses StdCall and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetLastErrorId();

	/// <summary>
	/// The int* lets the callee return a second int besides its own result. The _AAEALINKAGE
	/// structure is passed by pointer, so it has to stay pinned or on the stack while the call
	/// runs.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1379")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_CreateEnvAttr(int p0, _AAEALINKAGE* p1, int* p2);

	/// <summary>
	/// Takes two ints and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1381")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_UpdateEnvAttr(int p0, int p1);

	/// <summary>
	/// Has the same parameter list as aaApi_UpdateLinkDataColumnValue: two ints and a char*.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1383")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_SetLinkDataColumnValue(int p0, int p1, char* p2);

	/// <summary>
	/// Shares its signature with aaApi_SetLinkDataColumnValue, so the two can be swapped by mistake
	/// and still compile.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1384")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_UpdateLinkDataColumnValue(int p0, int p1, char* p2);

	/// <summary>
	/// Takes no arguments and returns an int. aaApi_FreeLinkDataUpdateDesc has the same shape.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1385")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_FreeLinkDataInsertDesc();

	/// <summary>
	/// Takes no arguments, like aaApi_FreeLinkDataInsertDesc.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1386")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_FreeLinkDataUpdateDesc();

	/// <summary>
	/// Takes a window handle, two 16-bit strings and a uint. The two char* arguments have the same
	/// type, so their order is not checked.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1387")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_ShowMessageBox(HWND__* p0, char* p1, char* p2, uint p3);

	/// <summary>
	/// A Cdecl call that takes a destination with a uint after it and a source with a uint after
	/// it.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1389")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int wcsncpy_s(char* p0, uint p1, char* p2, uint p3);

	/// <summary>
	/// Takes a single untyped pointer and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1396")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_DestroyMoniker(void* p0);

	/// <summary>
	/// The void** and char** parameters each take the address of a pointer array. Element n of one
	/// lines up with element n of the other only if the caller builds them that way.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1398")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_StringsToMonikers(int p0, void** p1, char** p2, uint p3);

	/// <summary>
	/// Takes no arguments and returns an untyped pointer, the same type aaApi_DestroyMoniker
	/// accepts.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1399")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* aaApi_CreateMoniker();

	/// <summary>
	/// Takes an int, a _GUID pointer and a void**, and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1400")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_GetProjectMonikersByGuids(int p0, _GUID* p1, void** p2);

	/// <summary>
	/// Takes a single _GUID pointer. The struct has to stay fixed in memory while the call runs.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1402")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_GUIDSelectProject(_GUID* p0);

	/// <summary>
	/// Takes one untyped pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1467")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_MainAddressBarFollowLink(void* p0);

	/// <summary>
	/// Takes an int, a pointer to _AADOC_ITEM and a void** that the callee can write through.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1468")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_GetDocumentMonikers(int p0, _AADOC_ITEM* p1, void** p2);

	/// <summary>
	/// Takes two ints and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1469")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetDocumentNumericProperty(int p0, int p1);

	/// <summary>
	/// Takes one _GUID pointer, as aaApi_GUIDSelectProject does.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1470")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_GUIDSelectDocument(_GUID* p0);

	/// <summary>
	/// One of two WriteNumber overloads, each bound to its own export. C# picks this one for an int
	/// argument such as -5, while 5u binds the uint overload that follows.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1471")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.nr* WriteNumber(std.nr* p0, int p1);

	/// <summary>
	/// The uint overload. Passing (uint)n where n is negative sends a large value: -1 becomes
	/// 4294967295.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1472")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.nr* WriteNumber(std.nr* p0, uint p1);

	/// <summary>
	/// ThisCall with a std.nr object pointer, a std.ns pointer, a one-byte bool and an int. It
	/// returns a pointer of the same type as the first argument.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1473")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.nr* ConstructOutputStream(std.nr* p0, std.ns* p1, [MarshalAs(UnmanagedType.U1)] bool p2, int p3);

	/// <summary>
	/// Takes only a std.nt object pointer and returns a pointer of that type.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1474")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.nt* ConstructIos(std.nt* p0);

	/// <summary>
	/// One of two Fill overloads. This one has no char argument and returns a 16-bit char.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1475")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U2)]
	internal static extern unsafe char Fill(std.nt* p0);

	/// <summary>
	/// Returns a std.ns pointer, the type that the put-area and get-area routines take as their
	/// object pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1476")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.ns* GetStreamBuffer(std.nt* p0);

	/// <summary>
	/// Takes an int and a one-byte bool besides the object pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1477")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void SetState(std.nt* p0, int p1, [MarshalAs(UnmanagedType.U1)] bool p2);

	/// <summary>
	/// The overload with three char pointers. The two-pointer SetPutArea declared later is a
	/// separate export, and C# chooses between them by the number of arguments.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1478")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void SetPutArea(std.ns* p0, char* p1, char* p2, char* p3);

	/// <summary>
	/// Returns a pointer to 16-bit chars. Subtracting GetPutBase from it counts chars, not bytes: a
	/// put pointer 16 bytes past the base gives 8.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1479")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* GetPutPointer(std.ns* p0);

	/// <summary>
	/// Takes three char pointers, like the longer SetPutArea overload.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1480")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void SetGetArea(std.ns* p0, char* p1, char* p2, char* p3);

	/// <summary>
	/// Returns a char pointer. Subtracting it from GetGetPointer gives a char count.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1481")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* GetGetBase(std.ns* p0);

	/// <summary>
	/// Returns a char pointer in the same units as GetGetBase and GetGetEnd, so differences between
	/// them count chars.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1482")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* GetGetPointer(std.ns* p0);

	/// <summary>
	/// Takes and returns a std.nr pointer, which lets calls be chained.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.nr* FlushStream(std.nr* p0);

	/// <summary>
	/// Takes only the std.nr object pointer and returns nothing.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void DestroyOutputStream(std.nr* p0);

	/// <summary>
	/// Reads from a std.nt object and returns a std.nr pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.nr* GetTiedStream(std.nt* p0);

	/// <summary>
	/// The two-pointer overload of SetPutArea.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void SetPutArea(std.ns* p0, char* p1, char* p2);

	/// <summary>
	/// Returns a char pointer. GetGetEnd minus GetGetPointer counts the chars between the two
	/// positions.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1483")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* GetGetEnd(std.ns* p0);

	/// <summary>
	/// ThisCall that takes and returns a std.ns pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1484")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.ns* ConstructStreamBuffer(std.ns* p0);

	/// <summary>
	/// Takes an 8-bit signed value, so a byte above 127 has to be cast: (sbyte)0xE9 is -23 in an
	/// unchecked context. The result is a 16-bit char.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1485")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U2)]
	internal static extern unsafe char Widen(std.nt* p0, sbyte p1);

	/// <summary>
	/// Sends a single 16-bit char, marshalled as U2, and returns the std.nr pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1486")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.nr* WriteChar(std.nr* p0, [MarshalAs(UnmanagedType.U2)] char p1);

	/// <summary>
	/// The count and the result are both 64-bit signed, so lengths beyond int.MaxValue fit.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1488")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe long PutString(std.ns* p0, char* p1, long p2);

	/// <summary>
	/// The one-argument Width returns a 64-bit value. The two-argument overload that follows also
	/// takes a long.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1490")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe long Width(std.ios_base* p0);

	/// <summary>
	/// Takes a 64-bit argument, so an int passed to it widens implicitly with no cast.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe long Width(std.ios_base* p0, long p1);

	/// <summary>
	/// Returns a ushort rather than a char, so the result can be compared numerically without
	/// casting.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1491")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe ushort PutChar(std.ns* p0, [MarshalAs(UnmanagedType.U2)] char p1);

	/// <summary>
	/// Takes a std.ios_base object pointer and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1492")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int GetFlags(std.ios_base* p0);

	/// <summary>
	/// The result is marshalled as U1. A zero byte becomes false and a nonzero byte becomes true.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1493")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static extern unsafe bool IsGood(std.ios_base* p0);

	/// <summary>
	/// A Cdecl call with no object pointer. Its one-byte result is marshalled as a bool.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1495")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static extern bool IsUncaughtException();

	/// <summary>
	/// Takes only the std.nr object pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1496")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void WriteSuffix(std.nr* p0);

	/// <summary>
	/// Takes a std.ns pointer and returns nothing.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1498")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void DestroyStreamBuffer(std.ns* p0);

	/// <summary>
	/// Returns a char pointer. GetPutEnd minus GetPutPointer counts the chars still free in the put
	/// area.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1500")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* GetPutEnd(std.ns* p0);

	/// <summary>
	/// The offset is a signed int, so a negative value can be passed.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1503")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void BumpPutPointer(std.ns* p0, int p1);

	/// <summary>
	/// Returns a char pointer, in the same units as GetPutPointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1504")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* GetPutBase(std.ns* p0);

	/// <summary>
	/// Takes a std.ns pointer and returns a char pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1505")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* GetBufferEnd(std.ns* p0);

	/// <summary>
	/// Takes a uint index and returns an int. aaApi_GetErrorDetail and aaApi_GetErrorMessage take
	/// the same kind of index.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1330")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetErrorId(uint p0);

	/// <summary>
	/// Takes a uint and returns a 16-bit string pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1332")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* aaApi_GetErrorDetail(uint p0);

	/// <summary>
	/// Takes a uint and returns a 16-bit string pointer, like aaApi_GetErrorDetail.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1333")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* aaApi_GetErrorMessage(uint p0);

	/// <summary>
	/// Returns a uint. A loop written as i &lt; count with count 0 runs zero times, but i &lt;=
	/// count - 1 wraps to 4294967295 and runs far too long.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1335")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern uint aaApi_GetErrorCount();

	/// <summary>
	/// Takes no arguments and returns a char*.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1336")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* aaApi_GetLastErrorDetail();

	/// <summary>
	/// Takes no arguments and returns a char*, like aaApi_GetLastErrorDetail.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1337")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* aaApi_GetLastErrorMessage();

	/// <summary>
	/// Takes only the std.nt object pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#1338")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void DestroyIos(std.nt* p0);

	/// <summary>
	/// The one-argument overload of Deallocate, with no size.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void Deallocate(void* p0);

	/// <summary>
	/// Takes a std.AssignableBlock pointer and returns one of the same type.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.AssignableBlock* GetLastWinError(std.AssignableBlock* p0);

	/// <summary>
	/// Returns a window handle typed HWND__*, which can be passed straight to SetForegroundWindow
	/// or SendMessageW.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1341")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe HWND__* aaApi_GetMainFrameWindow();

	/// <summary>
	/// Takes a window handle and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1342")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int SetForegroundWindow(HWND__* p0);

	/// <summary>
	/// Takes a window handle, two uints and an int. A negative wParam-style value has to be cast to
	/// uint before it can be passed.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1343")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int SendMessageW(HWND__* p0, uint p1, uint p2, int p3);

	/// <summary>
	/// Has the same signature as aaApi_DocListSelectDocument, so a call to the wrong one still
	/// compiles.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1344")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_DocListFindItem(HWND__* p0, int p1, int p2, int p3);

	/// <summary>
	/// Takes a window handle and three ints.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1345")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_DocListSelectDocument(HWND__* p0, int p1, int p2, int p3);

	/// <summary>
	/// Takes no arguments and returns a window handle.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1347")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe HWND__* aaApi_GetActiveDocumentList();

	/// <summary>
	/// Returns a pointer to a _GUID rather than a copy. The caller can copy the struct with *ptr.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1348")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe _GUID* aaApi_DmsDataBufferGetGuidProperty(void* p0, int p1, int p2);

	/// <summary>
	/// Takes two ints and returns an untyped data-buffer handle.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1349")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* aaApi_SelectDocumentDataBufferVersions(int p0, int p1);

	/// <summary>
	/// Takes a pointer to 16-bit chars and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1352")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int _wtoi(char* p0);

	/// <summary>
	/// Both parameters are _GUID pointers, so nothing stops them from being passed in the wrong
	/// order.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1353")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_GUIDSelectProjectChain(_GUID* p0, _GUID* p1);

	/// <summary>
	/// Has the same parameters as aaApi_DocumentGenNameWithPrefix: an int, two char pointers and an
	/// int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1354")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_DocumentGenFileNameWithPrefix(int p0, char* p1, char* p2, int p3);

	/// <summary>
	/// Shares its signature with aaApi_DocumentGenFileNameWithPrefix.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1356")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_DocumentGenNameWithPrefix(int p0, char* p1, char* p2, int p3);

	/// <summary>
	/// Takes a single _AADOCCREATE_PARAM pointer, so the struct has to stay at a fixed address
	/// during the call.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1357")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_CreateDocument2(_AADOCCREATE_PARAM* p0);

	/// <summary>
	/// Takes two ints, a uint and three char pointers.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1358")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_ChangeDocumentFile4(int p0, int p1, uint p2, char* p3, char* p4, char* p5);

	/// <summary>
	/// Takes a _GUID pointer and returns an untyped data-buffer handle.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1359")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* aaApi_GUIDSelectDocumentDataBuffer(_GUID* p0);

	/// <summary>
	/// Takes two ints and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1360")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetEnvNumericProperty(int p0, int p1);

	/// <summary>
	/// Takes one int and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1362")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_SelectEnv(int p0);

	/// <summary>
	/// Takes two ints, like aaApi_GetEnvNumericProperty.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1363")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetProjectNumericProperty(int p0, int p1);

	/// <summary>
	/// Takes one int, like aaApi_SelectEnv.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_SelectProject(int p0);

	/// <summary>
	/// Takes two ints and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1364")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetEnvCodeDefNumericProperty(int p0, int p1);

	/// <summary>
	/// Takes four ints and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#13640")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_SelectEnvCodeDefs(int p0, int p1, int p2, int p3);

	/// <summary>
	/// Takes no arguments and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1365")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetActiveInterface();

	/// <summary>
	/// After the format string come five out pointers that mix uint and int, so each needs a local
	/// of its own type whose address is passed.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1375")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_ParseCStyleAttributeFormat(char* p0, uint* p1, int* p2, int* p3, uint* p4, int* p5);

	/// <summary>
	/// Returns a 16-bit string pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1368")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* aaApi_GetEnvAttrDefStringProperty(int p0, int p1);

	/// <summary>
	/// Takes two ints and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1369")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetEnvAttrDefNumericProperty(int p0, int p1);

	/// <summary>
	/// Takes three ints and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1371")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_SelectEnvAttrDefs(int p0, int p1, int p2);

	/// <summary>
	/// Takes three ints, three char pointers and a final int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1372")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_FormatFieldValueForDB(int p0, int p1, int p2, char* p3, char* p4, char* p5, int p6);

	/// <summary>
	/// Takes a uint size, so sizes above 4294967295 cannot be expressed, and returns an untyped
	/// pointer.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* AllocateArray(uint p0);

	/// <summary>
	/// ThisCall on a std.tg object pointer, with a std.ns pointer and an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.tg* ConstructStringStream(std.tg* p0, std.ns* p1, int p2);

	/// <summary>
	/// Takes no arguments and returns nothing.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void ThrowStreamFailure();

	/// <summary>
	/// Takes only the std.tg object pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void DestroyStringStream(std.tg* p0);

	/// <summary>
	/// Has the same nine parameters as aaApi_SQueryCriDataBufferAddCriterion.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* aaApi_SQueryCriDataBufferAddUnrestrictedLengthCriterion(void* p0, int p1, int p2, _GUID* p3, char* p4, int p5, int p6, int p7, char* p8);

	/// <summary>
	/// Takes two ints and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_DeleteEnvAttr(int p0, int p1);

	/// <summary>
	/// Takes two ints and returns an untyped data-buffer handle.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* aaApi_SelectLinkDataBuffer(int p0, int p1);

	/// <summary>
	/// Takes no arguments and returns an untyped pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* aaApi_GetActiveDatasource();

	/// <summary>
	/// Takes a 16-bit string pointer and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_GetFExtensionApplication(char* p0);

	/// <summary>
	/// Takes five char pointers of the same type, so the compiler cannot check their order.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_SplitPath2(char* p0, char* p1, char* p2, char* p3, char* p4);

	/// <summary>
	/// Takes a _GUID pointer and two ints and returns an untyped handle.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* aaApi_GUIDSelectNestedReferencesDataBuffer(_GUID* p0, int p1, int p2);

	/// <summary>
	/// Takes two untyped handles of the same type and two ints. Swapping the two handles still
	/// compiles.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_DmsDataBufferAppend(void* p0, void* p1, int p2, int p3);

	/// <summary>
	/// Takes two ints and returns an untyped handle.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* aaApi_SelectDocumentDataBuffer(int p0, int p1);

	/// <summary>
	/// Takes three ints and a char pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_SetDocumentFinalStatus(int p0, int p1, int p2, char* p3);

	/// <summary>
	/// Takes one int and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetUserNumericSetting(int p0);

	/// <summary>
	/// Takes an untyped pointer and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int CloseHandle(void* p0);

	/// <summary>
	/// Takes an untyped pointer and a uint. A uint can hold 4294967295, which a signed int cannot.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1797")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe uint WaitForSingleObject(void* p0, uint p1);

	/// <summary>
	/// Takes a pointer to a 64-bit unsigned value, which the caller supplies as &amp;local. The
	/// value has the same type that aaApi_SetCurrentSession2 takes.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1800")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_GetCurrentSession2(ulong* p0);

	/// <summary>
	/// Takes a ulong by value.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1801")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_SetCurrentSession2(ulong p0);

	/// <summary>
	/// Takes one untyped pointer and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1802")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int CoInitialize(void* p0);

	/// <summary>
	/// Takes _GUID in and _AADOC_ITEM out. aaApi_GetDocumentGUIDsByIds has the same two struct
	/// pointer types in the reverse order.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1806")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_GetDocumentIdsByGUIDs(int p0, _GUID* p1, _AADOC_ITEM* p2);

	/// <summary>
	/// Takes a 16-bit string pointer and returns a pointer typed HINSTANCE__*.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1808")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe HINSTANCE__* LoadLibraryW(char* p0);

	/// <summary>
	/// Takes a _GUID pointer and returns an untyped handle.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1816")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* aaApi_GUIDSelectLinkDataBuffer(_GUID* p0);

	/// <summary>
	/// Takes a single _AADOC_PARAM pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1817")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_ModifyDocument2(_AADOC_PARAM* p0);

	/// <summary>
	/// Takes two 16-bit string pointers and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1950")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int _wcsicmp(char* p0, char* p1);

	/// <summary>
	/// Takes a std.AssignableBlock pointer and a _GUID pointer, and returns a std.AssignableBlock
	/// pointer.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.AssignableBlock* pwdmUtil_guidToString(std.AssignableBlock* p0, _GUID* p1);

	/// <summary>
	/// The mirror of aaApi_GetDocumentIdsByGUIDs: _AADOC_ITEM comes first and _GUID second.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_GetDocumentGUIDsByIds(int p0, _AADOC_ITEM* p1, _GUID* p2);

	/// <summary>
	/// Its last parameter is an int*, so the callee can return an int through it.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_NewDocumentVersion(uint p0, int p1, int p2, char* p3, char* p4, int* p5);

	/// <summary>
	/// Takes and returns a 16-bit string pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1969")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* PathFindExtensionW(char* p0);

	/// <summary>
	/// Takes two ints and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1972")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetStringPropertyLenByType(int p0, int p1);

	/// <summary>
	/// Takes one int and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1973")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetDepartmentId(int p0);

	/// <summary>
	/// Takes two ints and returns a 16-bit string pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* aaApi_GetDepartmentStringProperty(int p0, int p1);

	/// <summary>
	/// Takes no arguments and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_SelectAllDepartments();

	/// <summary>
	/// Takes one int and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_GetApplicationId(int p0);

	/// <summary>
	/// Takes two ints and returns a char*.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* aaApi_GetApplicationStringProperty(int p0, int p1);

	/// <summary>
	/// Takes no arguments and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int aaApi_SelectAllApplications();

	/// <summary>
	/// The mask is a 16-bit signed short, so a value above 32767 needs an unchecked cast: 0x8000
	/// becomes -32768. The char is marshalled as U2 and the result as a one-byte bool.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static extern unsafe bool IsCharClass(std.md* p0, short p1, [MarshalAs(UnmanagedType.U2)] char p2);

	/// <summary>
	/// Takes an int, a _GUID pointer and an int* the callee can write through.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_GetProjectIdsByGUIDs(int p0, _GUID* p1, int* p2);

	/// <summary>
	/// Takes an _AADMSPROJITEM pointer and an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#1979")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int aaApi_CreateProject2(_AADMSPROJITEM* p0, int p1);

	/// <summary>
	/// Its third parameter has the type that _create_locale returns, so that result can be passed
	/// straight in.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#2063")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int _wcsicmp_l(char* p0, char* p1, __crt_locale_pointers* p2);

	/// <summary>
	/// Takes an int and a pointer to 8-bit values, and returns a __crt_locale_pointers pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#2064")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe __crt_locale_pointers* _create_locale(int p0, sbyte* p1);

	/// <summary>
	/// Takes an int and an _AADMSPROJITEM pointer and returns an untyped handle.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#2092")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* aaApi_SelectProjectDataBufferByStruct(int p0, _AADMSPROJITEM* p1);

	/// <summary>
	/// Takes one untyped pointer, the same type that aaApi_ProgressControlCreate returns.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#24668")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void aaApi_ProgressControlResetForNextObject(void* p0);

	/// <summary>
	/// Takes one untyped pointer and returns nothing.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#2238")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void aaApi_ProgressControlDestroy(void* p0);

	/// <summary>
	/// Takes one untyped pointer and returns one. The result has the type that
	/// aaApi_ProgressControlDestroy and aaApi_ProgressControlResetForNextObject accept.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#24616")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* aaApi_ProgressControlCreate(void* p0);

	/// <summary>
	/// Takes three untyped pointers and two ints.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#25399")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* __RTDynamicCast(void* p0, int p1, void* p2, void* p3, int p4);

	/// <summary>
	/// Takes a char pointer and one 16-bit char, and returns a char pointer.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#28757")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe char* FindChar(char* p0, [MarshalAs(UnmanagedType.U2)] char p1);

	/// <summary>
	/// Takes a pointer to _RTL_CRITICAL_SECTION, which has to stay at a fixed address, and two
	/// uints.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int InitializeCriticalSectionEx(_RTL_CRITICAL_SECTION* p0, uint p1, uint p2);

	/// <summary>
	/// Takes and returns a CAtlComModule pointer.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe CAtlComModule* ConstructComModule(CAtlComModule* p0);

	/// <summary>
	/// Takes the CAtlComModule pointer and returns nothing.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void DestroyComModule(CAtlComModule* p0);

	/// <summary>
	/// Takes the CAtlComModule pointer, like DestroyComModule.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void TermComModule(CAtlComModule* p0);

	/// <summary>
	/// A Cdecl call that takes one untyped pointer and returns nothing.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#6399")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void free(void* p0);

	/// <summary>
	/// Takes no arguments and returns a uint.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#6404")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern uint GetLastError();

	/// <summary>
	/// Its first parameter is a c.__l5.vu pointer and its second is untyped.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void RegisterModuleObject(c.__l5.vu* p0, void* p1);

	/// <summary>
	/// Takes a std.vv pointer and returns nothing.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void CleanupModule(std.vv* p0);

	/// <summary>
	/// The two-argument Fill overload, which also sends a 16-bit char.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#7207")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U2)]
	internal static extern unsafe char Fill(std.nt* p0, [MarshalAs(UnmanagedType.U2)] char p1);

	/// <summary>
	/// Takes a std.md object pointer and one 8-bit signed value, and returns a 16-bit char.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#7212")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[return: MarshalAs(UnmanagedType.U2)]
	internal static extern unsafe char WidenChar(std.md* p0, sbyte p1);

	/// <summary>
	/// The caller passes a std.locale pointer and gets a std.locale pointer back.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#7240")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe std.locale* GetLocale(std.ios_base* p0, std.locale* p1);

	/// <summary>
	/// Takes two ints besides the std.ios_base object pointer and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#7269")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int SetFlags(std.ios_base* p0, int p1, int p2);

	/// <summary>
	/// Takes the std.ios_base object pointer and one int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.ThisCall, EntryPoint = "#7291")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void ClearState(std.ios_base* p0, int p1);

	/// <summary>
	/// The last parameter is sbyte**, so the caller passes the address of an 8-bit pointer
	/// variable. Its char* buffer has a uint after it.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#7712")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe uint FormatMessageW(uint p0, void* p1, uint p2, uint p3, char* p4, uint p5, sbyte** p6);

	/// <summary>
	/// Takes no arguments and returns an untyped pointer.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void* _getFiberPtrId();

	/// <summary>
	/// Takes no arguments and returns nothing.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#8631")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _cexit();

	/// <summary>
	/// Takes a uint, so a value above int.MaxValue can be passed.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.StdCall, EntryPoint = "#16446")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void Sleep(uint p0);

	/// <summary>
	/// A Cdecl call with no arguments and no result.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#16656")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void abort();

	/// <summary>
	/// Bound without DllImport. It takes no arguments and returns nothing.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void __security_init_cookie();

	/// <summary>
	/// Takes an _EXCEPTION_POINTERS pointer and returns an int.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#19741")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

	/// <summary>
	/// Returns a pointer to a pointer, which has to be dereferenced twice to reach the target.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#24576")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void** __current_exception_context();

	/// <summary>
	/// A Cdecl call with no arguments and no result.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#27660")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void terminate();

	/// <summary>
	/// Returns void**, like __current_exception_context.
	/// </summary>
	[DllImport("", SetLastError = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#27761")]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void** __current_exception();

	/// <summary>
	/// Takes one uint and returns nothing.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _Init_thread_wait(uint p0);

	/// <summary>
	/// Takes no arguments and returns nothing.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _Init_thread_notify();

	/// <summary>
	/// Takes no arguments and returns nothing.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _Init_thread_unlock();

	/// <summary>
	/// Takes no arguments and returns nothing.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _Init_thread_lock();
}
