/*
 * Defines a request-reply WCF transport under the "pw" scheme. PWBinding's only binding element is
 * PWTransportBindingElement. That element builds PWChannelFactory for IRequestChannel on the
 * client and PWReplyChannelListener for IReplyChannel on the service, and reports
 * PWModule.MessageVersion. PWBindingElement lets configuration name the binding but copies no
 * settings onto it.
 */
using System;
using System.ServiceModel.Channels;
using System.ServiceModel.Configuration;

namespace Bentley.ProjectWise.WCF.PWTransport
{
    /// <summary>The transport's binding element: WCF messages carried over the DMS client's session ("pw:" addresses).</summary>
    public class PWTransportBindingElement : TransportBindingElement
    {
        /// <summary>
        /// Both Scheme overrides return this constant, so the element and the binding always report
        /// the same scheme.
        /// </summary>
        public const string UriScheme = "pw";

        public PWTransportBindingElement()
        {
        }

        /// <summary>
        /// Used by Clone; the base copy constructor carries over the transport settings.
        /// </summary>
        protected PWTransportBindingElement(PWTransportBindingElement other)
            : base(other)
        {
        }

        public override string Scheme
        {
            get { return UriScheme; }
        }

        public override BindingElement Clone()
        {
            return new PWTransportBindingElement(this);
        }

        /// <summary>
        /// Only the request-reply shape is offered, so one-way, duplex and session channel types
        /// are refused.
        /// </summary>
        public override bool CanBuildChannelFactory<TChannel>(BindingContext context)
        {
            return typeof(TChannel) == typeof(IRequestChannel);
        }

        public override bool CanBuildChannelListener<TChannel>(BindingContext context)
        {
            return typeof(TChannel) == typeof(IReplyChannel);
        }

        public override IChannelFactory<TChannel> BuildChannelFactory<TChannel>(BindingContext context)
        {
            // The check is repeated here so that a caller who skipped CanBuildChannelFactory gets
            // an ArgumentException naming the type rather than an invalid cast.
            if (!CanBuildChannelFactory<TChannel>(context))
            {
                throw new ArgumentException(string.Format("Unsupported channel type: {0}.", typeof(TChannel).Name));
            }
            // The cast goes through object because PWChannelFactory cannot convert directly to the
            // generic interface. The check above ensures TChannel is IRequestChannel.
            return (IChannelFactory<TChannel>)(object)new PWChannelFactory(this, context);
        }

        public override IChannelListener<TChannel> BuildChannelListener<TChannel>(BindingContext context)
        {
            if (!CanBuildChannelListener<TChannel>(context))
            {
                throw new ArgumentException(string.Format("Unsupported channel type: {0}.", typeof(TChannel).Name));
            }
            return (IChannelListener<TChannel>)(object)new PWReplyChannelListener(this, context);
        }

        public override T GetProperty<T>(BindingContext context)
        {
            // MessageVersion queries get the transport's version, so the stack agrees with
            // PWMessageEncoder. Every other query falls through to the base.
            if (typeof(T) == typeof(MessageVersion))
            {
                return (T)(object)PWModule.MessageVersion;
            }
            return base.GetProperty<T>(context);
        }
    }

    /// <summary>The transport's binding.</summary>
    public class PWBinding : Binding
    {
        public override string Scheme
        {
            get { return PWTransportBindingElement.UriScheme; }
        }

        public override BindingElementCollection CreateBindingElements()
        {
            // There is a single element, with no separate encoding element; the transport supplies
            // its own encoder and version.
            return new BindingElementCollection { new PWTransportBindingElement() };
        }
    }

    /// <summary>The configuration element of the transport's binding (a relay node's binding="PWBinding").</summary>
    public class PWBindingElement : StandardBindingElement
    {
        public PWBindingElement()
        {
        }

        public PWBindingElement(string name)
            : base(name)
        {
        }

        protected override Type BindingElementType
        {
            get { return typeof(PWBinding); }
        }

        /// <summary>
        /// Empty: no configured attributes are applied to the binding.
        /// </summary>
        protected override void OnApplyConfiguration(Binding binding)
        {
        }
    }
}
