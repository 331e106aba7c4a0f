/*
 * Accepts one reply channel at a time for the transport and feeds incoming requests into it.
 * OnAcceptChannel creates a PWReplyChannel and hooks its Closed event. A later accept waits on
 * m_waitChannel, which is signalled when that channel closes or when the listener closes or
 * aborts, and only then replaces a closed channel with a new one. EnqueueItem hands each incoming
 * PWAsyncRequestContext to the current channel under ThisLock, the same lock that guards creating
 * and dropping m_currentChannel. The asynchronous open, close and accept methods do their work
 * synchronously and return an already completed result.
 */
using System;
using System.ServiceModel.Channels;
using System.ServiceModel;
using System.Threading;

namespace Bentley.ProjectWise.WCF.PWTransport
{
    class PWReplyChannelListener : PWChannelListener<IReplyChannel>
    {
        private PWReplyChannel CurrentChannel
        {
            get 
            {
                // Narrows the base listener's m_currentChannel to PWReplyChannel; gives null when
                // no channel exists.
                return m_currentChannel as PWReplyChannel;
            }
        }

        public PWReplyChannelListener(PWTransportBindingElement element, BindingContext context)
            : base(element, context)
        {
        }

        public override T GetProperty<T>()
        {
            return base.GetProperty<T>();
        }

        public override void EnqueueItem(object item)
        {
            lock (ThisLock)
            {
                // Holding ThisLock keeps the channel from being replaced or cleared by accept,
                // close or abort while a request is being dispatched.
                this.CurrentChannel.Dispatch(item as PWAsyncRequestContext);
            }
        }

        private void Shutdown()
        {
            lock( ThisLock )
            {
                if( m_currentChannel != null ) 
                {
                    m_currentChannel.Abort();
                    m_currentChannel = null;
                }
            }
            // Signalled after the lock is released so that an accept blocked in OnAcceptChannel
            // wakes up; it then finds m_currentChannel null and returns null instead of a new
            // channel.
            m_waitChannel.Set();
        }
                
        /// <summary>
        /// Does the same as Shutdown: aborts and drops the current channel, then releases any
        /// waiting accept.
        /// </summary>
        protected override void OnAbort()
        {
            lock (ThisLock)
            {
                if( m_currentChannel != null ) 
                {
                    m_currentChannel.Abort();
                    m_currentChannel = null;
                }
            }
            m_waitChannel.Set();
        }

        protected override IAsyncResult OnBeginClose(TimeSpan timeout, AsyncCallback callback, object state)
        {
            // Closes synchronously, then returns a result that is already complete, so OnEndClose
            // returns at once.
            OnClose(timeout);
            return new CompletedAsyncResult(callback, state);
        }

        protected override void OnClose(TimeSpan timeout)
        {
            Shutdown();
        }

        protected override void OnEndClose(IAsyncResult result)
        {
            CompletedAsyncResult.End(result);
        }

        /// <summary>
        /// Unsubscribes from the closed channel and wakes a pending accept; m_currentChannel itself
        /// stays set, so OnAcceptChannel can see that its state is Closed and replace it.
        /// </summary>
        internal void OnCurrentChannelClosed(object sender, EventArgs e)
        {
            lock (ThisLock)
            {
                if( m_currentChannel != null )
                {
                    m_currentChannel.Closed -= new EventHandler(OnCurrentChannelClosed);
                }
                m_waitChannel.Set();
            }        
        }

        #region IReplyChannel
        /// <summary>
        /// Convenience overload that opens with a one-minute timeout and no callback.
        /// </summary>
        public IAsyncResult OnBeginOpen( object state )
        {
            return OnBeginOpen(TimeSpan.FromMinutes(1), null, state);
        }

        protected override IAsyncResult OnBeginOpen(TimeSpan timeout, AsyncCallback callback, object state)
        {
            OnOpen(timeout);
            return new CompletedAsyncResult(callback, state);
        }

        protected override void OnOpen(TimeSpan timeout)
        {
            // Do nothing
        }

        protected override void OnEndOpen(IAsyncResult result)
        {
            CompletedAsyncResult.End(result);
        }

        protected override IAsyncResult OnBeginAcceptChannel(TimeSpan timeout, AsyncCallback callback, object state)
        {   
            // Accepts synchronously, possibly blocking on m_waitChannel, before returning a
            // completed result; OnEndAcceptChannel then reads CurrentChannel.
            OnAcceptChannel(timeout);
            return new CompletedAsyncResult(callback, state);
        }

        protected override IReplyChannel OnAcceptChannel(TimeSpan timeout)
        {
            if( State != CommunicationState.Opened )
            {
                // Accepting is allowed only while the listener is Opened; otherwise a
                // CommunicationObjectFaultedException names the listener type.
                throw new CommunicationObjectFaultedException(string.Format("The channel {0} is not opened", GetType().Name ));
            }

            // With a channel already in place, the accept blocks on m_waitChannel for up to
            // Int32.MaxValue milliseconds, about 24.8 days, before checking again.
            if( m_currentChannel != null )
            {                
                // 本Channel只支持1个连接，要等到当前连接断开
                m_waitChannel.WaitOne(Int32.MaxValue, true);
                // After the wait, a new channel is made only if the listener is still Opened and
                // the old channel reports Closed. After a close or abort m_currentChannel is null,
                // so null is returned; in any other case the existing channel is returned again.
                lock( ThisLock )
                {
                    if( State == CommunicationState.Opened &&
                        m_currentChannel != null &&
                        m_currentChannel.State == CommunicationState.Closed )
                    {
                        m_currentChannel = new PWReplyChannel(this, m_localAddress);
                        m_currentChannel.Closed += new EventHandler(OnCurrentChannelClosed);
                    }
                }
            }
            else
            {
                lock (ThisLock)
                {
                    // First accept: the new channel is subscribed to Closed so that its closing
                    // signals m_waitChannel.
                    m_currentChannel = new PWReplyChannel(this, m_localAddress);
                    m_currentChannel.Closed += new EventHandler(OnCurrentChannelClosed);
                }
            }
           
            return CurrentChannel;
        }

        protected override IReplyChannel OnEndAcceptChannel( IAsyncResult result )
        {
            // Ends the already completed accept and returns the channel OnAcceptChannel stored,
            // which can be null after a close.
            CompletedAsyncResult.End(result);
            return CurrentChannel;
        }

        protected override IAsyncResult OnBeginWaitForChannel(TimeSpan timeout, AsyncCallback callback, object state)
        {
            throw new NotImplementedException();
        }

        protected override bool OnEndWaitForChannel(IAsyncResult result)
        {
            throw new NotImplementedException();
        }

        protected override bool OnWaitForChannel(TimeSpan timeout)
        {
            // Polls every 100 ms until the current channel is Opened or the deadline passes; with
            // a 1-second timeout that is about ten checks, and the result is false if none saw an
            // open channel.
            DateTime dtEnd = DateTime.Now + timeout;
            Boolean bRet = false;
            while( !bRet && DateTime.Now < dtEnd )
            {
                if( m_currentChannel != null &&
                    m_currentChannel.State == CommunicationState.Opened )
                {
                    bRet = true;
                }
                else
                {
                    System.Threading.Thread.Sleep(100);
                }
            }
            return bRet;
        }       
        #endregion
    }
}
