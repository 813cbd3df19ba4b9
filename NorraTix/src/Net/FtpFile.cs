/*
 * Describes FTP entries: their kind, Unix-style permission flags, and a set of server system
 * types.
 */
using System;
using System.Net.Sockets;

namespace NorraTix.Net {
	public enum FtpFileType {
		File,
		Directory,
		Symlink
	}

	/// <summary>
	/// Each hex digit holds one class's read, write and execute bits, so All sets all nine.
	/// </summary>
	[Flags]
	public enum FtpFilePermissions {
		GroupExecute = 0x10,
		GroupRead = 0x40,
		GroupWrite = 0x20,
		PublicExecute = 0x01,
		PublicRead = 0x04,
		PublicWrite = 0x02,
		OwnerExecute = 0x100,
		OwnerRead = 0x400,
		OwnerWrite = 0x200,
		All = 0x777,
	}

	public enum FtpFileOs {
		Unknown,
		Unix,
		Dos,
		EpLf,
		Vms,
		VmsError,
		Custom,
		Mlsd,
		Ibm4690,
		Zos
	}
}
