using System;
using System.Threading.Tasks;

namespace Bentley.Bts.Utilities
{
    /// <summary>
    /// Runs asynchronous code from synchronous callers: the task runs on the thread pool, so that a
    /// caller's synchronization context cannot deadlock it.
    /// </summary>
    public static class AsyncBridge
    {
        public static T Await<T>(Func<Task<T>> asyncFunc)
        {
            return Task.Run(asyncFunc).GetAwaiter().GetResult();
        }

        public static void Await(Func<Task> asyncFunc)
        {
            Task.Run(asyncFunc).GetAwaiter().GetResult();
        }
    }
}
