/*
 * Extension that makes a DataGrid's selection match a given sequence of items. Null, single-item
 * and multi-item input are handled differently, and an empty non-null sequence leaves the current
 * selection untouched.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Bentley.DSProjectEditor
{
    static class DataGridExtenstions
    {
        public static void SetSelectedItems<T>(this DataGrid grid,IEnumerable<T> items)
        {
            if (items == null)
            {
                grid.SelectedItem = null;
                return;
            }
            // A single item replaces the selection through SelectedItem and is scrolled into view.
            // If it is already the selected item nothing is done, so no redundant selection change
            // is raised.
            if (items.Count()==1)
            {
                if (grid.SelectedItem == (object)items.First())
                    return;

                grid.SelectedItem = items.First();
                grid.ScrollIntoView(items.First());

                return;
            }

            if (items.Any())
            {
                // Scrolling to the last item and then the first leaves the start of the range in
                // view before the rows are selected.
                grid.ScrollIntoView(items.Last());
                grid.ScrollIntoView(items.First());

                grid.UnselectAll();
                foreach (var i in items)
                {
                    // Items with no generated row container, such as virtualized off-screen rows,
                    // are selected through SelectedItems instead of the row's IsSelected.
                    DataGridRow selectedRow = grid.ItemContainerGenerator.ContainerFromItem(i) as DataGridRow;
                    if (selectedRow != null)
                        selectedRow.IsSelected = true;
                    else
                        grid.SelectedItems.Add(i);
                }
            }

        }
    }
}
