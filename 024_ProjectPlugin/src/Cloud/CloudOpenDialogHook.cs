/*
 * Steers a file dialog to a cloud item without user input. When a hooked window is a dialog
 * holding the combo box control, the hook removes itself and hides the window. On a background
 * task it switches the dialog's source list to the cloud view by posting an 'A' keypress. It then
 * walks each path segment of UrlToSelect: it finds the segment's text in the list view, selects it
 * and presses Enter. NavigationResult receives the outcome, a failed navigation posts Cancel to
 * the dialog, and the hider is disposed afterwards. All waits poll with deadlines: 5 seconds for
 * the cloud switch and 15 seconds per segment.
 */
using ProjectPlugin.Utils;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using static ProjectWise.Integrations.Common.Utils.Win32;

namespace ProjectPlugin.Cloud
{
    class CloudOpenDialogHook : WndProcHook, IHook
    {

        /// <summary>
        /// Control id of the file list container, also reused below as a 1000 ms wait between
        /// polls.
        /// </summary>
        private const int CloudOpenDialogHook_FileList = 1000;
        /// <summary>
        /// Initialised from a const declared further down; consts are resolved at compile time, so
        /// the order does not matter.
        /// </summary>
        private readonly int _comboid = FileHookHandler_ComboBox;
        private const int CloudOpenDialogHook_SourceList = 13000;
        private const int CloudOpenDialogHook_FileSysListView32 = 1001;

        private const int FileHookHandler_ComboBox = 13006;


        public WinHooks WinHook { get; set; }

        public string UrlToSelect { get; set; }
        /// <summary>
        /// Null while navigation is pending or not yet started, true or false once the background
        /// task has finished.
        /// </summary>
        private bool? _nrs = null;
        public bool? NavigationResult
        {
            get => _nrs;
            set => _nrs = value;
        }


        public void ProcessWindow(IntPtr hWnd)
        {

            // Windows that fail either check are ignored, and the hook stays installed for the
            // next window.
            if (!IsDialog(hWnd))
                return;

            var c = Win32.GetDlgItem(hWnd, _comboid);
            if (IntPtr.Zero == c)
                return;


            // Unhooked before navigating so windows created during navigation are not processed
            // again.
            WinHook.UnHook();

            NavigationResult = null;
            var wnd = new WindowHider(hWnd);
            // Navigation runs off the hook's thread. The cancel continuation and the dispose
            // continuation both use default options, so the hider is disposed even if navigation
            // or the first continuation faulted.
            Task.Factory.StartNew(() =>
           {
               return NavigateToCloudUrl(hWnd, UrlToSelect);
           }).ContinueWith((navigation) =>
           {
               NavigationResult = navigation.Result;
               // Posting WM_COMMAND with IDCANCEL closes the dialog when any step failed.
               if (!navigation.Result)
                   Win32.PostMessage(hWnd, 0x0111, new IntPtr(Win32.IDCANCEL), IntPtr.Zero);
           }).ContinueWith((cancel) =>
           {
               wnd.Dispose();
           });

        }

        private IntPtr GetContentList(IntPtr dlg)
        {
            var fl = GetDlgItem(dlg, CloudOpenDialogHook_FileList);
            if (fl == IntPtr.Zero)
                return IntPtr.Zero;

            // The list view is the SysListView32 child with id 1001 inside control 1000; it
            // returns Zero while the dialog has not built it yet.
            return GetChildWindows(fl).FirstOrDefault((c) => GetClassName(c) == "SysListView32" && GetDlgCtrlID(c) == CloudOpenDialogHook_FileSysListView32);
        }


        /// <summary>
        /// The virtual-key code of a letter key equals its uppercase character code, so 'A' doubles
        /// as the keypress value.
        /// </summary>
        private IntPtr CloudHotKey { get => new IntPtr((int)'A'); }

