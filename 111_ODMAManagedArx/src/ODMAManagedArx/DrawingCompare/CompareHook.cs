/*
 * Extends the drawing-compare WPF window by finding its two drawing combo boxes and routing every
 * text or selection change into the window's private mOptions object through reflection. Paths are
 * resolved from monikers, fetched from the document management system when not on disk, and the
 * Compare option is enabled once both paths validate. While any bound window command runs,
 * PreviewExecuted swaps the combos for read-only text overlays and disables the browse buttons,
 * then restores them and re-syncs both combos. On closing with DialogResult true, xref paths are
 * updated and the first drawing is opened through ODMA to set Hooks.CompareResultFilePath.
 * _doNotHandleChanges, set by HandleComboChangesDisabler, stops HandleTextChanged from reacting to
 * the hook's own programmatic changes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using ODMAManagedArx.MgdUtils;

namespace ODMAManagedArx.DrawingCompare
{
    public class CompareHook : WpfHookBase
    {
        /// <summary>
        /// Set only after both combos are found; HandleTextChanged does nothing while it is null.
        /// </summary>
        private Window _window;
        private ComboBox _firstCombo;
        private ComboBox _secondCombo;
        /// <summary>
        /// Kept so the handler can be detached and re-attached around each command execution, and
        /// so it is attached only once.
        /// </summary>
        private ExecutedRoutedEventHandler _previewExecutedHandler;
        /// <summary>
        /// While true, HandleTextChanged returns at once; only HandleComboChangesDisabler changes
        /// it.
        /// </summary>
        internal bool _doNotHandleChanges;
        private CancelEventHandler _closingEventHandler;
        /// <summary>
        /// Scope guard used with using: the constructor raises the suppress flag and Dispose clears
        /// it unconditionally, so with nested scopes the inner Dispose ends suppression early.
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
        /// <summary>
        /// Gives the combo a string item template whose text and tooltip both pass the item through
        /// PathConverter; bindings without a Path bind to the item itself. The combo's own tooltip
        /// binds to bindingPath on its data context. It then subscribes to selection changes and to
        /// TextChanged bubbling up from the editable inner TextBox, and finally syncs the current
        /// text once so the options reflect the initial state.
        /// </summary>
        private void AddPwPathPresentation(ComboBox comboBox, string bindingPath)
        {
            var textBlock = new FrameworkElementFactory(typeof(TextBlock));
            textBlock.SetBinding(TextBlock.TextProperty, new Binding()
            {
                Converter = new PathConverter(),
                UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged,
                Mode = BindingMode.OneWay
            });
            textBlock.SetValue(FrameworkElement.ToolTipProperty, new Binding()
            {
                Converter = new PathConverter(),
                Mode = BindingMode.OneWay
            });
            DataTemplate dataTemplate = new DataTemplate();
            dataTemplate.DataType = typeof(string); 

            dataTemplate.VisualTree = textBlock;

            comboBox.ItemTemplate = dataTemplate;
            comboBox.SelectionChanged += ComboBoxSelectionChanged;
            // TextChanged is raised by the combo's inner TextBox and bubbles up, so it is caught
            // with AddHandler rather than a combo event.
            comboBox.AddHandler(TextBox.TextChangedEvent, new TextChangedEventHandler(ComboBox_TextChanged));

            comboBox.SetBinding(FrameworkElement.ToolTipProperty, new Binding()
            {
                Converter = new PathConverter(),
                Mode = BindingMode.OneWay,
                Path = new PropertyPath(bindingPath)
            });

            // Initial sync; without it the options would only update after the first user edit.
            HandleTextChanged(comboBox, comboBox.Text);
        }

        private void ComboBoxSelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            var combo = sender as ComboBox;
            if (combo == null)
                return;

            HandleTextChanged(combo, combo.Text);
        }

        /// <summary>
        /// Central sync: resolves the text to an actual path, stores it into FirstDrawing or
        /// SecondDrawing by combo name, tries to fetch a missing file, then sets CompareEnabled
        /// from the validity of both stored paths. For ProjectWise paths it also adds the path to
        /// DocList, selects it, and locks the combo against typing.
        /// </summary>
        private void HandleTextChanged(ComboBox comboBox, string newText)
        {
            if (_doNotHandleChanges)
                return;

            // Empty text is ignored, so clearing a combo leaves the previously stored drawing path
            // in the options.
            if (_window == null || string.IsNullOrEmpty(newText) || comboBox == null)
                return;

            // mOptions is a private field of the window, reached only by reflection; without it
            // nothing is synced.
            var options = Reflection.GetField(_window, "mOptions");
            if (options == null)
                return;

            string actualPath = PwPathUtils.GetPathFromKnownMoniker(newText);

            // A combo whose Name matches neither string stores nothing but still triggers the
            // validation below.
            if (comboBox.Name == "First_ComboBox")
            {
                Reflection.SetProperty(options, "FirstDrawing", actualPath);
                try
                {
                    // Fetch failures are swallowed; the IsValidFilePath check below decides
                    // whether Compare is enabled.
                    if (!System.IO.File.Exists(actualPath))
                        SheetSetProcessor.FetchFileFromDMS(actualPath);
                }
                catch { }
            }
            if (comboBox.Name == "Second_ComboBox")
            {
                Reflection.SetProperty(options, "SecondDrawing", actualPath);
                try
                {
                    if (!System.IO.File.Exists(actualPath))
                        SheetSetProcessor.FetchFileFromDMS(actualPath);
                }
                catch { }
            }

            // Compare is enabled only when both stored paths pass the options' IsValidFilePath, so
            // one valid path keeps it disabled.
            if ((bool)Reflection.CallStaticMethod(options, "IsValidFilePath", Reflection.GetProperty(options, "FirstDrawing")) &&
               (bool)Reflection.CallStaticMethod(options, "IsValidFilePath", Reflection.GetProperty(options, "SecondDrawing")))
            {
                Reflection.SetProperty(options, "CompareEnabled", true);

                // The warning display is refreshed only when Compare becomes enabled.
                string warningMessage = Reflection.CallPrivateMethod(_window, "WarningMsg") as string;
                Reflection.CallPrivateMethod(_window, "UpdateWarningDisplay", warningMessage);
            }
            else
            {
                Reflection.SetProperty(options, "CompareEnabled", false);
            }

            // A ProjectWise path is made a list item and selected, and the combo becomes
            // non-editable so the moniker-based text cannot be typed over; any other path leaves
            // the combo editable.
            bool isPwPath = PwPathUtils.IsProjectWisePath(actualPath);
            if (isPwPath)
            {
                IncludePathInOptionsDocList(options, actualPath);
                SelectPathItemInCombobox(comboBox, actualPath);
            }
            comboBox.IsEditable = !isPwPath;
        }

        /// <summary>
        /// Selects the first item equal to path ignoring case; the disabler keeps the resulting
        /// SelectionChanged from re-entering HandleTextChanged. With no match the selection is left
        /// unchanged.
        /// </summary>
        private void SelectPathItemInCombobox(ComboBox comboBox, string path)
        {
            for (int itemIndex = 0; itemIndex < comboBox.Items.Count; itemIndex++)
            {
                if (path.Equals(comboBox.Items[itemIndex].ToString(), StringComparison.InvariantCultureIgnoreCase))
                {
                    using (new HandleComboChangesDisabler(this))
                    {
                        comboBox.SelectedIndex = itemIndex;
                    }
                    break;
                }
            }
        }

        /// <summary>
        /// Adds path to DocList only if no entry matches it ignoring case; if DocList is not an
        /// ObservableCollection&lt;string&gt;, nothing is added.
        /// </summary>
        private void IncludePathInOptionsDocList(object options, string path)
        {
            if (options == null)
                return;

            var list = Reflection.GetProperty(options, "DocList") as System.Collections.ObjectModel.ObservableCollection<string>;
            if (list == null)
                return;

            bool pathIsInDocList = false;
            for (int index = 0; index < list.Count; index++)
            {
                if (path.Equals(list[index], StringComparison.InvariantCultureIgnoreCase))
                {
                    pathIsInDocList = true;
                    break;
                }
            }
            if (!pathIsInDocList)
                list.Add(path);
        }

        /// <summary>
        /// Marks every TextChanged handled so it stops bubbling; a null combo is tolerated because
        /// HandleTextChanged returns on it.
        /// </summary>
        void ComboBox_TextChanged(object sender, RoutedEventArgs e)
        {
            var combo = sender as ComboBox;
            var textBox = e.OriginalSource as TextBox;
            if (textBox != null)
                HandleTextChanged(combo, textBox.Text);
            e.Handled = true;
        }

        /// <summary>
        /// Both combos must be found, otherwise the method returns before anything is hooked and
        /// before WinHook.UnHook runs.
        /// </summary>
        public override void ProcessWfpWindow(Window window)
        {
            _firstCombo = VisualTreeUtils.GetControlChild<System.Windows.Controls.ComboBox>(window, "TextBox_DWG_1");
            _secondCombo = VisualTreeUtils.GetControlChild<System.Windows.Controls.ComboBox>(window, "TextBox_DWG_2");
            if (_firstCombo == null || _secondCombo == null)
                return;

            _window = window;

            {
                if (_firstCombo != null)
                    AddPwPathPresentation(_firstCombo, "FirstDrawing");
                if (_secondCombo != null)
                    AddPwPathPresentation(_secondCombo, "SecondDrawing");

                // The null checks attach each handler only once even if the window is processed
                // again.
                if (_previewExecutedHandler == null)
                {
                    _previewExecutedHandler = CompareHook_PreviewExecuted;
                    // Only the command bindings present now are intercepted; bindings added later
                    // are not.
                    for (int commandIndex = 0; commandIndex < _window.CommandBindings.Count; commandIndex++)
                    {
                        _window.CommandBindings[commandIndex].PreviewExecuted += _previewExecutedHandler;
                    }
                }
                if (_closingEventHandler == null)
                {
                    _closingEventHandler = Window_Closing; 
                    window.Closing += _closingEventHandler;
                }
            }

            WinHook.UnHook();
        }

        /// <summary>
        /// Acts only on an accepted dialog. A drawing whose directory id is zero gets no xref
        /// update; the ODMA lookup also depends on the first drawing's id.
        /// </summary>
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            if (_window.DialogResult == true) 
            {
                var options = Reflection.GetField(_window, "mOptions");
                if (options == null)
                    return;
                var path1 = Reflection.GetProperty(options, "FirstDrawing") as string;
                var dirId1 = SheetSetProcessor.GetDirectoryIdFromPath(path1);
                if (dirId1 != 0)
                    SheetSetMgr.Instance.PathUpdater.UpdateXrefPaths(path1, true);
                var path2 = Reflection.GetProperty(options, "SecondDrawing") as string;
                if(SheetSetProcessor.GetDirectoryIdFromPath(path2) != 0)
                    SheetSetMgr.Instance.PathUpdater.UpdateXrefPaths(path2, true);

                if (dirId1 != 0)
                {
                    // Both 255-character buffers receive native results; the 255 passed to
                    // documentOpen is the localPath capacity.
                    var builder = new StringBuilder(255);
                    var result = odmaClient.NativeMethods.odmaFindDocumentInFolder(dirId1, System.IO.Path.GetFileName(path1), builder);
                    // A zero result means no document was found, so Hooks.CompareResultFilePath
                    // stays unset.
                    if (result == 0)
                        return;
                    var localPath = new StringBuilder(255);
                    var openMode = odmaClient.DocumentOpenMode.DOCUMENTOPEN_Default;
                    if (odmaClient.NativeMethods.documentOpen(builder.ToString(), localPath, 255, odmaClient.ODM_SILENT, ref openMode, odmaClient.DocumentType.DOCUMENTTYPE_Default) == odmaClient.ErrorCodes.ODMACL_Success)
                    {
                        Hooks.CompareResultFilePath = localPath.ToString();
                    }
                    else
                    {
                        // Retry read-only; on success the file at path1, not localPath, gets the
                        // ReadOnly attribute added.
                        openMode = odmaClient.DocumentOpenMode.DOCUMENTOPEN_ReadOnly;
                        if (odmaClient.NativeMethods.documentOpen(builder.ToString(), localPath, 255, odmaClient.ODM_SILENT, ref openMode, odmaClient.DocumentType.DOCUMENTTYPE_Default) == odmaClient.ErrorCodes.ODMACL_Success)
                        {
                            Hooks.CompareResultFilePath = localPath.ToString();
                            System.IO.File.SetAttributes(path1, System.IO.File.GetAttributes(path1) | System.IO.FileAttributes.ReadOnly);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Adds a gray-bordered TextBlock with the visual path to the combo's parent, assumed to be
        /// a DockPanel, and shrinks the combo to 1 pixel wide so the overlay takes its place.
        /// </summary>
        private void ReplaceWithMonikerText(ComboBox comboBox)
        {
            var parent = VisualTreeHelper.GetParent(comboBox) as DockPanel;
            var border = new Border()
            {
                BorderThickness = new Thickness(1),
                HorizontalAlignment = HorizontalAlignment.Stretch,
                VerticalAlignment = VerticalAlignment.Stretch,
                BorderBrush = System.Windows.Media.Brushes.Gray
            };
            var text = new TextBlock()
            {
                Text = PwPathUtils.GetVisualPath(comboBox.Text),
                VerticalAlignment = VerticalAlignment.Center,
                Margin = new Thickness(2, 0, 0, 0)
            };
            border.Child = text;
            comboBox.MaxWidth = 1;
            parent.Children.Add(border);
        }
        /// <summary>
        /// Removes the first Border child of the parent DockPanel, expected to be the overlay added
        /// above, and lifts the combo's width cap again.
        /// </summary>
        private void RestoreCombo(ComboBox comboBox)
        {
            var parent = VisualTreeHelper.GetParent(comboBox) as DockPanel;
            UIElement border = null;
            foreach (var child in parent.Children)
            {
                if (child is Border)
                {
                    border = (child as Border);
                    break;
                }
            }
            if (border != null)
                parent.Children.Remove(border);
            comboBox.MaxWidth = double.PositiveInfinity;
        }
        /// <summary>
        /// Runs before any bound window command: locks both combos behind overlays and disables the
        /// browse buttons, then executes the matching binding's command itself and restores the UI.
        /// </summary>
        void CompareHook_PreviewExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            {
                var browse1Button = VisualTreeUtils.GetControlChild<System.Windows.Controls.Button>(_window, "Button_DWG_1");
                var browse2Button = VisualTreeUtils.GetControlChild<System.Windows.Controls.Button>(_window, "Button_DWG_2");
                using (new HandleComboChangesDisabler(this))
                {
                    _firstCombo.IsEditable = true;
                    ReplaceWithMonikerText(_firstCombo);

                    _secondCombo.IsEditable = true;
                    ReplaceWithMonikerText(_secondCombo);

                    if (browse1Button != null)
                        browse1Button.IsEnabled = false;
                    if (browse2Button != null) 
                        browse2Button.IsEnabled = false;

                    // for some reason a repaint is required, event though the controls are rendered correctly
                    System.Windows.Forms.Application.DoEvents();
                }

                // The handler is detached before Execute so the nested execution does not re-enter
                // this method, then re-attached for the next command.
                foreach (CommandBinding binding in _window.CommandBindings)
                {
                    if (binding.Command.Equals(e.Command))
                    {
                        binding.PreviewExecuted -= _previewExecutedHandler;
                        binding.Command.Execute(e.Parameter);
                        binding.PreviewExecuted += _previewExecutedHandler;

                        RestoreCombo(_firstCombo);
                        RestoreCombo(_secondCombo);

                        if (browse1Button != null) 
                            browse1Button.IsEnabled = true;
                        if (browse2Button != null) 
                            browse2Button.IsEnabled = true;

                        // Re-sync after the command, since it may have changed the combo text, for
                        // example through a browse dialog.
                        HandleTextChanged(_firstCombo, _firstCombo.Text);
                        HandleTextChanged(_secondCombo, _secondCombo.Text);
                        return;
                    }
                }
            }
        }
    }

    /// <summary>
    /// One-way converter: string values are shown through PwPathUtils.GetVisualPath, anything else
    /// passes through unchanged; ConvertBack throws because every binding here is OneWay.
    /// </summary>
    public class PathConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is string)
                return PwPathUtils.GetVisualPath(((string)value));
            return value;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
