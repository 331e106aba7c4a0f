/*
 * Builds, once, a 16×16 32-bit image list of the DMS client's small document-state icons, each
 * stored under a string key so views can choose images by key. s_keys and s_images are parallel
 * arrays, so the key at index i names the client image at that same index. Uninitialise disposes
 * the list, and the next getImageList call builds it again.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace SessionFileMgr
{
    /// <summary>
    /// The DMS client's document state icons, by key, for the views.
    /// </summary>
    [ComVisible(false)]
    internal static class PWImages
    {
        /// <summary>
        /// Must keep the same length and order as s_images, since the loop pairs the two by index.
        /// </summary>
        private static readonly string[] s_keys = { "DOC_ITEM", "OUT_BY_ME_ITEM", "OUT_BY_ANOTHER_ITEM", "READ_ITEM", "EXPORTED_ITEM", "FINAL_STATUS" };
        private static readonly int[] s_images = { aaApi.AAIMAGE_DOC_ITEM, aaApi.AAIMAGE_OUT_BY_ME_ITEM, aaApi.AAIMAGE_OUT_BY_ANOTHER_ITEM,
                                                   aaApi.AAIMAGE_READ_ITEM, aaApi.AAIMAGE_EXPORTED_ITEM, aaApi.AAIMAGE_FINAL_STATUS };
        private static ImageList s_imageList = null;

        public static ImageList getImageList()
        {
            if (s_imageList == null)
            {
                s_imageList = new ImageList();
                s_imageList.ColorDepth = ColorDepth.Depth32Bit;
                s_imageList.ImageSize = new Size(16, 16);
                for (int i = 0; i < s_keys.Length; ++i)
                {
                    IntPtr hIcon = NativeMethods.GetImageListIcon(aaApi.AAIMAGELIST_SMALL, s_images[i]);
                    Image image;
                    // When the client has no icon, a blank bitmap is added instead, so every key
                    // still exists and later positions don't shift.
                    if (hIcon != IntPtr.Zero)
                    {
                        using (Icon icon = Icon.FromHandle(hIcon))
                            image = icon.ToBitmap();
                    }
                    else
                        image = new Bitmap(16, 16);
                    s_imageList.Images.Add(s_keys[i], image);
                }
            }
            return s_imageList;
        }

        public static void Uninitialise()
        {
            if (s_imageList != null)
            {
                s_imageList.Dispose();
                s_imageList = null;
            }
        }
    }
}
