/*
 * Extends AutoCAD's drawing compare dialog so that its two drawing combo boxes show, accept and
 * fetch DMS paths. CompareHook recognises the dialog by its combos "TextBox_DWG_1" and
 * "TextBox_DWG_2". It adds a display template, text and selection handlers, a PreviewExecuted
 * handler on each command binding, and a Closing handler. Each text change resolves the path,
 * writes it into the dialog's private mOptions object, fetches missing files and sets
 * CompareEnabled. While a dialog command runs, the combos are covered with read-only text and then
 * re-synced. HandleComboChangesDisabler mutes this handling during the hook's own edits.
 * CompareCommandHandler reports the start and end of COMPARE.
 */
namespace ODMAManagedArx.DrawingCompare
{
    using System;
    using System.Collections.ObjectModel;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using System.Windows.Input;
    using System.Windows.Data;
    using System.Windows.Media;
    using AcMgd = Autodesk.AutoCAD.ApplicationServices;
    using Autodesk.AutoCAD.Runtime;
    using ODMAManagedArx.MgdUtils;
    using System.ComponentModel;

    public class CompareHook : WpfHookBase
    {
        /// <summary>
        /// While true, HandleTextChanged returns at once; only HandleComboChangesDisabler sets and
        /// clears it.
        /// </summary>
        internal bool _doNotHandleChanges = false;
        private Window _window = null;
        private ComboBox _firstCombo = null;
        private ComboBox _secondCombo = null;
        /// <summary>
        /// Kept so the same delegate can be removed and re-added around Execute, and so the
        /// bindings are hooked only once.
        /// </summary>
        private ExecutedRoutedEventHandler _previewExecutedHandler = null;
        CancelEventHandler _closingEventHandler = null;

        private void AddPwPathPresentation (ComboBox comboBox, string bindingPath)
        {
            FrameworkElementFactory tb1 = new FrameworkElementFactory(typeof(TextBlock));
            // The empty path binds to the item itself, a string, which PathConverter turns into
            // its visual form; the item tooltip uses the same conversion.
            tb1.SetBinding (TextBlock.TextProperty, new Binding ("" /*OnlyBindElement*/) {
                Converter = new PathConverter(),
                UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged,
                Mode = BindingMode.OneWay});
            tb1.SetValue (FrameworkElement.ToolTipProperty, new Binding ("") {
                Converter = new PathConverter(),
                Mode = BindingMode.OneWay });

            DataTemplate pathCellTemplate = new DataTemplate();
            pathCellTemplate.DataType = typeof(string);
            pathCellTemplate.VisualTree = tb1;
            comboBox.ItemTemplate = pathCellTemplate;

            comboBox.SelectionChanged += ComboBoxSelectionChanged;
            // TextChanged from the combo's inner editable text box bubbles up and is caught here.
            comboBox.AddHandler (TextBoxBase.TextChangedEvent, new TextChangedEventHandler (ComboBox_TextChanged));
            // The combo tooltip binds to FirstDrawing or SecondDrawing on the combo's DataContext,
            // converted for display.
            comboBox.SetBinding (FrameworkElement.ToolTipProperty, new Binding (bindingPath) {
                Converter = new PathConverter(),
                Mode = BindingMode.OneWay});

            // this will update files
            HandleTextChanged (comboBox, comboBox.Text);
        }

        void ComboBoxSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBox comboBox = sender as ComboBox;
            if (comboBox != null)
            {
                HandleTextChanged(comboBox, comboBox.Text);
            }
        }

