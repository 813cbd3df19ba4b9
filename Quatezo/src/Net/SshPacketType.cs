/*
 * One-byte SFTP message type codes. Requests use low values, server replies use 101 through 105,
 * and the extended request and its reply use 200 and 201.
 */
namespace Quatezo.Net {
	internal enum SshPacketType : byte {
		[UltimateEntity]
		SSH_FXP_ATTRS = 105,
		[UltimateEntity]
		SSH_FXP_BLOCK = 22,
		[UltimateEntity]
		SSH_FXP_CLOSE = 4,
		[UltimateEntity]
		SSH_FXP_DATA = 103,
		[UltimateEntity]
		SSH_FXP_EXTENDED = 200,
		[UltimateEntity]
		SSH_FXP_EXTENDED_REPLY = 201,
		[UltimateEntity]
		SSH_FXP_FSETSTAT = 10,
		/// <summary>
		/// PckFxpFStat writes this as its leading byte.
		/// </summary>
		[UltimateEntity]
		SSH_FXP_FSTAT = 8,
		[UltimateEntity]
		SSH_FXP_HANDLE = 102,
		[UltimateEntity]
		SSH_FXP_INIT = 1,
		[UltimateEntity]
		SSH_FXP_LINK = 21,
		[UltimateEntity]
		SSH_FXP_LSTAT = 7,
		[UltimateEntity]
		SSH_FXP_MKDIR = 14,
		[UltimateEntity]
		SSH_FXP_NAME = 104,
		[UltimateEntity]
		SSH_FXP_OPEN = 3,
		[UltimateEntity]
		SSH_FXP_OPENDIR = 11,
		[UltimateEntity]
		SSH_FXP_READ = 5,
		[UltimateEntity]
		SSH_FXP_READDIR = 12,
		[UltimateEntity]
		SSH_FXP_READLINK = 19,
		[UltimateEntity]
		SSH_FXP_REALPATH = 16,
		/// <summary>
		/// PckFxpRemove writes this as its leading byte.
		/// </summary>
		[UltimateEntity]
		SSH_FXP_REMOVE = 13,
		[UltimateEntity]
		SSH_FXP_RENAME = 18,
		[UltimateEntity]
		SSH_FXP_RMDIR = 15,
		[UltimateEntity]
		SSH_FXP_SETSTAT = 9,
		[UltimateEntity]
		SSH_FXP_STAT = 17,
		/// <summary>
		/// FxpStatusPacket requires this as the first byte and throws on any other value.
		/// </summary>
		[UltimateEntity]
		SSH_FXP_STATUS = 101,
		[UltimateEntity]
		SSH_FXP_SYMLINK = 20,
		[UltimateEntity]
		SSH_FXP_UNBLOCK = 23,
		[UltimateEntity]
		SSH_FXP_VERSION = 2,
		[UltimateEntity]
		SSH_FXP_WRITE = 6
	}
}
