/*
 * A string queue built on LimitedQueue, which passes 10 to the base constructor.
 */
using Bentley.Deliverables.Gateway.Helpers;

namespace Bentley.Deliverables.Gateway
{
    internal class LogHistory : LimitedQueue<string>
    {
        public LogHistory() : base(10) { }
    }

}
