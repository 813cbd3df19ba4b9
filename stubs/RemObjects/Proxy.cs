// Stand-in (see Sdk.cs): the base of the generated proxies. It serves both forms that the
// libraries' proxies use: 002's (__GetInterfaceName, __GetMessage, __ClientChannel,
// __GetActiveInterfaceName) and 001's (InterfaceName, ___GetMessage, ___ClearMessage,
// ClientChannel, ActiveInterfaceName).
using System;

namespace RemObjects.SDK
{
    public class Proxy
    {
        readonly IMessage message;
        readonly string overrideInterfaceName;

        public Proxy(IMessage message, IClientChannel clientChannel) : this(message, clientChannel, null) { }

        public Proxy(IMessage message, IClientChannel clientChannel, string overrideInterfaceName)
        {
            this.message = message;
            ClientChannel = clientChannel;
            this.overrideInterfaceName = overrideInterfaceName;
        }

        /// <summary>Takes the service's message and channel; its ServiceName names the service called.</summary>
        public Proxy(IRemoteService remoteService) : this(remoteService, remoteService.ServiceName) { }

        public Proxy(IRemoteService remoteService, string overrideInterfaceName)
            : this(remoteService.Message, remoteService.Channel, overrideInterfaceName) { }

        /// <summary>A binary message over an HTTP channel to the given URL.</summary>
        public Proxy(Uri uri) : this(uri.ToString()) { }

        public Proxy(string url) : this(new BinMessage(), new IpHttpClientChannel { TargetUrl = url }) { }

        public IClientChannel ClientChannel { get; }

        public virtual string InterfaceName => __GetInterfaceName();

        public string ActiveInterfaceName => string.IsNullOrEmpty(overrideInterfaceName) ? InterfaceName : overrideInterfaceName;

        protected virtual string __GetInterfaceName() => null;

        protected IClientChannel __ClientChannel => ClientChannel;

        protected string __GetActiveInterfaceName() => ActiveInterfaceName;

        protected IMessage __GetMessage() => message;

        protected IMessage ___GetMessage() => message;

        protected void ___ClearMessage(IMessage used) => used.Clear();
    }

    public class AsyncProxy : Proxy
    {
        public AsyncProxy(IMessage message, IClientChannel clientChannel) : base(message, clientChannel) { }
        public AsyncProxy(IMessage message, IClientChannel clientChannel, string overrideInterfaceName) : base(message, clientChannel, overrideInterfaceName) { }
        public AsyncProxy(IRemoteService remoteService) : base(remoteService) { }
        public AsyncProxy(IRemoteService remoteService, string overrideInterfaceName) : base(remoteService, overrideInterfaceName) { }
        public AsyncProxy(Uri uri) : base(uri) { }
        public AsyncProxy(string url) : base(url) { }
    }
}
