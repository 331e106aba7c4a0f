/*
 * Wraps a delegate as a WPF ICommand whose availability is a settable flag rather than a test on
 * the parameter; assigning a new value to CanExecute raises CanExecuteChanged so bound controls
 * query it again.
 */
using System;
using System.Windows.Input;

namespace Bentley.ProjectWise.Utils
{
    public sealed class SimpleCommand : ICommand
    {
        private Action<object> m_action;
        private bool           m_enabled;

        public SimpleCommand (Action<object> action, bool enabled)
        {
            if (null == action)
            {
                throw new ArgumentNullException("action");
            }

            m_action = action;
            m_enabled = enabled;
        }

        public void Execute(object parameter)
        {
            m_action(parameter);
        }

        public bool CanExecute
        {
            set
            {
                // Unchanged assignments return early, so bound controls are not told to query
                // again for nothing.
                if (value == m_enabled)
                    return;

                m_enabled = value;

                var eh = CanExecuteChanged;

                if (null != eh)
                    eh(this, EventArgs.Empty);
            }
            get
            {
                return m_enabled;
            }
        }

        bool ICommand.CanExecute(object parameter)
        {
            return CanExecute;
        }

        public event EventHandler CanExecuteChanged;
    }
}
