/*
 * Shows messages to the user and records notifications. Each MsgBox overload packs its arguments
 * into an MvModel. Overloads that take a session id and check-box text go through
 * MsgSessionManager, so an answer remembered earlier in that session can be returned without
 * showing a window. The others call MessageWindow.Show directly. Notifications raised while
 * Application.Instance.ProjectViewModel is null wait in _scheduledMessages and are passed on, in
 * order, before the next notification once the view model exists. The Write methods always log
 * through Dms.Provider and also create a notification only when visibleForUser is true.
 */
using PwdiProjectPresentation.Messages;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using ProjPres = PwdiProjectPresentation.ProjectPresentation;

namespace ProjectPlugin.Utils
{
    public class MessageProvider : IUserMessageProvider
    {
        #region MessageProvider data and methods for the messages sheduler

        /// <summary>
        /// Holds notifications raised before the project view model exists. Access is guarded by
        /// locking this list.
        /// </summary>
        private List<ProjPres.NotifyItem> _scheduledMessages = new List<ProjPres.NotifyItem>();

        // Session controled messages

        public IDisposable InitMsgSession(string Key)
        {
            return MsgSessionManager.getInstance().CreateSession(Key);
        }

        #region MsgBox methods

        /// <summary>
        /// Owner is left null so MessageWindow.Show places the dialog relative to
        /// Application.MainWindow. The default icon is Hand.
        /// </summary>
        public MessageBoxResult MsgBox(string messge, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Hand)
        {

            MvModel mvm = new MvModel() { Buttons = btn, Image = image, UpperText = messge, Caption = caption, Owner = null};

            return MessageWindow.Show(mvm);
        }

        public MessageBoxResult MsgBox(string messge, List<string> items, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Hand)
        {

            MvModel mvm = new MvModel() { Buttons = btn, Image = image, UpperText = messge, MonikerList = items, Caption = caption, Owner = null };

            return MessageWindow.Show(mvm);
        }

        /// <summary>
        /// The check-box text lets the user choose to have this answer remembered for msgSessionID.
        /// </summary>
        public MessageBoxResult MsgBox(string messge, string msgSessionID, string chbText, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Hand)
        {

            MvModel mvm = new MvModel() { Buttons = btn, Image = image, UpperText = messge, CheckBoxText = chbText, Caption = caption, Owner = null };

            return MsgSessionManager.getInstance().Show(mvm, msgSessionID);
        }

        /// <summary>
        /// With an explicit owner, the dialog is owned by that window instead of the main window.
        /// </summary>
        public MessageBoxResult MsgBox(Window owner, string messge, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Hand)
        {

            MvModel mvm = new MvModel() { Buttons = btn, Image = image, UpperText = messge, Caption = caption, Owner = owner};

            return MessageWindow.Show(mvm);
        }

        public MessageBoxResult MsgBox(Window owner, string messge, List<string> items, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Hand)
        {

            MvModel mvm = new MvModel() { Buttons = btn, Image = image, UpperText = messge, MonikerList = items, Caption = caption, Owner = owner };

            return MessageWindow.Show(mvm);
        }

        public MessageBoxResult MsgBox(Window owner, string messge, string msgSessionID, string chbText, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Hand)
        {

            MvModel mvm = new MvModel() { Buttons = btn, Image = image, UpperText = messge, CheckBoxText = chbText, Caption = caption, Owner = owner };

            return MsgSessionManager.getInstance().Show(mvm, msgSessionID);
        }

        #endregion

        #region Messages stack support methods

        public void AddNotification(ProjPres.NotifyItem notify)
        {
            // The nested lock below takes the same monitor again, which C# allows for the thread
            // that already holds it.
            lock (_scheduledMessages)
            {
                if (Application.Instance.ProjectViewModel != null)
                {
                    // Queued notifications go out before the new one so the order is kept: if A
                    // and B were queued and C arrives once the view model exists, the order is A,
                    // B, C.
                    if (_scheduledMessages.Any() == true)
                    {
                        lock (_scheduledMessages)
                        {
                            foreach (var message in _scheduledMessages) Application.Instance.ProjectViewModel.AddNotification(message);
                            _scheduledMessages.Clear();
                        }
                    }
                    Application.Instance.ProjectViewModel.AddNotification(notify);

                }
                else
                {
                    // Notifications queued here are sent only when a later call finds the view
                    // model set.
                    _scheduledMessages.Add(notify);
                }
            }
        }

        public void WriteError(string message, bool visibleForUser)
        {
            if (visibleForUser == true)
            {
                AddNotification(new ProjPres.NotifyItem()
                {
                    Type = ProjPres.NotifyItemType.Error,
                    Text = message,
                    Time = DateTime.Now,
                });
            }
            // The message is logged whether or not it is shown to the user.
            Dms.Provider.WriteError(message);
        }

        /// <summary>
        /// Unlike WriteError and WriteWarning, WriteInfo hides the message from the user unless
        /// told otherwise.
        /// </summary>
        public void WriteInfo(string message, bool visibleForUser = false)
        {
            if (visibleForUser == true)
            {
                AddNotification(new ProjPres.NotifyItem()
                {
                    Type = ProjPres.NotifyItemType.Info,
                    Text = message,
                    Time = DateTime.Now,
                });
            }
            Dms.Provider.WriteInfo(message);
        }

        public void WriteWarning(string message, bool visibleForUser)
        {
            if (visibleForUser == true)
            {
                AddNotification(new ProjPres.NotifyItem()
                {
                    Type = ProjPres.NotifyItemType.Warning,
                    Text = message,
                    Time = DateTime.Now,
                });
            }
            Dms.Provider.WriteWarning(message);
        }

        #endregion
        #endregion
    }
}
