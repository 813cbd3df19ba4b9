namespace Quatezo.Net
{
	/// <summary>
	/// Tells how connections are made. Without a proxy every host is reached directly.
	/// </summary>
	public class WebProxyEx : INetworkSocketFactory
	{
		public WebProxyEx()
		{
		}

		public bool IsBypassed(string host, int port)
		{
			return true;
		}

		public INetworkSocket CreateSocket()
		{
			return new NetworkSocket();
		}

		public override string ToString()
		{
			return "None";
		}
	}
}
