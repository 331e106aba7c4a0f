/*
 * MvModel holds what a message dialog shows: caption, texts, an optional list, check box, icon and
 * buttons, plus flags and image URIs derived from these for the window's bindings.
 * MessageWindow.Show builds the dialog, picks its owner and position, and sets the model as its
 * DataContext. It then shows the dialog modally under an arrow cursor. Each button handler stores
 * its result and closes the window. Show turns that result into a MessageBoxResult, falls back to
 * No or Cancel when the window closes without a button, and returns Cancel if anything throws.
 */
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Interop;

namespace ProjectPlugin.Utils
{
    public class MvModel
    {
        public string Caption { get; set; }                                 // Common
        public string UpperText { get; set; }                               // UpText
        public List<string> MonikerList { get; set; }                       // MonikerList
        public string LowerText { get; set; }                               // DownText

        public bool CheckBoxValue { get; set; }                             // CheckBox
        public string CheckBoxText { get; set; }                            // CheckBox

        /// <summary>
        /// Button captions start from the localized defaults in the fields below and can be
        /// overridden per message.
        /// </summary>
        public string BtnOkText
        {
            get { return _BtnOkText; }
            set { _BtnOkText = value; }
        }           // OK

        public string BtnCancelText
        {
            get { return _BtnCancelText; }
            set { _BtnCancelText = value; }
        }       // Cancel

        public string BtnYesText
        {
            get { return _BtnYesText; }
            set { _BtnYesText = value; }
        }           // Yes

        public string BtnNoText
        {
            get { return _BtnNoText; }
            set { _BtnNoText = value; }
        }            // No

        private string _BtnOkText = LocalizedStrings.Ok_Content;               // OK
        private string _BtnCancelText = LocalizedStrings.Cancel;             // Cancel
        private string _BtnYesText = LocalizedStrings.yesBtn_Content;               // Yes
        private string _BtnNoText = LocalizedStrings.noBtn_Content;                // No

        public MessageBoxImage Image { get; set; }                          // Icon
        public MessageBoxButton Buttons { get; set; }                       // Buttons

        public Window Owner { get; set; }

        private string _thisAssembly;

        public MvModel()
        {
        }

        /// <summary>
        /// The file name of the executing assembly, without its extension, is computed on first
        /// access and cached. The image URIs below use it.
        /// </summary>
        public string ThisAsembly
        {
            get
            {
                if (_thisAssembly == null)
                {
                    string thisAssemblyLongName = System.Reflection.Assembly.GetExecutingAssembly().Location;
                    _thisAssembly = System.IO.Path.GetFileNameWithoutExtension(thisAssemblyLongName);
                }
                return _thisAssembly;
            }
        }

        public bool IsError
        {
            get { return Image == MessageBoxImage.Error; }
        }

        public bool IsInfo
        {
            get { return Image == MessageBoxImage.Information; }
        }

        public bool IsWarning
        {
            get { return Image == MessageBoxImage.Warning; }
        }

        public bool IsQuestion
        {
            get { return Image == MessageBoxImage.Question; }
        }

        /// <summary>
        /// OK appears for OK and OKCancel. Yes and No appear for YesNo and YesNoCancel. Cancel
        /// appears for OKCancel and YesNoCancel.
        /// </summary>
        public bool HaveOK
        {
            get { return Buttons == MessageBoxButton.OK || Buttons == MessageBoxButton.OKCancel; }
        }

        public bool HaveNo
        {
            get { return Buttons == MessageBoxButton.YesNo || Buttons == MessageBoxButton.YesNoCancel; }
        }

        public bool HaveYes
        {
            get { return Buttons == MessageBoxButton.YesNo || Buttons == MessageBoxButton.YesNoCancel; }
        }

        public bool HaveCancel
        {
            get { return Buttons == MessageBoxButton.YesNoCancel || Buttons == MessageBoxButton.OKCancel; }
        }

        public bool HaveUpperText
        {
            get { return !String.IsNullOrEmpty(UpperText); }
        }

        /// <summary>
        /// This is also true when only a non-empty moniker list is given and LowerText is empty.
        /// </summary>
        public bool HaveLowerText
        {
            get { return !String.IsNullOrEmpty(LowerText) || HaveMonikerList == true; }
        }

        public bool HaveMonikerList
        {
            get { return MonikerList != null && MonikerList.Count > 0; }
        }

        public bool HaveCheckBox
        {
            get { return !String.IsNullOrEmpty(CheckBoxText); }
        }

