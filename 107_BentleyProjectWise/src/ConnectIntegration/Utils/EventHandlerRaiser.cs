/*
 * Extension methods that invoke an event delegate only when it has subscribers, for both the plain
 * and the generic EventHandler.
 */
using System;

namespace Bentley.ProjectWise.ConnectIntegration.Utils
{
    /*=====================================================================================**//**
    * This class offers extension methods for raising .NET event handlers.
    +===============+===============+===============+===============+===============+======*/
    internal static class EventHandlerRaiser
    {

        /*---------------------------------------------------------------------------------**//**
        * @bsimethod
        +---------------+---------------+---------------+---------------+---------------+------*/
        public static void Raise(this EventHandler eventHandlers, object sender, EventArgs eventArgs)
        {
            // As an extension method this can be called on a null delegate. Null means no
            // subscribers, and the call then returns without doing anything. Handlers run in
            // subscription order, and an exception from one stops the rest.
            EventHandler eventHandler = eventHandlers;
            if (null != eventHandler)
            {
                eventHandler(sender, eventArgs);
            }
        }

        /*---------------------------------------------------------------------------------**//**
        * @bsimethod
        +---------------+---------------+---------------+---------------+---------------+------*/
        public static void Raise<TEventArgs>(this EventHandler<TEventArgs> eventHandlers, object sender, TEventArgs eventArgs)
        {
            // Same null check as the non-generic overload, with the typed arguments passed
            // straight through.
            EventHandler<TEventArgs> eventHandler = eventHandlers;
            if (null != eventHandler)
            {
                eventHandler(sender, eventArgs);
            }
        }
    }
}
