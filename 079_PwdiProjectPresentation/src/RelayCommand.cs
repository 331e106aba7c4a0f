using System;
using System.Windows.Input;

namespace PwdiProjectPresentation
{
	/// <summary>
	/// Simple class to execute commands
	/// </summary>
	public class RelayCommand : ICommand
	{
		/// <summary>
		/// Determine if command can execute
		/// </summary>
		private readonly Predicate<object> _canExecute;

		/// <summary>
		/// Action that shall be executed
		/// </summary>
		private readonly Action<object> _execute;

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="canExecute">Determine if command can execute</param>
		/// <param name="execute">Action that shall be executed</param>
		public RelayCommand(Predicate<object> canExecute, Action<object> execute)
		{
			this._canExecute = canExecute;
			this._execute = execute;
		}

		/// <summary>
		/// Execute command
		/// </summary>
		/// <param name="parameter">The object parameter</param>
		public virtual void Execute(object parameter)
		{
			this._execute.Invoke(parameter);
		}

		
		/// <summary>
		/// Determines if the command can execute
		/// </summary>
		/// <param name="parameter">The object parameter</param>
		public virtual bool CanExecute(object parameter)
		{
			return this._canExecute.Invoke(parameter);
		}

		// using CommandManager.RequerySuggested fails to update toolbar buttons and menu entries
		public event EventHandler CanExecuteChanged;

		/// <summary>
		/// Explicitly raise the CanExecuteChanged
		/// </summary>
		public void RaiseCanExecuteChanged()
		{
			CanExecuteChanged?.Invoke(this, new EventArgs());
		}
	}
}