        private void HandleTextChanged (ComboBox comboBox, string newText)
        {
            if (_doNotHandleChanges)
                return;

            // Empty text is ignored, so clearing a combo leaves the previous path in the options.
            if (_window == null ||
                string.IsNullOrEmpty (newText) ||
                comboBox == null)
                return;

            object options = Reflection.GetField (_window, "mOptions");
            if (options == null)
                return;

            // The combo's Name decides which option gets the path; a combo with neither name only
            // reaches the validity check below.
            string path = PwPathUtils.GetPathFromKnownMoniker(newText);
            if (comboBox.Name == "First_ComboBox")
            {
                Reflection.SetProperty (options, "FirstDrawing", path);
                try
                {
                    // If the path is not on disk it is fetched; a failure is swallowed, so the
                    // path stays recorded and the validity check below decides CompareEnabled.
                    if (!System.IO.File.Exists (path))
                        SheetSetProcessor.FetchFileFromDMS(path);
                }
                catch
                {
                }
            }
            if (comboBox.Name == "Second_ComboBox")
            {
                Reflection.SetProperty (options, "SecondDrawing", path);
                try
                {
                    if (!System.IO.File.Exists (path))
                        SheetSetProcessor.FetchFileFromDMS(path);
                }
                catch
                {
                }
            }

            // Compare is enabled only when both stored paths pass the dialog's static
            // IsValidFilePath; the warning display is then refreshed through the dialog's private
            // WarningMsg and UpdateWarningDisplay.
            if ((bool)Reflection.CallStaticMethod (options, "IsValidFilePath", Reflection.GetProperty(options, "FirstDrawing")) &&
                (bool)Reflection.CallStaticMethod (options, "IsValidFilePath", Reflection.GetProperty(options, "SecondDrawing")))
            {
                Reflection.SetProperty (options, "CompareEnabled", true);
                string warningText = Reflection.CallPrivateMethod (_window, "WarningMsg") as string;
                Reflection.CallPrivateMethod (_window, "UpdateWarningDisplay", warningText);
            }
            else
            {
                Reflection.SetProperty (options, "CompareEnabled", false);
            }

            // A path for which IsProjectWisePath is true is added to DocList and selected, and the
            // combo becomes non-editable; any other path makes it editable again.
            bool isPwPath = PwPathUtils.IsProjectWisePath(path);
            if (isPwPath)
            {
                IncludePathInOptionsDocList(options, path);
                SelectPathItemInCombobox(comboBox, path);
            }
            // disable editable options if it is pw document
            comboBox.IsEditable = !isPwPath;
        }

        private void SelectPathItemInCombobox (ComboBox comboBox, string path)
        {
            // Matches items case-insensitively by ToString and selects the first match inside the
            // disabler, so the resulting SelectionChanged does not re-enter HandleTextChanged;
            // with no match the selection stays as it is.
            for (int i = 0; i < comboBox.Items.Count; i++)
            {
                if (path.Equals (comboBox.Items[i].ToString(), StringComparison.InvariantCultureIgnoreCase))
                {
                    using (new HandleComboChangesDisabler(this))
                    {
                        comboBox.SelectedIndex = i;
                    }
                    break;
                }
            }
        }

        private void IncludePathInOptionsDocList(object options, string path)
        {
            if (options == null)
                return;
            // Nothing happens unless DocList is an ObservableCollection<string>. The duplicate
            // check ignores case, so "C:\A.dwg" and "c:\a.dwg" count as one entry.
            ObservableCollection<string> docList = Reflection.GetProperty (options, "DocList") as ObservableCollection<string>;
            if (docList == null)
                return;
            bool found = false;
            for (int i = 0; i < docList.Count; i++)
            {
                if (path.Equals (docList[i], StringComparison.InvariantCultureIgnoreCase))
                {
                    found = true;
                    break;
                }
            }
            if (!found)
                docList.Add (path);
        }

        private void ComboBox_TextChanged(object sender, RoutedEventArgs e)
        {
            ComboBox comboBox = sender as ComboBox;
            // Only changes coming from the inner TextBox are processed, but the event is always
            // marked handled to stop further bubbling.
            TextBox tb = e.OriginalSource as TextBox;
            if (tb != null)
                HandleTextChanged (comboBox, tb.Text);
            e.Handled = true;
        }

