/*
 * ICommand that runs a supplied action and exposes its enabled state as a settable CanExecute
 * property. Changing that property raises CanExecuteChanged, so bound controls query the command
 * again. The interface's CanExecute ignores its parameter and returns the same flag.
 */
using System;
using System.Windows.Input;

namespace ConnectProjectsIntegration.Ui.Utils
{
    internal class SimpleCommand : ICommand
    {
        private Action<object> m_action = null;
        private bool m_enabled;

        public SimpleCommand(Action<object> action, bool enabled = true)
        {
            if (null == action)
            {
                ConnectProjectsIntegration.Ui.Utils.Logging.LogError(ConnectProjectsIntegration.Ui.Utils.Logging.GetMyNameSpace(this, ".ctor"), "Invalid parameter 'action' passed to function.");
                throw new ArgumentNullException("action");
            }

            m_action = action;
            m_enabled = enabled;
        }

        public void Execute(object parameter)
        {
            // Execute does not check m_enabled; a direct call runs the action even while the
            // command is disabled.
            m_action(parameter);
        }

        public bool CanExecute
        {
            get
            {
                return m_enabled;
            }

            set
            {
                // Only a real change raises CanExecuteChanged, so setting the same value again
                // notifies no one.
                if (value == m_enabled)
                {
                    return;
                }

                m_enabled = value;

                ConnectProjectsIntegration.Ui.Utils.EventHandlerRaiser.Raise(CanExecuteChanged, this, EventArgs.Empty);
            }
        }

        bool ICommand.CanExecute(object parameter)
        {
            return CanExecute;
        }

        public event EventHandler CanExecuteChanged;
    }
}