        public string ProjectImage
        {
            get { return "pack://application:,,,/" + ThisAsembly + ";component/Images/project_16.png"; }
        }
        public string ErrorImage
        {
            get { return "pack://application:,,,/" + ThisAsembly + ";component/Images/Messagebox/error_32.png"; }
        }
        public string InfoImage
        {
            get { return "pack://application:,,,/" + ThisAsembly + ";component/Images/Messagebox/info_32.png"; }
        }
        public string WarningImage
        {
            get { return "pack://application:,,,/" + ThisAsembly + ";component/Images/Messagebox/warning_32.png"; }
        }
        public string QuestionImage
        {
            get { return "pack://application:,,,/" + ThisAsembly + ";component/Images/Messagebox/question_32.png"; }
        }
    }

    /// <summary>
    /// Interaction logic for MessageWindow.xaml
    /// </summary>
    public partial class MessageWindow : Window
    {
        public MessageWindow()
        {
            InitializeComponent();
            // Once loaded, focus moves forward to the first focusable element, so the keyboard
            // works without a click.
            Loaded += (sender, e) =>
            {
                InvalidateVisual();
                MoveFocus(new System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.Next));
            };
            PreviewKeyDown += (sender, e) =>
            {
                // Escape closes the window without setting a result, so Show treats it like
                // closing with no button.
                if (e.Key == System.Windows.Input.Key.Escape)
                {
                    e.Handled = true;
                    Close();
                }
            };
            this.SourceInitialized += new EventHandler((x, y) =>
            {
                // The minimize and maximize buttons are hidden once the native window handle
                // exists, which is when SourceInitialized fires.
                this.HideMinimizeAndMaximizeButtons();
            });
        }

        public static MessageBoxResult Show(MvModel model)
        {
            try
            {
                MessageWindow msgwn = new MessageWindow();
                // With an explicit owner, the startup location keeps its default.
                if (model.Owner != null)
                {
                    msgwn.Owner = model.Owner;
                }
                else
                {
                    // Otherwise the native owner is set to Application.MainWindow. The dialog is
                    // centered on the screen if that window is maximized and centered on it if
                    // not.
                    if (WindowOptions.IsWindowMaximized(new WindowInteropHelper(msgwn) { Owner = Application.MainWindow }.Owner))
                    {
                        msgwn.WindowStartupLocation = WindowStartupLocation.CenterScreen;
                    }
                    else
                    {
                        msgwn.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                    }
                }
                msgwn.DataContext = model;
                bool? showdlg;
                // The cursor is set to the arrow only while the modal dialog is open.
                using (new ChangeCursor(System.Windows.Input.Cursors.Arrow))
                {
                    showdlg = msgwn.ShowDialog();
                }
                // A window closed without a button keeps MessageBoxResult at None. YesNo dialogs
                // then return No and all others Cancel, so an OK-only dialog closed with Escape
                // returns Cancel.
                if (showdlg == null || msgwn.MessageBoxResult == MessageBoxResult.None)
                {
                    if (model.Buttons == MessageBoxButton.YesNo)
                    {
                        return MessageBoxResult.No;
                    }
                    else
                    {
                        return MessageBoxResult.Cancel;
                    }
                }
                else
                {
                    return msgwn.MessageBoxResult;
                }
            }
            catch
            {
                // Any exception while creating or showing the dialog is reported to the caller as
                // Cancel.
                return MessageBoxResult.Cancel;
            }
        }

        /// <summary>
        /// This property stays None until one of the button handlers sets it.
        /// </summary>
        private MessageBoxResult MessageBoxResult
        {
            get;
            set;
        }

        private void okBtn_Click(object sender, RoutedEventArgs e)
        {
            // The result is stored before DialogResult. Setting DialogResult throws if the window
            // was not shown as a dialog; that exception is ignored and Close still runs.
            this.MessageBoxResult = MessageBoxResult.OK;
            try
            {
                this.DialogResult = true;
            }
            catch
            {
            }
            this.Close();
        }

        private void yesBtn_Click(object sender, RoutedEventArgs e)
        {
            this.MessageBoxResult = MessageBoxResult.Yes;
            try
            {
                this.DialogResult = true;
            }
            catch
            {
            }
            this.Close();
        }

        private void noBtn_Click(object sender, RoutedEventArgs e)
        {
            // No and Cancel set DialogResult to false, while OK and Yes set it to true. Show reads
            // the stored result either way.
            this.MessageBoxResult = MessageBoxResult.No;
            try
            {
                this.DialogResult = false;
            }
            catch
            {
            }
            this.Close();
        }

        private void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            this.MessageBoxResult = MessageBoxResult.Cancel;
            try
            {
                this.DialogResult = false;
            }
            catch
            {
            }
            this.Close();
        }
    }
}
