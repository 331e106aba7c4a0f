/*
 * A COM callback with a fixed GUID and an IUnknown-based layout, consulted for each document
 * (GUID, folder id, document id) on whether to reuse a local file and where to store it.
 */
using ProjectWise.Document;
using System;
using System.Runtime.InteropServices;

namespace ProjectWise.Deliverables.Management.Client.Managed.RefHealing
{
    [
      Guid("ffcb000c-27ee-4aab-b2ff-4cfcabf227dd"),
      InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
    ]
    public interface IFileFetchContext
    {
        /// <summary>
        /// reuseExistingFile is marshalled as a 4-byte Win32 BOOL.
        /// </summary>
        void OnCheckForDocumentFileReuse(
            [In]ref Guid docGuid,
            [In]int folderId,
            [In]int documentId,
            [Out, MarshalAs(System.Runtime.InteropServices.UnmanagedType.Bool)] out bool reuseExistingFile);

        /// <summary>
        /// Both strings travel in and out as BSTRs, so the callee may replace either one.
        /// </summary>
        void OnConfirmLocationForDocumentFile(
            [In]ref Guid docGuid,
            [In]int folderId,
            [In]int documentId,
            [In, Out, MarshalAs(UnmanagedType.BStr)]ref string directory,
            [In, Out, MarshalAs(UnmanagedType.BStr)]ref string fileName);
    }
}
