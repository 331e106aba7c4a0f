/*
 * A single shared list of keyed sessions lets check-box messages remember an answer. CreateSession
 * registers a key or reuses the session already registered for it. MsgSessionManager.Show returns
 * a stored answer, or shows the window and stores the answer when the check box is ticked.
 * Disposing a session removes it from the list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace ProjectPlugin.Utils
{
    internal class MsgSession : IDisposable
    {

        public string PubKey;

        /// <summary>
        /// None means the session has no remembered answer yet.
        /// </summary>
        public MsgSession() { result = MessageBoxResult.None; }

        public MessageBoxResult result { get; set; }

        public string GetKey() { return PubKey; }

        public void Dispose()
        {
            MsgSessionManager.getInstance().Unregister(this);
        }
    }

    internal class MsgSessionManager
    {

        private static MsgSessionManager _instance;

        private List<MsgSession> _sessions;

        /// <summary>
        /// The single instance is created the first time this is called.
        /// </summary>
        public static MsgSessionManager getInstance()
        {
            if (_instance == null)
            {
                _instance = new MsgSessionManager();
            }

            return _instance;
        }

        private MsgSessionManager()
        {
            _sessions = new List<MsgSession>();
        }

        /// <summary>
        /// Calling this again with a registered key returns the same object. Disposing any holder
        /// removes it for all holders.
        /// </summary>
        public IDisposable CreateSession(string Key)
        {
            var session = _sessions.FirstOrDefault(s => s.PubKey == Key);
            if (session == null)
            {
                //session will registerd the first time constructed
                session = new MsgSession() { PubKey = Key };
                _sessions.Add(session);
            }
            return session;
        }

        public void Unregister(MsgSession session)
        {
            _sessions.Remove(session);
        }

        public MessageBoxResult Show(MvModel model, string msgSessionID)
        {
            var session = _sessions.FirstOrDefault(s => s.PubKey == msgSessionID);
            MessageBoxResult result = MessageBoxResult.None;
            if (session != null)
            {
                if (session.result == MessageBoxResult.None)
                {
                    result = MessageWindow.Show(model);
                    // The answer is stored only if the user ticked the check box. If the user
                    // ticks it and answers Yes, later calls with that id return Yes without a
                    // window until the session is disposed.
                    if (model.CheckBoxValue)
                    {
                        session.result = result;
                    }
                }
                else
                {
                    result = session.result;
                }
            }
            else
            {
                // Without a session there is nowhere to keep an answer, so clearing the text turns
                // off HaveCheckBox and hides the check box.
                model.CheckBoxText = "";
                result = MessageWindow.Show(model);
            }
            return result;
        }
    }
}
