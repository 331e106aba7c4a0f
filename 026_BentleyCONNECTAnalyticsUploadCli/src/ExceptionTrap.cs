/*
 * Runs an action and passes any exception to a callback, swallowing whatever the callback itself
 * throws, so Execute never rethrows.
 */
namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System;

    internal class ExceptionTrap
    {
        public static void Execute(Action<Exception> onError, Action action)
        {
            try
            {
                action();
            }
            catch (Exception e)
            {
                Execute(
                    ignored => { },
                    () => onError(e));
            }
        }
    }
}
