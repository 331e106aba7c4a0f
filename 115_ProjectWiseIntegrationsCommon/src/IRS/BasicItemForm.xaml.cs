/*
 * A modal WPF dialog asks for a name and, optionally, a description, and its label and button
 * texts can be replaced by the caller. A caller may pass a native window handle to own the dialog,
 * set ShowDescription and the text properties, and optionally supply ValidateName before showing
 * it. OK closes with DialogResult true only when no validator is set or the validator accepts the
 * name. The name box drives the OK button, which stays disabled while the name is empty, and the
 * first text change selects all of the text.
 */
using ProjectWise.Integrations.Common.Utils;
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Controls;

namespace ProjectWise.Integrations.Common.IRS
{
    /// <summary>
    /// Interaction logic for BasicItemForm.xaml
    /// </summary>
    public partial class BasicItemForm : Window
    {
        /// <summary>
        /// Callback that decides whether the typed name is acceptable; returning false keeps the
        /// dialog open, and this class gives no other feedback.
        /// </summary>
        public delegate bool ValidateNameDelegate(string name);
        public ValidateNameDelegate ValidateName { get; set; }

        public BasicItemForm() : this(IntPtr.Zero) { }
        
        /// <summary>
        /// Owner is set through WindowInteropHelper so that a Win32 window, not only a WPF one, can
        /// own the dialog; IntPtr.Zero leaves the dialog unowned.
        /// </summary>
        public BasicItemForm(IntPtr ownerHWnd)
        {
            if (IntPtr.Zero != ownerHWnd)
            {
                var interopHelper = new WindowInteropHelper(this);
                interopHelper.Owner = ownerHWnd;
            }

            InitializeComponent();

            // Once the window has loaded, focus moves to the first focusable element in tab order
            // rather than staying on the window itself.
            Loaded += (sender, e) =>
            {
                MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            };

            // SourceInitialized is the earliest point at which the window has a native handle, so
            // the title bar buttons are changed here rather than in the constructor.
            SourceInitialized += (x, y) =>
            {
                this.HideMinimizeAndMaximizeButtons();
            };
        }

        /// <summary>
        /// The getter reads only the text box visibility, so it reflects the last value set through
        /// this property.
        /// </summary>
        public bool ShowDescription
        {
            get => tbDescription.Visibility == Visibility.Visible;
            set
            {
                lblDescription.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
                tbDescription.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        public string lblNameText { 
            get => lblName.Text; 
            set { lblName.Text = value; } 
        }
        
        public string lblDescriptionText { 
            get => lblDescription.Text; 
            set { lblDescription.Text = value; } 
        }

        /// <summary>
        /// Returns null when the button content has been set to something other than a string.
        /// </summary>
        public string btnOkText { 
            get => btnOk.Content as string; 
            set { btnOk.Content = value; } 
        }

        public string btnCancelText { 
            get => btnCancel.Content as string; 
            set { btnCancel.Content = value; } 
        }        

        /// <summary>
        /// With no validator set, any name is accepted; an empty name cannot reach this point
        /// because the button is disabled. Setting DialogResult to true makes ShowDialog return
        /// true.
        /// </summary>
        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            if (ValidateName != null && !ValidateName(tbName.Text))
            {
                return;
            }
            DialogResult = true;
            Close();
        }

        /// <summary>
        /// DialogResult is left unset, so ShowDialog returns false.
        /// </summary>
        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Records whether the one-time select-all on the first name change has already happened.
        /// </summary>
        private bool _textSetupMade = false;
        private void tbName_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (!_textSetupMade)
            {
                _textSetupMade = true;
                tbName.SelectAll();
            }
            btnOk.IsEnabled = !String.IsNullOrEmpty(tbName.Text);
        }
    }
}
