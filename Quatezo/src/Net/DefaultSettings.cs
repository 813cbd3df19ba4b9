using System;
using System.Net;
using System.Net.Sockets;

namespace Quatezo.Net
{
	/// <summary>
	/// The range of local ports that the sockets of a WebProxyEx listen on (for example for FTP's
	/// active-mode data connections). The default range lets the system choose any free port.
	/// </summary>
	internal class DefaultSettings
	{
		public static readonly DefaultSettings Default = new DefaultSettings(0, 0);

		private readonly int _minPort;
		private readonly int _maxPort;

		public DefaultSettings(int minPort, int maxPort)
		{
			if (minPort < 0 || minPort > 65535)
				throw new ArgumentOutOfRangeException("min", minPort, "Argument is out of range of valid values.");
			if (maxPort < minPort || maxPort > 65535)
				throw new ArgumentOutOfRangeException("max", maxPort, "Argument is out of range of valid values.");
			_minPort = minPort;
			_maxPort = maxPort;
		}

		/// <summary>
		/// Binds the socket to the address and the first free port of the range.
		/// </summary>
		public void Bind(Socket socket, IPAddress address)
		{
			for (int port = _minPort; ; port++)
			{
				try
				{
					socket.Bind(new IPEndPoint(address, port));
					return;
				}
				catch (SocketException e)
				{
					if (port >= _maxPort || e.SocketErrorCode != SocketError.AddressAlreadyInUse)
						throw;
				}
			}
		}
	}
}
