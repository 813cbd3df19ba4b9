using System;
using System.Net.Sockets;
using System.Runtime.Serialization;

// Connections through SOCKS and HTTP CONNECT proxies are written by the proxy work (their own
// issue); these are the types that FtpProxy.BuildProxy hands them to. Without a proxy WebProxyEx
// makes the direct TCP connection; a proxy type is refused with NotSupportedException until then.
namespace NorraTix.Net
{
	internal enum ProxyType
	{
		None,
		Socks4,
		Socks4A,
		Socks5,
		HttpConnect
	}

	internal enum ProxyHttpConnectAuthMethod
	{
		Basic,
		Ntlm
	}

	/// <summary>
	/// Makes the connections of one kind: direct, or through a proxy.
	/// </summary>
	internal interface ConnectionSource
	{
		ControlSocket CreateSocket();
	}

	internal class WebProxyEx : ConnectionSource
	{
		private readonly ProxyType type;
		private readonly string host;
		private readonly int port;
		private DefaultSettings settings;

		public WebProxyEx(ProxyType type, ProxyHttpConnectAuthMethod method, string host, int port, string userName, string password, string domain)
		{
			this.type = type;
			this.host = host;
			this.port = port;
		}

		/// <summary>
		/// The local port range of the connections made.
		/// </summary>
		public void ApplySettings(DefaultSettings settings)
		{
			this.settings = settings;
		}

		public ControlSocket CreateSocket()
		{
			if (type != ProxyType.None)
				throw new NotSupportedException(string.Format("Connections through the {0} proxy {1}:{2} are not supported yet.", type, host, port));
			return new HostNameValidator(settings);
		}
	}

	public enum ProxySocketExceptionStatus
	{
		ConnectionFailed,
		ConnectionClosed,
		UnknownHost,
		SocketError
	}

	/// <summary>
	/// Raised when a connection through a proxy fails.
	/// </summary>
	[Serializable]
	public class ProxySocketException : Exception
	{
		private readonly ProxySocketExceptionStatus status;

		public ProxySocketException(string message, ProxySocketExceptionStatus status, Exception innerException) : base(message, innerException)
		{
			this.status = status;
		}

		protected ProxySocketException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
			status = (ProxySocketExceptionStatus)info.GetValue("status", typeof(ProxySocketExceptionStatus));
		}

		public override void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			base.GetObjectData(info, context);
			info.AddValue("status", status);
		}

		public ProxySocketExceptionStatus Status
		{
			get { return status; }
		}

		/// <summary>
		/// The text of a socket error, with its error code.
		/// </summary>
		public static string GetSocketExceptionMessage(SocketException exception)
		{
			return string.Format("{0} ({1}).", exception.Message.TrimEnd('.'), exception.SocketErrorCode);
		}
	}
}
