/*
 * Hooks the recent-documents list in a WPF window handed to ProcessWfpWindow and records the full
 * name of the document the user picks in the static FileToOpen. Only a ListBox named
 * "mDocumentList" found under the RecentDocumentsListType filter is hooked, and only one at a
 * time. The SelectionChanged and window Closing delegates are kept in fields so
 * DocListBox_WindowClosing can detach exactly those instances and clear _currentListBox, which
 * lets a later window be hooked.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Internal.MgdApplicationServices;
using Autodesk.Windows;
using ODMAManagedArx.MgdUtils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace ODMAManagedArx
{
    /// <summary>
    /// object used to handle menu events
    /// </summary>
    public class MenuCommandHandler : WpfHookBase
    {
        /// <summary>
        /// Static so callers can read the last picked path after the window has closed; nothing
        /// here resets it, so it keeps the previous value until a new DocumentItem is selected.
        /// </summary>
        public static string FileToOpen = null;
        private const string RecentDocumentsListType = "MenuDocumentListBox";

        private ListBox _currentListBox = null;

        // keep track of the event handlers so we can remove them later
        private System.ComponentModel.CancelEventHandler _closingEventHandler;
        
        private SelectionChangedEventHandler _selectionChangedEventHandler;
        public override void ProcessWfpWindow(Window window)
        {
            // A list box is already hooked, so handlers are not attached twice; the field is
            // cleared only when its window closes.
            if (this._currentListBox != null)
                return;

            List<DependencyObject> list = new List<DependencyObject>();

            VisualTreeUtils.GetVisualChildList(window, list, RecentDocumentsListType);

            if (list.Count <= 0)
                return;

            // Only the first match is checked; if it is not a ListBox with the expected name, the
            // window stays unhooked.
            ListBox listbox = list.First() as ListBox;

            if (listbox ==  null)
                return;
            if (listbox.Name != "mDocumentList") return;

            _currentListBox = listbox;

            _selectionChangedEventHandler = new SelectionChangedEventHandler(DocListBox_SelectionChanged);

            _currentListBox.SelectionChanged += _selectionChangedEventHandler;

            _closingEventHandler = new System.ComponentModel.CancelEventHandler(DocListBox_WindowClosing);

            window.Closing += _closingEventHandler;
        }

        public void DocListBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (e.Source == null)
                return;

            var docView = e.Source as ListBox;
            if (docView == null)
                return;

            // Selections that are not DocumentItem objects, or a cleared selection, leave
            // FileToOpen unchanged.
            DocumentItem docItem = docView.SelectedItem as DocumentItem;
            if (docItem == null)
                return;

            FileToOpen = docItem.FullName;
        }
        public void DocListBox_WindowClosing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (this._currentListBox != null)
                this._currentListBox.SelectionChanged -= _selectionChangedEventHandler;
            this._currentListBox = null;
            Window window = sender as Window;
            if (window != null)
                window.Closing -= _closingEventHandler;
        }
    }
}
