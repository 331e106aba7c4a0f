/*
 * Keeps a ListView sorted by one column and order, and marks that column with the header's sort
 * arrow. The constructor subscribes to ColumnClick and applies the first sort, and every click
 * goes through Sort. Sort creates the comparer for the column by reflection from the column's Type
 * and then updates the header flags. Each comparer type needs a constructor taking (int column,
 * bool ascending), as ListViewTextSort has. Dispose unhooks the click handler.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace SessionFileMgr
{
    /// <summary>
    /// Sorts a list view by the column the user clicks, with one comparer type a column, and shows the sort
    /// arrow in the column header where the common controls (version 6 and later) draw it.
    /// </summary>
    [ComVisible(false)]
    public class ListViewSortManager : IDisposable
    {
        /// <summary>
        /// The layout must match the native version structure field for field, and cbSize is filled
        /// in before the call.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct DLLVERSIONINFO
        {
            public int cbSize;
            public int dwMajorVersion;
            public int dwMinorVersion;
            public int dwBuildNumber;
            public int dwPlatformID;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct HDITEM
        {
            public int mask;
            public int cxy;
            public IntPtr pszText;
            public IntPtr hbm;
            public int cchTextMax;
            public int fmt;
            public IntPtr lParam;
            public int iImage;
            public int iOrder;
        }

        private const int LVM_GETHEADER = 0x101F;
        private const int HDM_GETITEM = 0x120B;
        private const int HDM_SETITEM = 0x120C;
        private const int HDI_FORMAT = 0x0004;
        private const int HDF_SORTDOWN = 0x0200;
        private const int HDF_SORTUP = 0x0400;

        private ListView m_list;
        private Type[] m_comparers;
        private int m_column;
        private SortOrder m_order;

        public ListViewSortManager(ListView list, Type[] comparers, int column, SortOrder order)
        {
            m_list = list;
            m_comparers = comparers;
            m_list.ColumnClick += new ColumnClickEventHandler(list_ColumnClick);
            Sort(column, order);
        }

        public int Column
        {
            get { return m_column; }
        }

        public SortOrder SortOrder
        {
            get { return m_order; }
        }

        public void Sort(int column, SortOrder order)
        {
            m_column = column;
            m_order = order;
            // SortOrder.None or a column with no comparer type removes the sorter, while assigning
            // a new sorter makes the ListView sort again.
            if (order == SortOrder.None || column < 0 || column >= m_comparers.Length)
                m_list.ListViewItemSorter = null;
            else
                m_list.ListViewItemSorter = (IComparer)Activator.CreateInstance(m_comparers[column], column, order == SortOrder.Ascending);
            ShowHeaderIcon();
        }

        private void list_ColumnClick(object sender, ColumnClickEventArgs e)
        {
            SortOrder order = SortOrder.Ascending;
            // Clicking the sorted column while it is ascending turns it descending, and any other
            // click sorts ascending, so repeated clicks on one column alternate ascending,
            // descending, ascending.
            if (e.Column == m_column && m_order == SortOrder.Ascending)
                order = SortOrder.Descending;
            Sort(e.Column, order);
        }

        private static bool HeaderDrawsSortArrows()
        {
            try
            {
                DLLVERSIONINFO dvi = new DLLVERSIONINFO();
                dvi.cbSize = Marshal.SizeOf(typeof(DLLVERSIONINFO));
                NativeMethods.DllGetVersion(ref dvi);
                // Arrows are set only from major version 6 on, and a missing DLL or export counts
                // as no support rather than failing.
                return dvi.dwMajorVersion >= 6;
            }
            catch (DllNotFoundException)
            {
                return false;
            }
            catch (EntryPointNotFoundException)
            {
                return false;
            }
        }

        private void ShowHeaderIcon()
        {
            // Without a window handle there is no header to send messages to, so the arrows stay
            // unchanged until a later Sort.
            if (!m_list.IsHandleCreated || !HeaderDrawsSortArrows())
                return;

            IntPtr hHeader = NativeMethods.SendMessage(m_list.Handle, LVM_GETHEADER, IntPtr.Zero, IntPtr.Zero);
            for (int i = 0; i < m_list.Columns.Count; ++i)
            {
                HDITEM item = new HDITEM();
                item.mask = HDI_FORMAT;
                // With mask HDI_FORMAT, the read and the write touch only fmt, so the header's
                // text and width are kept.
                NativeMethods.SendMessage2(hHeader, HDM_GETITEM, new IntPtr(i), ref item);
                // Both arrow bits are cleared on every column first, so only the sorted column
                // shows one, and none does for SortOrder.None.
                item.fmt &= ~(HDF_SORTDOWN | HDF_SORTUP);
                if (i == m_column && m_order == SortOrder.Ascending)
                    item.fmt |= HDF_SORTUP;
                else if (i == m_column && m_order == SortOrder.Descending)
                    item.fmt |= HDF_SORTDOWN;
                NativeMethods.SendMessage2(hHeader, HDM_SETITEM, new IntPtr(i), ref item);
            }
        }

        public void Dispose()
        {
            if (m_list != null)
            {
                // A new delegate for the same method and target compares equal, so this removes
                // the handler added in the constructor; clearing m_list makes a second Dispose do
                // nothing.
                m_list.ColumnClick -= new ColumnClickEventHandler(list_ColumnClick);
                m_list = null;
            }
        }
    }

    /// <summary>
    /// Compares two list view items by the text of one column.
    /// </summary>
    [ComVisible(false)]
    public class ListViewTextSort : IComparer
    {
        private int m_column;
        private bool m_ascending;

        public ListViewTextSort(int column, bool ascending)
        {
            m_column = column;
            m_ascending = ascending;
        }

        public int Compare(object x, object y)
        {
            int result = String.Compare(ColumnText((ListViewItem)x), ColumnText((ListViewItem)y), StringComparison.CurrentCultureIgnoreCase);
            // Culture-aware and case-ignoring, and descending order just negates the result.
            return m_ascending ? result : -result;
        }

        private string ColumnText(ListViewItem item)
        {
            // An item with too few subitems compares as empty text, so it comes first in ascending
            // order.
            return m_column < item.SubItems.Count ? item.SubItems[m_column].Text : "";
        }
    }
}
