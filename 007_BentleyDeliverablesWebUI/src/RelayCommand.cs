/*
 * Wraps a parameterless action, and an optional condition, as a WPF command.
 */
using System;
using System.Windows.Input;

namespace Bentley.Deliverables.WebUI
{
    internal class RelayCommand : ICommand
	{
        private Action m_execute;
		private Func<bool> m_canExecute;

		public event EventHandler CanExecuteChanged
		{
			// Hooking into RequerySuggested lets WPF re-evaluate CanExecute whenever it re-queries
			// commands.
			add { CommandManager.RequerySuggested += value; }
			remove { CommandManager.RequerySuggested -= value; }
		}

        public RelayCommand(Action execute, Func<bool> canExecute)
		{
			m_execute = execute;
			m_canExecute = canExecute;
		}

        public RelayCommand(Action methodToExecute) : this(methodToExecute, null)
		{
        }

        public bool CanExecute(object parameter)
		{
			// With no condition the command can always run. The parameter is ignored here and in
			// Execute.
			return m_canExecute == null || m_canExecute();
        }

		public void Execute(object parameter)
		{
            m_execute();
        }
	}
}
