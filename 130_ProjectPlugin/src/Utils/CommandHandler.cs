using System;

namespace ProjectPlugin.Utils
{
    /// <summary>
    /// Provides hooks around the execution of host commands
    /// Default implementation does nothing
    /// </summary>
    public class CommandHandler : IDisposable
    {
        private Application _application;

        public Application Application
        {
            get => _application;
            internal set => _application = value;
        }

        public virtual bool? CanExecute(object parameter) { return null; }

        /// <summary>
        /// Invoked just before executing command
        /// </summary>
        /// <param name="parameter"></param>
        public virtual bool? WillStart(object parameter) { return null; }

        /// <summary>
        /// Invoked after command Executed
        /// </summary>
        public virtual void Ended(object parameter) { }

        public virtual void Dispose()
        {
            // nothing to do ...
        }
    }
}
