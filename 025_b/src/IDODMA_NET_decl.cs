/*
 * Declares opaque managed value types that match native C++ types by size only. Each has a
 * sequential layout with an explicit byte Size and no fields, so managed code can reserve them,
 * copy them and pass pointers to them, but never reads their members. Most of them carry
 * UnsafeValueType, which marks them as containing unmanaged arrays that might overflow. Three
 * types offer a static method that hands a pointer on to a Module1 routine, and that routine does
 * any teardown. The rest have no members.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;

#pragma warning disable 1591

#region AcApDocManager
/// <summary>
/// With no fields, the explicit Size alone fixes the type at 8 bytes, so sizeof, stackalloc and
/// pointer arithmetic on it agree with the native object it stands for.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 8)]
[NativeCppClass]
unsafe internal struct AcApDocManager
{
}
#endregion

#region AcApDocManagerReactor
/// <summary>
/// At sixteen bytes it is twice AcApDocManager. The two are unrelated types, so a pointer to one is
/// not accepted as the other without a cast.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 16)]
[NativeCppClass]
unsafe internal struct AcApDocManagerReactor
{
}
#endregion

#region PublishDialogBoxOptions
/// <summary>
/// UnsafeValueType marks the struct as holding an unmanaged array that might overflow, so its
/// locals are treated as buffers at risk rather than as plain data.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 40)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct PublishDialogBoxOptions
{
    /// <summary>
    /// Takes a pointer so that the Module1 routine works on the caller's own 40 bytes, not on a
    /// copy passed by value.
    /// </summary>
    public static unsafe void Release(PublishDialogBoxOptions* options)
    {
        // No managed state is touched and the pointer is handed on as is, so it must still point
        // at a live instance when this is called.
        Module1.DestroyPublishDialogBoxOptions(options);
    }
}
#endregion

#region NativeBlock22
/// <summary>
/// Size is used exactly as written, odd counts such as 22 included; with no fields there is no
/// padding to round it up.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 22)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock22
{
}
#endregion

#region NativeBlock24A
/// <summary>
/// Same 24 bytes as NativeBlock24B2, but a distinct type with its own release method and no
/// UnsafeValueType.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 24)]
[NativeCppClass]
unsafe internal struct NativeBlock24A
{
    /// <summary>
    /// Also takes a pointer, so Module1.DestroyBlock acts on the caller's block in place.
    /// </summary>
    public static unsafe void ReleaseBlock(NativeBlock24A* block)
    {
        Module1.DestroyBlock(block);
    }
}
#endregion

#region
/// <summary>
/// Every type from here down to NativeBlock103 carries UnsafeValueType, except NativeBlock24B2.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 27)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock27
{
}
#endregion

#region
/// <summary>
/// Shares its 28 bytes with NativeBlock28A and NativeBlock28B, which lack UnsafeValueType, so the
/// three are not interchangeable even though their sizes match.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 28)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock28C
{
}
#endregion

#region
/// <summary>
/// Sizes in this run are not sorted; 149 sits between 28 and 30. The number in each name matches
/// its Size, not its position.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 149)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock149
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 30)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock30
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 159)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock159
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 163)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock163
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 31)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock31
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 167)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock167
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 32)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock32
{
}
#endregion

#region NativeBlock182
[StructLayout(LayoutKind.Sequential, Size = 182)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock182
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 184)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock184
{
}
#endregion

#region NativeBlock24B2
/// <summary>
/// Lacks UnsafeValueType, unlike the types declared around it.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 24)]
[NativeCppClass]
unsafe internal struct NativeBlock24B2
{
    /// <summary>
    /// Passes the node's address to Module1.ResetCountHolder; what happens to the node is decided
    /// entirely by that routine.
    /// </summary>
    public static unsafe void ReleaseNode(NativeBlock24B2* node)
    {
        Module1.ResetCountHolder(node);
    }
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 33)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock33
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 34)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock34
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 35)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock35
{
}
#endregion

#region
/// <summary>
/// 36 bytes like NativeBlock36A and NativeBlock36B, but marked UnsafeValueType, which they are not.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 36)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock36C
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 37)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock37
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 38)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock38
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 39)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock39
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 40)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock40
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 41)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock41
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 42)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock42
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 43)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock43
{
}
#endregion

#region
/// <summary>
/// Same size as NativeBlock44A and NativeBlock44B; only this one of the three carries
/// UnsafeValueType.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 44)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock44C
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 45)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock45
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 46)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock46
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 47)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock47
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 48)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock48
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 49)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock49
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 50)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock50
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 51)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock51
{
}
#endregion

#region
/// <summary>
/// Same 52 bytes as NativeBlock52B, which has no UnsafeValueType.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 52)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock52A
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 53)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock53
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 54)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock54
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 55)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock55
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 57)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock57
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 58)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock58
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 59)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock59
{
}
#endregion

#region
/// <summary>
/// Same 60 bytes as NativeBlock60B, which has no UnsafeValueType.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 60)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock60A
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 61)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock61
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 62)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock62
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 63)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock63
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 64)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock64
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 66)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock66
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 67)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock67
{
}
#endregion

#region
/// <summary>
/// Same 68 bytes as NativeBlock68A, which has no UnsafeValueType.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 68)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock68B
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 69)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock69
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 70)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock70
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 72)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock72
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 73)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock73
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 74)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock74
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 75)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock75
{
}
#endregion

#region NativeBlock76A
/// <summary>
/// Same 76 bytes as NativeBlock76B, which has no UnsafeValueType.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 76)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock76A
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 81)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock81
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 88)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock88
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 91)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock91
{
}
#endregion

#region
/// <summary>
/// Same 92 bytes as NativeBlock92B, which has no UnsafeValueType.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 92)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock92A
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 103)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct NativeBlock103
{
}
#endregion

#region
/// <summary>
/// None of the types from here down to AFX_MSGMAP carries UnsafeValueType. After the first two,
/// their sizes run in steps of eight from 20 to 108.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 12)]
[NativeCppClass]
unsafe internal struct NativeBlock12
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 16)]
[NativeCppClass]
unsafe internal struct AFX_MAINTAIN_STATE2
{
}
#endregion

#region
/// <summary>
/// NativeBlock20A and NativeBlock20B have the same size and attributes but remain separate types,
/// so the compiler rejects a pointer to one where the other is expected.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 20)]
[NativeCppClass]
unsafe internal struct NativeBlock20A
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 20)]
[NativeCppClass]
unsafe internal struct NativeBlock20B
{
}
#endregion

#region
/// <summary>
/// Paired with NativeBlock28B at the same size; the same holds for the 36, 44 and further pairs
/// below.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 28)]
[NativeCppClass]
unsafe internal struct NativeBlock28A
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 28)]
[NativeCppClass]
unsafe internal struct NativeBlock28B
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 36)]
[NativeCppClass]
unsafe internal struct NativeBlock36A
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 36)]
[NativeCppClass]
unsafe internal struct NativeBlock36B
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 44)]
[NativeCppClass]
unsafe internal struct NativeBlock44A
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 44)]
[NativeCppClass]
unsafe internal struct NativeBlock44B
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 52)]
[NativeCppClass]
unsafe internal struct NativeBlock52B
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 60)]
[NativeCppClass]
unsafe internal struct NativeBlock60B
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 68)]
[NativeCppClass]
unsafe internal struct NativeBlock68A
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 76)]
[NativeCppClass]
unsafe internal struct NativeBlock76B
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 84)]
[NativeCppClass]
unsafe internal struct NativeBlock84
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 92)]
[NativeCppClass]
unsafe internal struct NativeBlock92B
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 100)]
[NativeCppClass]
unsafe internal struct NativeBlock100
{
}
#endregion

#region
[StructLayout(LayoutKind.Sequential, Size = 108)]
[NativeCppClass]
unsafe internal struct NativeBlock108
{
}
#endregion

#region AFX_MSGMAP
/// <summary>
/// Sixteen bytes with no UnsafeValueType, the same shape as AFX_MAINTAIN_STATE2, yet a separate
/// type.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 16)]
[NativeCppClass]
unsafe internal struct AFX_MSGMAP
{
}
#endregion

#region AFX_MODULE_STATE
/// <summary>
/// At 264 bytes it is the largest type declared here; like the others, its contents are reachable
/// only through native code.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 264)]
[NativeCppClass]
[UnsafeValueType]
unsafe internal struct AFX_MODULE_STATE
{
}
#endregion
