/*
 * ICommand that runs a fixed action and reports an enabled flag, which its owner switches through
 * the CanExecute property. The property raises CanExecuteChanged so bound controls update.
 */
using System;
using System.Windows.Input;

namespace Bentley.ProjectWise.Utils
{
    /// <summary>
    /// Implements <see cref="ICommand"/>.
    /// </summary>
    public sealed class SimpleCommand : ICommand
    {
        // +===============+===============+===============+===============+===============+=======
        #region ICommand

        /// <summary>
        /// An <see cref="EventHandler"/> raised when <see cref="CanExecute"/> changes. <see cref="ICommand"/> infrastructure responsibility.
        /// </summary>
        public event EventHandler CanExecuteChanged;
        /// <summary>
        /// The parameter is ignored, so the query returns the same flag for every argument.
        /// </summary>
        bool ICommand.CanExecute(object parameter)
        {
            return CanExecute;
        }
        #endregion // ICommand
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Construction

        /// <summary>
        /// Construction.
        /// </summary>
        public SimpleCommand(Action<object> action, bool enabled)
        {
            // The action is required because Execute calls it without checking it.
            if (action == null)
                throw new ArgumentNullException(@"action");

            m_action = action;
            m_enabled = enabled;
        }
        #endregion
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Properties

        /// <summary>
        /// Get/sets whether or not the command can be executed.
        /// </summary>
        public bool CanExecute
        {
            get { return m_enabled; }
            set
            {
                // Setting the current value again raises nothing, so bound controls are only
                // queried again on real changes.
                if (value == m_enabled)
                    return;

                m_enabled = value;
                // Copying the handler to a local keeps the null check and the call on the same
                // handler list. Handlers run on the thread that sets the property.
                var canExecuteChanged = CanExecuteChanged;
                if (canExecuteChanged != null)
                    canExecuteChanged(this, EventArgs.Empty);
            }
        }
        #endregion // Properties
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Execution

        /// <summary>
        /// Execute the command.
        /// </summary>
        public void Execute(object parameter)
        {
            // Runs even while CanExecute is false. Only callers that check the flag first, such as
            // WPF command sources, respect it.
            m_action(parameter);
        }
        #endregion // Execution
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Data

        Action<object> m_action;
        bool m_enabled;
        #endregion // Data
        // +===============+===============+===============+===============+===============+=======
    }
}
