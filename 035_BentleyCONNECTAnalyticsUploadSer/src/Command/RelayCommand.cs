using System;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Input;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.Command
{
    /// <summary>
	/// A command whose sole purpose is to  
    /// relay its functionality to other 
	/// objects by invoking delegates. The 
	/// default return value for the CanExecute 
	/// method is 'true'.
	/// </summary>
    internal class RelayCommand<T> : ICommand
    {
        #region Fields
        readonly Action<T> m_execute;
        readonly Predicate<T> m_canExecute;
        #endregion // Fields

        #region Constructors
        /// <summary>
        /// Initializes a new instance of <see cref="RelayCommand{T}"/>.
        /// </summary>
        /// <param name="execute">The execution logic.</param>
        public RelayCommand(Action<T> execute)
            : this(execute, null)
        {
        }

        /// <summary>
        /// Initializes a new instance of <see cref="RelayCommand{T}"/>.
        /// </summary>
        /// <param name="execute">The execution logic.</param>
        /// <param name="canExecute">The execution status logic.</param>
        public RelayCommand(Action<T> execute, Predicate<T> canExecute)
        {
            if (execute == null)
            {
                throw new ArgumentNullException("execute");
            }
            m_execute = execute;
            m_canExecute = canExecute;
        }
        #endregion // Constructors

        #region ICommand Members

        [DebuggerStepThrough]
        public bool CanExecute(object parameter)
        {
            return m_canExecute == null ? true : m_canExecute((T)parameter);
        }

        /// <summary>
        /// Subscribe this event to have this command regularly
        /// enabled for the MAX time (e.g. during idle time) instead
        /// of only when generally invoking CommandManager.InvalidateRequerySuggested
        /// </summary>
        public event EventHandler CanExecuteChanged
        {
            add 
            { 
                if (m_canExecute != null) 
                {
                    CommandManager.RequerySuggested += value; 
                }
            }

            remove 
            { 
                if (m_canExecute != null) 
                {
                    CommandManager.RequerySuggested -= value; 
                }
            }

        }

        public void Execute(object parameter)
        {
            m_execute((T)parameter);
        }
       
        #endregion //ICommand Members
    }

    /// <summary>
    /// A command whose sole purpose is to  
    /// relay its functionality to other 
    /// objects by invoking delegates. The 
    /// default return value for the CanExecute 
    /// method is 'true'. This class does not 
    /// allow you to accept command parameters in the 
    /// Execute and CanExecute callback methods.
    /// </summary>
    internal class RelayCommand : ICommand
    {
        #region Fields

        readonly Action m_execute;
        readonly Func<bool> m_canExecute;

        #endregion // Fields

        #region Constructors

        /// <summary>
        /// Initializes a new instance of <see cref="RelayCommand"/>.
        /// </summary>
        /// <param name="execute">The execution logic.</param>
        public RelayCommand(Action execute)
            : this(execute, null)
        {
        }

        /// <summary>
        /// Initializes a new instance of <see cref="RelayCommand"/>.
        /// </summary>
        /// <param name="execute">The execution logic.</param>
        /// <param name="canExecute">The execution status logic.</param>
        public RelayCommand(Action execute, Func<bool> canExecute)
        {
            if (execute == null)
            {
                throw new ArgumentNullException("execute");
            }
            m_execute = execute;
            m_canExecute = canExecute;
        }

        #endregion

        #region ICommand Members

        [DebuggerStepThrough]
        public bool CanExecute(object parameter)
        {
            return m_canExecute == null ? true : m_canExecute();
        }

        /// <summary>
        /// Subscribe this event to have this command regularly
        /// enabled for the MAX time (e.g. during idle time) instead
        /// of only when generally invoking CommandManager.InvalidateRequerySuggested
        /// </summary>
        public event EventHandler CanExecuteChanged
        {
            add
            {
                if (m_canExecute != null)
                {
                    CommandManager.RequerySuggested += value;
                }
            }

            remove
            {
                if (m_canExecute != null)
                {
                    CommandManager.RequerySuggested -= value;
                }
            }
        }

        public void Execute(object parameter)
        {
            m_execute();
        }

        #endregion //ICommand Members
    }
}
