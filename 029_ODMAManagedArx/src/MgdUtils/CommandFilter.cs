/*
 * Wraps an existing ICommand. Execute asks WillStart, runs the wrapped command only when it
 * returns true, and then always calls Ended, so subclasses can act afterwards even when the
 * original was skipped. CanExecute and CanExecuteChanged pass through to the wrapped command,
 * keeping the original sender.
 */
using System;
using System.Windows.Input;

namespace ODMAManagedArx.MgdUtils
{
    public abstract class CommandFilter : ICommand
    {
        private ICommand _originalCommand;
       
        protected abstract bool WillStart(Object parameter);
        protected abstract void Ended(Object parameter);
        
        public CommandFilter(ICommand originalCommand)
        {
            _originalCommand = originalCommand;
            // A null command throws here, since the event subscription dereferences it.
            _originalCommand.CanExecuteChanged += new EventHandler(originalCommand_CanExecuteChanged);
        }

        private void originalCommand_CanExecuteChanged(object sender, EventArgs e)
        {
            if (CanExecuteChanged != null)
            {
                CanExecuteChanged(sender, e);
            }
        }

        #region ICommand Members

        public event EventHandler CanExecuteChanged;

        public virtual Boolean CanExecute(Object parameter)
        {
            return _originalCommand.CanExecute(parameter);
        }

        public void Execute(Object parameter)
        {
            if (WillStart(parameter))
            {
                _originalCommand.Execute(parameter);
            }
            Ended(parameter);
        }

        #endregion // ICommand Members
    }
}
