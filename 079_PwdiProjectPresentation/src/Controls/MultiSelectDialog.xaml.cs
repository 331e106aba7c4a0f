/*
 * Shows a modal checklist of arbitrary objects and returns the ones left checked. Each constructor
 * runs InitDefaults first, then overrides properties from its arguments, then InitializeComponent
 * to build the XAML elements. Only then does it call InitViewModel, which fills VmCollection and
 * needs eSelectAll and Ok to exist. The item and select-all check handlers keep the three-state
 * select-all box and the OK button in step with VmCollection. Ok_Click replaces SelectedItems with
 * the checked objects and sets DialogResult to true, while Cancel_Click closes without setting it.
 */
using PwdiProjectPresentation.Messages;
using ProjectWise.Integrations.Common.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Collections.ObjectModel;
using System.ComponentModel;

namespace PwdiProjectPresentation.Controls
{
    public partial class MultiSelectDialog : Window
    {
        #region Constructors, initialization
        public MultiSelectDialog()
        {
            InitDefaults();
            InitializeComponent();
            InitViewModel();
        }

        public MultiSelectDialog(IEnumerable<object> items)
        {
            InitDefaults();

            Items = items;

            InitializeComponent();

            InitViewModel();
        }

        public MultiSelectDialog(IEnumerable<object> items, string title)
        {
            InitDefaults();

            Items = items;
            WindowTitle = title;

            InitializeComponent();

            InitViewModel();
        }

        /// <summary>
        /// Only a defaultValue of true starts the items checked; false leaves every item unchecked.
        /// </summary>
        public MultiSelectDialog(IEnumerable<object> items, string title, bool defaultValue)
        {
            InitDefaults();

            Items = items;
            WindowTitle = title;
            DefaultValue = defaultValue;

            InitializeComponent();

            InitViewModel();
        }

        /// <summary>
        /// A non-empty selectedItems forces DefaultValue to false in InitViewModel, so only the
        /// listed items start checked.
        /// </summary>
        public MultiSelectDialog(IEnumerable<object> items, string title, IEnumerable<object> selectedItems)
        {
            InitDefaults();

            Items = items;
            WindowTitle = title;
            SelectedItems = selectedItems;

            InitializeComponent();

            InitViewModel();
        }

        // init default values for various members
        private void InitDefaults()
        {
            // A null entry in Items makes this default converter throw when InitViewModel calls
            // it.
            Convert = o => o.ToString();

            Items = new List<object>();
            SelectedItems = new List<object>();

            VmCollection = new ObservableCollection<CheckableItemVM>();

            // With false, OK is disabled while nothing is checked, and Ok_Click refuses an empty
            // selection.
            AllowEmptySelection = false;

            DefaultValue = true;
        }

        public IEnumerable<object> Items { get; private set; }
        public IEnumerable<object> SelectedItems { get; private set; }
        public ObservableCollection<CheckableItemVM> VmCollection { get; private set; }

        /// <summary>
        /// InitViewModel reads Convert, DefaultValue and ItemTooltipFormat inside the constructor,
        /// so setting them after construction does not change the rows already built.
        /// </summary>
        public Converter<object, string> Convert { get; set; }
        public bool? DefaultValue { get; set; }
        public bool AllowEmptySelection { get; set; }

        /// <summary>
        /// A null or empty value falls back to the localized default, so assigning an empty string
        /// restores it. The title is also the caption of the empty-selection message box.
        /// </summary>
        public string WindowTitle
        {
            get
            {
                if (string.IsNullOrEmpty(_WindowTitle))
                    return LocalizedStrings.MultiSelectDialog_WindowTitle_Select;

                return _WindowTitle;
            }
            set
            {
                _WindowTitle = value;
            }
        }

        public string SelectAllLabel
        {
            get
            {
                if (string.IsNullOrEmpty(_SelectAllLabel))
                    return LocalizedStrings.MultiSelectDialog_SelectAllLabel_SelectAll;

                return _SelectAllLabel;
            }
            set
            {
                _SelectAllLabel = value;
            }
        }

        /// <summary>
        /// Falls back to the same localized text as SelectAllLabel.
        /// </summary>
        public string SelectAllTooltip
        {
            get
            {
                if (string.IsNullOrEmpty(_SelectAllTooltip))
                    return LocalizedStrings.MultiSelectDialog_SelectAllLabel_SelectAll;

                return _SelectAllTooltip;
            }
            set
            {
                _SelectAllTooltip = value;
            }
        }

