/*
 * Pairs a callback that takes one object with the state value to pass to it, so
 * ScheduledJobLauncer can hand an ordered array of these steps to its task factory.
 */
using System;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    class ActionAndState
        {
        public ActionAndState(Action<object> action, object state = null)
            {
            this.Action = action;
            this.State = state;
            }

        public Action<object> Action
            {
            get;
            private set;
            }

        public object State
            {
            get;
            private set;
            }
        }
    }
