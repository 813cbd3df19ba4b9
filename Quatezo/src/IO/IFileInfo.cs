/*
 * Describes one file-system entry: its names, timestamps, attributes, size and kind, the file
 * system it belongs to, and whether it satisfies a SearchCondition.
 */
using System;
using System.IO;

namespace Quatezo.IO
{
	public interface IFileInfo
	{
		string Name { get; }
		string LongName { get; }
		string FullName { get; }
		void UpdateFullName(string newFullName);

		DateTime CreationTime { get; }
		DateTime LastAccessTime { get; }
		DateTime LastWriteTime { get; }
		FileAttributes Attributes { get; }

		long Length { get; }
		bool IsFile { get; }
		bool IsDirectory { get; }
		bool IsSymlink { get; }
		bool IsArchiveItem { get; }

		FileSystem FileSystem { get; }
		bool Matches(SearchCondition conditions);
	}
}
