/*
 * Defines the SSH algorithm choices and disconnect reasons. Each member of the algorithm enums is
 * a single bit, and the 255 value in each sets the whole low byte, so it contains every listed
 * algorithm.
 */
using System;

namespace Quatezo.Net
{
	[Flags]
	public enum SshHostKeyAlgorithm : int
	{
		[UltimateEntityAttribute]
		None = 0,

		[UltimateEntityAttribute]
		Rsa = 1,

		[UltimateEntityAttribute]
		Dss = 16,

		[UltimateEntityAttribute]
		Auto = 255
	}

	/// <summary>
	/// Values 0 to 15 are SSH disconnect reason codes. Unknown (-1) lies outside them and is the
	/// Reason every SshClientException reports.
	/// </summary>
	internal enum DisconnectReason
	{
		Unknown = -1,
		Unspecified = 0,
		HostNotAllowedToConnect = 1,
		ProtocolError = 2,
		KeyExchangeFailed = 3,
		Reserved = 4,
		MacError = 5,
		CompressionError = 6,
		ServiceNotAvailable = 7,
		ProtocolVersionNotSupported = 8,
		HostKeyNotVerifiable = 9,
		ConnectionLost = 10,
		DisconnectByApplication = 11,
		TooManyConnections = 12,
		AuthenticationCancelledByUser = 13,
		NoMoreAuthenticationMethodsAvailable = 14,
		IllegalUserName = 15
	}

	[Flags]
	public enum SshEncryption : long
	{
		[UltimateEntityAttribute]
		None = 0L,

		/// <summary>
		/// 255 covers all six algorithm bits, which sum to 119.
		/// </summary>
		[UltimateEntityAttribute]
		Auto = 255L,

		[UltimateEntityAttribute]
		Aes = 1L,

		[UltimateEntityAttribute]
		Rc4 = 2L,

		[UltimateEntityAttribute]
		Twofish = 4L,

		[UltimateEntityAttribute]
		Blowfish = 16L,

		[UltimateEntityAttribute]
		Des = 32L,

		[UltimateEntityAttribute]
		TripleDes = 64L
	}

	[Flags]
	public enum SshMacAlgorithm : long
	{
		None = 0L,
		MD5 = 1L,
		SHA1 = 2L,
		Any = 255L
	}

	[Flags]
	public enum KeyExchangeAlgorithm : int
	{
		[UltimateEntityAttribute]
		None = 0,

		[UltimateEntityAttribute]
		DiffieHellmanGroup1Sha1 = 1,

		[UltimateEntityAttribute]
		DiffieHellmanGroup14Sha1 = 2,

		[UltimateEntityAttribute]
		DiffieHellmanGroupExchangeSha1 = 4,

		[UltimateEntityAttribute]
		Any = 255
	}
}
