/*
 * Event data holding a single boolean for a sign-in status change.
 */
using System;
using Bentley.Connect.Client.API.V1.Interface;

namespace IssuesResolution
{
    public class SignInStatusChangedEventArgs : EventArgs
    {
        public bool Change { get; set; }
    }
}
