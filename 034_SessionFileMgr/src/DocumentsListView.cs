/*
 * A ListView that double-buffers its painting and does not redraw fully on resize, which reduces
 * flicker in the document list.
 */
using System.Windows.Forms;

namespace SessionFileMgr
{
    [System.Runtime.InteropServices.ComVisible(false)]
    public class DocumentsListView : ListView
    {
        public DocumentsListView()
        {
            this.SetStyle(ControlStyles.AllPaintingInWmPaint, true);
            this.SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
            this.SetStyle(ControlStyles.ResizeRedraw, false);
        }
    }
}
