/*
 * Dialog view model for picking one alignment from AvailableAlignments. OK is enabled only once an
 * alignment is selected and closes the Parent window with DialogResult true, while Cancel closes
 * it with false. Parent must be assigned before either command runs.
 */
using CivilDataShortcut;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace Bentley.DSProjectEditor
{
    public class SelectParentAlignmentViewModel
    {
        private DataShortcut _selectedAlignement;

        public SelectParentAlignmentViewModel()
        {
            OkCmd = new RelayCommand(OkCmdCanExecute, OkCmdExecute);
            CancelCmd = new RelayCommand(CancelCmdCanExecute, CancelCmdExecute);
        }

        internal Window Parent { get; set; }
        public List<DataShortcut> AvailableAlignments { get; set; }
        public DataShortcut SelectedAlignement
        {
            get { return _selectedAlignement; }
            // Raising CanExecuteChanged here lets the OK button re-query OkCmdCanExecute as soon
            // as the selection changes. The setter raises no PropertyChanged.
            set { _selectedAlignement = value; OkCmd.RaiseCanExecuteChanged(); }
        }

        public RelayCommand OkCmd { get; set; }
        public RelayCommand CancelCmd { get; set; }

        public void OkCmdExecute(object parameter)
        {
            Parent.DialogResult = true;
            Parent.Close();
        }
        public bool OkCmdCanExecute(object parameter)
        {
            return SelectedAlignement != null;
        }

        public void CancelCmdExecute(object parameter)
        {
            Parent.DialogResult = false;
            Parent.Close();
        }
        public bool CancelCmdCanExecute(object parameter)
        {
            return true;
        }
    }
}
