using System.Runtime.InteropServices;

/// <summary>
/// The native entry points that the managed DMDatabase code calls. The decompiled native module
/// (Module1.cs) stays out of the build; these are its declarations that DMDatabase.cs needs, with
/// their library named (the DMS client API, dmscli).
/// </summary>
internal static unsafe class Module1
{
    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern void* aaApi_GetActiveDatasource();

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern char* aaApi_GetLastErrorMessage();

    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern char* aaApi_GetLastErrorDetail();

    [DllImport("dmscli")]
    internal static extern int aaApi_GetLastErrorId();

    /// <summary>aaApi_SqlSelectDataBuffer: a select into a data buffer.</summary>
    [DllImport("dmscli", CharSet = CharSet.Unicode)]
    internal static extern void* aaApi_SqlSelectDataBuffer(char* sql, _AABINDREQ_stc* columnBind);

    /// <summary>Schema conversion switch of the native module; off unless the native side turns it on.</summary>
    internal static bool enableConversion;

    /// <summary>The native check of the server generation is lost, and nothing in the tree calls it: no SS1 server.</summary>
    internal static bool isSS1Server()
    {
        return false;
    }
}

/// <summary>Column binding request of aaApi_SqlSelect* (its native layout is not known here).</summary>
internal struct _AABINDREQ_stc
{
}
