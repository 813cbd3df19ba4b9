/*
 * Tells PckConnectRequestSuccess how to parse a success reply; only TcpForwardWithPort expects a
 * uint32 after the message byte.
 */
using System.Net.Sockets;

using Quatezo.IO;
using Quatezo.Net;
using Quatezo.Security.Cryptography;

namespace Quatezo.Net
{
	#region Enumerations

	enum PckTransGlobalRequestType
	{
		[UltimateEntityAttribute]
		General = 0,

		[UltimateEntityAttribute]
		TcpForwardWithPort,

		[UltimateEntityAttribute]
		TcpForwardWithoutPort
	}

	#endregion
}
