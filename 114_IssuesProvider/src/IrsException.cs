using System;

namespace IssuesProvider
{
    /// <summary>
    /// An error of the issue service (IRS).
    /// </summary>
    public class IrsException : Exception
    {
    }
}
