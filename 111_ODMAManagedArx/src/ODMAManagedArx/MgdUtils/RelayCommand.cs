/*
 * Wraps an execute delegate and an optional can-execute predicate as a WPF ICommand, passing the
 * command parameter straight to both.
 */
using System;
using System.Windows.Input;

namespace ODMAManagedArx.MgdUtils
{
    /// <summary>
    /// A command that runs a delegate, when the optional predicate allows
    /// </summary>
    public class RelayCommand : ICommand
    {
        private readonly Action<object> _execute;
        private readonly Predicate<object> _canExecute;

        public RelayCommand(Action<object> execute, Predicate<object> canExecute)
        {
            _execute = execute;
            _canExecute = canExecute;
        }

        /// <summary>
        /// Re-evaluation is driven by WPF's CommandManager requery, so handlers are attached there
        /// and this class never raises the event itself.
        /// </summary>
        public event EventHandler CanExecuteChanged
        {
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }

        public bool CanExecute(object parameter)
        {
            // A null predicate means the command is always enabled.
            return _canExecute == null || _canExecute(parameter);
        }

        public void Execute(object parameter)
        {
            _execute(parameter);
        }
    }
}
