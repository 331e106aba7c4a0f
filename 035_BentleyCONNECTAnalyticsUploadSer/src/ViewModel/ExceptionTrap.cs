/*
 * Runs an action and passes any exception to onError; if onError itself throws, the recursive call
 * with an empty handler swallows that exception.
 */
using System;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
    {
    class ExceptionTrap
    {
        public static void Execute (Action<Exception> onError, Action action)
            {
            try
                {
                action();
                }
            catch (Exception ex)
                {
                // don't allow exceptions to be thrown from the handler
                Execute (e => { }, () => onError (ex));
                }
            }
        }
    }
