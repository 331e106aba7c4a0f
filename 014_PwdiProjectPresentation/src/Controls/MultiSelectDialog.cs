/*
 * Shows a list of objects as check boxes with a tri-state select-all box and returns the checked
 * objects. Every constructor runs InitDefaults, applies its arguments, builds the XAML controls
 * and then runs InitViewModel. InitViewModel wraps each item in a CheckableItemVM, using Convert
 * for its text and tooltip. The select-all and row handlers keep the select-all state and the OK
 * button in step with the rows. On OK, SelectedItems is replaced by the checked objects and the
 * dialog result is true.
 */
namespace PwdiProjectPresentation.Controls
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Linq;

    /// <summary>
    /// Interaction logic for MultiSelectDialog.xaml
    /// </summary>
    public partial class MultiSelectDialog
    {
        public MultiSelectDialog()
        {
            InitDefaults();
            InitializeComponent();
            InitViewModel();
        }

        public MultiSelectDialog(IEnumerable<object> items)
        {
            // Defaults come first so the arguments that follow override them. InitViewModel runs
            // after InitializeComponent because it reads eSelectAll and Ok.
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

        public MultiSelectDialog(IEnumerable<object> items, string title, bool defaultValue)
        {
            InitDefaults();
            Items = items;
            WindowTitle = title;
            DefaultValue = defaultValue;
            InitializeComponent();
            InitViewModel();
        }

        public MultiSelectDialog(IEnumerable<object> items, string title, IEnumerable<object> selectedItems)
        {
            InitDefaults();
            Items = items;
            WindowTitle = title;
            SelectedItems = selectedItems;
            InitializeComponent();
            InitViewModel();
        }

        private void InitDefaults()
        {
            // Default text for each row is the object's ToString.
            Convert = o => o.ToString();
            Items = new List<object>();
            SelectedItems = new List<object>();
            VmCollection = new ObservableCollection<CheckableItemVM>();
            AllowEmptySelection = false;
            DefaultValue = true;
        }

        public IEnumerable<object> Items { get; private set; }

        public IEnumerable<object> SelectedItems { get; private set; }

        public ObservableCollection<CheckableItemVM> VmCollection { get; private set; }

        public Converter<object, string> Convert { get; set; }

        public bool? DefaultValue { get; set; }

        public bool AllowEmptySelection { get; set; }

        /// <summary>
        /// Each text property falls back to a localized string when unset or empty;
        /// SelectAllTooltip falls back to the same string as SelectAllLabel.
        /// </summary>
        public String WindowTitle { get { return string.IsNullOrEmpty(_WindowTitle) ? LocalizedStrings.MultiSelectDialog_WindowTitle_Select : _WindowTitle; } set { _WindowTitle = value; } }
        public String SelectAllLabel { get { return string.IsNullOrEmpty(_SelectAllLabel) ? LocalizedStrings.MultiSelectDialog_SelectAllLabel_SelectAll : _SelectAllLabel; } set { _SelectAllLabel = value; } }
        public String SelectAllTooltip { get { return string.IsNullOrEmpty(_SelectAllTooltip) ? LocalizedStrings.MultiSelectDialog_SelectAllLabel_SelectAll : _SelectAllTooltip; } set { _SelectAllTooltip = value; } }
        public String ItemTooltipFormat { get { return string.IsNullOrEmpty(_ItemTooltipFormat) ? LocalizedStrings.MultiSelectDialog_ItemTooltipFormat_Select_0 : _ItemTooltipFormat; } set { _ItemTooltipFormat = value; } }

        /// <summary>
        /// Each size limit uses a fixed default while its backing field is null; setting any value,
        /// including 0, replaces it.
        /// </summary>
        public int WidthMin { get { return _WidthMin ?? 240; } set { _WidthMin = value; } }
        public int WidthMax { get { return _WidthMax ?? 500; } set { _WidthMax = value; } }
        public int HeightMin { get { return _HeightMin ?? 20; } set { _HeightMin = value; } }
        public int HeightMax { get { return _HeightMax ?? 214; } set { _HeightMax = value; } }

        private string _WindowTitle;
        private string _SelectAllLabel;
        private string _SelectAllTooltip;
        private string _ItemTooltipFormat;
        private int? _WidthMin;
        private int? _WidthMax;
        private int? _HeightMin;
        private int? _HeightMax;

        public void InitViewModel()
        {
            // Passing selected items switches the default to unchecked, so only the listed items
            // start checked.
            if (SelectedItems.Any())
            {
                DefaultValue = false;
            }

            // Convert and ItemTooltipFormat are read only here, during construction, so setting
            // them afterwards leaves the rows unchanged. A null DefaultValue counts as unchecked.
            foreach (var item in Items)
            {
                VmCollection.Add(new CheckableItemVM
                {
                    ItemChecked = DefaultValue == true,
                    ItemObj = item,
                    ItemText = Convert(item),
                    ItemTooltip = String.Format(ItemTooltipFormat, Convert(item))
                });
            }

            foreach (var item in SelectedItems)
            {
                // Matches by reference equality because both sides are typed object; selected
                // items absent from Items are ignored.
                var chbVm = VmCollection.FirstOrDefault(vm => vm.ItemObj == item);
                if (chbVm != null)
                {
                    chbVm.ItemChecked = true;
                }
            }

            var testTrue = VmCollection.Any(i => i.ItemChecked);
            var testFalse = VmCollection.Any(i => !i.ItemChecked);
            // Tri-state summary: false when nothing is checked (including an empty list), true
            // when all are, null when mixed. With 3 items and 1 checked it is null.
            eSelectAll.IsChecked = !testTrue ? false : (!testFalse ? true : (bool?)null);

            RefreshOkBtnState();

            DataContext = this;
        }

        private void eCheckBox_Unchecked(object sender, System.Windows.RoutedEventArgs e)
        {
            // After a row is unchecked not every row can be checked, so the result is null if some
            // remain checked, otherwise false.
            eSelectAll.IsChecked = (VmCollection.Any(b => b.ItemChecked)) ? (bool?)null : false;

            RefreshOkBtnState();
        }

        private void eCheckBox_Checked(object sender, System.Windows.RoutedEventArgs e)
        {
            // After a row is checked, the result is true only if no row is left unchecked,
            // otherwise null.
            eSelectAll.IsChecked = (VmCollection.Any(b => !b.ItemChecked)) ? (bool?)null : true;

            RefreshOkBtnState();
        }

        private void eSelectAll_Checked(object sender, System.Windows.RoutedEventArgs e)
        {
            // Only rows not yet in the target state are changed. When a row check drives
            // select-all to true, every row is already checked, so this loop changes nothing.
            foreach (var item in VmCollection)
            {
                if (!item.ItemChecked)
                {
                    item.ItemChecked = true;
                }
            }

            RefreshOkBtnState();
        }

        private void eSelectAll_Unchecked(object sender, System.Windows.RoutedEventArgs e)
        {
            foreach (var item in VmCollection)
            {
                if (item.ItemChecked)
                {
                    item.ItemChecked = false;
                }
            }

            RefreshOkBtnState();
        }

        private void Ok_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // With empty selection disallowed, OK with nothing checked shows an error and keeps
            // the dialog open.
            if (!AllowEmptySelection)
            {
                if (!VmCollection.Any(itm => itm.ItemChecked))
                {
                    Messages.Ump.Provider.MsgBox(
                        LocalizedStrings.MultiSelectDialog_OkClick_NoItemsSelected,
                        WindowTitle,
                        System.Windows.MessageBoxButton.OK,
                        System.Windows.MessageBoxImage.Error);

                    return;
                }
            }

            // The query is deferred, so it reflects ItemChecked at the time SelectedItems is
            // enumerated; its order follows Items, not the order originally passed in.
            SelectedItems = VmCollection
                .Where(itm => itm.ItemChecked)
                .Select(vm => vm.ItemObj);

            this.DialogResult = true;
            this.Close();
        }

        private void Cancel_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Closing without setting DialogResult makes ShowDialog return false, and
            // SelectedItems keeps the list passed to the constructor.
            this.Close();
        }

        private void RefreshOkBtnState()
        {
            if (!AllowEmptySelection)
            {
                // Enabled exactly when at least one row is checked, read from the select-all
                // summary; when empty selection is allowed the button state is left as it is.
                this.Ok.IsEnabled = eSelectAll.IsChecked == true || eSelectAll.IsChecked == null;
            }
        }
    }

    /// <summary>
    /// Base row model holding the text, the tooltip and the wrapped object. Each setter raises a
    /// change event only for a different value, comparing strings by content and ItemObj by
    /// reference.
    /// </summary>
    public class ItemVM : PwdiProjectPresentation.PropertyObservable
    {
        private string _ItemText;
        private string _ItemTooltip;
        private object _ItemObj;

        public string ItemText
        {
            get { return _ItemText; }
            set
            {
                var changed = value != _ItemText;
                _ItemText = value;
                if (changed) OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ItemText));
            }
        }

        public string ItemTooltip
        {
            get { return _ItemTooltip; }
            set
            {
                var changed = value != _ItemTooltip;
                _ItemTooltip = value;
                if (changed) OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ItemTooltip));
            }
        }

        public object ItemObj
        {
            get { return _ItemObj; }
            set
            {
                var changed = value != _ItemObj;
                _ItemObj = value;
                if (changed) OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ItemObj));
            }
        }
    }

    public class CheckableItemVM : ItemVM
    {
        private bool _ItemChecked;

        /// <summary>
        /// Check state of a row; the dialog reads it for the select-all summary, the OK button
        /// state and the result.
        /// </summary>
        public bool ItemChecked
        {
            get { return _ItemChecked; }
            set
            {
                var changed = value != _ItemChecked;
                _ItemChecked = value;
                if (changed) OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ItemChecked));
            }
        }
    }
}
