/*
 * Asks the shell for a file's thumbnail through the IExtractImage of the file's folder, and
 * returns it as a Bitmap or null if any step fails. GetThumbNail parses the directory against the
 * desktop folder, binds the result to an IShellFolder, parses the file name within that folder and
 * asks the folder for the item's IExtractImage. GetLocation passes the desired size and flags, and
 * Extract yields a GDI bitmap. On every path, the finally block deletes that bitmap and frees both
 * item ID lists through the shell allocator.
 */
using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;

namespace SessionFileMgr
{
    /// <summary>
    /// Asks the shell for the thumbnail of a file (IExtractImage of the file's folder).
    /// </summary>
    [ComVisible(false)]
    public class ThumbnailExtractor
    {
        /// <summary>
        /// ComImport interfaces map their methods to vtable slots by declaration order, so these
        /// must follow the native order; reordering them would call the wrong methods.
        /// </summary>
        [ComImport, Guid("00000002-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        public interface IMalloc
        {
            [PreserveSig] IntPtr Alloc(int cb);
            [PreserveSig] IntPtr Realloc(IntPtr pv, int cb);
            [PreserveSig] void Free(IntPtr pv);
            [PreserveSig] int GetSize(IntPtr pv);
            [PreserveSig] int DidAlloc(IntPtr pv);
            [PreserveSig] void HeapMinimize();
        }

        /// <summary>
        /// Declared only up to GetUIObjectOf, the last method used, because calls go by slot
        /// position.
        /// </summary>
        [ComImport, Guid("000214E6-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        public interface IShellFolder
        {
            [PreserveSig] int ParseDisplayName(IntPtr hwnd, IntPtr pbc, [MarshalAs(UnmanagedType.LPWStr)] string pszDisplayName, out uint pchEaten, out IntPtr ppidl, ref uint pdwAttributes);
            [PreserveSig] int EnumObjects(IntPtr hwnd, int grfFlags, out IntPtr ppenumIDList);
            [PreserveSig] int BindToObject(IntPtr pidl, IntPtr pbc, ref Guid riid, out IShellFolder ppv);
            [PreserveSig] int BindToStorage(IntPtr pidl, IntPtr pbc, ref Guid riid, out IntPtr ppv);
            [PreserveSig] int CompareIDs(IntPtr lParam, IntPtr pidl1, IntPtr pidl2);
            [PreserveSig] int CreateViewObject(IntPtr hwndOwner, ref Guid riid, out IntPtr ppv);
            [PreserveSig] int GetAttributesOf(uint cidl, [MarshalAs(UnmanagedType.LPArray)] IntPtr[] apidl, ref uint rgfInOut);
            [PreserveSig] int GetUIObjectOf(IntPtr hwndOwner, uint cidl, [MarshalAs(UnmanagedType.LPArray)] IntPtr[] apidl, ref Guid riid, IntPtr rgfReserved, out IExtractImage ppv);
        }

        [ComImport, Guid("BB2E617C-0920-11d1-9A0B-00C04FC2D6C1"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        public interface IExtractImage
        {
            [PreserveSig] int GetLocation([Out, MarshalAs(UnmanagedType.LPWStr)] System.Text.StringBuilder pszPathBuffer, int cch, ref int pdwPriority, ref SIZE prgSize, int dwRecClrDepth, ref int pdwFlags);
            [PreserveSig] int Extract(out IntPtr phBmpThumbnail);
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct SIZE
        {
            public int cx;
            public int cy;
        }

        private const int IEIFLAG_ASPECT = 0x4;
        private const int IEIFLAG_ORIGSIZE = 0x40;
        private static Guid IID_IShellFolder = new Guid("000214E6-0000-0000-C000-000000000046");
        private static Guid IID_IExtractImage = new Guid("BB2E617C-0920-11d1-9A0B-00C04FC2D6C1");

        /// <summary>
        /// Defaults to 100×100 and is read at each GetThumbNail call, so a new value takes effect
        /// on the next extraction.
        /// </summary>
        private Size m_desiredSize = new Size(100, 100);

        public Size DesiredSize
        {
            get { return m_desiredSize; }
            set { m_desiredSize = value; }
        }

        /// <summary>
        /// The thumbnail of the file at the desired size, or null where the shell has none.
        /// </summary>
        public Bitmap GetThumbNail(string sFilename)
        {
            IMalloc alloc;
            IShellFolder desktop;
            // If either call fails, nothing has been allocated yet, so there is nothing to free.
            if (NativeMethods.SHGetMalloc(out alloc) != 0 || NativeMethods.SHGetDesktopFolder(out desktop) != 0)
                return null;

            IntPtr pidlFolder = IntPtr.Zero, pidlItem = IntPtr.Zero, hBitmap = IntPtr.Zero;
            try
            {
                // attrs goes in as 0, so neither ParseDisplayName call asks for attributes.
                uint eaten, attrs = 0;
                IShellFolder folder;
                // The directory is parsed against the desktop and the file name against the bound
                // folder, so pidlItem is relative to the folder that GetUIObjectOf is called on.
                if (desktop.ParseDisplayName(IntPtr.Zero, IntPtr.Zero, Path.GetDirectoryName(sFilename), out eaten, out pidlFolder, ref attrs) != 0
                    || desktop.BindToObject(pidlFolder, IntPtr.Zero, ref IID_IShellFolder, out folder) != 0)
                    return null;
                if (folder.ParseDisplayName(IntPtr.Zero, IntPtr.Zero, Path.GetFileName(sFilename), out eaten, out pidlItem, ref attrs) != 0)
                    return null;

                IExtractImage extract;
                if (folder.GetUIObjectOf(IntPtr.Zero, 1, new IntPtr[] { pidlItem }, ref IID_IExtractImage, IntPtr.Zero, out extract) != 0)
                    return null;

                SIZE size = new SIZE();
                size.cx = m_desiredSize.Width;
                size.cy = m_desiredSize.Height;
                int priority = 0, flags = IEIFLAG_ASPECT | IEIFLAG_ORIGSIZE;
                System.Text.StringBuilder location = new System.Text.StringBuilder(260);
                // GetLocation is judged by its sign, so any success code passes, while Extract
                // must return exactly zero and a non-zero handle.
                if (extract.GetLocation(location, location.Capacity, ref priority, ref size, 32, ref flags) < 0
                    || extract.Extract(out hBitmap) != 0 || hBitmap == IntPtr.Zero)
                    return null;

                // FromHbitmap copies the pixels into a new Bitmap, so the finally block can delete
                // the GDI bitmap right after this.
                return Image.FromHbitmap(hBitmap);
            }
            finally
            {
                // The finally block also runs on each early return and frees only what was
                // allocated, since pointers still zero were never filled.
                if (hBitmap != IntPtr.Zero)
                    NativeMethods.DeleteObject(hBitmap);
                if (pidlItem != IntPtr.Zero)
                    alloc.Free(pidlItem);
                if (pidlFolder != IntPtr.Zero)
                    alloc.Free(pidlFolder);
            }
        }
    }
}
