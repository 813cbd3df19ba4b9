using System;

namespace Quatezo.Net
{
	/// <summary>
	/// Tells how connections are made: directly, or through a SOCKS4, SOCKS4A, SOCKS5 or HTTP
	/// CONNECT proxy server, whose sockets it makes.
	/// </summary>
	public class WebProxyEx : INetworkSocketFactory
	{
		private ProxyType _proxyType;
		private ProxyHttpConnectAuthMethod _authMethod;
		private string _server;
		private int _port = 1080;
		private string _userName;
		private string _password;
		private string _domain;
		private DefaultSettings _localPorts = DefaultSettings.Default;

		/// <summary>
		/// A direct connection, with no proxy server.
		/// </summary>
		public WebProxyEx()
		{
		}

		public WebProxyEx(ProxyType proxyType, ProxyHttpConnectAuthMethod authenticationMethod, string server, int port, string userName, string password, string domain)
		{
			ProxyType = proxyType;
			HttpConnectAuthMethod = authenticationMethod;
			Server = server;
			Port = port;
			_userName = userName;
			_password = password;
			_domain = domain;
		}

		/// <summary>
		/// Without a proxy server every host is reached directly.
		/// </summary>
		public bool IsBypassed(string host, int port)
		{
			return _proxyType == ProxyType.None;
		}

		/// <summary>
		/// The local ports that the sockets made from now on listen on.
		/// </summary>
		internal void ApplySettings(DefaultSettings settings)
		{
			_localPorts = settings ?? DefaultSettings.Default;
		}

		public INetworkSocket CreateSocket()
		{
			NetworkSocket socket = _proxyType == ProxyType.None ? new NetworkSocket() : new ProxySocket(_proxyType, _authMethod, _server, _port, _userName, _password, _domain);
			socket.LocalPorts = _localPorts;
			return socket;
		}

		public override string ToString()
		{
			string name;
			switch (_proxyType)
			{
				case ProxyType.None:
					return "NONE";
				case ProxyType.Socks4:
					name = "SOCKS4";
					break;
				case ProxyType.Socks4A:
					name = "SOCKS4A";
					break;
				case ProxyType.Socks5:
					name = "SOCKS5";
					break;
				default:
					name = "HTTP CONNECT";
					break;
			}
			return string.Format("{0} {1}:{2}", name, _server, _port);
		}

		public ProxyType ProxyType
		{
			get { return _proxyType; }
			set
			{
				if (!Enum.IsDefined(typeof(ProxyType), value))
					throw new ArgumentOutOfRangeException("value", value, "Argument is out of range of valid values.");
				_proxyType = value;
			}
		}

		/// <summary>
		/// How an HTTP CONNECT proxy server is logged in to.
		/// </summary>
		public ProxyHttpConnectAuthMethod HttpConnectAuthMethod
		{
			get { return _authMethod; }
			set
			{
				if (!Enum.IsDefined(typeof(ProxyHttpConnectAuthMethod), value))
					throw new ArgumentOutOfRangeException("value", value, "Argument is out of range of valid values.");
				_authMethod = value;
			}
		}

		/// <summary>
		/// The host name or address of the proxy server.
		/// </summary>
		public string Server
		{
			get { return _server; }
			set { _server = value; }
		}

		public int Port
		{
			get { return _port; }
			set
			{
				if (value < 1 || value > 65535)
					throw new ArgumentOutOfRangeException("value", value, "Port is out of range of valid values.");
				_port = value;
			}
		}

		/// <summary>
		/// The user name to log in to the proxy server with; null for none.
		/// </summary>
		public string UserName
		{
			get { return _userName; }
			set { _userName = value; }
		}

		public string Password
		{
			get { return _password; }
			set { _password = value; }
		}

		/// <summary>
		/// The domain of the user for NTLM authentication.
		/// </summary>
		public string Domain
		{
			get { return _domain; }
			set { _domain = value; }
		}
	}
}
