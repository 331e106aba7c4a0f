/*
 * An ICommand whose checks and runs pass through one static host observer when one is set.
 * CanExecute and Execute use the command's own Parameter when given null. The observer may
 * override CanExecute or refuse a run, and it is told after each run ends.
 */
using System;
using System.Windows.Input;

namespace IssuesPresentation.Utils
{
    /// <summary>
    /// Command of the issues presentation that the host observes (ICommandObserver): the host may refuse, prepare or
    /// follow each command
    /// </summary>
    public class ObservableCommand : ICommand
    {
        private readonly Predicate<object> _canExecute;
        private readonly Action<object> _execute;

        /// <summary>
        /// The host's observer of all commands
        /// </summary>
        public static ICommandObserver Observer;

        public ObservableCommand(Predicate<object> canExecute, Action<object> execute, object parameter = null, CommandIds cmdId = CommandIds.Undefined)
        {
            _canExecute = canExecute;
            _execute = execute;
            Parameter = parameter;
            CmdId = cmdId;
        }

        public object Parameter { get; private set; }

        public CommandIds CmdId { get; private set; }

        public event EventHandler CanExecuteChanged;

        public void RaiseCanExecuteChanged()
        {
            if (CanExecuteChanged != null) CanExecuteChanged(this, EventArgs.Empty);
        }

        public bool CanExecute(object parameter)
        {
            // A null argument, as from a binding without a CommandParameter, is replaced by
            // Parameter, so the observer and the delegates get the same value.
            if (parameter == null) parameter = Parameter;
            if (Observer != null)
            {
                bool? observed = Observer.CanExecute(this, parameter);
                // A non-null answer from the observer wins over the command's own predicate; null
                // defers to it, and a command without a predicate can always run.
                if (observed != null) return observed.Value;
            }
            return _canExecute == null || _canExecute(parameter);
        }

        public void Execute(object parameter)
        {
            if (parameter == null) parameter = Parameter;
            if (Observer != null && !Observer.WillStart(this, parameter)) return;
            // Ended follows only a run that returns normally; an exception from _execute skips it.
            _execute(parameter);
            if (Observer != null) Observer.Ended(this, parameter);
        }
    }
}
