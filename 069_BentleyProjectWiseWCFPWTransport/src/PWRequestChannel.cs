/*
 * Sends each request message over a DmsSession through PWModule and returns the reply as a
 * message. Request stamps a PW_To header with the remote URI, then serializes the message with the
 * channel's PWMessageEncoder. It sends the bytes for the session ID and deserializes the returned
 * bytes, with legacy handling looked up through PWModule.IsLegacySession_client. Opening and
 * closing the channel both reset the server session for this session ID and remote address.
 * BeginRequest runs the whole exchange before returning, so EndRequest only unwraps the stored
 * reply.
 */
using System;
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace Bentley.ProjectWise.WCF.PWTransport
{
    class PWRequestChannel : ChannelBase, IRequestChannel
    {
        private EndpointAddress m_remoteAddress;
        private Uri m_via;
        private PWMessageEncoder m_encoder;
        private ChannelManagerBase m_parent;

        public DmsSession DmsSession
        {
          get { return m_session; }
        }

        DmsSession m_session;

        /// <summary>
        /// The session is fixed at construction, and every request as well as the open and close
        /// calls use its ID.
        /// </summary>
        internal PWRequestChannel(ChannelManagerBase factory,  EndpointAddress remoteAddress, Uri via, PWMessageEncoder encoder, DmsSession session)
            : base( factory )
        {
            m_remoteAddress = remoteAddress;
            m_via = via;
            m_encoder = encoder;
            m_parent = factory;
            m_session = session;
        }

        #region ChannelBase
        protected override  void OnAbort()
        {
        }

        protected override IAsyncResult OnBeginClose(TimeSpan timeout, AsyncCallback callback, object state)
        {
            throw new NotImplementedException();
        }

        protected override IAsyncResult OnBeginOpen(TimeSpan timeout, AsyncCallback callback, object state)
        {
            throw new NotImplementedException();
        }

        protected override void OnClose(TimeSpan timeout)
        {
            // Open and close both make this call with the session ID and the remote address
            // string, so the server session is reset when the channel starts and again when it
            // ends.
            PWModule.ResetServerSession( DmsSession.ID, m_remoteAddress.ToString() );
        }

        protected override void OnEndClose(IAsyncResult result)
        {
            throw new NotImplementedException();
        }

        protected override void OnEndOpen(IAsyncResult result)
        {
            throw new NotImplementedException();
        }

        protected override void OnOpen(TimeSpan timeout)
        {
            PWModule.ResetServerSession( DmsSession.ID, m_remoteAddress.ToString() );
        }
        #endregion
        #region IRequestChannel
        public IAsyncResult BeginRequest(Message message, TimeSpan timeout, AsyncCallback callback, object state)
        {
            // return a completed result containing the response (just reuses Request code)
            Message response = Request(message);
            // The reply is already known at this point, so the result is created completed and
            // carries the reply for EndRequest.
            return new TypedCompletedAsyncResult<Message>(response, callback, state);
        }

        public IAsyncResult BeginRequest(Message message, AsyncCallback callback, object state)
        {
            return BeginRequest(message, DefaultSendTimeout, callback, state);
        }

        public Message EndRequest(IAsyncResult result)
        {
            // The cast requires a result produced by BeginRequest on this channel; any other
            // IAsyncResult throws InvalidCastException.
            TypedCompletedAsyncResult<Message> response = (TypedCompletedAsyncResult<Message>)result;
            return response.Data;
        }

        public EndpointAddress RemoteAddress
        {
            get { return m_remoteAddress; }
        }

        public Message Request(Message message, TimeSpan timeout)
        {
            // Passes the PW_To header name and namespace to PWModule.GetMessageHeader with its
            // flag set, before the fresh header carrying RemoteAddress.Uri is added under the same
            // name.
            PWModule.GetMessageHeader<Uri>(message, "PW_To", "Bentley.ProjectWise.WCF.PWTransport", true);
            message.Headers.Add(MessageHeader.CreateHeader("PW_To", "Bentley.ProjectWise.WCF.PWTransport", RemoteAddress.Uri));

            // Legacy status is queried separately for serializing here and for deserializing the
            // reply below.
            byte[] outputArray = PWModule.Serialize(message, m_encoder, PWModule.IsLegacySession_client( DmsSession.ID )); 
            // Send takes the session ID and the encoded bytes and returns the reply bytes, which
            // are decoded with the same encoder.
            byte[] inputArray = PWModule.Send(DmsSession.ID, outputArray);
            Message response = PWModule.Deserialize(inputArray, m_encoder, PWModule.IsLegacySession_client( DmsSession.ID ));
            return response;
        }

        public Message Request(Message message)
        {
            return this.Request(message, DefaultSendTimeout);
        }

        public Uri Via
        {
            get { return m_via; }
        }
        #endregion
    }
}
