/*
 * Keeps named, reference-counted collections of values per type argument in a static list: Init
 * finds or creates the session for a key, each Dispose releases one Init, and the static Add and
 * Contains work on a session by key, returning false when no session with that key exists.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace PwdiProjectPresentation
{
	public class SessionCollect<T> : IDisposable
	{
		public string PubKey { get; private set; }

		public static SessionCollect<T> Init(string sessionKey)
		{
			var s = _sessions.FirstOrDefault(session => session.PubKey == sessionKey);
			if (s == null)
			{
				s = new SessionCollect<T>();
				s.PubKey = sessionKey;
				_sessions.Add(s);
			}
			else
			{
				// A repeated Init raises the count, so the session stays until Dispose has been
				// called once per Init; for example, two Inits need two Disposes.
				++s._initCount;
			}
			return s;
		}

		public void Dispose()
		{
			var s = _sessions.FirstOrDefault(session => session.PubKey == PubKey);
			if (s == null) return;
			if (s._initCount > 0)
			{
				--s._initCount;
			}
			else
			{
				_sessions.Remove(this);
			}
		}

		public static bool Add(string sessionKey, T value)
		{
			var s = _sessions.FirstOrDefault(session => session.PubKey == sessionKey);
			if (s == null) return false;
			s._collection.Add(value);
			return true;
		}

		public static bool Contains(string sessionKey, T value)
		{
			var s = _sessions.FirstOrDefault(session => session.PubKey == sessionKey);
			if (s == null) return false;
			return s._collection.Contains(value);
		}

		public SessionCollect()
		{
		}

		private int _initCount;
		private IList<T> _collection = new List<T>();

		private static IReadOnlyList<T> _empty = new ReadOnlyCollection<T>(new List<T>());
		private static IList<SessionCollect<T>> _sessions = new List<SessionCollect<T>>();
	}
}
