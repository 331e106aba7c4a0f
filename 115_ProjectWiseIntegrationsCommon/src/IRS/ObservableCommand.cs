/*
 * An ICommand is built from a can-execute predicate and an execute action, with an optional
 * default parameter and a command id. One static ICommandObserver, shared by every command, can
 * veto or override each call. CanExecute asks the observer first and uses the predicate only when
 * the observer returns null. Execute asks WillStart before running the action and calls Ended
 * afterwards. In both paths a null parameter is replaced by the stored Paramater.
 */
using System;
using System.Windows.Input;

namespace ProjectWise.Integrations.Common.IRS
{
    /// <summary>
    /// Undefined is 0 and the rest count up from 1 in declaration order, so CloseIssue is 10 and
    /// IssuesPrevPage is 15.
    /// </summary>
    public enum CommandIds : int
    {
        Undefined = 0,
        Reload,
        ReloadAttachments,
        CreateIssue,
        Edit,
        Delete,
        AddComment,
        AddAttachment,
        CaptureAttachment,
        LocateInApplication,
        CloseIssue,
        ReopenIssue,
        TransitIssueState,
        Save,
        IssuesNextPage,
        IssuesPrevPage
    }

    public interface ICommandObserver
    {
        bool? CanExecute(ObservableCommand command, object parameter);
        bool InitialiseParameter(ObservableCommand command, object parameter);
        bool WillStart(ObservableCommand command, object parameter);
        void Ended(ObservableCommand command, object parameter);
    }

    public class ObservableCommand : ICommand
    {
        private readonly Predicate<object> _canExecute;
        private readonly Action<object> _execute;
        public object Paramater;
        private CommandIds _cmdId;

        /// <summary>
        /// Static, so setting it affects every ObservableCommand at once; null means no observer
        /// takes part.
        /// </summary>
        public static ICommandObserver Observer = null;

        public ObservableCommand(Predicate<object> canExecute, Action<object> execute, object parameter = null, CommandIds cmdid = CommandIds.Undefined)
        {
            _canExecute = canExecute;
            _execute = execute;
            _cmdId = cmdid;
            Paramater = parameter;
        }

        public virtual void Execute(object parameter)
        {
            if (parameter == null)
            {
                parameter = Paramater;
            }
            if (Observer != null && !Observer.WillStart(this, parameter))
            {
                return;
            }
            // If the action throws, Ended is not reached.
            _execute(parameter);
            if (Observer != null)
            {
                Observer.Ended(this, parameter);
            }
        }

        public virtual bool CanExecute(object parameter)
        {
            if (parameter == null)
            {
                parameter = Paramater;
            }
            if (Observer != null)
            {
                // Example: the observer returns false, so the result is false even when the
                // predicate would return true; the observer returns null, so the predicate
                // decides.
                var observerResult = Observer.CanExecute(this, parameter);
                if (observerResult != null)
                {
                    return (bool)observerResult;
                }
            }
            return _canExecute(parameter);
        }

        public event EventHandler CanExecuteChanged;

        /// <summary>
        /// Commands do not requery on their own; call this after anything the predicate or observer
        /// depends on changes, so bound controls ask CanExecute again.
        /// </summary>
        public void RaiseCanExecuteChanged()
        {
            if (this.CanExecuteChanged != null)
            {
                this.CanExecuteChanged(this, new EventArgs());
            }
        }

        public CommandIds CmdId
        {
            get
            {
                return _cmdId;
            }
        }
    }

}
