/*
 * Lists the SSH message numbers as bytes; each is the first byte of a payload, as read in
 * SecureChannel.Dispatch and PckConnectRequestSuccess. Two or more names share some numbers,
 * because SSH reuses a number whose meaning depends on the key exchange or authentication method
 * in progress. A switch cannot list two names with the same value, and turning such a byte back
 * into a name gives just one of them.
 */
namespace Quatezo.Net
{
	enum PckTransPacketType : byte
	{
		[UltimateEntityAttribute]
		SSH_MSG_DISCONNECT = 1,

		[UltimateEntityAttribute]
		SSH_MSG_IGNORE = 2,

		[UltimateEntityAttribute]
		SSH_MSG_UNIMPLEMENTED = 3,

		[UltimateEntityAttribute]
		SSH_MSG_DEBUG = 4,

		[UltimateEntityAttribute]
		SSH_MSG_SERVICE_REQUEST = 5,

		[UltimateEntityAttribute]
		SSH_MSG_SERVICE_ACCEPT = 6,

		[UltimateEntityAttribute]
		SSH_MSG_KEXINIT = 20,

		[UltimateEntityAttribute]
		SSH_MSG_NEWKEYS = 21,

		[UltimateEntityAttribute]
		SSH_MSG_KEXDH_INIT = 30,

		[UltimateEntityAttribute]
		SSH_MSG_KEXDH_REPLY = 31,

		/// <summary>
		/// Group exchange reuses 30 and 31 from plain Diffie-Hellman, so the meaning of a received
		/// 31 depends on the exchange in progress.
		/// </summary>
		[UltimateEntityAttribute]
		SSH_MSG_KEX_DH_GEX_REQUEST_OLD = 30,

		[UltimateEntityAttribute]
		SSH_MSG_KEX_DH_GEX_GROUP = 31,

		[UltimateEntityAttribute]
		SSH_MSG_KEX_DH_GEX_INIT = 32,

		[UltimateEntityAttribute]
		SSH_MSG_KEX_DH_GEX_REPLY = 33,

		[UltimateEntityAttribute]
		SSH_MSG_KEX_DH_GEX_REQUEST = 34,

		[UltimateEntityAttribute]
		SSH_MSG_USERAUTH_REQUEST = 50,

		[UltimateEntityAttribute]
		SSH_MSG_USERAUTH_FAILURE = 51,

		[UltimateEntityAttribute]
		SSH_MSG_USERAUTH_GSSAPI_ERROR = 64,

		[UltimateEntityAttribute]
		SSH_MSG_USERAUTH_GSSAPI_ERRTOK = 65,

		[UltimateEntityAttribute]
		SSH_MSG_USERAUTH_GSSAPI_EXCHANGE_COMPLETE = 63,

		[UltimateEntityAttribute]
		SSH_MSG_USERAUTH_GSSAPI_MIC = 66,

		[UltimateEntityAttribute]
		SSH_MSG_USERAUTH_GSSAPI_RESPONSE = 60,

		[UltimateEntityAttribute]
		SSH_MSG_USERAUTH_GSSAPI_TOKEN = 61,

		[UltimateEntityAttribute]
		SSH_MSG_USERAUTH_SUCCESS = 52,

		[UltimateEntityAttribute]
		SSH_MSG_USERAUTH_BANNER = 53,

		/// <summary>
		/// Together with GSSAPI_RESPONSE, four names share 60, and INFO_RESPONSE shares 61 with
		/// GSSAPI_TOKEN; the authentication method in use decides which one applies.
		/// </summary>
		[UltimateEntityAttribute]
		SSH_MSG_USERAUTH_PK_OK = 60,

		[UltimateEntityAttribute]
		SSH_MSG_USERAUTH_PASSWD_CHANGEREQ = 60,

		[UltimateEntityAttribute]
		SSH_MSG_USERAUTH_INFO_REQUEST = 60,

		[UltimateEntityAttribute]
		SSH_MSG_USERAUTH_INFO_RESPONSE = 61,

		[UltimateEntityAttribute]
		SSH_MSG_GLOBAL_REQUEST = 80,

		[UltimateEntityAttribute]
		SSH_MSG_REQUEST_SUCCESS = 81,

		[UltimateEntityAttribute]
		SSH_MSG_REQUEST_FAILURE = 82,

		[UltimateEntityAttribute]
		SSH_MSG_CHANNEL_OPEN = 90,

		[UltimateEntityAttribute]
		SSH_MSG_CHANNEL_OPEN_CONFIRMATION = 91,

		[UltimateEntityAttribute]
		SSH_MSG_CHANNEL_OPEN_FAILURE = 92,

		[UltimateEntityAttribute]
		SSH_MSG_CHANNEL_WINDOW_ADJUST = 93,

		[UltimateEntityAttribute]
		SSH_MSG_CHANNEL_DATA = 94,

		[UltimateEntityAttribute]
		SSH_MSG_CHANNEL_EXTENDED_DATA = 95,

		[UltimateEntityAttribute]
		SSH_MSG_CHANNEL_EOF = 96,

		[UltimateEntityAttribute]
		SSH_MSG_CHANNEL_CLOSE = 97,

		[UltimateEntityAttribute]
		SSH_MSG_CHANNEL_REQUEST = 98,

		[UltimateEntityAttribute]
		SSH_MSG_CHANNEL_SUCCESS = 99,

		[UltimateEntityAttribute]
		SSH_MSG_CHANNEL_FAILURE = 100
	}
}
