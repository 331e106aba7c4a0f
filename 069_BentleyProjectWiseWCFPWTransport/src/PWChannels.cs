/*
 * Provides the in-memory side of the pw channels. A listener's EnqueueItem hands a received item
 * to its current channel, whose Dispatch queues the item and signals a semaphore; the service then
 * pulls items with Dequeue or BeginDequeue. A request travels as a PWAsyncRequestContext: the
 * service's Reply stores the message and sets an event, which the dispatching side's WaitForReply
 * blocks on. On the client, PWChannelFactory builds a PWRequestChannel over the DMS session
 * current when the channel is created. Opening and closing complete synchronously.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Threading;
using System.Threading.Tasks;

namespace Bentley.ProjectWise.WCF.PWTransport
{
    /// <summary>
    /// A request that reached a listening service over the transport; the service's reply is handed back to
    /// whoever dispatched the request (WaitForReply).
    /// </summary>
    public class PWAsyncRequestContext : RequestContext
    {
        private readonly Message m_request;
        /// <summary>
        /// Manual reset means that once the event is set, every later WaitForReply returns at once,
        /// not only the first.
        /// </summary>
        private readonly ManualResetEvent m_replied = new ManualResetEvent(false);
        private Message m_reply;

        public PWAsyncRequestContext(Message request)
        {
            m_request = request;
        }

        public override Message RequestMessage
        {
            get { return m_request; }
        }

        /// <summary>The reply, or null where none came within the timeout (or the request was aborted).</summary>
        public Message WaitForReply(TimeSpan timeout)
        {
            // Both Reply and Abort set the event. After Abort, m_reply stays null, so the caller
            // sees null just as on a timeout.
            return m_replied.WaitOne(timeout) ? m_reply : null;
        }

        public override void Reply(Message message)
        {
            // The reply is stored before Set so that a waiter woken by Set reads the message
            // rather than null.
            m_reply = message;
            m_replied.Set();
        }

        public override void Reply(Message message, TimeSpan timeout)
        {
            // The timeout is not used, because storing a reply never blocks.
            Reply(message);
        }

        public override IAsyncResult BeginReply(Message message, AsyncCallback callback, object state)
        {
            Reply(message);
            // The reply is already delivered, so the callback runs on this thread before
            // BeginReply returns.
            return new CompletedAsyncResult(callback, state);
        }

        public override IAsyncResult BeginReply(Message message, TimeSpan timeout, AsyncCallback callback, object state)
        {
            return BeginReply(message, callback, state);
        }

        public override void EndReply(IAsyncResult result)
        {
            CompletedAsyncResult.End(result);
        }

        public override void Abort()
        {
            // Wakes a waiting dispatcher without a reply, so WaitForReply returns null.
            m_replied.Set();
        }

        public override void Close()
        {
        }

        public override void Close(TimeSpan timeout)
        {
        }
    }

    /// <summary>A channel whose received items wait in a queue until the service takes them.</summary>
    public abstract class PWInputQueueChannelBase<TItem> : ChannelBase where TItem : class
    {
        private readonly Queue<TItem> m_items = new Queue<TItem>();
        /// <summary>
        /// Counts queued items. It starts at 0, so Dequeue blocks until Dispatch releases a count.
        /// </summary>
        private readonly SemaphoreSlim m_available = new SemaphoreSlim(0);
        protected readonly EndpointAddress m_localAddress;

        protected PWInputQueueChannelBase(ChannelManagerBase factory, EndpointAddress localAddress)
            : base(factory)
        {
            m_localAddress = localAddress;
        }

        public EndpointAddress LocalAddress
        {
            get { return m_localAddress; }
        }

        /// <summary>Queues an item for the service.</summary>
        public void Dispatch(TItem item)
        {
            // The queue is locked because Dispatch and Dequeue can run on different threads. The
            // count is released after the enqueue, so a woken reader finds the item already there.
            lock (m_items)
            {
                m_items.Enqueue(item);
            }
            m_available.Release();
        }

        /// <summary>The next item, or null where none came within the timeout or the channel closed.</summary>
        protected TItem Dequeue(TimeSpan timeout)
        {
            // A channel that is not Opened returns null at once, without waiting or consuming a
            // count.
            if (State != CommunicationState.Opened || !m_available.Wait(timeout))
            {
                return null;
            }
            lock (m_items)
            {
                // The queue can be empty after a wake-up, because OnClose releases a count without
                // queueing anything. For example, closing while one Dequeue waits gives a count of
                // 1 and an empty queue, so that reader gets null.
                return m_items.Count > 0 ? m_items.Dequeue() : null;
            }
        }

        protected IAsyncResult BeginDequeue(TimeSpan timeout, AsyncCallback callback, object state)
        {
            // Runs the blocking Dequeue on a task. The task itself is the IAsyncResult, and its
            // AsyncState is state.
            Task<TItem> task = Task.Factory.StartNew(s => Dequeue(timeout), state);
            if (callback != null)
            {
                // The callback receives the finished task, which is then passed to TryDequeue.
                task.ContinueWith(t => callback(t));
            }
            return task;
        }

        protected bool TryDequeue(IAsyncResult result, out TItem item)
        {
            // Result blocks until the task has finished. A null from Dequeue, after a timeout or
            // close, gives false.
            item = ((Task<TItem>)result).Result;
            return item != null;
        }

        protected override void OnAbort()
        {
        }

        protected override void OnClose(TimeSpan timeout)
        {
            // One release wakes at most one reader blocked in Dequeue, which then either takes a
            // queued item or gets null.
            m_available.Release();
        }

        protected override IAsyncResult OnBeginClose(TimeSpan timeout, AsyncCallback callback, object state)
        {
            OnClose(timeout);
            // Closing does not wait on anything, so it completes at once.
            return new CompletedAsyncResult(callback, state);
        }

        protected override void OnEndClose(IAsyncResult result)
        {
            CompletedAsyncResult.End(result);
        }

        protected override void OnOpen(TimeSpan timeout)
        {
        }

        protected override IAsyncResult OnBeginOpen(TimeSpan timeout, AsyncCallback callback, object state)
        {
            return new CompletedAsyncResult(callback, state);
        }

        protected override void OnEndOpen(IAsyncResult result)
        {
            CompletedAsyncResult.End(result);
        }
    }

    /// <summary>Listens on the transport for one channel at a time; requests reach it through EnqueueItem.</summary>
    public abstract class PWChannelListener<TChannel> : ChannelListenerBase<TChannel> where TChannel : class, IChannel
    {
        /// <summary>
        /// The channel that EnqueueItem passes received items to.
        /// </summary>
        protected ChannelBase m_currentChannel;
        /// <summary>
        /// AutoResetEvent: each Set releases a single waiter and then resets itself.
        /// </summary>
        protected readonly AutoResetEvent m_waitChannel = new AutoResetEvent(false);
        protected readonly EndpointAddress m_localAddress;
        private readonly Uri m_uri;
        private readonly object m_lock = new object();

        protected PWChannelListener(PWTransportBindingElement element, BindingContext context)
            : base(context.Binding)
        {
            // A null relative address is treated as empty, so the listen URI is then the base
            // address itself.
            m_uri = new Uri(context.ListenUriBaseAddress, context.ListenUriRelativeAddress ?? "");
            m_localAddress = new EndpointAddress(m_uri);
        }

        protected object ThisLock
        {
            get { return m_lock; }
        }

        public override Uri Uri
        {
            get { return m_uri; }
        }

        /// <summary>Hands a received item (a PWAsyncRequestContext) to the current channel.</summary>
        public abstract void EnqueueItem(object item);
    }

    /// <summary>Makes the client's request channels over the DMS client's current session.</summary>
    internal class PWChannelFactory : ChannelFactoryBase<IRequestChannel>
    {
        private readonly PWMessageEncoder m_encoder;

        internal PWChannelFactory(PWTransportBindingElement element, BindingContext context)
            : base(context.Binding)
        {
            // The encoder comes from PWModule; the element and context arguments are not used
            // here.
            m_encoder = PWModule.MessageEncoder;
        }

        protected override IRequestChannel OnCreateChannel(EndpointAddress address, Uri via)
        {
            // The session is looked up for each channel, so a channel stays on the session that
            // was current when it was created.
            DmsSession session = DmsSession.Current;
            if (session == null)
            {
                // Without a session there is no connection to carry the message, so channel
                // creation fails rather than returning a channel.
                throw new CommunicationException("There is no DMS session to carry the request.");
            }
            return new PWRequestChannel(this, address, via, m_encoder, session);
        }

        protected override void OnOpen(TimeSpan timeout)
        {
        }

        protected override IAsyncResult OnBeginOpen(TimeSpan timeout, AsyncCallback callback, object state)
        {
            return new CompletedAsyncResult(callback, state);
        }

        protected override void OnEndOpen(IAsyncResult result)
        {
            CompletedAsyncResult.End(result);
        }
    }
}
