/*
 * Holds one message session's key and remembered answer; disposing the session removes it from
 * MsgSessionManager.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace ZalteRenPresentation.MessageWindow {
  public class MsgSession : IDisposable {
    public string PubKey;
    /// <summary>
    /// None means no answer has been remembered yet.
    /// </summary>
    public MsgSession() {
      this.result = MessageBoxResult.None;      
    }
    public String GetKey() { return PubKey; }

    private MessageBoxResult _result;
    public MessageBoxResult result {
      get { return _result; }
      set { _result = value; }
    }

    public void Dispose() {
      MsgSessionManager.getInstance().Unregister(this);
    }
  }
}
