using System;
using System.Net;
using System.Reflection;

namespace Quatezo.Net
{
	/// <summary>
	/// The kind of proxy server that connections go through. None is the zero value, so an unset
	/// proxy type means a direct connection.
	/// </summary>
	public enum ProxyType
	{
		None,
		Socks4,
		Socks4A,
		Socks5,
		HttpConnect
	}

	/// <summary>
	/// How an HTTP CONNECT proxy is logged in to.
	/// </summary>
	public enum ProxyHttpConnectAuthMethod
	{
		Basic,
		Ntlm
	}

	/// <summary>
	/// The ProxySocket methods that its Begin methods run on a worker thread; ProxyClient's
	/// ValidateMethods lists a field that found nothing.
	/// </summary>
	internal static class InternalProxyBase
	{
		public static readonly MethodInfo ConnectEndPoint = typeof(ProxySocket).GetMethod("Connect", new[] { typeof(EndPoint) });
		public static readonly MethodInfo ConnectHostPort = typeof(ProxySocket).GetMethod("Connect", new[] { typeof(string), typeof(int) });
		public static readonly MethodInfo AcceptBound = typeof(ProxySocket).GetMethod("AcceptBound", Type.EmptyTypes);
	}
}
