/*
 * Shows message windows to the user and sends log messages to Dms.Provider, optionally also as
 * user notifications. The MsgBox overloads differ only in which MvModel fields they set: an owner
 * window, an item list (MonikerList), or a session id with check-box text. The session overloads
 * go through MsgSessionManager, which can return a remembered answer instead of showing the
 * window. Notifications raised before Application.Instance.ProjectViewModel exists are held in
 * _scheduledMessages. They are delivered in order ahead of the first notification that arrives
 * once the view model is available.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Linq;
using Autodesk.Revit.UI;
using ZalteRenPresentation.Messages;
using ZalteRen;
using ZalteRenPresentation.MessageWindow;
using DmsInstances;
using DmsApi.Interfaces;
using DmsInstances.Messaging;

namespace ProjectPlugin.Utils {
  public class MessageProvider : ZalteRenPresentation.Messages.IUserMessageProvider {
    /// <summary>
    /// Holds notifications waiting for the view model. The list also serves as the lock object for
    /// AddNotification.
    /// </summary>
    private List<ZalteRenPresentation.ProjectPresentation.NotifyItem> _scheduledMessages = new List<ZalteRenPresentation.ProjectPresentation.NotifyItem>() ;

    /// <summary>
    /// Returns the existing session if one already has this key; disposing the session removes it
    /// from the manager.
    /// </summary>
    public IDisposable InitMsgSession(string Key) {
      return MsgSessionManager.getInstance().CreateSession(Key);
    }

    public MessageBoxResult MsgBox(string messge, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Hand)
    {
      return MessageWindow.Show(new MvModel() {
        Buttons = btn, Image = image, UpperText = messge, Caption = caption, Owner = null
      });
    }

    public MessageBoxResult MsgBox(string messge, List<string> items, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Hand)
    {
      return MessageWindow.Show(new MvModel() {
        Buttons = btn, Image = image, UpperText = messge, MonikerList = items, Caption = caption, Owner = null
      });
    }

    /// <summary>
    /// The window is shown only if the session has no remembered answer, and a checked box stores
    /// the answer for later calls with the same session id.
    /// </summary>
    public MessageBoxResult MsgBox(string messge, string msgSessionID, string chbText, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Hand)
    {
      return MsgSessionManager.getInstance().Show(new MvModel() {
        Buttons = btn, Image = image, UpperText = messge, CheckBoxText = chbText, Caption = caption, Owner = null
      }, msgSessionID);
    }

    public MessageBoxResult MsgBox(System.Windows.Window owner, string messge, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Hand)
    {
      return MessageWindow.Show(new MvModel() {
        Buttons = btn, Image = image, UpperText = messge, Caption = caption, Owner = owner
      });
    }

    public MessageBoxResult MsgBox(System.Windows.Window owner, string messge, List<string> items, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Hand)
    {
      return MessageWindow.Show(new MvModel() {
        Buttons = btn, Image = image, UpperText = messge, MonikerList = items, Caption = caption, Owner = owner
      });
    }

    public MessageBoxResult MsgBox(
            System.Windows.Window owner,
            string messge,
            string msgSessionID,
            string chbText,
            string caption,
            MessageBoxButton btn = MessageBoxButton.OK,
            MessageBoxImage image = MessageBoxImage.Hand) {
      return MsgSessionManager.getInstance().Show(new MvModel() {
        Buttons = btn, Image = image, UpperText = messge, CheckBoxText = chbText, Caption = caption, Owner = owner
      }, msgSessionID);
    }


    /// <summary>
    /// Held notifications are flushed before the new one, so the view model receives them in the
    /// order they were raised.
    /// </summary>
    public void AddNotification(ZalteRenPresentation.ProjectPresentation.NotifyItem notify)
    {
      lock (_scheduledMessages)
      {
        if (null != Application.Instance.ProjectViewModel)
        {
          if (_scheduledMessages.Any())
          {
            lock (_scheduledMessages)
            {
              foreach (var msg in _scheduledMessages)
                Application.Instance.ProjectViewModel.AddNotification(msg);
              // The list is cleared after flushing so that held notifications are not delivered
              // twice.
              _scheduledMessages.Clear();
            }
          }
          Application.Instance.ProjectViewModel.AddNotification(notify);
        }
        else
          _scheduledMessages.Add(notify);
      }
    }

    /// <summary>
    /// The message is always logged; visibleForUser only adds a user notification stamped with
    /// local time.
    /// </summary>
    public void WriteError(string message, bool visibleForUser ) {
      if ( visibleForUser )
        AddNotification(new ZalteRenPresentation.ProjectPresentation.NotifyItem() { Type = ZalteRenPresentation.ProjectPresentation.NotifyItemType.Error, Text = message, Time = DateTime.Now });
      Dms.Provider.WriteError( message );
    }

    /// <summary>
    /// With the default visibleForUser value, the message is only logged.
    /// </summary>
    public void WriteInfo(string message, bool visibleForUser = false) {
      if ( visibleForUser )
        AddNotification(new ZalteRenPresentation.ProjectPresentation.NotifyItem() { Type = ZalteRenPresentation.ProjectPresentation.NotifyItemType.Info, Text = message, Time = DateTime.Now });
      Dms.Provider.WriteInfo( message );
    }

    public void WriteWarning(string message, bool visibleForUser ) {
      if ( visibleForUser )
        AddNotification(new ZalteRenPresentation.ProjectPresentation.NotifyItem() { Type = ZalteRenPresentation.ProjectPresentation.NotifyItemType.Warning, Text = message, Time = DateTime.Now });
      Dms.Provider.WriteWarning( message );
    }
  }
}
