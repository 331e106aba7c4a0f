/*
 * Holds the message provider for the whole presentation. Provider returns the host's provider once
 * one is set. Until then, and after it is removed, Provider falls back to a built-in provider.
 * That provider writes to System.Diagnostics.Trace and shows WPF message boxes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows;

namespace PwdiProjectPresentation.Messages
{
    /// <summary>
    /// The user message provider of the presentation: the host's one once it sets it up, else one that logs to the
    /// trace and asks through a message box
    /// </summary>
    public static class Ump
    {
        static readonly IUserMessageProvider s_default = new TraceMessageProvider();
        static IUserMessageProvider s_provider;

        public static IUserMessageProvider Provider
        {
            // Never null, because the built-in default fills in whenever no provider is set.
            get { return s_provider ?? s_default; }
        }

        public static void SetupMessageboxProvider(IUserMessageProvider provider)
        {
            // Replaces any earlier provider. Passing null has the same effect as
            // RemoveMessageProvider.
            s_provider = provider;
        }

        public static void RemoveMessageProvider()
        {
            s_provider = null;
        }

        /// <summary>
        /// Fallback that writes log calls to Trace whatever visibleForUser is. Every MsgBox
        /// overload ends in MessageBox.Show.
        /// </summary>
        class TraceMessageProvider : IUserMessageProvider
        {
            sealed class Session : IDisposable
            {
                /// <summary>
                /// Sessions need no cleanup here, so disposing one does nothing.
                /// </summary>
                public void Dispose()
                {
                }
            }

            public IDisposable InitMsgSession(string Key) { return new Session(); }
            public void WriteError(string message, bool visibleForUser = false) { Trace.TraceError(message); }
            public void WriteWarning(string message, bool visibleForUser = false) { Trace.TraceWarning(message); }
            public void WriteInfo(string message, bool visibleForUser = false) { Trace.TraceInformation(message); }

            public MessageBoxResult MsgBox(string message, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error)
            {
                return MessageBox.Show(message, caption, btn, image);
            }

            /// <summary>
            /// The session id and check-box text are dropped, so a plain box is shown.
            /// </summary>
            public MessageBoxResult MsgBox(string message, string msgSessionID, string chbText, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error)
            {
                return MsgBox(message, caption, btn, image);
            }

            public MessageBoxResult MsgBox(string message, List<string> items, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error)
            {
                // The items follow the message one per line. For example, "Failed" with items a
                // and b shows "Failed", "a", "b" on three lines.
                return MsgBox(message + System.Environment.NewLine + string.Join(System.Environment.NewLine, items), caption, btn, image);
            }

            public MessageBoxResult MsgBox(Window owner, string message, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error)
            {
                // With no owner the box is shown ownerless, through the overload without a window.
                return owner == null ? MsgBox(message, caption, btn, image) : MessageBox.Show(owner, message, caption, btn, image);
            }

            public MessageBoxResult MsgBox(Window owner, string message, string msgSessionID, string chbText, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error)
            {
                return MsgBox(owner, message, caption, btn, image);
            }

            public MessageBoxResult MsgBox(Window owner, string message, List<string> items, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error)
            {
                return MsgBox(owner, message + System.Environment.NewLine + string.Join(System.Environment.NewLine, items), caption, btn, image);
            }
        }
    }
}
