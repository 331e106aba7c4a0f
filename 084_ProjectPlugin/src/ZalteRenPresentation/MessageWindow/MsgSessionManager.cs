/*
 * Keeps a single registry of message sessions, keyed by string. Show can replay a remembered
 * answer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace ZalteRenPresentation.MessageWindow
{
  public class MsgSessionManager
  {
    static MsgSessionManager _instance;
    List<MsgSession> _sessions ;
    /// <summary>
    /// Creates the instance on first call, with no locking.
    /// </summary>
    public static MsgSessionManager getInstance()
    {
      if (null == _instance)
        _instance = new MsgSessionManager();
      return _instance;
    }

    private MsgSessionManager()
    {
      _sessions = new List<MsgSession>();
    }


    /// <summary>
    /// The same key returns the same session, so disposing any one handle removes it for every
    /// caller.
    /// </summary>
    public IDisposable CreateSession(String Key)
    {
      MsgSession session = _sessions.FirstOrDefault(s => s.PubKey == Key);
      if (null == session)
      {
        session = new MsgSession();
        session.PubKey = Key;
        this._sessions.Add(session);
      }
      return session;
    }


    public void Unregister(MsgSession session)
    {
      _sessions.Remove(session);
    }

    public MessageBoxResult Show(MvModel model, String msgSessionID)
    {
      MsgSession session = _sessions.FirstOrDefault(s => s.PubKey == msgSessionID);
      MessageBoxResult result = MessageBoxResult.None;

      if (null != session)
      {
        if (session.result == MessageBoxResult.None)
        {
          result = MessageWindow.Show(model);
          // The answer is stored only when the user ticks the check box.
          if (model.CheckBoxValue)
            session.result = result;
        }
        else
          result = session.result;
      }
      else
      {
        // Without a session the choice cannot be stored, so the check-box text is blanked.
        model.CheckBoxText = "";
        result = MessageWindow.Show(model);
      }
      return result;
    }
  }
}
