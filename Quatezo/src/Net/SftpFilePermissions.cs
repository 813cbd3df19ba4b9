/*
 * Unix permission bits, where each class uses read, write and execute bits of 4, 2 and 1.
 */
using System;

namespace Quatezo.Net {
	[Flags]
	public enum SftpFilePermissions {
		/// <summary>
		/// For example, OwnerRead, OwnerWrite, GroupRead and OthersRead combine to 420, which is
		/// octal 644.
		/// </summary>
		OthersExecute = 1,
		OthersRead = 4,
		OthersWrite = 2,
		GroupExecute = 8,
		GroupRead = 32,
		GroupWrite = 16,
		OwnerExecute = 64,
		OwnerRead = 256,
		OwnerWrite = 128,
		SetGid = 1024,
		SetUid = 2048,
		Sticky = 512
	}
}
