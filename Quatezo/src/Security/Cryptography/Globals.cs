/*
 * Declares enums and a structure for security-context calls: request flags, data representation,
 * credential direction and reported context sizes.
 */
using System;

namespace Quatezo.Security.Cryptography
{
	#region Enumerations

	/// <summary>
	/// Each member is a distinct power of two, so requests combine with |.
	/// </summary>
	[Flags]
	enum ContextReq
	{
		NONE = 0,
		DELEGATE = 1,
		MUTUAL_AUTH = 2,
		REPLAY_DETECT = 4,
		SEQUENCE_DETECT = 8,
		CONFIDENTIALITY = 16,
		USE_SESSION_KEY = 32,
		PROMPT_FOR_CREDS = 64,
		USE_SUPPLIED_CREDS = 128,
		ALLOCATE_MEMORY = 256,
		USE_DCE_STYLE = 512,
		DATAGRAM = 1024,
		CONNECTION = 2048,
		CALL_LEVEL = 4096,
		FRAGMENT_SUPPLIED = 8192,
		EXTENDED_ERROR = 16384,
		STREAM = 32768,
		INTEGRITY = 65536,
		IDENTIFY = 131072,
		NULL_SESSION = 262144,
		MANUAL_CRED_VALIDATION = 524288,
		RESERVED1 = 1048576,
		FRAGMENT_TO_FIT = 2097152
	}

	enum DataRepresentation
	{
		SECURITY_NETWORK_DREP = 0,
		SECURITY_NATIVE_DREP = 16
	}

	enum CredentialUse
	{
		Inbound = 1,

		Outbound = 2,

		/// <summary>
		/// Both is 3, the two directions combined.
		/// </summary>
		Both = Inbound | Outbound
	}

	#endregion

	#region Structures

	/// <summary>
	/// Fields sit in declaration order, as C# lays out structs by default.
	/// </summary>
	internal struct SecPkgContextSizes
	{
		public Int32 cbMaxToken;
		public Int32 cbMaxSignature;
		public Int32 cbBlockSize;
		public Int32 cbSecurityTrailer;
	}

	#endregion
}