        /// <summary>
        /// Used as a String.Format pattern with the item's converted text as argument {0}.
        /// </summary>
        public string ItemTooltipFormat
        {
            get
            {
                if (string.IsNullOrEmpty(_ItemTooltipFormat))
                    return LocalizedStrings.MultiSelectDialog_ItemTooltipFormat_Select_0;

                return _ItemTooltipFormat;
            }
            set
            {
                _ItemTooltipFormat = value;
            }
        }

        /// <summary>
        /// Returns its fixed default while unset. Once it is assigned there is no way back to the
        /// default, unlike the string properties, where an empty value restores it.
        /// </summary>
        public int WidthMin
        {
            get
            {
                if (!_WidthMin.HasValue)
                    return 240;

                return _WidthMin.Value;
            }
            set
            {
                _WidthMin = value;
            }
        }

        public int WidthMax
        {
            get
            {
                if (!_WidthMax.HasValue)
                    return 500;

                return _WidthMax.Value;
            }
            set
            {
                _WidthMax = value;
            }
        }

        public int HeightMin
        {
            get
            {
                if (!_HeightMin.HasValue)
                    return 20;

                return _HeightMin.Value;
            }
            set
            {
                _HeightMin = value;
            }
        }

        public int HeightMax
        {
            get
            {
                if (!_HeightMax.HasValue)
                    return 214;

                return _HeightMax.Value;
            }
            set
            {
                _HeightMax = value;
            }
        }
        #endregion

        #region View model
        /// <summary>
        /// VmCollection is never cleared here, so each call adds one more entry per item. Example:
        /// Items {A, B, C} with SelectedItems {B} forces DefaultValue to false, builds three
        /// unchecked entries, checks B, and leaves select-all indeterminate.
        /// </summary>
        public void InitViewModel()
        {
            if (SelectedItems.Any())
            {
                DefaultValue = false;
            }

            foreach (object item in Items)
            {
                // Only a DefaultValue of true checks the row; false and null both leave it
                // unchecked.
                VmCollection.Add
                (
                    new CheckableItemVM()
                    {
                        ItemChecked = (DefaultValue == true),
                        ItemObj = item,
                        ItemText = Convert(item),
                        ItemTooltip = String.Format(ItemTooltipFormat, Convert(item))
                    }
                );
            }

            foreach (object item in SelectedItems)
            {
                // object == compares references, so a selected object must be the same instance as
                // one in Items; boxed values or equal copies never match. Unmatched entries are
                // ignored, and for duplicate items only the first is checked.
                CheckableItemVM selectedItem = VmCollection.FirstOrDefault((CheckableItemVM vm) => { return vm.ItemObj == item; });

                if (selectedItem != null)
                {
                    selectedItem.ItemChecked = true;
                }
            }

            bool anyItemChecked = VmCollection.Any((CheckableItemVM i) => { return i.ItemChecked; });
            bool anyItemUnhecked = VmCollection.Any((CheckableItemVM i) => { return !i.ItemChecked; });


            // All checked gives true, none gives false (including an empty list), and a mix gives
            // null. Setting true or false only restates what the rows already hold, so the
            // select-all handlers change nothing.
            eSelectAll.IsChecked = anyItemChecked ? (anyItemUnhecked ? (bool?)null : true) : (false);

            RefreshOkBtnState();

            // Makes the dialog's own properties the binding source for its XAML.
            this.DataContext = this;
        }
        #endregion

        #region Event handlers
        #region Event handlers - list items
        /// <summary>
        /// Reads VmCollection, so it relies on the row's ItemChecked already holding the new state.
        /// Any other checked row means a mix (null); none means false.
        /// </summary>
        private void eCheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            if (VmCollection.Any((CheckableItemVM b) => { return b.ItemChecked; }))
            {
                eSelectAll.IsChecked = null;
            }
            else
            {
                eSelectAll.IsChecked = false;
            }

            RefreshOkBtnState();
        }

        /// <summary>
        /// Mirror of the unchecked case: any remaining unchecked row gives null, otherwise true.
        /// </summary>
        private void eCheckBox_Checked(object sender, RoutedEventArgs e)
        {
            if (VmCollection.Any((CheckableItemVM b) => { return !b.ItemChecked; }))
            {
                eSelectAll.IsChecked = null;
            }
            else
            {
                eSelectAll.IsChecked = true;
            }

            RefreshOkBtnState();
        }
        #endregion