        private bool SwitchToCloud(IntPtr dialog)
        {
            using (new ScopesLogger())
            {
                var source_list = Win32.GetDlgItem(dialog, CloudOpenDialogHook_SourceList);
                if (source_list == IntPtr.Zero)
                    return false;

                // WM_KEYDOWN (0x0100) with 'A' on the source list selects the cloud entry; success
                // is then detected by the content list appearing.
                Win32.PostMessage(source_list, 0x0100, CloudHotKey, IntPtr.Zero);
                DateTimeOffset to = DateTimeOffset.UtcNow.Add(TimeSpan.FromSeconds(5));
                IntPtr list = IntPtr.Zero;


                do
                {
                    list = GetContentList(dialog);
                    // Joining the current thread with a timeout just sleeps for 1000 ms.
                    Thread.CurrentThread.Join(CloudOpenDialogHook_FileList);

                } while (list == IntPtr.Zero && DateTimeOffset.UtcNow < to);

                return list != IntPtr.Zero;
            }

        }
        public bool SwitchToItem(IntPtr dialog, string itemText)
        {
            using (new ScopesLogger())
            {
                DateTimeOffset to = DateTimeOffset.UtcNow.Add(TimeSpan.FromSeconds(15));
                bool final = false;
                List<String> oldContent = null;
                do
                {
                    // The list is read again on every pass. After Enter has been pressed, a
                    // missing list view also counts as success.
                    var cl = GetContentList(dialog);

                    if (cl != IntPtr.Zero)
                    {
                        // Each item's first-column text is read by index to build a snapshot of
                        // the list.
                        int itemsCount = Win32.SendMessage(cl, LVM_GETITEMCOUNT, IntPtr.Zero, IntPtr.Zero).ToInt32();

                        var content = Enumerable.Range(0, itemsCount).Select((i) =>
                        {
                            return GetItemText(cl, i);
                        }).ToList();


                        // Once Enter has been pressed, a change from the snapshot means the dialog
                        // has moved into the chosen item.
                        if (final && oldContent != null && !Enumerable.SequenceEqual(content, oldContent))
                            return true;



                        // Matching is exact and case-sensitive on the first column.
                        var index = content.IndexOf(itemText);
                        if (-1 != index)
                        {

                            SelectItem(cl, index);
                            Win32.PostMessage(cl, 0x0100, new IntPtr(VK_RETURN), IntPtr.Zero);
                            final = true;
                            // The snapshot is stored so the next pass can tell whether the list
                            // changed.
                            oldContent = content.ToList();
                            Thread.CurrentThread.Join(CloudOpenDialogHook_FileList);

                        }
                    }
                    else
                    if (final)
                        return true;

                } while (DateTimeOffset.UtcNow < to);

                // At the deadline, pressing Enter at least once counts as success even if no
                // change was seen.
                return final;

            }
        }



        public bool NavigateToCloudUrl(IntPtr dialog, string url)
        {
            using (new ScopesLogger())
            {
                if (!SwitchToCloud(dialog))
                    return false;

                var idx = url.IndexOf("://");
                if (-1 == idx)
                    return false;
                bool final = true;
                foreach (var item in url.Substring(idx).Split(new char[] { '/' }).Skip(2))
                {
                    // The non-short-circuiting &= still tries every segment after a failure, but
                    // the result stays false.
                    final &= SwitchToItem(dialog, item);
                }

                if (!final)
                    return false;

                return true;
            }

        }

        public string GetItemText(IntPtr listViewHandle, int itemId)
        {
            // The buffer holds 255 UTF-16 characters, matching cchTextMax.
            IntPtr bufferAddress = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(char)) * 255);
            LVITEM lvi = new LVITEM();
            lvi.mask = LVIF_TEXT;
            lvi.cchTextMax = 255;
            lvi.pszText = bufferAddress;
            lvi.iItem = itemId;
            lvi.iSubItem = 0;
            IntPtr lviBuffer = Marshal.AllocCoTaskMem(Marshal.SizeOf(lvi));
            Marshal.StructureToPtr(lvi, lviBuffer, true);
            // 0x104B is the wide-character get-item message; it fills pszText with the item's
            // text.
            Win32.SendMessage(listViewHandle, 0x104B, new IntPtr(itemId), lviBuffer);
            byte[] buffer = new byte[255];
            Marshal.Copy(bufferAddress, buffer, 0, 255);
            Marshal.FreeHGlobal(bufferAddress);

            var content = System.Text.Encoding.Unicode.GetString(buffer);
            // The text ends at the first null character.
            return content.Substring(0, content.IndexOf('\0'));
        }

        public void SelectItem(IntPtr listViewHandle, int itemId)
        {

            LVITEM itemState = new LVITEM();
            itemState.mask = LVIF_STATE;
            itemState.stateMask = LVIS_FOCUSED | LVIS_SELECTED;
            itemState.state = LVIS_FOCUSED | LVIS_SELECTED;
            IntPtr lviBuffer = Marshal.AllocCoTaskMem(Marshal.SizeOf(itemState));
            Marshal.StructureToPtr(itemState, lviBuffer, true);
            // LVM_SETITEMSTATE takes the item index in wParam and sets both focus and selection,
            // so the Enter that follows acts on this item.
            Win32.SendMessage(listViewHandle, LVM_SETITEMSTATE, new IntPtr(itemId), lviBuffer); //Selecting item
        }

    }
}
