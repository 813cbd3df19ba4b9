/*
 * Holds an address and port pair, fixed by the internal constructor and exposed read-only.
 */
using Quatezo.IO;

namespace Quatezo.Net
{
	internal class SshForwardingHandle
	{
		private readonly string _address;
		private readonly int _port;

		internal SshForwardingHandle(string address, int port)
		{
			this._address = address;
			this._port = port;
		}

		public string Address
		{
			get { return this._address; }
		}

		public int Port
		{
			get { return this._port; }
		}
	}	
}
