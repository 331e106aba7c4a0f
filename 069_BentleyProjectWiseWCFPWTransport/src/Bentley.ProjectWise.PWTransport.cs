/*
 * Relays serialized SOAP messages between a native session layer and WCF endpoints listed in the
 * assembly's .config file. On the server side, ProcessRequest decodes the request bytes and finds
 * a relay node by the message's To address or its PW_To header. It then sends the message on a
 * cached duplex session channel keyed by session id and relay URI, and encodes either the reply or
 * a fault built from any exception. Send runs the client side: it hands bytes to a native entry
 * point and copies back the native buffer. The channel, binding and relay-node caches are static
 * and shared by every instance, each behind its own lock. Events expose each message just before
 * it is sent and after the reply arrives, and performance counters record timings and sizes.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.ServiceModel.Channels;
using System.Xml;
using System.ServiceModel;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Security;
using System.ServiceModel.Description;
using System.ServiceModel.Security;
using System.Configuration;
using System.IO;
using System.ServiceModel.MsmqIntegration;
using System.ServiceModel.Configuration;
using System.Reflection;
using Bentley.Logging;

namespace Bentley.ProjectWise.WCF.PWTransport
{
    /// <summary>
    /// Only the user name and the event subscribers belong to an instance. Every cache, counter and
    /// channel is static, so it is shared by all instances in the app domain.
    /// </summary>
    public class PWModule
    {
        /// <summary>
        /// Lazily filled caches. Once set, they are reused until the app domain ends or a setter
        /// replaces them.
        /// </summary>
        static string s_assemblyLocation = null;
        static string s_configLocation = null;
        static PWMessageEncoder s_messageEncoder = null;

        #region defs
        /// <summary>
        /// Raised by ProcessRequest after To has been set to the configured target and just before
        /// channel.Send, so handlers see the outgoing message as it will be sent.
        /// </summary>
        public event EventHandler<WCFMessageEventArgs> BeforeSendRequest;
        /// <summary>
        /// Raised from ProcessRequest's finally block, so it fires after a normal reply and also
        /// after a failure. After a failure the message is the fault built by ErrorHandler, and
        /// tokenMode may still be None if the failure came before the relay node's mode was read.
        /// </summary>
        public event EventHandler<WCFMessageEventArgs> AfterReceiveResponse;

        #endregion

        #region Constructors And Destructors
        /// <summary>
        /// The user name appears only in the diagnostic performance log lines written by
        /// ProcessRequest.
        /// </summary>
        public PWModule (string userName)
        {
            m_currentUserName = userName;
        }

        #endregion

        #region Interface

        /// <summary>
        /// The delegate is copied to a local before the null check, so a handler removed on another
        /// thread between the check and the call cannot cause a null invocation. The sender is
        /// always passed as null.
        /// </summary>
        public void OnBeforeSendRequest (Message message, TokenMode tokenMode)
        {
            EventHandler<WCFMessageEventArgs> handler = BeforeSendRequest;
            if (handler != null)
            {
                handler (null, new WCFMessageEventArgs (message, tokenMode));
            }
        }


        public void OnAfterReceiveResponse (Message message, TokenMode tokenMode)
        {
            EventHandler<WCFMessageEventArgs> handler = AfterReceiveResponse;
            if (handler != null)
            {
                handler (null, new WCFMessageEventArgs (message, tokenMode));
            }
        }

        /// <summary>
        /// Immutable payload for both events: the message together with the relay node's token
        /// mode.
        /// </summary>
        public class WCFMessageEventArgs : EventArgs
        {
            private Message message;
            private TokenMode tokenMode;

            public WCFMessageEventArgs(Message message, TokenMode tokenMode)
            {
                this.message = message;
                this.tokenMode = tokenMode;
            }

            public Message Message
            {
                get { return this.message; }
            }

            public TokenMode TokenMode
            {
                get
                {
                    return tokenMode;
                }
            }

        }

        #endregion

        #region Helpers

        /// <summary>
        /// Full path of the loaded assembly file. It is the base for the relay .config path, the
        /// file opened by ConfigurationManager, and part of the binding cache key.
        /// </summary>
        static string AssemblyLocation
        {
            get
            {
                if (s_assemblyLocation == null)
                {
                    s_assemblyLocation = System.Reflection.Assembly.GetAssembly (typeof (PWModule)).Location;
                }
                return s_assemblyLocation;
            }
        }


        /// <summary>
        /// The assembly path with ".config" appended, e.g. "a.dll" becomes "a.dll.config". Its
        /// write time decides when relay nodes are reloaded.
        /// </summary>
        static string ConfigLocation
        {
            get
            {
                if (s_configLocation == null)
                {
                    s_configLocation = string.Format ("{0}.config", AssemblyLocation);
                }
                return s_configLocation;
            }
        }

        /// <summary>
        /// Deliberately not cached: each call to GetRelayConfigElement reads the file's write time
        /// again so that edits to the config are noticed. FileInfo returns a fixed, very early
        /// timestamp instead of throwing when the file is missing.
        /// </summary>
        static DateTime ConfigLastModified
        {
            get
            {
                FileInfo fileInfo = new FileInfo (ConfigLocation);
                return fileInfo.LastWriteTime;
            }
        }


        static BufferManager m_bufferManager;
        static BufferManager BufferManager
        {
            get
            {
                if (m_bufferManager == null)
                {
                    // The pool limit is 16 bytes and the maximum buffer size is int.MaxValue, so
                    // buffers of any size can be taken but almost nothing is kept for reuse. Only
                    // the legacy Serialize path uses it.
                    m_bufferManager = BufferManager.CreateBufferManager (16, int.MaxValue);
                }
                return m_bufferManager;
            }
        }

        /// <summary>
        /// Encoder for the non-legacy path. The getter casts the factory's Encoder with "as", so a
        /// different encoder type leaves the field null and the factory is built again on the next
        /// read. The setter lets callers replace it.
        /// </summary>
        internal static PWMessageEncoder MessageEncoder
        {
            get
            {
                if (s_messageEncoder == null)
                {
                    PWMessageEncoderFactory factory = new PWMessageEncoderFactory ();
                    s_messageEncoder = factory.Encoder as PWMessageEncoder;
                }
                return s_messageEncoder;
            }
            set
            {
                s_messageEncoder = value;
            }
        }

        static MessageEncoder s_legacyMessageEncoder;
        /// <summary>
        /// A plain text WCF encoder built from default TextMessageEncodingBindingElement settings.
        /// Serialize uses it when a session is treated as legacy.
        /// </summary>
        public static MessageEncoder LegacyMessageEncoder
        {
            get
            {
                if (s_legacyMessageEncoder == null)
                {
                    TextMessageEncodingBindingElement encodingElement = new TextMessageEncodingBindingElement ();
                    MessageEncoderFactory factory = encodingElement.CreateMessageEncoderFactory ();
                    s_legacyMessageEncoder = factory.Encoder;
                }
                return s_legacyMessageEncoder;
            }
            set
            {
                s_legacyMessageEncoder = value;
            }
        }


        /// <summary>
        /// SOAP 1.2 with WS-Addressing 1.0. Only the legacy Deserialize path uses it, to read raw
        /// XML into a Message.
        /// </summary>
        internal static MessageVersion MessageVersion
        {
            get
            {
                return MessageVersion.Soap12WSAddressing10;

            }
        }

        static ILogger m_logger;
        internal static Bentley.Logging.ILogger Logger
        {
            get
            {
                if (m_logger == null)
                {
                    m_logger = LoggerFactory.createLogger ("wcf.pwtransport");
                }
                return m_logger;
            }
        }

        static PWPerfCountersHelper m_perCounters;
        /// <summary>
        /// Counters written by Serialize, Deserialize and ProcessRequest, plus the
        /// active-connection count kept by GetChannel and CloseChannelAndRemove.
        /// </summary>
        static PWPerfCountersHelper PerfCounters
        {
            get
            {
                if (m_perCounters == null)
                {
                    m_perCounters = PWPerfCountersHelper.Create (false);
                }
                return m_perCounters;
            }
        }

        /// <summary>
        /// Returns whatever the logger returns. Every caller shown here ignores that value.
        /// </summary>
        private static int LogMessage (string message, Bentley.Logging.SEVERITY severity)
        {
            return PWModule.Logger.message (severity, message);
        }

        #endregion

        #region DMS



        /// <summary>
        /// Imported by ordinal. It receives the request in unmanaged memory and returns a natively
        /// allocated reply buffer with its length. Send treats any non-zero return as an error code
        /// and frees the reply with dmsFree.
        /// </summary>
        [DllImport (@"wcfapicl.dll", EntryPoint = "#2", SetLastError = false, CharSet = CharSet.Unicode, ThrowOnUnmappableChar = false, BestFitMapping = false, PreserveSig = true, CallingConvention = CallingConvention.Winapi, ExactSpelling = false), SuppressUnmanagedCodeSecurity]
        public extern static int dmsWcfSendMessage (ref ulong session, IntPtr requestMessage, int requestMessageLength, out IntPtr responseMessage, out int responseMessageLength);

        /// <summary>
        /// Called by ResetServerSession, which maps a non-zero return to false.
        /// </summary>
        [DllImport (@"wcfapicl.dll", EntryPoint = "#1", SetLastError = false, CharSet = CharSet.Unicode, ThrowOnUnmappableChar = false, BestFitMapping = false, PreserveSig = true, CallingConvention = CallingConvention.Winapi, ExactSpelling = false), SuppressUnmanagedCodeSecurity]
        public extern static int dmsWcfResetSession (ref ulong session, string uri);

        /// <summary>
        /// Releases the reply buffers returned by dmsWcfSendMessage; Send calls it from its finally
        /// block.
        /// </summary>
        [DllImport (@"dmsapicl.dll", SetLastError = false, CharSet = CharSet.Unicode, ThrowOnUnmappableChar = false, BestFitMapping = false, PreserveSig = true, CallingConvention = CallingConvention.Winapi, ExactSpelling = false), SuppressUnmanagedCodeSecurity]
        public extern static void dmsFree (IntPtr memBlock);

        [DllImport (@"dmscli.dll", SetLastError = false, CharSet = CharSet.Unicode, ThrowOnUnmappableChar = false, BestFitMapping = false, PreserveSig = true, CallingConvention = CallingConvention.Winapi, ExactSpelling = false), SuppressUnmanagedCodeSecurity]
        public extern static bool aaApi_GetCurrentSession2 (ref ulong session);

        [DllImport (@"dmscli.dll", SetLastError = false, CharSet = CharSet.Unicode, ThrowOnUnmappableChar = false, BestFitMapping = false, PreserveSig = true, CallingConvention = CallingConvention.Winapi, ExactSpelling = false), SuppressUnmanagedCodeSecurity]
        public extern static bool aaApi_SetCurrentSession (ulong session);

        /// <summary>
        /// Used by IsLegacySession_client. A true return means the four out values hold the server
        /// version parts.
        /// </summary>
        [DllImport (@"dmscli.dll", SetLastError = false, CharSet = CharSet.Unicode, ThrowOnUnmappableChar = false, BestFitMapping = false, PreserveSig = true, CallingConvention = CallingConvention.Winapi, ExactSpelling = false), SuppressUnmanagedCodeSecurity]
        public extern static bool aaApi_GetServerVersion (out uint pRelease, out uint pMajor, out uint pMinor, out uint pSubMinor);

        #endregion



        #region Legacy

        private string m_currentUserName;

        /// <summary>
        /// Caches the client-side legacy decision per session id, so the native version query runs
        /// at most once for each session.
        /// </summary>
        static Dictionary<ulong, bool> m_legacySessions;

        static Version minRequiredVersion = new Version (8, 11, 11, 500);

        static Dictionary<ulong, bool> LegacySessions
        {
            get
            {
                if (m_legacySessions == null)
                {
                    m_legacySessions = new Dictionary<ulong, bool> ();
                }
                return m_legacySessions;
            }
        }


        /// <summary>
        /// The session id is ignored here; only the client version supplied by the caller decides.
        /// </summary>
        public static bool IsLegacySession_server (ulong dmsSession, Version clientVersion)
        {
            return (clientVersion < minRequiredVersion);
        }

        public static bool IsLegacySession_client (ulong dmsSession)
        {
            if (!LegacySessions.ContainsKey (dmsSession))
            {
                uint major1 = 0;
                uint major2 = 0;
                uint minor1 = 0;
                uint minor2 = 0;
                bool value = false;
                if (aaApi_GetServerVersion (out major1, out major2, out minor1, out minor2))
                {
                    Version serverVersion = new Version ((int) major1, (int) major2, (int) minor1, (int) minor2);
                    if (serverVersion < minRequiredVersion)
                    {
                        value = true;
                    }
                }
                LegacySessions[dmsSession] = value;
            }

            return LegacySessions[dmsSession];
        }

        #endregion

        #region Transport

        /// <summary>
        /// The client-side round trip. The request is copied into unmanaged memory, the native send
        /// is called, and the reply is copied back into a managed array. A non-zero native result
        /// becomes a CommunicationException, which is logged and rethrown. A reply of zero length
        /// yields an empty array rather than null.
        /// </summary>
        public static byte[] Send (ulong dmsSession, byte[] request)
        {
            LogMessage (string.Format ("SessionId: {1}; Send called. ({0} bytes)...", request != null ? request.Length.ToString () : "<null>", dmsSession), SEVERITY.SEV_Debug);

            // The allocation happens before the try, so the finally block always has a valid
            // pointer to free.
            IntPtr pReqMessage = Marshal.AllocHGlobal (request.Length);
            // Stays Zero unless the native call sets it, which lets the finally block skip dmsFree
            // when there is no native buffer.
            IntPtr pResMessage = IntPtr.Zero;
            int resLength;
            byte[] response = null;
            int ret;

            try
            {
                ret = 0;

                Marshal.Copy (request, 0, pReqMessage, request.Length);

                ret = dmsWcfSendMessage (ref dmsSession, pReqMessage, request.Length, out pResMessage, out resLength);

                if (ret != 0)
                {
                    throw new CommunicationException (string.Format ("DMS exception. Error code: {0}", ret));
                }

                if (resLength > 0)
                {
                    response = new byte[resLength];
                    Marshal.Copy (pResMessage, response, 0, resLength);
                }
                else
                {
                    response = new byte[0];
                }

            }
            catch (Exception e)
            {
                LogMessage (e.ToString (), SEVERITY.SEV_Error);
                throw e;
            }
            finally
            {
                Marshal.FreeHGlobal (pReqMessage);
                if (pResMessage != IntPtr.Zero)
                {
                    dmsFree (pResMessage);
                }
            }

            LogMessage (string.Format ("SessionId: {1}; Received response. ({0} bytes)...", response != null ? response.Length.ToString () : "<null>", dmsSession), SEVERITY.SEV_Debug);

            return response;
        }

        /// <summary>
        /// Returns true for legacy sessions, because no native reset is attempted for them.
        /// Otherwise it returns true only when the native call returns 0.
        /// </summary>
        public static bool ResetServerSession (ulong dmsSession, string uri)
        {
            int ret = 0;
            if (!IsLegacySession_client (dmsSession))
            {
                ret = dmsWcfResetSession (ref dmsSession, uri);
            }
            if (ret != 0)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Relays one request on the server side. The client version decides whether the session is
        /// legacy, and that single choice sets both how the request is decoded and how the response
        /// is encoded. Any failure after decoding is turned into a fault reply tied to the request,
        /// and the cached channel for the session and relay pair is closed so the next call opens a
        /// fresh one. An exception thrown by Deserialize itself is not caught here and reaches the
        /// caller.
        /// </summary>
        public byte[] ProcessRequest (ulong dmsSession, byte[] request, Version clientVersion)
        {
            if (PWModule.Logger.isSeverityEnabled (SEVERITY.SEV_Diagnostic))
            {
                LogMessage (string.Format ("Performance Log SessionId: {0}, UserId: {1}; ProcessRequest () Started.", dmsSession, m_currentUserName), SEVERITY.SEV_Diagnostic);
            }

            // is legacy?
            bool isLegacySession = IsLegacySession_server (dmsSession, clientVersion);

            // deserialization
            Message requestMessage = Deserialize (request, MessageEncoder, isLegacySession);

            Message responseMessage = null;

            TokenMode tokenMode = TokenMode.None;

            PWRelayConfigurationElement elem = null;
            Boolean error = false;
            try
            {
                Uri to;
                // When To or RelatesTo is missing, the PW_To header supplies the relay key and is
                // removed from the message. Otherwise the message's own To is the key. If the
                // header is also absent, to is null and the resulting exception is returned as a
                // fault like any other failure.
                if (null == requestMessage.Headers.To || (null == requestMessage.Headers.RelatesTo))
                    to = GetMessageHeader<Uri> (requestMessage, "PW_To", "Bentley.ProjectWise.WCF.PWTransport", true);
                else
                    to = requestMessage.Headers.To;
                // The URI's string form must match a configured relayUri string exactly.
                elem = GetRelayConfigElement (to.ToString ());


                // assign Target Address
                if (null == requestMessage.Headers.RelatesTo)
                {
                    // Only requests, which have no RelatesTo, are readdressed to the configured
                    // target. Messages that already relate to another message keep their To.
                    requestMessage.Headers.To = elem.TargetUri;
                }

                // Create Binding
                System.ServiceModel.Channels.Binding binding = GetBinding (elem.Binding, elem.BindingConfiguration, AssemblyLocation);

                // Get channel
                IDuplexSessionChannel channel = GetChannel (dmsSession, binding, elem);

                // tokenMode is read only after the binding and channel are obtained, so failures
                // before this point report TokenMode.None to AfterReceiveResponse.
                tokenMode = elem.TokenMode;
                // BeforeSendRequest Notification Event
                OnBeforeSendRequest (requestMessage, tokenMode);

                // bounce
                WriteMsgToLog ("Process_Request:", requestMessage);

                if (PWModule.Logger.isSeverityEnabled (SEVERITY.SEV_Diagnostic))
                {
                    LogMessage (string.Format ("Performance Log SessionId: {0}, UserId: {1}; Process-ChannelTarget () Started.", dmsSession, m_currentUserName), SEVERITY.SEV_Diagnostic);
                }

                // Start stopWatch
                DateTime sendStart = DateTime.Now;

                channel.Send (requestMessage);

                // Collect send stats
                DateTime sendStop = DateTime.Now;
                // Each call overwrites the raw values, so the counters hold the last request's
                // send time in milliseconds and its byte length, not running totals.
                PerfCounters.SendTime.RawValue = (long) Math.Round ((sendStop - sendStart).TotalMilliseconds);
                PerfCounters.SendTimeBase.RawValue = request.LongLength;

                // Start stopWatch
                DateTime receiveStart = DateTime.Now;

                // Waits for at most the binding's ReceiveTimeout. A timeout throws and is handled
                // by the catch below like any other failure.
                responseMessage = channel.Receive (binding.ReceiveTimeout);

                // stopWatch
                DateTime receiveStop = DateTime.Now;

                PerfCounters.ReceiveTime.RawValue = (long) Math.Round ((receiveStop - receiveStart).TotalMilliseconds);

                if (PWModule.Logger.isSeverityEnabled (SEVERITY.SEV_Diagnostic))
                {
                    LogMessage (string.Format ("Performance Log SessionId: {0}, UserId: {1}; Process-ChannelTarget () Completed.", dmsSession, m_currentUserName), SEVERITY.SEV_Diagnostic);
                }
            }
            catch (Exception e)
            {
                LogMessage (e.ToString (), SEVERITY.SEV_Error);

                // The exception becomes a fault message, and RelatesTo is set to the request's
                // MessageId so the caller can match the fault to its request.
                responseMessage = ErrorHandler.ExceptionToMessage (e);

                responseMessage.Headers.RelatesTo = requestMessage.Headers.MessageId;

                error = true;
            }
            finally
            {
                // elem is null when the failure came before a relay node was found, in which case
                // there is no channel key to close.
                if (error && (elem != null))
                {
                    string key = GetChannelKeyString (dmsSession, elem);
                    CloseChannelAndRemove (key);
                }

                // AfterReceiveResponse Notification Event
                OnAfterReceiveResponse (responseMessage, tokenMode);
            }

            WriteMsgToLog ("Process_Response:", responseMessage);

            // Uses the same legacy flag as the request, so a legacy client gets a text-encoded
            // reply.
            byte[] serializedResponse = PWModule.Serialize (responseMessage, MessageEncoder, isLegacySession);

            PerfCounters.ReceiveTimeBase.RawValue = serializedResponse.LongLength;

            if (PWModule.Logger.isSeverityEnabled (SEVERITY.SEV_Diagnostic))
            {
                LogMessage (string.Format ("Performance Log SessionId: {0}, UserId: {1}; ProcessRequest () Completed.", dmsSession, m_currentUserName), SEVERITY.SEV_Diagnostic);
            }

            return serializedResponse;
        }

        /// <summary>
        /// Builds the full message text only when debug severity is enabled, because
        /// Message.ToString renders the whole message.
        /// </summary>
        private static void WriteMsgToLog (String title, Message msg)
        {
            if (PWModule.Logger.isSeverityEnabled (SEVERITY.SEV_Debug))
            {
                StringBuilder contents = new StringBuilder ();

                contents.Append (string.Format ("\r\n\r\n\r\n<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<{0}>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>\r\n{1}\r\n<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>\r\n\r\n", title, msg.ToString ()));

                LogMessage (contents.ToString (), SEVERITY.SEV_Debug);
            }
        }


        #endregion

        #region Channels

        /// <summary>
        /// Open channels keyed by "relayUri/sessionId". Each session gets one channel per relay
        /// node, and later requests in that session reuse it.
        /// </summary>
        private static Dictionary<string, IDuplexSessionChannel> s_aliveChannels = new Dictionary<string, IDuplexSessionChannel> ();
        private static object s_aliveChannelsLock = new object ();

        /// <summary>
        /// Set when relay config is reloaded, so that GetBinding discards every cached binding on
        /// its next call.
        /// </summary>
        private static bool needRefreshBindings = false;
        private static object bindingsLock = new object ();

        /// <summary>
        /// Returns a cached channel only while it is Opened; a cached channel in any other state is
        /// closed and dropped. A new channel is created and opened outside the lock, so two threads
        /// can race on the same key. The loser finds the winner's channel, closes its own and
        /// returns the winner's, which keeps one channel and one ActiveConnections increment per
        /// key.
        /// </summary>
        private static IDuplexSessionChannel GetChannel (ulong dmsSession, Binding binding, PWRelayConfigurationElement configElement)
        {
            string keyString = GetChannelKeyString (dmsSession, configElement);

            IDuplexSessionChannel channel = null;
            lock (s_aliveChannelsLock)
            {
                if (s_aliveChannels.ContainsKey (keyString))
                {
                    channel = s_aliveChannels[keyString];
                    if (channel.State != CommunicationState.Opened)
                    {
                        CloseChannel (channel);
                        channel = null;
                        s_aliveChannels.Remove (keyString);
                    }
                }
            }
            if (channel == null)
            {
                // Create new channel
                channel = CreateChannel (configElement.TargetUri, binding);
                channel.Open ();
                // Subscribed only after a successful Open. CloseChannel removes the same handler
                // before closing.
                channel.Faulted += new EventHandler (channel_Faulted);

                IDuplexSessionChannel existing = null;
                lock (s_aliveChannelsLock)
                {
                    if (!s_aliveChannels.TryGetValue (keyString, out existing))
                        s_aliveChannels.Add (keyString, channel);
                }

                if (existing != null)
                {
                    CloseChannel (channel);
                    channel = existing;
                }
                else
                    PerfCounters.ActiveConnections.Increment ();
            }

            return channel;
        }

        /// <summary>
        /// A faulted channel is dropped from the cache by identity. CloseChannel does not call
        /// Close on a Faulted channel, so here it only detaches the handler.
        /// </summary>
        static void channel_Faulted (object sender, EventArgs e)
        {
            IDuplexSessionChannel channel = sender as IDuplexSessionChannel;
            if (channel == null)
                return;

            LogMessage (string.Format ("channel_Faulted: {0}", channel.RemoteAddress), SEVERITY.SEV_Warning);

            CloseChannelAndRemove (channel);
        }

        /// <summary>
        /// Finds the key by a linear search for this exact channel instance under the lock. If the
        /// channel is no longer cached, for example because it was already removed, nothing
        /// happens.
        /// </summary>
        private static void CloseChannelAndRemove (IDuplexSessionChannel channel)
        {
            string channelKeyString = null;

            lock (s_aliveChannelsLock)
            {
                foreach (string key in s_aliveChannels.Keys)
                {
                    IDuplexSessionChannel channelInDict = s_aliveChannels[key];
                    if (channelInDict == channel)
                    {
                        channelKeyString = key;
                        break;
                    }
                }
            }
            if (channelKeyString != null)
            {
                CloseChannelAndRemove (channelKeyString);
            }
        }

        /// <summary>
        /// Removal happens under the lock but Close happens outside it, so a slow close does not
        /// block other sessions. The counter is decremented only when the key was present, matching
        /// the single increment in GetChannel. An absent key passes null to CloseChannel, which
        /// returns at once.
        /// </summary>
        private static void CloseChannelAndRemove (string key)
        {
            IDuplexSessionChannel channel = null;
            lock (s_aliveChannelsLock)
            {
                if (s_aliveChannels.ContainsKey (key))
                {
                    channel = s_aliveChannels[key];
                    s_aliveChannels.Remove (key);

                    PerfCounters.ActiveConnections.Decrement ();

                }
            }

            CloseChannel (channel);
        }


        public static void CloseChannelsForSession (ulong dmsSession)
        {
            PWModule.CloseChannelsForSession (dmsSession, null);
        }

        /// <summary>
        /// With no uri, a key is built for every relay node loaded so far and this session's
        /// channel is closed for each. The keys are collected under the config lock and closed
        /// after it is released. If config has never been read, nothing is closed. With a uri, the
        /// string must parse as a Uri and format exactly like the configured relayUri for its key
        /// to match.
        /// </summary>
        public static void CloseChannelsForSession (ulong dmsSession, string uri)
        {
            LogMessage (string.Format ("CloseChannelsForSession: {0}", dmsSession), SEVERITY.SEV_Debug);

            List<string> keyStrings = new List<string> ();
            if (String.IsNullOrEmpty (uri))
            {
                lock (s_relayConfigElementsLock)
                {
                    foreach (string rUri in s_relayConfigElements.Keys)
                    {
                        PWRelayConfigurationElement conElem = s_relayConfigElements[rUri];
                        string keyString = GetChannelKeyString (dmsSession, conElem);
                        keyStrings.Add (keyString);
                    }
                }

                foreach (string keyString in keyStrings)
                {
                    CloseChannelAndRemove (keyString);
                }
            }
            else
            {
                Uri releyNode = new Uri (uri);
                CloseChannelAndRemove (GetChannelKeyString (dmsSession, releyNode));
            }
        }

        private static string GetChannelKeyString (ulong dmsSession, Uri uri)
        {
            return string.Format ("{1}/{0}", dmsSession, uri);
        }

        private static string GetChannelKeyString (ulong dmsSession, PWRelayConfigurationElement configElement)
        {
            return GetChannelKeyString (dmsSession, configElement.RelayUri);
        }

        private static SortedDictionary<string, Binding> bindingsHash;
        /// <summary>
        /// Bindings are cached per binding name, binding configuration name and assembly path, e.g.
        /// "netTcp|cfg|a.dll". The whole cache is dropped after a relay config reload, so edited
        /// binding settings take effect.
        /// </summary>
        private static Binding GetBinding (string binding, string bindingConfig, string assemblyLocation)
        {
            string keyString = string.Format ("{0}|{1}|{2}", binding, bindingConfig, assemblyLocation);

            lock (bindingsLock)
            {
                if (bindingsHash == null || needRefreshBindings)
                {
                    bindingsHash = new SortedDictionary<string, Binding> ();
                    needRefreshBindings = false;
                }

                if (!bindingsHash.ContainsKey (keyString))
                {
                    Binding newBinding = PWRelayConfigurationHelperClass.CreateBinding (binding, bindingConfig, assemblyLocation);
                    bindingsHash[keyString] = newBinding;
                }
            }

            return bindingsHash[keyString];
        }


        /// <summary>
        /// The Faulted handler is removed first so this close cannot trigger channel_Faulted. Close
        /// is skipped for channels that are already closed, closing or faulted. Any exception from
        /// Close is logged as a warning and swallowed, so callers that use this in cleanup do not
        /// throw.
        /// </summary>
        private static void CloseChannel (IDuplexSessionChannel channel)
        {
            if (channel == null)
                return;

            try
            {
                channel.Faulted -= new EventHandler (channel_Faulted);
                
                if ((channel.State != CommunicationState.Closed) && (channel.State != CommunicationState.Closing) && (channel.State != CommunicationState.Faulted))
                {
                    PWModule.LogMessage (string.Format ("Closing channel: {0}", channel.RemoteAddress), SEVERITY.SEV_Debug);
                    channel.Close ();
                }
            }
            catch (Exception ex)
            {
                PWModule.LogMessage ("Exception while closing channel: " + ex.Message, SEVERITY.SEV_Warning);
            }
        }
        #endregion

        #region Relay Config Helper

        /// <summary>
        /// Relay nodes keyed by the relayUri string. A reload adds or replaces entries but never
        /// clears the dictionary, so nodes deleted from the file stay cached.
        /// </summary>
        private static SortedDictionary<String, PWRelayConfigurationElement> s_relayConfigElements = new SortedDictionary<string, PWRelayConfigurationElement> ();
        /// <summary>
        /// Starts at MinValue so that the first lookup always loads the config.
        /// </summary>
        private static DateTime s_lastReadModifiedDate = DateTime.MinValue;
        private static object s_relayConfigElementsLock = new object ();


        /// <summary>
        /// Reloads every node when the config file is newer than the last load; otherwise it serves
        /// from the cache. A node missing relayUri, targetUri, binding or bindingConfiguration
        /// throws ConfigurationErrorsException and stops the loop, leaving earlier nodes stored.
        /// The load time was already recorded, so the file is not read again until it changes. An
        /// unknown uri throws KeyNotFoundException, and ProcessRequest turns both errors into fault
        /// replies.
        /// </summary>
        private static PWRelayConfigurationElement GetRelayConfigElement (String uri)
        {
            PWRelayConfigurationElement retVal;
            lock (s_relayConfigElementsLock)
            {
                // do not cache XML config object - will hold file handle and will not release it even
                // when app domain is unloaded/reloaded
                if (s_lastReadModifiedDate < ConfigLastModified)
                {
                    LogMessage ("Loading relay config nodes.", SEVERITY.SEV_Diagnostic);

                    needRefreshBindings = true;
                    s_lastReadModifiedDate = ConfigLastModified;
                    /* clients using procotol bridge are opening two instances of the same config node
                     * One for the "http" conversation and another for the "pwsqlsrv" opening the DB connections.
                     * this is to have both instances (interface) run on port 80 (using DistributedAuth). I might be wrong
                     * but i believe the config object holds the config file handle and will not release it so we'll not be able to
                     * read it or actually lock it if we insist on using "System.Configuration.ConfigurationManager.OpenMappedExeConfiguration"
                     */
                    Configuration config = ConfigurationManager.OpenExeConfiguration (AssemblyLocation);
                    // The cast fails if the section is not a PWRelayConfigurationSection. If the
                    // section is absent, configGroup is null and reading RelayNodes throws.
                    PWRelayConfigurationSection configGroup = (PWRelayConfigurationSection) config.GetSection ("PWRelayConfiguration");

                    ConfigurationElementCollection collection = configGroup.RelayNodes;

                    foreach (PWRelayConfigurationElement item in collection)
                    {
                        if (null == item.RelayUri)
                        {
                            throw new ConfigurationErrorsException ("Invalid relay node configuration. [relayUri] property cannot be empty or missing.");
                        }

                        if (null == item.TargetUri)
                        {
                            throw new ConfigurationErrorsException ("Invalid relay node configuration. [targetUri] property cannot be empty or missing.");
                        }

                        if (null == item.Binding)
                        {
                            throw new ConfigurationErrorsException ("Invalid relay node configuration. [binding] property cannot be empty or missing.");
                        }

                        if (null == item.BindingConfiguration)
                        {
                            throw new ConfigurationErrorsException ("Invalid relay node configuration. [bindingConfiguration] property cannot be empty or missing.");
                        }

                        s_relayConfigElements[item.RelayUri.ToString ()] = item;
                    }
                }

                if (!s_relayConfigElements.ContainsKey (uri))
                {
                    throw new KeyNotFoundException (string.Format ("Unable to find a RelayConfig node with 'relayUri'= '{0}'", uri));
                }
                retVal = s_relayConfigElements[uri];
            }



            return retVal;
        }


        /// <summary>
        /// Builds and opens a new channel factory for every channel. The factory is not kept; the
        /// channel is addressed to uri and also uses uri as its via.
        /// </summary>
        private static IDuplexSessionChannel CreateChannel (Uri uri, Binding binding)
        {
            IChannelFactory<IDuplexSessionChannel> channelFactory = null;

            channelFactory = binding.BuildChannelFactory<IDuplexSessionChannel> (uri);

            channelFactory.Open ();
            LogMessage (string.Format ("Opened channel to '{0}' using {1} binding.", uri.ToString (), binding.Name), SEVERITY.SEV_Diagnostic);

            IDuplexSessionChannel channel = channelFactory.CreateChannel (new EndpointAddress (uri), uri);
            return channel;
        }
        #endregion

        #region Serializers

        /// <summary>
        /// The legacy path writes with the text encoder into a buffer from the BufferManager,
        /// copies Count bytes out and records no counters. The non-legacy path writes with the
        /// given encoder to a MemoryStream and records the time and output size. Any exception on
        /// either path is wrapped in a PWTransportException.
        /// </summary>
        public static byte[] Serialize (Message msg, PWMessageEncoder encoder, bool useLegacySerialization)
        {
            try
            {
                byte[] serializedMessage;

                if (useLegacySerialization)
                {
                    ArraySegment<byte> buffer = LegacyMessageEncoder.WriteMessage (msg, int.MaxValue, BufferManager);
                    serializedMessage = new byte[buffer.Count];
                    Array.Copy (buffer.Array, serializedMessage, buffer.Count);
                    return serializedMessage;
                }

                DateTime serializationStart = DateTime.Now;

                MemoryStream buf = new MemoryStream ();

                encoder.WriteMessage (msg, buf);

                buf.Position = 0;

                serializedMessage = buf.ToArray ();


                DateTime serializationStop = DateTime.Now;
                PerfCounters.SerializationTime.RawValue = (long) Math.Round ((serializationStop - serializationStart).TotalMilliseconds);

                PerfCounters.SerializationTimeBase.RawValue = serializedMessage.LongLength;

                return serializedMessage;
            }
            catch (Exception e)
            {
                throw new PWTransportException ("Unable to serialize response message.", e);
            }
        }
        /// <summary>
        /// Forces the legacy path, so the text encoder is used and the encoder argument does not
        /// affect the output.
        /// </summary>
        public static byte[] Serialize (Message msg, PWMessageEncoder encoder)
        {
            return PWModule.Serialize (msg, encoder, true);
        }
        /// <summary>
        /// Chains through the two-argument overload and therefore also produces legacy text
        /// encoding.
        /// </summary>
        public static byte[] Serialize (Message msg)
        {
            return PWModule.Serialize (msg, PWModule.MessageEncoder);
        }

        /// <summary>
        /// The legacy path parses the raw XML as a SOAP 1.2 / WS-Addressing 1.0 message without an
        /// encoder. The non-legacy path decodes with the given encoder and records the time and
        /// input size. Unlike Serialize, exceptions here are not wrapped.
        /// </summary>
        public static Message Deserialize (byte[] bytes, MessageEncoder encoder, bool useLegacySerialization)
        {
            Message message;

            if (useLegacySerialization)
            {
                MemoryStream xmlStream = new MemoryStream (bytes, 0, bytes.Length);
                message = Message.CreateMessage (XmlReader.Create (xmlStream), int.MaxValue, MessageVersion);
                return message;
            }

            DateTime deSerializationStart = DateTime.Now;

            MemoryStream buf = new MemoryStream (bytes, 0, bytes.Length);
            message = encoder.ReadMessage (buf, int.MaxValue);

            // Collect Timer results
            DateTime deSerializationStop = DateTime.Now;

            PerfCounters.DeSerializationTime.RawValue = (long) Math.Round ((deSerializationStop - deSerializationStart).TotalMilliseconds);
            PerfCounters.DeSerializationTimeBase.RawValue = bytes.LongLength;


            return message;
        }
        /// <summary>
        /// Forces the legacy XML path, so the encoder argument is not used.
        /// </summary>
        public static Message Deserialize (byte[] bytes, MessageEncoder encoder)
        {
            return Deserialize (bytes, encoder, true);
        }

        public static Message Deserialize (byte[] bytes)
        {
            return PWModule.Deserialize (bytes, MessageEncoder);
        }

        #endregion

        #region Message Header Getter

        /// <summary>gets a specific header from a WCF message.
        /// </summary>
        /// <returns>The header</returns>
        public static T GetMessageHeader<T> (Message message, string name, string ns)
        {
            // FindHeader gives -1 when no header matches the name and namespace, and the method
            // then returns default(T), which is null for reference types such as Uri.
            int index;
            index = message.Headers.FindHeader (name, ns);
            if (index > -1)
            {
                T header = message.Headers.GetHeader<T> (index);
                return header;
            }
            else
                return default (T);
        }

        /// <summary>gets a specific header from a WCF message.
        /// </summary>
        /// <returns>The header</returns>
        public static T GetMessageHeader<T> (Message message, string name, string ns, bool getAndRemove)
        {
            // With getAndRemove set, the header is removed after being read. ProcessRequest uses
            // this so PW_To is not forwarded to the target.
            int index;
            index = message.Headers.FindHeader (name, ns);
            if (index > -1)
            {
                T header = message.Headers.GetHeader<T> (index);
                if (getAndRemove)
                    message.Headers.RemoveAt (index);

                return header;
            }
            else
                return default (T);
        }
        #endregion
    }
}
