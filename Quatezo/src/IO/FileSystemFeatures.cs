/*
 * A flag set of the capabilities a file system reports. The defined bits run from 1 << 2 to 1 <<
 * 14, and All (65535) sets the low 16 bits, covering every one of them.
 */
using System;

namespace Quatezo.IO
{
	[Flags]
	public enum FileSystemFeatures
	{
		ReconnectAfterCancel = 1 << 2,
		ListDirectory = 1 << 3,
		CopyFileFromOtherSystem = 1 << 4,
		CopyFileToOtherSystem = 1 << 5,
		ResolveSymlink = 1 << 6,
		ResumeCopyFrom = 1 << 7,
		ResumeCopyTo = 1 << 8,
		StoreFileAttributes = 1 << 9,
		CacheFileLengthChange = 1 << 10,
		CacheFileTimestampChange = 1 << 11,
		CacheFileCreated = 1 << 12,
		CreateDirectory = 1 << 13,
		DeleteFile = 1 << 14,
		All = 65535,
		// The names other callers use, as aliases.
		AllMethod = All,
		Upload = CopyFileFromOtherSystem,
		Download = CopyFileToOtherSystem
	}
}
