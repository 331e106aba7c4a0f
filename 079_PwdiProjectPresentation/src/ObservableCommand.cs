using System;
using System.Windows.Input;

namespace PwdiProjectPresentation
{
	/// <summary>
	/// Command observing commands
	/// </summary>
	public class ObservableCommand : ICommand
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
        /// Passed parameter of command
        /// </summary>
        public object Paramater;

		/// <summary>
		/// Command id of command
		/// </summary>
		public CommandId CommandId { get; private set; }

		/// <summary>
		/// Command observer for all RelayCommands
		/// </summary>
		public static ICommandObserver Observer;

		/// <summary>
		/// Constructor of ObservableCommand
		/// </summary>
		/// <param name="canExecute">Determine if command can execute</param>
		/// <param name="execute">Action that shall be executed</param>
		/// <param name="parameter">Apply a parameter</param>
		/// <param name="cmdId">command identity</param>
		public ObservableCommand(Predicate<object> canExecute, Action<object> execute, object parameter = null, CommandId cmdId = CommandId.Unknown)
		{
			this._canExecute = canExecute;
			this._execute = execute;
			this.Paramater = parameter;
            this.CommandId = cmdId;
		}

		protected ObservableCommand(object parameter = null, CommandId cmdId = CommandId.Unknown) : this(null, null, parameter, cmdId) { }

		/// <summary>
		/// Execute command
		/// </summary>
		/// <param name="parameter">The object parameter</param>
		public virtual void Execute(object parameter)
		{
			if (Observer != null && !Observer.WillStart(this, parameter))
				return;

			this._execute.Invoke(parameter);
			Observer?.Ended(this, parameter);
		}

		/// <summary>
		/// Determines if the command can execute
		/// </summary>
		/// <param name="parameter">The object parameter</param>
		public virtual bool CanExecute(object parameter)
		{
			if (parameter == null) parameter = Paramater;    // fallback to registered paramater
			if (Observer != null)
			{
				var returnState = Observer.CanExecute(this, parameter);
				if (returnState != null) return returnState.Value;
            }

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
