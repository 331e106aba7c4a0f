/*
 * Extension methods that call an event delegate only when it has subscribers, so callers can write
 * Event.Raise(sender, args) without a null check.
 */
using System;

namespace ConnectIntegration.Ui.Utils
    {
    internal static class EventHandlerRaiser
        {
        public static void Raise(this EventHandler eventHandlers, object sender, EventArgs eventArgs)
            {
            // The null test and the call use the same delegate value, so removing handlers in
            // between cannot null it.
            EventHandler eventHandler = eventHandlers;
            if (null != eventHandler)
                eventHandler(sender, eventArgs);
            }

        public static void Raise<TEventArgs>(this EventHandler<TEventArgs> eventHandlers, object sender, TEventArgs eventArgs)
            {
            EventHandler<TEventArgs> eventHandler = eventHandlers;
            if (null != eventHandler)
                eventHandler(sender, eventArgs);
            }
        }
    }
