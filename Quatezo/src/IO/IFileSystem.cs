/*
 * The contract each file system in the library implements, so transfer code can treat the local
 * disk and other systems alike. It covers existence checks, metadata, streams, listing, path
 * handling, cancellation, thread control and progress events. Listing and name calls without a
 * path use the current directory. GetStreamForReading and GetStreamForWriting take a byte offset
 * to start at, and CanGetStreamForReading and CanGetStreamForWriting tell callers whether those
 * methods can be used.
 */
using System;
using System.IO;

namespace Quatezo.IO
{
	public interface IFileSystem
	{
		bool FileExists(string filePath);
		void Rename(string path, string newPath);
		void SetLastWriteTime(string path, DateTime lastWriteTime);
		DateTime GetLastWriteTime(string path);
		long GetFileLength(string filePath);
		Stream GetStreamForWriting(string filePath, long offset);
		Stream GetStreamForReading(string filePath, long offset);

		IFileInfo GetFileInfo(string path);
		IFileInfo CreateFileInfo(string path, FileAttributes attrs, long size, DateTime lastWriteTime);

		void CreateDirectory(string path);
		void DeleteDirectory(string path);
		void DeleteDirectory(string path, bool recursive);
		void DeleteDirectory(string path, bool recursive, bool deleteEmptyDirectory, SearchCondition condition);

		IFileInfoCollection ListDirectory();
		IFileInfoCollection ListDirectory(SearchCondition searchCondition);
		IFileInfoCollection ListDirectory(SearchCondition searchCondition, bool alwaysIncludeDirectories);
		IFileInfoCollection ListDirectory(String path);
		IFileInfoCollection ListDirectory(String path, SearchCondition condition);
		IFileInfoCollection ListDirectory(String path, SearchCondition searchCondition, bool alwaysIncludeDirectories);

		string[] ListName();
		string[] ListName(String path);
		/// <summary>
		/// DiskFileSystem returns the same names from ListRawName as from ListName.
		/// </summary>
		string[] ListRawName();
		string[] ListRawName(String path);
		bool DirectoryExists(string directoryPath);
		long GetDirectorySize(string directoryPath);
		long GetDirectorySize(string directoryPath, bool recursive, SearchCondition searchConditions);
		string GetCurrentDirectory();
		void SetCurrentDirectory(string path);
		void ValidatePath(string path, string paramName);
		void ValidatePathCanBeEmpty(string path, string paramName);
		bool IsPathRooted(string path);
		string CombinePath(string path1, string path2);
		string NormalizePath(string path);
		char[] DirectorySeparators { get; }
		char[] InvalidPathChars { get; }
		string GetDirectoryName(string path);
		string GetFileName(string path);
		/// <summary>
		/// The disk implementation always returns false for both properties and throws if either is
		/// set.
		/// </summary>
		bool ChangeDirectoryBeforeListing { get; }
		bool ChangeDirectoryBeforeFileOperation { get; }

		bool IsCancelling();
		void Cancel();
		IFileSystem Clone();
		CanGetStreamResult CanGetStreamForWriting { get; }
		CanGetStreamResult CanGetStreamForReading { get; }
		/// <summary>
		/// In DiskFileSystem, each instance, clones included, gets a distinct UniqueId from a
		/// shared counter.
		/// </summary>
		int UniqueId { get; }
		int ThreadId { get; }

		void StopThread();
		void PauseThread();
		void UnpauseThread();
		bool IsThreadPaused();

		event TransferConfirmEventHandler TransferConfirm;
		event FileSystemProgressEventHandler Progress;
		FileSystemFeatures FileSystemFeatures { get; }
	}
}
