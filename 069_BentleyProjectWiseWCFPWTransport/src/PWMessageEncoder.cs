/*
 * Wraps WCF's binary message encoder for the pw transport. Reads, writes, content type and media
 * type all pass through to an encoder made from a default BinaryMessageEncodingBindingElement.
 * MessageVersion, by contrast, is reported from PWModule. PWMessageEncoderFactory holds one such
 * encoder and reports the same version.
 */
using System;
using System.IO;
using System.ServiceModel.Channels;

namespace Bentley.ProjectWise.WCF.PWTransport
{
    /// <summary>
    /// The transport's own (non-legacy) message encoding: WCF's binary encoding of SOAP 1.2 / WS-Addressing 1.0
    /// messages, which the DMS session carries as a byte block.
    /// </summary>
    public class PWMessageEncoder : MessageEncoder
    {
        private readonly MessageEncoder m_inner;

        internal PWMessageEncoder()
        {
            BinaryMessageEncodingBindingElement binary = new BinaryMessageEncodingBindingElement();
            // The inner encoder uses the binary element's defaults, because no property of the
            // element is set before the factory is created.
            m_inner = binary.CreateMessageEncoderFactory().Encoder;
        }

        public override string ContentType
        {
            get { return m_inner.ContentType; }
        }

        public override string MediaType
        {
            get { return m_inner.MediaType; }
        }

        /// <summary>
        /// Taken from PWModule rather than the inner encoder, matching what
        /// PWTransportBindingElement.GetProperty and the factory report.
        /// </summary>
        public override MessageVersion MessageVersion
        {
            get { return PWModule.MessageVersion; }
        }

        public override bool IsContentTypeSupported(string contentType)
        {
            return m_inner.IsContentTypeSupported(contentType);
        }

        /// <summary>
        /// Reads and writes delegate unchanged, so size limits, buffer handling and binary format
        /// errors are entirely the inner encoder's.
        /// </summary>
        public override Message ReadMessage(ArraySegment<byte> buffer, BufferManager bufferManager, string contentType)
        {
            return m_inner.ReadMessage(buffer, bufferManager, contentType);
        }

        public override Message ReadMessage(Stream stream, int maxSizeOfHeaders, string contentType)
        {
            return m_inner.ReadMessage(stream, maxSizeOfHeaders, contentType);
        }

        public override ArraySegment<byte> WriteMessage(Message message, int maxMessageSize, BufferManager bufferManager, int messageOffset)
        {
            return m_inner.WriteMessage(message, maxMessageSize, bufferManager, messageOffset);
        }

        public override void WriteMessage(Message message, Stream stream)
        {
            m_inner.WriteMessage(message, stream);
        }
    }

    /// <summary>Makes the transport's message encoder.</summary>
    public class PWMessageEncoderFactory : MessageEncoderFactory
    {
        /// <summary>
        /// Built once per factory, so Encoder returns the same instance on every call.
        /// </summary>
        private readonly PWMessageEncoder m_encoder = new PWMessageEncoder();

        public override MessageEncoder Encoder
        {
            get { return m_encoder; }
        }

        public override MessageVersion MessageVersion
        {
            get { return PWModule.MessageVersion; }
        }
    }
}