        public override void ProcessWfpWindow(Window window)
        {
            _firstCombo = VisualTreeUtils.GetControlChild<ComboBox>(window, "TextBox_DWG_1");
            _secondCombo = VisualTreeUtils.GetControlChild<ComboBox>(window, "TextBox_DWG_2");

            // Any window lacking either combo is ignored, and the hook stays installed for later
            // windows.
            if (_firstCombo == null || _secondCombo == null) // not the desired window
                return;

            _window = window;

            if (_firstCombo != null)
                AddPwPathPresentation (_firstCombo, "FirstDrawing");

            if (_secondCombo != null)
                AddPwPathPresentation (_secondCombo, "SecondDrawing");

            // These guards attach the preview handler and the closing handler once per hook
            // instance, even if a later window passes the check.
            if (_previewExecutedHandler == null)
            {
                _previewExecutedHandler = new ExecutedRoutedEventHandler(CompareHook_PreviewExecuted);
                for (int i = 0; i < _window.CommandBindings.Count; i++)
                {
                    _window.CommandBindings[i].PreviewExecuted += _previewExecutedHandler;
                }
            }

            if (_closingEventHandler == null)
            {
                _closingEventHandler = new CancelEventHandler (Window_Closing);
                window.Closing += _closingEventHandler;
            }

            // Once the dialog is set up, UnHook is called on WinHook, the WinHooks instance held
            // by the base class.
            WinHook.UnHook();
        }

        private void Window_Closing (object sender, CancelEventArgs e)
        {
            // Xref paths are updated only when the dialog closes with DialogResult true, and only
            // for a path whose GetDirectoryIdFromPath is non-zero.
            if (_window.DialogResult == true)
            {
                object options = Reflection.GetField (_window, "mOptions");
                if (options == null)
                    return;

                string firstPath = Reflection.GetProperty (options, "FirstDrawing") as string;
                if (SheetSetProcessor.GetDirectoryIdFromPath (firstPath) != 0)
                {
                    SheetSetMgr.Instance.PathUpdater.UpdateXrefPaths (firstPath, true);
                }

                string secondPath = Reflection.GetProperty (options, "SecondDrawing") as string;
                if (SheetSetProcessor.GetDirectoryIdFromPath (secondPath) != 0)
                {
                    SheetSetMgr.Instance.PathUpdater.UpdateXrefPaths (secondPath, true);
                }
            }
        }

        private void ReplaceWithMonikerText (ComboBox comboBox)
        {
            // The combo is shrunk to width 1 and a bordered TextBlock with its visual path is
            // appended to the parent DockPanel; RestoreCombo undoes both.
            DockPanel parentPanel = VisualTreeHelper.GetParent (comboBox) as DockPanel;
            Border border = new Border ();
            border.BorderThickness = new Thickness (1.0);
            border.HorizontalAlignment = HorizontalAlignment.Stretch;
            border.VerticalAlignment = VerticalAlignment.Stretch;
            border.BorderBrush = Brushes.Gray;
            TextBlock tb = new TextBlock ();
            tb.Text = PwPathUtils.GetVisualPath(comboBox.Text);
            tb.VerticalAlignment = VerticalAlignment.Center;
            tb.Margin = new Thickness (2, 0, 0, 0);
            border.Child = tb;
            // set it to 1 tp make it unnoticiable - remember this value on restore!
            comboBox.MaxWidth = 1;
            parentPanel.Children.Add (border);
        }

        private void RestoreCombo (ComboBox comboBox)
        {
            DockPanel parentPanel = VisualTreeHelper.GetParent (comboBox) as DockPanel;
            System.Windows.UIElement border = null;
            // Removes the first Border child of the panel, taken to be the one added by
            // ReplaceWithMonikerText, and resets MaxWidth to PositiveInfinity, the WPF default.
            foreach (var item in parentPanel.Children)
            {
                if (item is Border)
                {
                    border = item as System.Windows.UIElement;
                    break;
                }
            }
            if (border != null)
                parentPanel.Children.Remove (border);
            comboBox.MaxWidth = Double.PositiveInfinity;
        }

