/*
 * Holds the state of a Yes/No message box that reports a document already exists, with an optional
 * "do this for all conflicts" check box. The Yes and No commands set DialogResult, whose setter
 * raises change notification only when the value changes but always invokes CloseAction so the
 * view can close itself. All visible texts come from LocalizedStrings and are fixed at
 * construction.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;

namespace ODMAManagedArx.MgdUtils
{
    public class DocAlreadyExistsMsgBoxModel
    {
        public DocAlreadyExistsMsgBoxModel()
        {
        }
    }

    public class DocAlreadyExistsMsgBoxViewModel : INotifyPropertyChanged
    {
        #region fields
        DocAlreadyExistsMsgBoxModel _model;
        bool _dialogResult;
        bool _isCheckBoxChecked;
        #endregion

        #region interface properties
        public bool DialogResult
        {
            get { return _dialogResult; }
            // CloseAction runs even when the value is unchanged, so No closes the box although
            // DialogResult is already false.
            set {
                if (_dialogResult != value)
                {
                    _dialogResult = value;
                    OnPropertyChanged(nameof(DialogResult));
                }

                // With no CloseAction set, the setter only stores the result.
                CloseAction?.Invoke();
            }
        }

        public System.Action CloseAction { get; set; }
        public ImageSource IconSource { get; private set; }
        public string MsgBoxText { get; set; }
        public string CheckBoxText { get; private set; }
        public Visibility CheckBoxVisibility { get; private set; }
        public bool IsCheckBoxChecked {
            get { return _isCheckBoxChecked; }
            set {
                if (_isCheckBoxChecked != value)
                {
                    _isCheckBoxChecked = value;
                    OnPropertyChanged(nameof(IsCheckBoxChecked));
                }
                }
        }
        public string YesButtonText { get; private set; }
        public string NoButtonText { get; private set; }
        public ICommand ButtonYesCommand { get; private set; }
        public ICommand ButtonNoCommand { get; private set; }
        #endregion

        public DocAlreadyExistsMsgBoxViewModel(bool showCheckBox, string fileName)
        {
            _model = new DocAlreadyExistsMsgBoxModel();

            // Converts the system question icon into a WPF image source for binding.
            IconSource = Imaging.CreateBitmapSourceFromHIcon(System.Drawing.SystemIcons.Question.Handle, System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());
            // The file name is inserted into the localized format string.
            MsgBoxText = string.Format(LocalizedStrings.DocAlreadyExists, fileName);
            CheckBoxText = LocalizedStrings.DoThisForAllPossibleConflicts;
            // Hidden rather than Collapsed keeps the check box's space in the layout.
            CheckBoxVisibility = showCheckBox ? Visibility.Visible : Visibility.Hidden;
            YesButtonText = LocalizedStrings.Yes;
            NoButtonText = LocalizedStrings.No;

            ButtonYesCommand = new RelayCommand(ExecuteBtnYesClick, null);
            ButtonNoCommand = new RelayCommand(ExecuteBtnNoClick, null);
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        void ExecuteBtnYesClick(object obj)
        {
            DialogResult = true;
        }
        void ExecuteBtnNoClick(object obj)
        {
            DialogResult = false;
        }
    }
}
