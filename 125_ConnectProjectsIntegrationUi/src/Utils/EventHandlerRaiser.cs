/*
 * Extension methods that call an event's handlers only when at least one handler is attached, so
 * callers can raise events without a null check.
 */
using System;

namespace ConnectProjectsIntegration.Ui.Utils
{
    internal static class EventHandlerRaiser
    {
        public static void Raise(this EventHandler eventHandlers, object sender, EventArgs eventArgs)
        {
            EventHandler handler = eventHandlers;

            // A null delegate means no subscribers, which makes the call a no-op.
            if (null != handler)
            {
                handler(sender, eventArgs);
            }
        }

        public static void Raise<TEventArgs>(this EventHandler<TEventArgs> eventHandlers, object sender, TEventArgs eventArgs)
        {
            EventHandler<TEventArgs> handler = eventHandlers;

            if (null != handler)
            {
                handler(sender, eventArgs);
            }
        }
    }
}
