/*
 * Declares the user-messaging contract. Errors, warnings and info can be written with a
 * visibleForUser flag that defaults to false. Modal message boxes return the MessageBoxResult of
 * the user's choice.
 */
using System;
using System.Collections.Generic;
using System.Windows;

// ReSharper disable once CheckNamespace

namespace PwdiProjectPresentation.Messages
{
    public interface IUserMessageProvider
    {
        /// <summary>
        /// Returns an IDisposable, so a caller can bound a message session with a using block.
        /// </summary>
        IDisposable InitMsgSession(string Key);
        void WriteError(string message, bool visibleForUser = false);
        void WriteWarning(string message, bool visibleForUser = false);
        void WriteInfo(string message, bool visibleForUser = false);
        /// <summary>
        /// Every MsgBox overload defaults to an OK button and an error icon. Each of its three
        /// parameter shapes appears once without and once with an owner Window.
        /// </summary>
        MessageBoxResult MsgBox(string message, string caption,
            MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error);

        MessageBoxResult MsgBox(string message, string msgSessionID, string chbText, string caption,
            MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error);

        MessageBoxResult MsgBox(string message, List<string> items, string caption,
            MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error);

        MessageBoxResult MsgBox(Window owner, string message, string caption,
            MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error);

        MessageBoxResult MsgBox(Window owner, string message, string msgSessionID, string chbText, string caption,
            MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error);

        MessageBoxResult MsgBox(Window owner, string message, List<string> items, string caption,
            MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error);
    }
}
