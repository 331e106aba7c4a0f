/*
 * Backs a dialog that maps source fields to target attributes. Each MappingItem pairs one source
 * field with a target picked from its AvailableAttributes list: choosing a target takes it out of
 * that list and puts the previous target back in name order, and choosing NullAttribute.Instance
 * clears the mapping. MappingWindow hosts the grid of items and passes that grid to its
 * MappingViewModel whenever the data context changes. OK asks the view model to write the mapping
 * back through UpdateToObject, while Cancel closes without that call.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Input;
using System.Collections.ObjectModel;
using PwdiProjectPresentation;
using PwdiProject;
using System.Windows.Interop;
using PwdiProjectPresentation.Mappings;
using System.Windows.Controls;

namespace ProjectPlugin.ProjectEditors
{
    public class MappingItem : PropertyObservable
    {
        /// <summary>
        /// Backing field for Target; null means the source is not mapped.
        /// </summary>
        private IAttribute _targeAttribute;

        public string SourceName { get; set; }
        public string SourceType { get; set; }
        public string SourceDisplayName { get; set; }

        /// <summary>
        /// Falls back to SourceName when SourceDisplayName is null or empty.
        /// </summary>
        public string SourceNameForUI
        {
            get
            {
                return string.IsNullOrEmpty(SourceDisplayName) ? SourceName : SourceDisplayName;
            }
        }

        public string TargetType { get; set; }

        public IAttribute Target
        {
            get
            {
                return _targeAttribute;
            }
            set
            {
                // Reassigning the current target does nothing, so the list is not changed and no
                // change events are raised.
                if (_targeAttribute == value) return;

                var attrWillbeAvailable = _targeAttribute;

                // Both a real attribute and a plain null (as ResetMapping passes) take this
                // branch; for null, Remove finds nothing and the null-conditional leaves
                // TargetType null.
                if (value != NullAttribute.Instance)
                {
                    _targeAttribute = value;
                    AvailableAttributes.Remove(value);
                    TargetType = _targeAttribute?.AttributeType;
                }
                else
                {
                    _targeAttribute = null;
                    TargetType = null;
                }
                // The previous target goes back into the list before the first entry whose Name
                // sorts ordinally after it, so a sorted list stays sorted: with [A, C] and old
                // target B, B lands before C, giving [A, B, C]. Entries with a null Name are
                // skipped when looking for that spot, and with no later name it is appended.
                if (attrWillbeAvailable != null)
                {
                    var nextLargest = AvailableAttributes.FirstOrDefault(attr => attr.Name != null && string.Compare(attr.Name,attrWillbeAvailable.Name, StringComparison.Ordinal) > 0);
                    if (nextLargest != null)
                        AvailableAttributes.Insert(AvailableAttributes.IndexOf(nextLargest), attrWillbeAvailable);
                    else AvailableAttributes.Add(attrWillbeAvailable);
                }

                // TargetType is set directly without its own notification, so both properties are
                // raised here.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => TargetType));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Target));
            }
        }

        public void ResetMapping()
        {
            Target = null;
        }

        public ObservableCollection<IAttribute> AvailableAttributes { get; set; }
    }

    /// <summary>
    /// Shared sentinel: assigning it to Target clears the mapping, and the setter stores null
    /// rather than this instance.
    /// </summary>
    public class NullAttribute : IAttribute
    {
        public static readonly NullAttribute Instance = new NullAttribute();

        public string AttributeType { get; set; }
        public string Name { get; set; }
        public Type Type { get; set; }
        public string Value { get; set; }
        public string DisplayName { get; set; }
    }

    public class ReadOnlyAttribute : IAttribute
    {
        public string AttributeType { get; set; }
        public string Name { get; set; }
        public Type Type { get; set; }
        public string Value { get; set; }
        public string DisplayName { get; set; }
    }

    /// <summary>
    /// Interaction logic for MappingWindow.xaml
    /// </summary>
    public partial class MappingWindow : Window
    {
        public MappingWindow()
        {
            // Makes the native handle from Application.MainWindow the owner of this dialog.
            var wih = new WindowInteropHelper(this);
            wih.Owner = Application.MainWindow;
            InitializeComponent();
            // On load, focus moves to the first focusable element so the keyboard works at once.
            this.Loaded += (sender, e) => MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            DataContextChanged += MappingWindow_DataContextChanged;
            SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
        }

        private void MappingWindow_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            var mappingViewModel = DataContext as MappingViewModel;
            // Gives the view model a direct reference to the grid control.
            if (null != mappingViewModel) mappingViewModel._grid = grid;
        }

        /// <summary>
        /// Opens the list and focuses the box as soon as a combo box loads, so a selection can be
        /// made without an extra click.
        /// </summary>
        private void ComboBox_Loaded(object sender, RoutedEventArgs e)
        {
            var box = sender as ComboBox;
            if (null != box)
            {
                box.IsDropDownOpen = true;
                box.Focus();
            }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // The mapping is written back only on this path; Cancel_Click closes without calling
            // UpdateToObject.
            DialogResult = true;
            var mvm = DataContext as MappingViewModel;
            if (mvm != null) mvm.UpdateToObject();
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Re-reads the bound source into the box's SelectedItem, so the box shows what the source
        /// actually kept, which can differ from the picked item, as when NullAttribute is stored as
        /// null.
        /// </summary>
        private void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var bindingExpression = ((ComboBox)sender).GetBindingExpression(System.Windows.Controls.Primitives.Selector.SelectedItemProperty);
            if (null != bindingExpression)
                bindingExpression.UpdateTarget();
        }

        private void grid_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Space starts editing the current grid cell.
            if (e.Key == Key.Space)
                grid.BeginEdit();
        }
    }
}