        /// <summary>
        /// Intercepts every command on the dialog's bindings: it covers both combos and disables
        /// the browse buttons, runs the command itself, then restores the UI and re-applies both
        /// paths.
        /// </summary>
        void CompareHook_PreviewExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            Button browseBtn1 = VisualTreeUtils.GetControlChild<Button>(_window, "Button_DWG_1");
            Button browseBtn2 = VisualTreeUtils.GetControlChild<Button>(_window, "Button_DWG_2");

            // The disabler keeps the IsEditable changes from triggering HandleTextChanged, and
            // DoEvents pumps pending messages so the covered state is drawn before the command
            // runs.
            using (new HandleComboChangesDisabler(this))
            {
                _firstCombo.IsEditable = true;
                ReplaceWithMonikerText (_firstCombo);

                _secondCombo.IsEditable = true;
                ReplaceWithMonikerText (_secondCombo);

                if (browseBtn1 != null)
                    browseBtn1.IsEnabled = false;
                if (browseBtn2 != null)
                    browseBtn2.IsEnabled = false;

                // ensure the UI shows the changes allready before we execute them
                System.Windows.Forms.Application.DoEvents();
            }

            foreach (CommandBinding cb in _window.CommandBindings)
            {
                if (cb.Command.Equals (e.Command))
                {
                    // The handler is detached around Execute so the command's own preview does not
                    // call this method again, and Handled stops the original execution from
                    // repeating.
                    cb.PreviewExecuted -= _previewExecutedHandler;
                    cb.Command.Execute (e.Parameter);
                    cb.PreviewExecuted += _previewExecutedHandler;
                    e.Handled = true;

                    // restore the UI to proper values
                    RestoreCombo (_firstCombo);
                    RestoreCombo (_secondCombo);

                    if (browseBtn1 != null)
                        browseBtn1.IsEnabled = true;
                    if (browseBtn2 != null)
                        browseBtn2.IsEnabled = true;

                    // some stuff is not updated after 'Execute', so we're updating it again
                    HandleTextChanged (_firstCombo, _firstCombo.Text);
                    HandleTextChanged (_secondCombo, _secondCombo.Text);

                    // Only the first binding whose command equals e.Command is run.
                    break;
                }
            }
        }

        /// <summary>
        /// Sets the flag on construction and clears it on Dispose; a nested use clears it when the
        /// inner instance is disposed.
        /// </summary>
        private class HandleComboChangesDisabler : IDisposable
        {
            private CompareHook _hook;

            public HandleComboChangesDisabler(CompareHook hook)
            {
                _hook = hook;
                _hook._doNotHandleChanges = true;
            }

            public void Dispose()
            {
                _hook._doNotHandleChanges = false;
            }
        }
    }

    public class PathConverter : IValueConverter
    {
        /// <summary>
        /// Converts path to a form acceptable for comparecombo (with PW/UNC prefixes and are
        /// in "known path" form).
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Strings are turned into their visual path form, and other values pass through
            // unchanged.
            if (value is string)
            {
                return ODMAManagedArx.MgdUtils.PwPathUtils.GetVisualPath((string)value);
            }
            else
            {
                return value;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The bindings that use this converter are OneWay.
            throw new NotSupportedException();
        }
    }

    /// <summary>
    /// Both callbacks ignore the parameter, do nothing when no provider is set, and report the
    /// fixed name "COMPARE".
    /// </summary>
    public class CompareCommandHandler : ComponentManagerCommadHandler
    {
        public const string CommandName = "COMPARE";

        public override void WillStart(object parameter)
        {
            if (ManagedServices.CommandHandlerProvider != null)
            {
                ManagedServices.CommandHandlerProvider.WillStart(CommandName);
            }
        }

        public override void Ended(object parameter)
        {
            if (ManagedServices.CommandHandlerProvider != null)
            {
                ManagedServices.CommandHandlerProvider.Ended(CommandName);
            }
        }
    }
}