        #region Event handlers - select all chexbox
        /// <summary>
        /// Checks every row, and each change raises PropertyChanged on that row. When select-all
        /// became true because the last row was checked, all rows are already checked and the loop
        /// changes nothing.
        /// </summary>
        private void eSelectAll_Checked(object sender, RoutedEventArgs e)
        {
            foreach (CheckableItemVM item in VmCollection)
            {
                if (!item.ItemChecked)
                {
                    item.ItemChecked = true;
                }
            }

            RefreshOkBtnState();
        }

        /// <summary>
        /// Unchecks every row. Setting IsChecked to null raises neither this nor the Checked
        /// handler, so an indeterminate select-all never changes the rows.
        /// </summary>
        private void eSelectAll_Unchecked(object sender, RoutedEventArgs e)
        {
            foreach (CheckableItemVM item in VmCollection)
            {
                if (item.ItemChecked)
                {
                    item.ItemChecked = false;
                }
            }

            RefreshOkBtnState();
        }
        #endregion

        #region (Ok | Cancel)_Click
        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // Repeats the rule enforced by RefreshOkBtnState: with nothing checked, a message box
            // is shown and the dialog stays open.
            if (!AllowEmptySelection)
            {
                if (!VmCollection.Any((CheckableItemVM itm) => { return itm.ItemChecked; }))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.MultiSelectDialog_OkClick_NoItemsSelected, WindowTitle, MessageBoxButton.OK, MessageBoxImage.Hand);
                    return;
                }
            }

            // The LINQ query is deferred, so SelectedItems reads VmCollection each time it is
            // enumerated, not once here.
            SelectedItems = VmCollection.Where((CheckableItemVM itm) => { return itm.ItemChecked; }).Select((CheckableItemVM vm) => { return vm.ItemObj; });
            this.DialogResult = true;
            this.Close();
        }

        /// <summary>
        /// DialogResult stays unset, so ShowDialog returns false.
        /// </summary>
        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
        #endregion
        #endregion

        /// <summary>
        /// Enables OK when select-all is true or null, meaning at least one row is checked. When
        /// AllowEmptySelection is true, the button is left as it is.
        /// </summary>
        private void RefreshOkBtnState()
        {
            if (!AllowEmptySelection)
            {
                Ok.IsEnabled = eSelectAll.IsChecked != false;
            }
        }

        private string _WindowTitle;
        private string _SelectAllLabel;
        private string _SelectAllTooltip;
        private string _ItemTooltipFormat;

        private int? _WidthMin;
        private int? _WidthMax;
        private int? _HeightMin;
        private int? _HeightMax;
    }

    /// <summary>
    /// Base view model for one dialog row. Each setter stores the value and raises PropertyChanged
    /// only when it differs, using a name taken from the property expression.
    /// </summary>
    public class ItemVM : PropertyObservable
    {
        private string _ItemText;
        public string ItemText
        {
            get
            {
                return _ItemText;
            }
            set
            {
                bool isChanged = (value != _ItemText);
                _ItemText = value;
                if(isChanged)
                {
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ItemText));
                }
            }
        }

        private string _ItemTooltip;
        public string ItemTooltip
        {
            get
            {
                return _ItemTooltip;
            }
            set
            {
                bool isChanged = (value != _ItemTooltip);
                _ItemTooltip = value;
                if(isChanged)
                {
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ItemTooltip));
                }
            }
        }

        private object _ItemObj;
        public object ItemObj
        {
            get
            {
                return _ItemObj;
            }
            set
            {
                // Compares by reference, so a different but equal object still counts as a change
                // and raises the event.
                bool isChanged = (value != _ItemObj);
                _ItemObj = value;
                if(isChanged)
                {
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ItemObj));
                }
            }
        }
    }

    /// <summary>
    /// Adds the check state that the dialog's handlers read and write.
    /// </summary>
    public class CheckableItemVM : ItemVM
    {
        private bool _ItemChecked;
        public bool ItemChecked
        {
            get
            {
                return _ItemChecked;
            }
            set
            {
                bool isChanged = (value != _ItemChecked);
                _ItemChecked = value;
                if(isChanged)
                {
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ItemChecked));
                }
            }
        }
    }
}
