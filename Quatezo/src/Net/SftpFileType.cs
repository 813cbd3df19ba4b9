/*
 * File type codes as stored in the type field of a POSIX mode.
 */
using System;

namespace Quatezo.Net {
	[Flags]
	public enum SftpFileType {
		Unknown = 0,
		File = 32768,
		Directory = 16384,
		Symlink = 40960,
		Socket = 49152,
		CharacterDevice = 8192,
		BlockDevice = 24576
	}
}
