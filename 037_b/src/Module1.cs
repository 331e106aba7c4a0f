// The native calls that rendsvccli2.cs makes: the DMS client's session and user functions (dmscli) and its
// rendition service client (rendsvccli).
using System.Runtime.InteropServices;

internal static unsafe class Module1
{
    [DllImport("dmscli")] internal static extern void aaApi_SetCurrentSession(void* session);
    [DllImport("dmscli")] internal static extern int aaApi_GetLastErrorId();
    [DllImport("dmscli")] internal static extern char* aaApi_GetLastErrorMessage();
    [DllImport("dmscli")] internal static extern char* aaApi_GetLastErrorDetail();
    [DllImport("dmscli")] internal static extern int aaApi_SelectUser(int userId);
    [DllImport("dmscli")] internal static extern int aaApi_GetCurrentUserId();
    [DllImport("dmscli")] internal static extern char* aaApi_GetUserStringProperty(int propertyId, int index);
    [DllImport("rendsvccli")] internal static extern int aaRendsvc_PauseJob(uint flags, int jobId);
    [DllImport("rendsvccli")] internal static extern int aaRendsvc_ResumeJob(uint flags, int jobId);
}
