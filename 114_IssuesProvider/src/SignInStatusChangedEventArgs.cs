/*
 * Event data that reports a sign-in status change through one flag.
 */
using System;
using System.Windows.Threading;

namespace IssuesProvider
{
    public class SignInStatusChangedEventArgs : EventArgs
    {
        public bool Change { get; set; }
    }
}
