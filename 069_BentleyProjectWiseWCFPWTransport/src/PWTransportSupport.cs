using System;
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace Bentley.ProjectWise.WCF.PWTransport
{
    /// <summary>How a relay node passes the caller's identity on to its target (relay configuration "tokenMode").</summary>
    public enum TokenMode
    {
        None = 0
    }

    /// <summary>A failure of the transport itself (encoding, decoding).</summary>
    [Serializable]
    public class PWTransportException : CommunicationException
    {
        public PWTransportException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }

    /// <summary>Turns a failure of the relay into the fault message that goes back to the caller.</summary>
    internal static class ErrorHandler
    {
        internal static Message ExceptionToMessage(Exception e)
        {
            MessageFault fault = MessageFault.CreateFault(FaultCode.CreateReceiverFaultCode("RelayFailed", "Bentley.ProjectWise.WCF.PWTransport"),
                                                          new FaultReason(e.Message));
            return Message.CreateMessage(PWModule.MessageVersion, fault, PWModule.MessageVersion.Addressing.FaultAction());
        }

        private static string FaultAction(this AddressingVersion addressing)
        {
            return addressing == AddressingVersion.WSAddressing10
                ? "http://www.w3.org/2005/08/addressing/soap/fault"
                : "http://schemas.xmlsoap.org/ws/2004/08/addressing/fault";
        }
    }

    /// <summary>The DMS session (of the DMS client) whose connection carries the messages.</summary>
    public class DmsSession
    {
        public DmsSession(ulong id)
        {
            ID = id;
        }

        public ulong ID { get; private set; }

        /// <summary>The client's current session, or null where there is none.</summary>
        public static DmsSession Current
        {
            get
            {
                ulong session = 0;
                return PWModule.aaApi_GetCurrentSession2(ref session) ? new DmsSession(session) : null;
            }
        }
    }

    /// <summary>An asynchronous operation that was done when it began.</summary>
    internal class CompletedAsyncResult : IAsyncResult
    {
        private readonly object m_state;

        public CompletedAsyncResult(AsyncCallback callback, object state)
        {
            m_state = state;
            if (callback != null)
            {
                callback(this);
            }
        }

        public static void End(IAsyncResult result)
        {
            if (!(result is CompletedAsyncResult))
            {
                throw new ArgumentException("Not a result of this channel.", "result");
            }
        }

        public object AsyncState { get { return m_state; } }
        public System.Threading.WaitHandle AsyncWaitHandle { get { return new System.Threading.ManualResetEvent(true); } }
        public bool CompletedSynchronously { get { return true; } }
        public bool IsCompleted { get { return true; } }
    }

    /// <summary>A completed asynchronous operation with its result.</summary>
    internal class TypedCompletedAsyncResult<T> : CompletedAsyncResult
    {
        public TypedCompletedAsyncResult(T data, AsyncCallback callback, object state)
            : base(null, state)
        {
            Data = data;
            if (callback != null)
            {
                callback(this);
            }
        }

        public T Data { get; private set; }
    }
}
