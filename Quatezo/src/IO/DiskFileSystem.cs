/*
 * Implements the library's file-system abstraction over the local disk through System.IO, mapping
 * each operation onto File, Directory, FileInfo or Path calls. The transfer methods copy data in
 * chunks of up to 8192 bytes between a disk file and a caller's stream. They raise a progress
 * event after every chunk and check for cancellation before each read. CancelTransfer sets a
 * per-instance flag that IsCancelling reports alongside the base class's own check, and every
 * transfer method clears that flag in its finally block. A cancel request therefore stops the
 * transfer in progress or, if none is running, the next one. Listings put directories before files
 * and record how many entries existed before filtering, and OnProgress copies timestamp and
 * attributes onto files uploaded here from other disk-compatible systems.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Threading;
using Quatezo;

namespace Quatezo.IO
{
	[ToolboxItem(false)]
	public class DiskFileSystem : FileSystem, IDiskCompatibleFileSystem
	{
		/// <summary>
		/// Chunk size for every transfer loop; it also caps the buffer of the length-limited
		/// transfers.
		/// </summary>
		const int BufferSize = 8192;
		public static DiskFileSystem Default = new DiskFileSystem();
		private static int _nextId;
		private bool _aborting;

		public DiskFileSystem()
		{
			// Interlocked.Increment on the shared static counter gives each instance, including
			// Default and clones, a distinct id even when instances are created from several
			// threads at once.
			UniqueId = Interlocked.Increment(ref _nextId);
		}

		public override void DeleteFile(string path)
		{
			File.Delete(path);
		}

		public override bool FileExists(string filePath)
		{
			return File.Exists(filePath);
		}

		/// <summary>
		/// A path that is not an existing file is treated as a directory, so a missing path
		/// surfaces as the exception thrown by Directory.Move.
		/// </summary>
		public override void Rename(string path, string newPath)
		{
			var fi = new FileInfo(path);
			if(fi.Exists)
				fi.MoveTo(newPath);
			else
				Directory.Move(path, newPath);
		}

		/// <summary>
		/// Same file-first rule as Rename: anything that is not an existing file goes to the
		/// Directory variant.
		/// </summary>
		public override void SetLastWriteTime(string path, DateTime lastWriteTime)
		{
			if(File.Exists(path))
				File.SetLastWriteTime(path, lastWriteTime);
			else
				Directory.SetLastWriteTime(path, lastWriteTime);
		}

		public override DateTime GetLastWriteTime(string path)
		{
			if(File.Exists(path))
				return File.GetLastWriteTime(path);
			return Directory.GetLastWriteTime(path);
		}

		/// <summary>
		/// FileInfo.Length throws FileNotFoundException when the path is missing or names a
		/// directory, rather than returning 0.
		/// </summary>
		public override long GetFileLength(string filePath)
		{
			return new FileInfo(filePath).Length;
		}

		public override IFileInfo CreateFileInfo(string path, FileAttributes attrs, long size, DateTime lastWriteTime)
		{
			return new DiskFileInfo(path, attrs, size, lastWriteTime);
		}

		public override void DeleteDirectory(string path)
		{
			Directory.Delete(path);
		}

		/// <summary>
		/// Writes at most length bytes from source at destinationOffset, in chunks of up to
		/// BufferSize. Progress is reported after every chunk. The file is opened with
		/// OpenOrCreate, so existing bytes past what is written are kept.
		/// </summary>
		public override long TransferDataFromStreamToFile(IFileSystem sourceFileSystem, IFileInfo sourceFile, Stream source,
		                                                  long sourceOffset, IFileInfo destFile, long destinationOffset, long length)
		{
			var fs = new FileStream(destFile.FullName, FileMode.OpenOrCreate, FileAccess.Write);

			try
			{
				// Seeking beyond the current end is allowed; the first write then grows the file
				// to cover the gap.
				fs.Seek(destinationOffset, SeekOrigin.Begin);
				// A length of 0 gives a zero-size buffer, so the first Read returns 0 and nothing
				// is written. For example, a length of 20000 reads 8192, 8192, then 3616 and stops
				// when length reaches 0.
				int readLen = length > BufferSize ? BufferSize : (int)length;

				var buffer = new byte[readLen];
				int actual;
				long totalTransferred = 0;
				while(!IsCancelling() && (actual = source.Read(buffer, 0, (int)Math.Min(readLen, length))) > 0)
				{
					fs.Write(buffer, 0, actual);

					length -= actual;
					totalTransferred += actual;
					var progressEventArgs = new FileSystemProgressEventArgs(
						null,
						TransferState.Uploading,
						totalTransferred,
						actual,
						(FileSystem)sourceFileSystem,
						sourceFile == null ? null : sourceFile.FullName,
						sourceFile,
						this,
						destFile.FullName,
						destFile,
						null,
						0,
						0,
						source.Length,
						fs);
					OnProgress(progressEventArgs);
					// Stops once length bytes are in; a short read is not the end of the source, only 0 is.
					if(length <= 0)
						break;
				}
			}
			finally
			{
				fs.Close();
				// Clearing the flag here limits a CancelTransfer call to this one transfer.
				// Without it, every later transfer on this instance would stop before its first
				// read.
				_aborting = false;
			}

			return 0L; //no resume support in CopyStreamToStream
		}

		public override long TransferDataFromStreamToFile(IFileSystem sourceFileSystem, IFileInfo sourceFile, Stream source, IFileInfo destFile)
		{
			// FileMode.Create truncates an existing file, unlike the offset overload, so the
			// destination ends up holding exactly the bytes read.
			var fs = new FileStream(destFile.FullName, FileMode.Create, FileAccess.Write);
			try
			{
				const int readLen = BufferSize; //8192;
				var buffer = new byte[readLen];
				int actual;
				long totalTransferred = 0;
				// Runs until the source signals end of data with a 0-byte read; short reads keep
				// the loop going, so no length is needed.
				while(!IsCancelling() && (actual = source.Read(buffer, 0, readLen)) > 0)
				{
					fs.Write(buffer, 0, actual);
					totalTransferred += actual;
					var progressEventArgs = new FileSystemProgressEventArgs(
						null,
						TransferState.Uploading,
						totalTransferred,
						actual,
						(FileSystem)sourceFileSystem,
						sourceFile == null ? null : sourceFile.FullName,
						sourceFile,
						this,
						destFile.FullName,
						destFile,
						null,
						0,
						0,
						source.CanSeek ? source.Length : -1, // a GZipStream or network stream has no length
						fs);
					OnProgress(progressEventArgs);
				}
			}
			finally
			{
				fs.Close();
				_aborting = false;
			}

			return 0L; //no resume support in CopyStreamToStream
		}

		public override long TransferDataFromFileToStream(IFileInfo sourceFile, long sourceOffset, IFileSystem destinationFileSystem,
		                                                  IFileInfo destFile, Stream destinationStream, long length)
		{
			var fs = new FileStream(sourceFile.FullName, FileMode.Open, FileAccess.Read);

			try
			{
				fs.Seek(sourceOffset, SeekOrigin.Begin);

				// Uses the same sizing as the write side. A length of 10000 gives an 8192-byte
				// buffer: the first read takes 8192 and leaves 1808, the second asks for 1808, and
				// since 1808 is below readLen the loop stops.
				int readLen = length > BufferSize ? BufferSize : (int)length;

				var buffer = new byte[readLen];
				int actual;
				long totalTransferred = 0;
				while(!IsCancelling() && (actual = fs.Read(buffer, 0, (int)Math.Min(readLen, length))) > 0)
				{
					destinationStream.Write(buffer, 0, actual);
					length -= actual;
					totalTransferred += actual;
					var progressEventArgs = new FileSystemProgressEventArgs(
						null,
						TransferState.Downloading,
						totalTransferred,
						actual,
						this,
						sourceFile.FullName,
						sourceFile,
						(FileSystem)destinationFileSystem,
						destFile.FullName,
						destFile,
						null,
						0,
						0,
						fs.Length,
						destinationStream);
					OnProgress(progressEventArgs);
					// Here a short read is taken as end of file, so the loop ends on the first
					// read smaller than the buffer or once length bytes are copied.
					if(actual < readLen || length <= 0)
						break;
				}
			}
			finally
			{
				fs.Close();
				_aborting = false;
			}

			return 0L; //no resume support in CopyStreamToStream
		}

		public override bool IsCancelling()
		{
			// True when either the base class reports cancellation or CancelTransfer has set the
			// flag; every transfer loop checks this before each read.
			return base.IsCancelling() || _aborting;
		}

		internal override void CancelTransfer()
		{
			_aborting = true;
		}

		/// <summary>
		/// With forComparison set, the progress events carry the Comparing state instead of
		/// Downloading, so listeners can tell a comparison read from a download.
		/// </summary>
		protected internal override long TransferDataFromFileToStream(IFileInfo sourceFile, IFileSystem destinationFileSystem,
		                                                              IFileInfo destFile, Stream destinationStream,
		                                                              bool forComparison, long sourceOffset)
		{
			var fs = new FileStream(sourceFile.FullName, FileMode.Open, FileAccess.Read);
			var transferState = forComparison ? TransferState.Comparing : TransferState.Downloading;
			long totalTransferred = 0;
			try
			{
				// An offset of zero or less reads from the start of the file.
				if(sourceOffset > 0)
					fs.Seek(sourceOffset, SeekOrigin.Begin);

				const int readLen = BufferSize; //8192;

				var buffer = new byte[readLen];
				int actual;
				while(!IsCancelling() && (actual = fs.Read(buffer, 0, readLen)) > 0)
				{
					destinationStream.Write(buffer, 0, actual);
					totalTransferred += actual;
					var progressEventArgs = new FileSystemProgressEventArgs(
						null,
						transferState,
						totalTransferred,
						actual,
						this,
						sourceFile.FullName,
						sourceFile,
						(FileSystem)destinationFileSystem,
						destFile.FullName,
						destFile,
						null,
						0,
						0,
						fs.Length,
						destinationStream);
					OnProgress(progressEventArgs);

					// A read shorter than 8192 bytes ends the loop, so a 20000-byte file is read
					// as 8192, 8192 and 3616.
					if(actual < readLen)
					{
						break;
					}
				}
			}
			finally
			{
				fs.Close();
				_aborting = false;
			}

			// The other transfer methods return 0, but this one returns the number of bytes
			// copied, which is less than the file length if cancelled.
			return totalTransferred;
		}

		/// <summary>
		/// A positive offset opens the file, or creates it if absent, and then seeks. Zero or less
		/// truncates the file, or creates it if absent.
		/// </summary>
		public override Stream GetStreamForWriting(string filePath, long offset)
		{
			if(offset > 0)
			{
				var stream = new FileStream(filePath, FileMode.OpenOrCreate, FileAccess.Write);
				stream.Seek(offset, SeekOrigin.Begin);
				return stream;
			}
			else
				return new FileStream(filePath, FileMode.Create, FileAccess.Write);
		}

		public override Stream GetStreamForReading(string filePath, long offset)
		{
			// FileMode.Open throws when the file is missing; an offset of zero or less reads from
			// the beginning.
			var stream = new FileStream(filePath, FileMode.Open, FileAccess.Read);
			if(offset > 0)
				stream.Seek(offset, SeekOrigin.Begin);
			return stream;
		}

		/// <summary>
		/// Directories are checked first, so a path naming a directory yields a directory entry. A
		/// path matching neither returns null rather than throwing.
		/// </summary>
		public override IFileInfo GetFileInfo(string path)
		{
			if(Directory.Exists(path))
				return new DiskFileInfo(new DirectoryInfo(path));
			if(File.Exists(path))
				return new DiskFileInfo(new FileInfo(path));
			return null;
		}

		/// <summary>
		/// Creates the directory only when missing; Directory.CreateDirectory also creates any
		/// missing parent directories.
		/// </summary>
		protected override void EnsuresDirectoryCreated(string directoryPath)
		{
			if(!Directory.Exists(directoryPath))
				Directory.CreateDirectory(directoryPath);
		}

		public override void CreateDirectory(string path)
		{
			Directory.CreateDirectory(path);
		}

		/// <summary>
		/// The overloads without a path list the process's current directory, which
		/// SetCurrentDirectory changes for the whole process.
		/// </summary>
		public override IFileInfoCollection ListDirectory()
		{
			return ListDirectory(GetCurrentDirectory());
		}

		public override IFileInfoCollection ListDirectory(SearchCondition searchCondition)
		{
			return ListDirectory(GetCurrentDirectory(), searchCondition, false);
		}

		public override IFileInfoCollection ListDirectory(SearchCondition searchCondition, bool alwaysIncludeDirectories)
		{
			return ListDirectory(GetCurrentDirectory(), searchCondition, alwaysIncludeDirectories);
		}

		public override IFileInfoCollection ListDirectory(string path)
		{
			// Lists every entry, using "*.*" with directories always included.
			return ListDirectory(path, new NameSearchCondition("*.*"), true);
		}

		public override IFileInfoCollection ListDirectory(string path, SearchCondition searchCondition)
		{
			return ListDirectory(path, searchCondition, false);
		}

		public override IFileInfoCollection ListDirectory(string path, SearchCondition searchCondition, bool alwaysIncludeDirectories)
		{
			var ret = new DiskFileInfoCollection();
			DirectoryInfo di;
			di = new DirectoryInfo(path);
			int totalCount = 0;
			// Directories come first and bypass the condition when alwaysIncludeDirectories is
			// true; a null condition keeps every entry.
			foreach(DirectoryInfo info in di.GetDirectories())
			{
				var diskFileInfo = new DiskFileInfo(info);
				if(alwaysIncludeDirectories || searchCondition == null || searchCondition.Matches(diskFileInfo))
					ret.Add(diskFileInfo);
				totalCount++;
			}
			foreach(System.IO.FileInfo info in di.GetFiles())
			{
				var diskFileInfo = new DiskFileInfo(info);
				if(searchCondition == null || searchCondition.Matches(diskFileInfo))
					ret.Add(diskFileInfo);
				totalCount++;
			}
			// Counts every entry seen before filtering. With 3 directories, 5 files, a condition
			// matching 2 files and alwaysIncludeDirectories true, the collection holds 5 items and
			// UnfilteredCount is 8.
			ret._unfilteredCount = totalCount;
			return ret;
		}

		public override string[] ListName()
		{
			return ListName(GetCurrentDirectory());
		}

		/// <summary>
		/// Returns bare names, not paths, for the top level only, with directories before files.
		/// </summary>
		public override string[] ListName(string path)
		{
			var result = new List<string>();
			DirectoryInfo di;
			di = new DirectoryInfo(path);
			foreach(DirectoryInfo dirInfo in di.GetDirectories("*.*", SearchOption.TopDirectoryOnly))
				result.Add(dirInfo.Name);

			foreach(System.IO.FileInfo fileInfo in di.GetFiles("*.*", SearchOption.TopDirectoryOnly))
				result.Add(fileInfo.Name);

			return result.ToArray();
		}

		/// <summary>
		/// Both raw variants return exactly what ListName returns.
		/// </summary>
		public override string[] ListRawName()
		{
			return ListName(GetCurrentDirectory());
		}

		public override string[] ListRawName(string path)
		{
			return ListName(path);
		}

		public override bool DirectoryExists(string directoryPath)
		{
			return Directory.Exists(directoryPath);
		}

		public override string GetCurrentDirectory()
		{
			return Directory.GetCurrentDirectory();
		}

		public override void SetCurrentDirectory(string path)
		{
			Directory.SetCurrentDirectory(path);
		}

		public override bool IsPathRooted(string path)
		{
			return Path.IsPathRooted(path);
		}

		public override string CombinePath(string path1, string path2)
		{
			return Path.Combine(path1, path2);
		}
		public override string NormalizePath(string path)
		{
			// Normalizes with the first entry of DirectorySeparators, the backslash.
			return FileSystemPath.NormalizePath(path, DirectorySeparators[0]);
		}
		/// <summary>
		/// Builds a new array on every call, so a caller that changes it does not affect later
		/// calls.
		/// </summary>
		public override char[] DirectorySeparators
		{
			get
			{
				return new[]
				{
					'\\',
					'/'
				};
			}
		}

		public override char[] InvalidPathChars { get { return Path.GetInvalidPathChars(); } }

		/// <summary>
		/// The clone is a new instance with its own UniqueId; other settings reach it only through
		/// CopyMembersToOtherSystem.
		/// </summary>
		public override IFileSystem Clone()
		{
			var clone = new DiskFileSystem();
			CopyMembersToOtherSystem(clone);
			return clone;
		}
		public override string GetDirectoryName(string path)
		{
			return Path.GetDirectoryName(path);
		}

		public override string GetFileName(string path)
		{
			return Path.GetFileName(path);
		}

		/// <summary>
		/// Both properties always read false, and setting either one throws FileOperationException
		/// with status InvalidOperation.
		/// </summary>
		public override bool ChangeDirectoryBeforeListing
		{
			get { return false; }
			set { throw new FileOperationException(String.Format(FileSystemMessages.NotSupportedOperation, "ChangeDirectoryBeforeListing"), FileOperationExceptionStatus.InvalidOperation); }
		}
		public override bool ChangeDirectoryBeforeFileOperation
		{
			get { return false; }
			set { throw new FileOperationException(String.Format(FileSystemMessages.NotSupportedOperation, "ChangeDirectoryBeforeFileOperation"), FileOperationExceptionStatus.InvalidOperation); }
		}

		public override void ValidatePath(string path, string paramName)
		{
			FileSystemPath.ValidateLocalPath(path, paramName);
		}

		public override void ValidatePathCanBeEmpty(string path, string paramName)
		{
			FileSystemPath.ValidateLocalPathCanBeEmpty(path, paramName);
		}
		public override CanGetStreamResult CanGetStreamForWriting
		{
			get { return CanGetStreamResult.Yes; }
		}

		public override CanGetStreamResult CanGetStreamForReading
		{
			get { return CanGetStreamResult.Yes; }
		}

		/// <summary>
		/// Returns the exception unchanged, so System.IO exceptions reach callers as thrown.
		/// </summary>
		protected override Exception ProcessException(Exception x)
		{
			return x;
		}

		public override FileSystemFeatures FileSystemFeatures
		{
			get
			{
				return Quatezo.IO.FileSystemFeatures.All;
			}
		}

		public override string ToString()
		{
			return "Disk File System";
		}

		/// <summary>
		/// Throws ArgumentNullException for a null info; the string overload passes its path
		/// straight to File.SetAttributes.
		/// </summary>
		public void SetFileAttributes(IFileInfo info, FileAttributes attributes)
		{
			if(info == null)
				throw new ArgumentNullException("info");


			File.SetAttributes(info.FullName, attributes);
		}

		public void SetFileAttributes(string file, FileAttributes attributes)
		{
			File.SetAttributes(file, attributes);
		}

		/// <summary>
		/// Listeners run first, through the base call. Then, for a FileUploaded event whose
		/// destination is this instance and whose source system is disk-compatible, the destination
		/// gets the source's last write time (unless that is FileSystem.DefaultFileDateTime),
		/// followed by the source's attributes.
		/// </summary>
		protected override void OnProgress(FileSystemProgressEventArgs e)
		{
			base.OnProgress(e);

			if(e.State == TransferState.FileUploaded && e.DestinationFileInfo != null && e.DestinationFileSystem == this)
			{
				if(e.SourceFileInfo != null && e.SourceFileSystem is IDiskCompatibleFileSystem)
				{
					if(e.SourceFileInfo.LastWriteTime != FileSystem.DefaultFileDateTime)
						SetLastWriteTime(e.DestinationPath, e.SourceFileInfo.LastWriteTime);
					SetFileAttributes(e.DestinationFileInfo, e.SourceFileInfo.Attributes);
				}
			}
		}
	}
}
