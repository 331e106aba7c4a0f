/*
 * Replaces a ribbon item's command so that a CommandHandler can veto, override or follow it.
 * CanExecute asks the handler first and uses its answer unless it is null, then the wrapped
 * command, and then the shared default ribbon handler in CommandsHook. Execute lets the handler
 * cancel through WillStart, runs the wrapped command or invokes the framework handler by id, and
 * then calls Ended.
 */
using System;
using System.Windows.Input;
using UIFrameworkServices;

namespace ProjectPlugin.Utils
{
    internal class CommandOverload : ICommand
    {
        private readonly ICommand _origComamnd;
        private readonly CommandHandler _handler;

        private string Id { get; set; }

        public CommandOverload(string id, ICommand origComamnd, CommandHandler handler = null)
        {
            _origComamnd = origComamnd;
            _handler = handler;
            Id = id;
            if (_origComamnd != null)
            {
                // Relays the original command's CanExecuteChanged so that UI requeries still reach
                // this wrapper.
                _origComamnd.CanExecuteChanged += _origComamnd_CanExecuteChanged;
            }
        }

        private void _origComamnd_CanExecuteChanged(object sender, EventArgs e)
        {
            if (CanExecuteChanged != null)
            {
                CanExecuteChanged(sender, e);
            }
        }

        public event EventHandler CanExecuteChanged;

        public bool CanExecute(object parameter)
        {
            if (_handler != null)
            {
                var canExecute = _handler.CanExecute(parameter);
                if (canExecute != null)
                {
                    return (bool)canExecute;
                }
            }

            if (_origComamnd != null)
                return _origComamnd.CanExecute(parameter);
            return CommandsHook.OldHandler.CanExecute(parameter);
        }

        public void Execute(object parameter)
        {
            if (_handler != null)
            {
                var willExecute = _handler.WillStart(parameter);
                // Only an explicit false cancels; null or true lets the command run.
                if (false == willExecute) { return; }
            }
            if (_origComamnd != null)
                _origComamnd.Execute(parameter);
            else
            {
                // With no wrapped command, the framework runs its handler registered under this
                // id.
                CommandHandlerService.invokeCommandHandler(Id);
            }

            if (_handler != null)
            {
                _handler.Ended(parameter);
            }
        }

        /// <summary>
        /// Bypasses the handler entirely. Returns false when there is no wrapped command or it
        /// refuses to run.
        /// </summary>
        public bool ExecuteOriginal(object parameter)
        {
            if (_origComamnd != null && _origComamnd.CanExecute(parameter))
            {
                _origComamnd.Execute(parameter);
                return true;
            }
            return false;
        }
    }
}
