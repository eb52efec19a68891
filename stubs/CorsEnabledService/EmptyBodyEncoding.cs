// Part of the stand-in for the CorsEnabledService WCF hosting library: the message encoding of its endpoints, the web
// encoding of WebHttpBinding, where a JSON request without body is read as the empty object "{}" (Mono's web encoder
// throws on it on the listener thread, which ends the process).
using System;
using System.IO;
using System.ServiceModel.Channels;
using System.Text;

namespace CorsEnabledService
{
    internal class EmptyBodyEncodingBindingElement : MessageEncodingBindingElement
    {
        private readonly MessageEncodingBindingElement m_oInner;

        internal EmptyBodyEncodingBindingElement(MessageEncodingBindingElement p_oInner)
        {
            m_oInner = p_oInner;
        }

        public override MessageVersion MessageVersion
        {
            get { return m_oInner.MessageVersion; }
            set { m_oInner.MessageVersion = value; }
        }

        public override BindingElement Clone()
        {
            return new EmptyBodyEncodingBindingElement((MessageEncodingBindingElement)m_oInner.Clone());
        }

        public override MessageEncoderFactory CreateMessageEncoderFactory()
        {
            return new EmptyBodyEncoderFactory(m_oInner.CreateMessageEncoderFactory());
        }

        public override T GetProperty<T>(BindingContext p_oContext)
        {
            return m_oInner.GetProperty<T>(p_oContext);
        }

        // As the web encoding does: the transport finds the encoding among the remaining elements.
        public override IChannelListener<TChannel> BuildChannelListener<TChannel>(BindingContext p_oContext)
        {
            p_oContext.RemainingBindingElements.Add(this);
            return base.BuildChannelListener<TChannel>(p_oContext);
        }
    }

    internal class EmptyBodyEncoderFactory : MessageEncoderFactory
    {
        private readonly MessageEncoder m_oEncoder;

        internal EmptyBodyEncoderFactory(MessageEncoderFactory p_oInner)
        {
            m_oEncoder = new EmptyBodyEncoder(p_oInner.Encoder);
        }

        public override MessageEncoder Encoder
        {
            get { return m_oEncoder; }
        }

        public override MessageVersion MessageVersion
        {
            get { return m_oEncoder.MessageVersion; }
        }
    }

    internal class EmptyBodyEncoder : MessageEncoder
    {
        private readonly MessageEncoder m_oInner;

        internal EmptyBodyEncoder(MessageEncoder p_oInner)
        {
            m_oInner = p_oInner;
        }

        public override string ContentType { get { return m_oInner.ContentType; } }
        public override string MediaType { get { return m_oInner.MediaType; } }
        public override MessageVersion MessageVersion { get { return m_oInner.MessageVersion; } }

        public override bool IsContentTypeSupported(string p_strContentType)
        {
            return m_oInner.IsContentTypeSupported(p_strContentType);
        }

        public override T GetProperty<T>()
        {
            return m_oInner.GetProperty<T>();
        }

        public override Message ReadMessage(Stream p_oStream, int p_iMaxSizeOfHeaders, string p_strContentType)
        {
            MemoryStream l_oBody = new MemoryStream();
            p_oStream.CopyTo(l_oBody);
            if (l_oBody.Length == 0 && p_strContentType != null && p_strContentType.IndexOf("json", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                l_oBody = new MemoryStream(Encoding.UTF8.GetBytes("{}"), false);
            }
            l_oBody.Position = 0;
            return m_oInner.ReadMessage(l_oBody, p_iMaxSizeOfHeaders, p_strContentType);
        }

        public override Message ReadMessage(ArraySegment<byte> p_oBuffer, BufferManager p_oBufferManager, string p_strContentType)
        {
            return m_oInner.ReadMessage(p_oBuffer, p_oBufferManager, p_strContentType);
        }

        public override void WriteMessage(Message p_oMessage, Stream p_oStream)
        {
            m_oInner.WriteMessage(p_oMessage, p_oStream);
        }

        public override ArraySegment<byte> WriteMessage(Message p_oMessage, int p_iMaxMessageSize, BufferManager p_oBufferManager, int p_iMessageOffset)
        {
            return m_oInner.WriteMessage(p_oMessage, p_iMaxMessageSize, p_oBufferManager, p_iMessageOffset);
        }
    }
}
