/*
 * Finds controls inside WPF windows and changes how an import dialog's file browse button behaves.
 * WpfHookBase turns a native window handle into its WPF Window and passes it to ProcessWfpWindow,
 * skipping windows not hosted by WPF. VisualTreeUtils provides depth-first searches down and up
 * the visual tree. CommandFilter wraps an ICommand with before and after callbacks.
 * ImportPDFDlgHook locates the browse button by Uid and intercepts its clicks. It runs an ODMA
 * file selection first, then opens the dialog's own browser while a FileNameHook is installed,
 * with the selected file and its folder.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using ODMAManagedArx.Utils;
using System.Linq;
using System.Text;

namespace ODMAManagedArx.MgdUtils
{
    public abstract class WpfHookBase : IHook
    {
        public WinHooks WinHook { get; set; }

        public void ProcessWindow(IntPtr hwnd)
        {
            // FromHwnd returns null for windows without a WPF HwndSource, so native windows are
            // ignored.
            HwndSource src = HwndSource.FromHwnd(hwnd);
            if (src == null) return;

            var window = src.RootVisual as Window;
            if (window == null)
                return;
                
            ProcessWfpWindow(window);
        }

        public abstract void ProcessWfpWindow(Window window);
    }

    public static class VisualTreeUtils
    {
        /// <summary>
        /// Collects every descendant of type T, then returns the first one in depth-first order
        /// whose Uid matches, or null.
        /// </summary>
        public static T GetControlChild<T>(this DependencyObject parent, string uid) where T : FrameworkElement
        {
            var col = new List<T>();
            parent.GetVisualChildCollection(col);

            return col.FirstOrDefault(itm => itm.Uid == uid);
        }

        public static List<T> GetVisualChildCollection<T>(this DependencyObject parent) where T : Visual
        {
            var col = new List<T>();
            GetVisualChildCollection(parent, col);
            return col;
        }

        /// <summary>
        /// Pre-order depth-first search that still descends into matches, so nested elements of
        /// type T are collected too.
        /// </summary>
        public static void GetVisualChildCollection<T>(this DependencyObject parent, List<T> visualCollection) where T : Visual
        {
            int count = VisualTreeHelper.GetChildrenCount(parent);
            for (int i = 0; i < count; i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(parent, i);
                if (child is T)
                {
                    visualCollection.Add(child as T);
                }
                if (child != null)
                {
                    GetVisualChildCollection(child, visualCollection);
                }
            }
        }

        /// <summary>
        /// Matches on the runtime type's short Name; unlike GetVisualChildCollection it does not
        /// search inside a match.
        /// </summary>
        public static void GetVisualChildList(this DependencyObject parent, List<DependencyObject> visualCollection, string type)
        {
            int count = VisualTreeHelper.GetChildrenCount(parent);
            for (int i = 0; i < count; i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(parent, i);
                if (child.GetType().Name == type)
                {
                    visualCollection.Add(child);
                }
                else if (child != null)
                {
                    GetVisualChildList(child, visualCollection, type);
                }
            }
        }

        /// <summary>
        /// Returns the first descendant of type T in depth-first order, or null when depObj is null
        /// or nothing matches.
        /// </summary>
        public static T GetChildOfType<T>(this DependencyObject depObj)
    where T : DependencyObject
        {
            if (depObj == null) return null;

            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(depObj); i++)
            {
                var child = VisualTreeHelper.GetChild(depObj, i);

                var result = (child as T) ?? child.GetChildOfType<T>();
                if (result != null) return result;
            }
            return null;
        }

        /// <summary>
        /// Walks up through visual parents and returns the nearest ancestor of type T, or null once
        /// the root is passed.
        /// </summary>
        public static T FindParent<T>(DependencyObject child) where T : DependencyObject
        {
            //get parent item
            DependencyObject parentObject = VisualTreeHelper.GetParent(child);

            //we’ve reached the end of the tree
            if (parentObject == null) return null;

            //check if the parent matches the type we’re looking for
            var parent = parentObject as T;
            if (parent != null)
                return parent;
            else
                //use recursion to proceed with next level
                return FindParent<T>(parentObject);
        }
    }
    /// <summary>
    /// Execute runs the wrapped command only when WillStart returns true, but Ended is called
    /// either way; CanExecute is delegated unchanged.
    /// </summary>
    public abstract class CommandFilter : ICommand
    {
        private ICommand _originalCommand;
        protected abstract bool WillStart(object parameter);
        protected abstract void Ended(object parameter);
        public CommandFilter(ICommand originalCommand)
        {
            _originalCommand = originalCommand;
            // Forwarding this event lets bound controls re-query CanExecute when the wrapped
            // command's state changes.
            _originalCommand.CanExecuteChanged += new EventHandler(originalCommand_CanExecuteChanged);
        }

        void originalCommand_CanExecuteChanged(object sender, EventArgs e)
        {
            // Just pass along the event raised by the internal command.
            if (CanExecuteChanged != null)
            {
                CanExecuteChanged(sender, e);
            }
        }

        #region ICommand members

        public event EventHandler CanExecuteChanged;

        public virtual bool CanExecute(object parameter)
        {
            return _originalCommand.CanExecute(parameter);
        }

        public void Execute(object parameter)
        {
            if (WillStart(parameter))
            {
                _originalCommand.Execute(parameter);
            }

            Ended(parameter);
        }
        #endregion
    }

    public class ImportPDFDlgHook : WpfHookBase
    {
        private MouseButtonEventHandler _fileSelectionButtonHandler;

        private const int comboBoxID = 13006;

        public override void ProcessWfpWindow(Window window)
        {
            var fileSelectionButton = window.GetControlChild<Button>("MainTop_FilenameBrowseButton");
            if (fileSelectionButton != null)
            {
                _fileSelectionButtonHandler = new MouseButtonEventHandler(FileSelectionButton_Click);
                // The preview handler runs before the button's own click handling, so it can stop
                // the click.
                fileSelectionButton.PreviewMouseLeftButtonDown += _fileSelectionButtonHandler;
                // The hook is removed only once the button is found; until then later windows are
                // still processed.
                this.WinHook.UnHook();
            }
        }

        private void FileSelectionButton_Click(object sender, MouseButtonEventArgs e)
        {
            Button button = sender as Button;
            // Marking the event handled suppresses the button's normal click, so its command runs
            // only from the code below.
            e.Handled = true;

            // Capacity 255 matches the buffer length that SelectFileDlg passes to the native call.
            StringBuilder filePath = new StringBuilder(255);
            odmaClient.ErrorCodes errCode = ODMAManagedArx.Utils.AcadUtils.SelectFileDlg(ref filePath, "*.pdf|*.pdf||");

            // With ProcessInApp the button's own command runs without preselection, and because
            // that code is not Success the method returns right after.
            if (odmaClient.ErrorCodes.ODMACL_ProcessInApp == errCode)
            {
                //fall back to the application's own file dialog
                button.Command.Execute(null);
            }
            if (errCode != odmaClient.ErrorCodes.ODMACL_Success)
                return;

            var hook = new FileNameHook(comboBoxID, false, true);
            hook.FileNameToSelect = filePath.ToString();
            hook.SetInitialFolder = true; //Initial Dir now is PDF file folder
            // The WinHooks instance exists only while the command executes and is disposed when
            // Execute returns.
            using (var winHook = new WinHooks(hook))
            {
                button.Command.Execute(null);
            }
        }
    }
}
