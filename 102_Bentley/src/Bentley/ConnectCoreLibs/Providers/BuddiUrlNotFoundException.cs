/*
 * Exception thrown when a lookup gives no URL, and again when every fallback source also comes up
 * empty.
 */
using System;

namespace Bentley.ConnectCoreLibs.Providers
{
    public class BuddiUrlNotFoundException : Exception
    {
        public BuddiUrlNotFoundException()
        { }

        public BuddiUrlNotFoundException(string message)
            : base(message)
        { }

        public BuddiUrlNotFoundException(string message, Exception inner)
            : base(message, inner)
        { }
    }
}
