/*
 * A queue bounded by Limit that drops its oldest items to make room for new ones.
 */
using System.Collections.Generic;

namespace Bentley.Deliverables.Gateway.Helpers
{
    public class LimitedQueue<T> : Queue<T>
    {
        public int Limit { get; set; }

        public LimitedQueue(int limit) : base(limit)
        {
            Limit = limit;
        }

        /// <summary>
        /// "new" hides Queue&lt;T&gt;.Enqueue rather than overriding it, so calls made through a
        /// Queue&lt;T&gt; reference skip the limit.
        /// </summary>
        public new void Enqueue(T item)
        {
            // A loop rather than a single Dequeue also trims the queue if Limit was lowered. With
            // Limit 3 holding a,b,c, enqueuing d drops a.
            while (Count >= Limit)
            {
                Dequeue();
            }

            base.Enqueue(item);
        }
    }
}
