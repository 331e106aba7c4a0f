/*
 * Holds one process-wide callback handler that native code reaches through a static property. The
 * static constructor runs once, before first use. It sets the resource culture to the user's UI
 * language and logs it, so the service provider must already be configured by then. The handler
 * stays null until RegisterCallbackHandler is called.
 */
using System;
using Bentley.Deliverables.Common.DependencyInjection;
using Bentley.Deliverables.Common.Lang;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace Bentley.Deliverables.WebUI.PWCallbacks
{
    public sealed class NativeCallbackHandler
    {
        private static ICallbackHandler s_callbackHandler = null;
        private static readonly object s_callbackHandlerLock = new Object();

        static NativeCallbackHandler()
        {
            // GetRequiredService throws if no logger is registered, which would make the type
            // unusable.
            var logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<ICallbackHandler>>();

            using (logger.BeginScope(nameof(NativeCallbackHandler)))
            {
                Properties.Resources.Culture = UserLanguage.UICulture;
                logger.LogInformation("EmbeddedBrowser culture set to {Culture}", Properties.Resources.Culture.Name);
            }
        }

        /// <summary>
        /// A private constructor means no instances exist; all access goes through the static
        /// members.
        /// </summary>
        private NativeCallbackHandler()
        {
        }

        public static ICallbackHandler CallbackHandler
        {
            get => s_callbackHandler;
            private set
            {
                lock (s_callbackHandlerLock)
                {
                    s_callbackHandler = value;
                }
            }
        }

        /// <summary>
        /// A later call replaces any handler registered earlier, and passing null clears it.
        /// </summary>
        public static void RegisterCallbackHandler(ICallbackHandler callbackHandler)
        {
            CallbackHandler = callbackHandler;
        }
    }
}
