/*
 * ICommand that runs a supplied delegate and reports a settable enabled flag as its CanExecute
 * result, ignoring the parameter. Changing the flag raises CanExecuteChanged, so bound controls
 * query the command again and update their enabled state.
 */
using System;
using System.Windows.Input;

namespace ConnectIntegration.Ui.Utils
    {
    internal class SimpleCommand : ICommand
        {
        private Action<object> m_action;
        private bool m_enabled;

        // Constructor
        public SimpleCommand(Action<object> action, bool enabled)
            {
            if (null == action)
                {
                Logging.LogError(Logging.GetMyNameSpace(this, ".ctor"), "Invalid parameter 'action' passed to function.");
                throw new ArgumentNullException("action");
                }

            m_action = action;
            m_enabled = enabled;
            }

        public void Execute(object parameter)
            {
            // The enabled flag is not consulted here; disabling depends on callers such as WPF
            // checking CanExecute first.
            m_action(parameter);
            }

        // Enabled state of the command; raises CanExecuteChanged when it changes
        public bool CanExecute
            {
            get
                {
                return m_enabled;
                }
            set
                {
                // Assigning the current value raises nothing, so no needless requery happens.
                if (value == m_enabled)
                    return;

                m_enabled = value;
                CanExecuteChanged.Raise(this, EventArgs.Empty);
                }
            }

        bool ICommand.CanExecute(object parameter)
            {
            return CanExecute;
            }

        public event EventHandler CanExecuteChanged;
        }
    }
