using System.ServiceModel.Channels;

namespace EvreRen.OPC.Client.XMLDANEW
{
    /// <summary>
    ///     A text message encoding with a chosen character set, media type and message version
    ///     (XML-DA servers speak SOAP 1.1 as text/xml). The encoding itself is the framework's text encoder.
    /// </summary>
    public class CustomTextMessageBindingElement : MessageEncodingBindingElement
    {
        private readonly TextMessageEncodingBindingElement inner;

        public CustomTextMessageBindingElement(string encoding, string mediaType, MessageVersion messageVersion)
        {
            inner = new TextMessageEncodingBindingElement(messageVersion, System.Text.Encoding.GetEncoding(encoding));
            Encoding = encoding;
            MediaType = mediaType;
        }

        public string Encoding { get; }

        public string MediaType { get; }

        public override MessageVersion MessageVersion
        {
            get => inner.MessageVersion;
            set => inner.MessageVersion = value;
        }

        public override MessageEncoderFactory CreateMessageEncoderFactory() => inner.CreateMessageEncoderFactory();

        public override BindingElement Clone() => new CustomTextMessageBindingElement(Encoding, MediaType, MessageVersion);

        public override IChannelFactory<TChannel> BuildChannelFactory<TChannel>(BindingContext context)
        {
            context.BindingParameters.Add(this);
            return context.BuildInnerChannelFactory<TChannel>();
        }

        public override T GetProperty<T>(BindingContext context) => inner.GetProperty<T>(context);
    }
}
