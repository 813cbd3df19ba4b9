using System.Security.Cryptography;

using Quatezo.IO;
using Quatezo.Net;
using Quatezo.Net.Sockets;
using Quatezo.Security.Cryptography;
using Quatezo.Collections;

namespace Quatezo.Net
{
	#region Enumerations

	enum SecureChannelState
	{
		None = 0,
		Connected,
		Closed
	}

	enum SecureChannelType
	{
		Session = 0,
		DirectTcpIp,
		ForwardedTcpIp
	}

	/// <summary>
	/// Decides what happens to extended-data packets received on a channel.
	/// </summary>
	enum SecureChannelExtendedDataMode
	{
		/// <summary>
		/// Extended data packets are discarded.
		/// </summary>
		Discard = 0,

		/// <summary>
		/// Extended data is delivered together with the normal data stream.
		/// </summary>
		TreatAsNormalData
	}

	#endregion
}
