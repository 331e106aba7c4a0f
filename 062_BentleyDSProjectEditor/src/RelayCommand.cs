/*
 * ICommand that forwards CanExecute and Execute to delegates given at construction.
 * CanExecuteChanged is raised only when RaiseCanExecuteChanged is called, so owners must call it
 * whenever the predicate's inputs change.
 */
using System;
using System.Windows.Input;

namespace Bentley.DSProjectEditor
{
    public class RelayCommand : ICommand
    {
        private Predicate<object> _canExecute;
        private Action<object> _execute;

        /// <summary>
        /// Neither delegate is checked for null here, and both are invoked directly.
        /// </summary>
        public RelayCommand(Predicate<object> canExecute, Action<object> execute)
        {
            _canExecute = canExecute;
            _execute = execute;
        }

        #region ICommand Members
        public void Execute(object parameter)
        {
            _execute(parameter);
        }

        public bool CanExecute(object parameter)
        {
            return _canExecute(parameter);
        }

        public event EventHandler CanExecuteChanged;

        public void RaiseCanExecuteChanged()
        {
            if (CanExecuteChanged != null)
                CanExecuteChanged(this, new EventArgs());
        }
        #endregion
    }
}
