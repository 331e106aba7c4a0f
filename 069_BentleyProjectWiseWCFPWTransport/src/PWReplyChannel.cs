/*
 * Exposes the request queue of PWInputQueueChannelBase as a WCF reply channel. Every receive
 * method, synchronous or asynchronous, ends in the base class's Dequeue, BeginDequeue or
 * TryDequeue, and the queued PWAsyncRequestContext objects are handed out as RequestContext.
 * Overloads without a timeout use DefaultReceiveTimeout.
 */
using System;
using System.ServiceModel.Channels;
using System.ServiceModel;

namespace Bentley.ProjectWise.WCF.PWTransport
{
    class PWReplyChannel : PWInputQueueChannelBase<PWAsyncRequestContext>, IReplyChannel
    {
        internal PWReplyChannel(ChannelManagerBase factory, EndpointAddress localAddress)
            : base(factory, localAddress)
        {
        }

        public override P GetProperty<P>()
        {
            return base.GetProperty<P>();
        }

        #region IReplyChannel Members

        public IAsyncResult BeginReceiveRequest(TimeSpan timeout, AsyncCallback callback, object state)
        {
            return BeginDequeue(timeout, callback, state);
        }

        public IAsyncResult BeginReceiveRequest(AsyncCallback callback, object state)
        {
            return this.BeginDequeue(DefaultReceiveTimeout, callback, state);
        }

        public RequestContext ReceiveRequest(TimeSpan timeout)
        {
            return Dequeue(timeout);
        }

        public RequestContext ReceiveRequest()
        {
            return this.Dequeue(DefaultReceiveTimeout);
        }

        /// <summary>
        /// Goes through EndTryReceiveRequest, so when no context is dequeued the caller gets
        /// whatever TryDequeue left in its out value instead of an exception.
        /// </summary>
        public RequestContext EndReceiveRequest(IAsyncResult result)
        {
            RequestContext context = null;
            this.EndTryReceiveRequest(result, out context);
            return context;
        }

        public IAsyncResult BeginTryReceiveRequest(TimeSpan timeout, AsyncCallback callback, object state)
        {
            return BeginDequeue(timeout,  callback, state);
        }

        public bool EndTryReceiveRequest(IAsyncResult result, out RequestContext context)
        {
            // TryDequeue needs an out variable of the concrete PWAsyncRequestContext type, so the
            // value is copied into the RequestContext parameter afterwards.
            PWAsyncRequestContext ctx = null;
            bool val = TryDequeue(result, out ctx);
            context = ctx;
            return val;
        }

        public bool TryReceiveRequest(TimeSpan timeout, out RequestContext context)
        {
            // Starts and ends the dequeue in one call with no callback or state, so how long it
            // blocks is decided by BeginDequeue and TryDequeue for the given timeout.
            return EndTryReceiveRequest(BeginTryReceiveRequest(timeout, null, null), out context);
        }

        public IAsyncResult BeginWaitForRequest(TimeSpan timeout, AsyncCallback callback, object state)
        {
            throw new NotImplementedException();
        }

        public bool WaitForRequest(TimeSpan timeout)
        {
            throw new NotImplementedException();
        }

        public bool EndWaitForRequest(IAsyncResult result)
        {
            throw new NotImplementedException();
        }

        #endregion
    }
}
