/*
 * Shows the readable public properties of whatever object is set as DataContext as a sorted list
 * of NameValue rows, and turns Ctrl+click on a hyperlink-like value into a HyperLinkClicked event.
 * Each DataContext change rebuilds the rows by reflection in GetObjectVm, which filters, formats
 * and orders them. The mouse and key handlers share the panel's Cursor: they show a hand while
 * Ctrl is held over a hyperlink row, and reset it when a key is released or the mouse leaves.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Diagnostics.CodeAnalysis;
using Ump = PwdiProjectPresentation.Messages.Ump;
using PwdiProjectPresentation.Converters;
using PwdiProject;

namespace PwdiProjectPresentation.ProjectPresentation
{
    /// <summary>
    /// Interaction logic for PropertyPanel.xaml
    /// </summary>
    public partial class PropertyPanel : UserControl
    {
        /// <summary>
        /// Signature of HyperLinkClicked; the event args carry the clicked text.
        /// </summary>
        public delegate void HyperLinkClickedHandler(object sender, HyperLinkEventArgs e);
        
        /// <summary>
        /// One converter instance, shared by all panels, renders bool and bool? values.
        /// </summary>
        static BoolToYesNoConverter boolValConv = new BoolToYesNoConverter();

        public PropertyPanel()
        {
            InitializeComponent();
            // Every DataContext change, including a change to null, replaces the row source.
            DataContextChanged += PropertyPanel_DataContextChanged;
        }

        public event HyperLinkClickedHandler HyperLinkClicked;

        private void PropertyPanel_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            itemsControl.ItemsSource = GetObjectVm(DataContext);
        }

        /// <summary>
        /// Returns null for a null object, so the list clears. Rows are built in reflection order
        /// and then sorted with NameValue.Comparer. The row whose display name equals the localized
        /// Name label is held aside and put first, whatever its Order.
        /// </summary>
        private static List<NameValue> GetObjectVm(object obj)
        {
            if (obj == null)
                return null;

            var properties = obj.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance).Where(pi => pi.CanRead).ToList();

            NameValue safeName = null;
            List<NameValue> ret = new List<NameValue>();
            foreach (var property in properties)
            {
                var displayName = property.Name;
                var isBrowsable = true;
                var order = 0;
                // A DisplayAttribute supplies the label and the Order, with a missing Order
                // counting as 0; a Browsable(false) attribute stops the scan and hides the
                // property.
                foreach (var attr in property.GetCustomAttributes(true))
                {
                    if (attr is BrowsableAttribute)
                    {
                        isBrowsable = ((BrowsableAttribute)attr).Browsable;
                        if (!isBrowsable)
                            break;
                    }

                    if (attr is DisplayAttribute)
                    {
                        var da = ((DisplayAttribute)attr);
                        displayName = da.GetName();
                        order = da.GetOrder() ?? 0;
                    }
                }
                if (!isBrowsable)
                    continue;

                // Null values, empty strings and NaN doubles produce no row, so these properties
                // never show as blank lines.
                var value = property.GetValue(obj);
                if (value == null)
                    continue;

                if (value is string && (string)value == "")
                    continue;

                if (value is double && double.IsNaN((double)value))
                    continue;

                var valStr = value != null ? value.ToString() : "";

                // Enum values are formatted through ConverterHelper.GetEnumDisplayValue instead of
                // ToString.
                if (property.PropertyType.IsEnum)
                    valStr = ConverterHelper.GetEnumDisplayValue(value);

                if (property.PropertyType == typeof(bool) || property.PropertyType == typeof(bool?))
                    valStr = boolValConv.Convert(value, typeof(string), null, null) as string;

                // Only a single-argument generic property whose argument is Role and whose value
                // is an IList qualifies. Roles are joined with ", ", so roles A and B become "A,
                // B", and an empty list gives an empty string.
                if (property.PropertyType.IsGenericType
                    && value is System.Collections.IList
                    && property.PropertyType.GenericTypeArguments.Length == 1
                    && property.PropertyType.GenericTypeArguments[0] == typeof(Role))
                {
                    IList<Role> roles = (IList<Role>)value;
                    var idsNames = roles.Select((Role v) => EnumRoleToStringConverter.GetName(v));
                    valStr = idsNames.Any() ? idsNames.Aggregate((current, next) => current + ", " + next) : "";

                }

                // For linked items mapped to a project share, the path is converted with
                // GetProjectSharePath before it is displayed and before the hyperlink test below.
                if (property.Name == "LinkedPath")
                {
                    var linkedItm = obj as ILinkedItem;
                    if (linkedItm != null && linkedItm.IsProjectShareMapped)
                    {
                        valStr = valStr.GetProjectSharePath(); 
                    }
                }

                // Values that start with pw:\\ or with the localized share prefix are flagged as
                // hyperlinks, which enables the Ctrl cursor and click handling.
                var n = new NameValue { Name = displayName, Value = valStr, IsHyperlink = valStr.StartsWith("pw:\\") || valStr.StartsWith(LocalizedStrings.ProjectWiseShare), Order = order };
                if (n.Name == LocalizedStrings.PropertyPanel_GetObjectVm_Name)
                {
                    safeName = n;
                }
                else
                {
                    ret.Add(n);
                }
            }

            // Sorting happens before the Name row is inserted, so that row stays at index 0.
            ret = ret.OrderBy(itm => itm, NameValue.Comparer).ToList(); 

            if (safeName != null)
            {
                ret.Insert(0, safeName);
            }

            return ret;
        }

        private void TextBox_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // The modifiers must be exactly Control; Ctrl+Shift or a plain click does nothing.
            if (Keyboard.Modifiers != ModifierKeys.Control)
            {
                return;
            }

            if (!(sender is TextBox textBox))
            {
                return;//not textbox   
            }
            try
            {
                // This test reads the text itself and uses the shorter pw: prefix, instead of the
                // row's IsHyperlink flag.
                if (textBox.Text.StartsWith("pw:") || textBox.Text.StartsWith(LocalizedStrings.ProjectWiseShare))
                {
                    // An exception thrown by a subscriber is caught below and logged with the
                    // text, so it does not propagate.
                    HyperLinkClicked?.Invoke(this, new HyperLinkEventArgs { text  = textBox.Text });
                }
            }
            catch
            {
                Ump.Provider.WriteError("Cannot open the location:" + (String.IsNullOrEmpty(textBox.Text) ? "" : textBox.Text));
            }
        }

        private void TextBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (!(sender is TextBox textBox))
            {
                return;//not textbox   
            }

            // The hand cursor appears only when the pointer is over this text box, the row is a
            // hyperlink and Ctrl is down.
            if (!textBox.IsMouseOver)
            {
                return;//no overy over this instance   
            }

            if (!(textBox.DataContext is NameValue nv))
            {
                return;//data context is not set or not the proper type  
            }

            if (!nv.IsHyperlink)
            {
                return;//not a hyperlink 
            }

            if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))
            {
                // The cursor is set on the whole panel rather than on the text box, so the release
                // handlers reset it on the panel too.
                this.Cursor = Cursors.Hand;
            }
        }

        private void TextBox_PreviewKeyUp(object sender, KeyEventArgs e)
        {
            if (!(sender is TextBox textBox))
            {
                return;             
            }

            if (!(textBox.DataContext is NameValue nv))
            {
                return;  
            }

            if (!nv.IsHyperlink)
            {
                return; 
            }

            // Releasing any key over a hyperlink row resets the cursor, not only releasing Ctrl.
            this.Cursor = null;
        }

        private void TextBox_MouseEnter(object sender, MouseEventArgs e)
        {
            if (!(sender is TextBox textBox))
            {
                return;             
            }

            if (!(textBox.DataContext is NameValue nv))
            {
                return;            
            }

            if (!nv.IsHyperlink)
            {
                return;      
            }

            // Handles entering a hyperlink row with Ctrl already held, where no key event fires.
            if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))
            {
                this.Cursor = Cursors.Hand;
            }
        }

        private void TextBox_MouseLeave(object sender, MouseEventArgs e)
        {
            if (!(sender is TextBox textBox))
            {
                return;             
            }

            if (!(textBox.DataContext is NameValue nv))
            {
                return;           
            }

            if (!nv.IsHyperlink)
            {
                return;            
            }

            // Null restores the panel's inherited cursor.
            this.Cursor = null;
        }
    }
}
