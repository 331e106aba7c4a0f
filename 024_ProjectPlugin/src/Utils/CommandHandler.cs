/*
 * Base for command hooks. A null answer from CanExecute or WillStart means the wrapped command
 * decides; Ended and Dispose do nothing here.
 */
namespace ProjectPlugin.Utils
{
    internal class CommandHandler : System.IDisposable
    {
        public Application Application { get; internal set; }

        public virtual bool? CanExecute(object parameter)
        {
            return null;
        }

        public virtual bool? WillStart(object parameter)
        {
            return null;
        }

        public virtual void Ended(object parameter)
        {
        }

        public virtual void Dispose()
        { }
    }
}
