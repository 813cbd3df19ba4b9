using System;
using System.Text;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.Threading;
using System.IO;
#if ! NETCF
using System.Security;
#endif
using Quatezo;
using Quatezo.Diagnostics;
using Quatezo.IO;
using System.Reflection;
using System.ComponentModel.Design;
using System.Runtime.CompilerServices;
using System.Diagnostics.CodeAnalysis;

namespace Quatezo.IO
{
	/// <summary>
	/// Defines a common base class for all file systems.
	/// </summary>
	[ToolboxItem(false)]
	public abstract class FileSystem : Component, IFileSystem
	{
		/// <summary>
		/// It is generally impossible to set the creation time or last access time on Unix filesystems from userspace.
		/// Therefore, we might as well set some value for these attributes so programs can query for it.
		/// </summary>
		public static DateTime DefaultFileDateTime = new DateTime(1970, 1, 1);

		// we use these comparers very often, creating one instance for each session is a nice idea, it will help performance.
		public static FileComparer FileSizeComparer = new FileSizeComparer();
		public static FileComparer FileSizeComparerWithResumabilityCheck = new FileSizeComparer(true);
		public static FileComparer FileContentComparer = new FileContentComparer();
		public static FileComparer FileContentComparerWithResumabilityCheck = new FileContentComparer(true);
		public static FileComparer FileAttributesComparer = new FileAttributesComparer();
		public static FileComparer FileNameComparer = new FileNameComparer();
		public static FileComparer FileNameComparerCaseSensitive = new FileNameComparer(false);
		public static FileComparer FileLastWriteTimeComparer = new FileLastWriteTimeComparer();

		private static int _bytesPerSecondUpdateInterval = DefaultBytesPerSecondUpdateInterval;

		private const int DefaultBytesPerSecondUpdateInterval = 400;

		private int _uniqueId;

		private LoopState _loopState;

		private int _loopLock;

		private int _threadId;

		private int _eventTime;

		private long _bytesPerSecond;

		private long _bytesTransferredSinceLastEvent;

		private ISynchronizeInvoke _synchronizingObject;

		private MultiThreadsState _threadsState;

		#region Infrastructure

		/// <summary>
		/// Processes an exception. Must be overridden by the descendant classes and returns an <see cref="FileOperationException"/>.
		/// </summary>
		/// <param name="x"><see cref="Exception"/> to process or map to a new exception.</param>
		/// <returns>
		/// The method will never return, it will always throw a <see cref="FileOperationException"/> exception.
		/// </returns>
		protected abstract Exception ProcessException(Exception x);

		/// <summary>
		/// Changes the current local directory to the directory containing the file or directory
		/// before performing a listing, logical to physical mapping, file deletion or moving operation.
		/// </summary>
		/// <value>
		/// 	<c>true</c> if to change the directory; otherwise, <c>false</c>.
		/// </value>
		public abstract bool ChangeDirectoryBeforeListing { get; set; }

		/// <summary>
		/// Changes the current local directory to the directory containing the file or directory
		/// before performing a file operation.
		/// </summary>
		/// <value>
		/// 	<c>true</c> if to change the directory; otherwise, <c>false</c>.
		/// </value>
		public abstract bool ChangeDirectoryBeforeFileOperation { get; set; }

		/// <summary>
		/// Gets the chars that is commonly used as directory separators in this file system.
		/// </summary>
		/// <value>The chars that is commonly used as directory separators.</value>
		public abstract char[] DirectorySeparators { get; }

		/// <summary>
		/// Gets the invalid chars that is not permitted to use when creating new files.
		/// </summary>
		/// <value>The invalid chars that is not permitted when creating new files.</value>
		public abstract char[] InvalidPathChars { get; }

		/// <summary>
		/// Gets the current directory path.
		/// </summary>
		public abstract string GetCurrentDirectory();

		/// <summary>
		/// Sets the current local directory.
		/// Please note that for the FTP File System, you need to use relative paths because the cursor does support absolutel paths.
		/// This does not apply for the Sfpt File System however.
		/// </summary>
		/// <param name="path">New current local directory.</param>
		public abstract void SetCurrentDirectory(string path);

		/// <summary>
		/// Converts a path to standard format based on the file system's directory format.
		/// </summary>
		/// <param name="path">Path to normalize.</param>
		/// <returns>Normalized path.</returns>
		/// <remarks>
		/// This method will convert all directory separators to the file system's native
		/// directory separators (a character).
		/// </remarks>
		public abstract string NormalizePath(string path);

		/// <summary>
		/// Gets a <see cref="CanGetStreamResult"/> value indicating
		/// whether a read only <see cref="Stream"/> can be obtained for the source file.
		/// </summary>
		public abstract CanGetStreamResult CanGetStreamForWriting { get; }

		/// <summary>
		/// Gets a <see cref="CanGetStreamResult"/> value indicating
		/// whether a write only <see cref="Stream"/> can be obtained for the target file.
		/// </summary>
		public abstract CanGetStreamResult CanGetStreamForReading { get; }

		/// <summary>
		/// Creates a new <see cref="IFileInfo"/> class.
		/// </summary>
		public abstract IFileInfo CreateFileInfo(string path, FileAttributes attrs, long size, DateTime lastWriteTime);

		/// <summary>
		/// Creates the specified directory with the specified file attributes and last write time.
		/// </summary>
		/// <param name="path">New directory path.</param>
		public abstract void CreateDirectory(string path);

		/// <summary>
		/// Deletes a local directory.
		/// </summary>
		/// <param name="path">Local directory path.</param>
		/// <remarks>
		/// This method only deletes local directory. If it is not empty, then you will not able to delete it.
		/// Check out the <see cref="DeleteDirectory(string, bool)"/> for non-empty directories deletion support.
		/// </remarks>
		public abstract void DeleteDirectory(string path);

		/// <summary>
		/// Gets list of the files and directories in the current local directory.
		/// </summary>
		/// <returns><see cref="IFileInfoCollection"/> object containing information about files and directories in current local directory.</returns>
		public abstract IFileInfoCollection ListDirectory();

		/// <summary>
		/// Gets list of the files and directories in the current local directory.
		/// </summary>
		/// <param name="searchCondition">Search conditions <see cref="SearchCondition"/></param>
		/// <returns><see cref="IFileInfoCollection"/> object containing information about files and directories in current director.</returns>
		public abstract IFileInfoCollection ListDirectory(SearchCondition searchCondition);

		/// <summary>
		/// Gets list of the files and directories in the current local directory.
		/// </summary>
		/// <param name="searchCondition">Search conditions <see cref="SearchCondition"/></param>
		/// <param name="alwaysIncludeDirectories">Always includes all directories even they are not matched to the search conditions.</param>
		/// <returns><see cref="IFileInfoCollection"/> object containing information about files and directories in current director.</returns>
		public abstract IFileInfoCollection ListDirectory(SearchCondition searchCondition, bool alwaysIncludeDirectories);

		/// <summary>
		/// Gets list of the files and directories at the specified path.
		/// </summary>
		/// <param name="path">Local directory path.</param>
		/// <returns><see cref="IFileInfoCollection"/> object containing information about files and directories at the specified path.</returns>
		public abstract IFileInfoCollection ListDirectory(string path);

		/// <summary>
		/// Gets list of the files and directories at the specified path.
		/// </summary>
		/// <param name="path">Local directory path.</param>
		/// <param name="searchCondition">Search conditions <see cref="SearchCondition"/></param>
		/// <returns><see cref="IFileInfoCollection"/> object containing information about files and directories at the specified path.</returns>
		public abstract IFileInfoCollection ListDirectory(string path, SearchCondition searchCondition);

		/// <summary>
		/// Gets list of the files and directories at the specified path.
		/// </summary>
		/// <param name="path">Local directory path.</param>
		/// <param name="searchCondition">Search conditions <see cref="SearchCondition"/></param>
		/// <param name="alwaysIncludeDirectories">Always includes all directories even they are not matched to the search conditions.</param>
		/// <returns><see cref="IFileInfoCollection"/> object containing information about files and directories at the specified path.</returns>
		public abstract IFileInfoCollection ListDirectory(string path, SearchCondition searchCondition, bool alwaysIncludeDirectories);

		/// <summary>
		/// Gets the names of files and directories in current directory, including their absolute paths.
		/// </summary>
		/// <returns>An array of file or directory names, including thier absolute paths, or an empty array if no files or directories were found.</returns>
		/// <remarks>
		/// This method is equals to call <see cref="ListDirectory(SearchCondition)"/> to retrieve the list of names.
		/// </remarks>
		/// <seealso cref="ListRawName()"/>
		public abstract string[] ListName();

		/// <summary>
		/// Gets the names of files and directories in the specified directory, including their absolute paths.
		/// </summary>
		/// <param name="path">The directory for which a listing is returned.</param>
		/// <returns>An array of file or directory names, including thier absolute paths, or an empty array if no files or directories were found.</returns>
		/// <remarks>
		/// This method is equals to call <see cref="ListDirectory(string, SearchCondition)"/> to retrieve the list of names.
		/// </remarks>
		/// <seealso cref="ListRawName(string)"/>
		public abstract string[] ListName(string path);

		/// <summary>
		/// Gets the names of files and directories in current directory.
		/// </summary>
		/// <returns>An array of file or directory names, or an empty array if no files or directories were found.</returns>
		/// <remarks>
		/// This method is equals to call <see cref="ListDirectory(SearchCondition)"/> to retrieve the list of names.
		/// </remarks>
		/// <seealso cref="ListName()"/>
		public abstract string[] ListRawName();

		/// <summary>
		/// Gets the names of files and directories in the specified directory.
		/// </summary>
		/// <param name="path">The directory for which a listing is returned.</param>
		/// <returns>An array of file or directory names, or an empty array if no files or directories were found.</returns>
		/// <remarks>
		/// This method is equals to call <see cref="ListDirectory(string, SearchCondition)"/> to retrieve the list of names.
		/// </remarks>
		/// <seealso cref="ListName(string)"/>
		public abstract string[] ListRawName(string path);

		/// <summary>
		/// Determines whether the given directory full path refers to an existing directory on local file system.
		/// </summary>
		/// <param name="directoryPath">The full path of local directory to test.</param>
		/// <returns><b>true</b> if the directory exists; <b>false</b> otherwise and also if the path is a null reference (Nothing in Visual Basic).</returns>
		public abstract bool DirectoryExists(string directoryPath);

		/// <summary>
		/// Validates the specified path.
		/// </summary>
		/// <param name="path">Path to validate.</param>
		/// <param name="paramName">Name of the parameter holding the path.</param>
		public abstract void ValidatePath(string path, string paramName);

		/// <summary>
		/// Validates the specified path, an empty path is permitted.
		/// </summary>
		/// <param name="path">Path to validate.</param>
		/// <param name="paramName">Name of the parameter holding the path.</param>
		public abstract void ValidatePathCanBeEmpty(string path, string paramName);

		/// <summary>
		/// Combines two paths.
		/// </summary>
		/// <param name="path1">The first path.</param>
		/// <param name="path2">The second path.</param>
		/// <returns>The combined path.</returns>
		public abstract string CombinePath(string path1, string path2);

		/// <summary>
		/// Gets the directory part of the specified path.
		/// </summary>
		/// <param name="path">File or directory path.</param>
		/// <returns>The directory part of the path.</returns>
		public abstract string GetDirectoryName(string path);

		/// <summary>
		/// Gets the file name part of the specified path.
		/// </summary>
		/// <param name="path">File or directory path.</param>
		/// <returns>The file name part of the path.</returns>
		public abstract string GetFileName(string path);

		/// <summary>
		/// Determines whether the specified path is rooted.
		/// </summary>
		/// <param name="path">Path to test.</param>
		/// <returns><c>true</c> if the path is rooted; otherwise, <c>false</c>.</returns>
		public abstract bool IsPathRooted(string path);

		/// <summary>
		/// Determines whether the given file full path refers to an existing file on local file system.
		/// </summary>
		/// <param name="filePath">The full path of local file to test.</param>
		/// <returns><b>true</b> if the file exists; <b>false</b> otherwise and also if the path is a null reference (Nothing in Visual Basic).</returns>
		public abstract bool FileExists(string filePath);

		/// <summary>
		/// <para>
		/// Renames a local file or directory (including its children).
		/// </para>
		/// </summary>
		/// <param name="path">Full path of file or directory to rename locally.</param>
		/// <param name="newPath">New path including the filename of file or directory after renaming.</param>
		/// <remarks>
		/// <para>
		/// The <see cref="FileSystem.Rename"/> method enables you to move an file or directory its children across local directories.
		/// You cannot use the <b>Rename</b> method to create a file or directory; instead, use the <see cref="FileSystem.GetStreamForWriting(string, long)"/> or <see cref="FileSystem.CreateDirectory(string)"/> methods.
		/// </para>
		/// <para>
		/// Use the <see cref="FileSystem.Rename"/> method to move a file or directory locally.
		/// You can use <b>Rename</b> to move a file from one directory to another, rename a file,
		/// or rename a directory and all its children.
		/// You cannot use the Rename method to differentiate between the contents of files and their names.
		/// </para>
		/// <para>
		/// The <see cref="FileSystem.Rename"/> method does not affect the directory on which it is executed.
		/// </para>
		/// </remarks>
		public abstract void Rename(string path, string newPath);

		/// <summary>
		/// Sets local file or directory last write time.
		/// </summary>
		/// <param name="path">Local file or directory path.</param>
		/// <param name="lastWriteTime">New local file or directory last write time.</param>
		public abstract void SetLastWriteTime(string path, DateTime lastWriteTime);

		/// <summary>
		/// Gets local file or directory last write time.
		/// </summary>
		/// <param name="path">Local file or directory path.</param>
		public abstract DateTime GetLastWriteTime(string path);

		/// <summary>
		/// Gets a local file length (in bytes).
		/// </summary>
		/// <param name="filePath">Local file path.</param>
		/// <returns>Gets the File length in bytes.</returns>
		public abstract long GetFileLength(string filePath);

		/// <summary>
		/// Copies data from a <see cref="System.IO.Stream"/> to a file.
		/// When a file system requires to upload a file to other types of storage mediums, a source stream must be provided.
		/// </summary>
		/// <param name="sourceFileSystem">A <see cref="FileSystem"/> object representing the source file system containing the specified source file to copy from.</param>
		/// <param name="sourceFile">A <see cref="IFileInfo"/> object representing the source file to copy data from.</param>
		/// <param name="source"><b>Source</b> <see cref="System.IO.Stream"/> to copy data from.</param>
		/// <param name="sourceOffset">Position at which to beign copying data (the <b>destFile</b> position).</param>
		/// <param name="destinationFile">A <see cref="IFileInfo"/> object representing the destination file to copy data to.</param>
		/// <param name="destinationOffset">Position at which to beign copying data (the <b>destFile</b> position).</param>
		/// <param name="length">A 64-bit signed integer greater than or equal to 0 indicating how many bytes to copy from the <b>source</b> to the <b>File</b>.</param>
		public abstract long TransferDataFromStreamToFile(IFileSystem sourceFileSystem, IFileInfo sourceFile, Stream source, long sourceOffset, IFileInfo destinationFile, long destinationOffset, long length);

		/// <summary>
		/// Copies data from a <see cref="System.IO.Stream"/> to a file.
		/// When a file system requires to upload a file to other types of storage mediums, a source stream must be provided.
		/// </summary>
		/// <param name="sourceFileSystem">A <see cref="FileSystem"/> object representing the source file system containing the specified source file to copy from.</param>
		/// <param name="sourceFile">A <see cref="IFileInfo"/> object representing the source file to copy data from.</param>
		/// <param name="source"><b>Source</b> <see cref="System.IO.Stream"/> to copy data from.</param>
		/// <param name="destinationFile">A <see cref="IFileInfo"/> object representing the destination file to copy data to.</param>
		/// <returns>The number of bytes transferred.</returns>
		public abstract long TransferDataFromStreamToFile(IFileSystem sourceFileSystem, IFileInfo sourceFile, Stream source, IFileInfo destinationFile);

		/// <summary>
		/// Copies data from a file to an <see cref="System.IO.Stream"/>.
		/// When a file system requires to download a file to other types of storage mediums, a target stream must be provided.
		/// </summary>
		/// <param name="sourceFile">The source file to copy data from.</param>
		/// <param name="sourceOffset">Position at which to beign copying data.</param>
		/// <param name="destinationFileSystem">A <see cref="FileSystem"/> object representing the destination file system containing the specified destination file to copy to.</param>
		/// <param name="destinationFile">A <see cref="IFileInfo"/> object representing the file to copy data to.</param>
		/// <param name="destinationStream"><b>Destination</b> <see cref="System.IO.Stream"/> to copy data to.</param>
		/// <param name="length">A 64-bit signed integer greater than or equal to 0 indicating how many bytes to copy from the <b>source</b> to the <b>dest</b>.</param>
		public abstract long TransferDataFromFileToStream(IFileInfo sourceFile, long sourceOffset, IFileSystem destinationFileSystem, IFileInfo destinationFile, Stream destinationStream, long length);

		/// <summary>
		/// Copies data from a file to an <see cref="System.IO.Stream"/>.
		/// When a file system requires to download a file to other types of storage mediums, a target stream must be provided.
		/// </summary>
		/// <param name="sourceFile">The source file to copy data from.</param>
		/// <param name="destinationFileSystem">A <see cref="FileSystem"/> object representing the destination file system containing the specified destination file to copy to.</param>
		/// <param name="destFile">A <see cref="IFileInfo"/> object representing the file to copy data to.</param>
		/// <param name="destinationStream"><b>Destination</b> <see cref="System.IO.Stream"/> to copy data to.</param>
		/// <param name="forComparison">Indicating whether we are transfering data for comparing files or downloading files.</param>
		/// <param name="offset">For resuming file transfer, specify the offset in source file to begin transfering.</param>
		/// <returns>Number of bytes transfered.</returns>
		protected internal abstract long TransferDataFromFileToStream(IFileInfo sourceFile, IFileSystem destinationFileSystem, IFileInfo destFile, Stream destinationStream, bool forComparison, long offset);

		/// <summary>
		/// Gets a Stream for writing data to a file.
		/// </summary>
		/// <param name="filePath">File path.</param>
		/// <param name="offset">Position in the file where to begin writing data.</param>
		/// <returns></returns>
		public abstract Stream GetStreamForWriting(string filePath, long offset);

		/// <summary>
		/// Gets a Stream for reading data from a file.
		/// </summary>
		/// <param name="filePath">File path.</param>
		/// <param name="offset">Position in the file where to begin reading data.</param>
		/// <returns></returns>
		public abstract Stream GetStreamForReading(string filePath, long offset);

		/// <summary>
		/// Gets a <see cref="IFileInfo"/> object representing the specified file.
		/// </summary>
		/// <param name="path">The file path for which information is returned.</param>
		public abstract IFileInfo GetFileInfo(string path);

		/// <summary>
		/// Deletes the specified file.
		/// </summary>
		/// <param name="path">File path.</param>
		public abstract void DeleteFile(string path);

		/// <summary>
		/// Gets the features supported by this file system.
		/// </summary>
		public abstract FileSystemFeatures FileSystemFeatures { get; }

		/// <summary>
		/// Creates a new file system object that is a copy of the current instance.
		/// </summary>
		/// <returns>A new file system object.</returns>
		public abstract IFileSystem Clone();

		/// <summary>
		/// Cancels the current transfer.
		/// </summary>
		internal abstract void CancelTransfer();

		/// <summary>
		/// Gets file or directory file size (in bytes) recursively.
		/// </summary>
		/// <param name="directoryPath">Local directory path.</param>
		/// <returns>Gets directory file size in bytes.</returns>
		public long GetDirectorySize(string directoryPath)
		{
			return GetDirectorySize(directoryPath, true, (SearchCondition)null);
		}

		/// <summary>
		/// Gets file or directory file size (in bytes).
		/// </summary>
		/// <param name="directoryPath">Local directory path.</param>
		/// <param name="recursive">Specifying a recursive calculation or not.</param>
		/// <returns>Gets directory file size in bytes.</returns>
		public virtual long GetDirectorySize(string directoryPath, bool recursive)
		{
			return GetDirectorySize(directoryPath, recursive, (SearchCondition)null);
		}

		/// <summary>
		/// Gets file or directory file size (in bytes).
		/// </summary>
		/// <param name="directoryPath">Local directory path.</param>
		/// <param name="recursive">Specifying a recursive calculation or not.</param>
		/// <param name="searchPattern"><see cref="NameSearchCondition"/> to filter names of files and folders.</param>
		/// <returns>Gets directory file size in bytes.</returns>
		public virtual long GetDirectorySize(string directoryPath, bool recursive, string searchPattern)
		{
			return GetDirectorySize(directoryPath, recursive, searchPattern == null ? null : new NameSearchCondition(searchPattern));
		}

		/// <summary>
		/// Gets file or directory file size (in bytes).
		/// </summary>
		/// <param name="directoryPath">Local directory path.</param>
		/// <param name="recursive">Specifying a recursive calculation or not.</param>
		/// <param name="searchConditions"><see cref="SearchCondition"/> to filter names of files and folders.</param>
		/// <returns>Gets directory file size in bytes.</returns>
		public virtual long GetDirectorySize(string directoryPath, bool recursive, SearchCondition searchConditions)
		{
			ValidatePathCanBeEmpty(directoryPath, "directoryPath");

			string orgDir = null;
			if (ChangeDirectoryBeforeFileOperation || ChangeDirectoryBeforeListing)
			{
				orgDir = GetCurrentDirectory();
			}

			if (!IsPathRooted(directoryPath))
			{
				if (orgDir == null)
				{
					orgDir = GetCurrentDirectory();
				}
				directoryPath = CombinePath(orgDir, directoryPath);
			}

			BeginLoop();
			try
			{
				return CalculateTotalSizeInt(directoryPath, recursive, searchConditions);
			}
			finally
			{
				if (ChangeDirectoryBeforeListing)
				{
					SetCurrentDirectory(orgDir);
				}
				
				EndLoop();
			}
		}

		private long CalculateTotalSizeInt(string remotePath, bool recursive, SearchCondition searchConditions)
		{
			IFileInfoCollection items;
			if (ChangeDirectoryBeforeListing)
			{
				SetCurrentDirectory(remotePath);
				items = ListDirectory(searchConditions, recursive);
			}
			else
			{
				items = ListDirectory(remotePath, searchConditions, recursive);
			}

			long size = 0;
			foreach (IFileInfo item in items)
			{
				CheckForCancelation();

				string subItemPath = CombinePath(remotePath, item.Name);
				if (item.IsFile)
				{
					size += item.Length;
				}
				else
				{
					if (recursive && item.IsDirectory)
					{
						size += CalculateTotalSizeInt(subItemPath, true, searchConditions);
					}
				}
			}

			return size;
		}

		/// <summary>
		/// Copies data from a file to an <see cref="System.IO.Stream"/>.
		/// </summary>
		/// <param name="sourceFile">The source file to copy data from.</param>
		/// <param name="destinationFileSystem">The file system containing the file to copy to.</param>
		/// <param name="destFile">A <see cref="IFileInfo"/> object representing the file to copy data to.</param>
		/// <param name="destinationStream"><see cref="System.IO.Stream"/> to copy data to.</param>
		/// <returns>Number of bytes transfered.</returns>
		public virtual long TransferDataFromFileToStream(IFileInfo sourceFile, IFileSystem destinationFileSystem, IFileInfo destFile, Stream destinationStream)
		{
			return TransferDataFromFileToStream(sourceFile, destinationFileSystem, destFile, destinationStream, false, 0);
		}

		/// <summary>
		/// Copies data from a <see cref="System.IO.Stream"/> to the specified file.
		/// </summary>
		/// <param name="source"><see cref="System.IO.Stream"/> to copy data from.</param>
		/// <param name="destinationFilePath">Path of the file to copy data to.</param>
		/// <returns>The number of bytes transferred.</returns>
		public long TransferDataFromStreamToFile(Stream source, string destinationFilePath)
		{
			IFileInfo destinationFile = CreateFileInfo(destinationFilePath, FileAttributes.Normal, 0, DefaultFileDateTime);
			return TransferDataFromStreamToFile(null, null, source, destinationFile);
		}

		/// <summary>
		/// Deletes the specified file.
		/// </summary>
		/// <param name="fileInfo">The file to delete.</param>
		public virtual void DeleteFile(IFileInfo fileInfo)
		{
			DeleteFile(fileInfo.FullName);
		}

		#endregion

		#region Loop Locks
		/// <summary>
		/// Begins a file system operation loop.
		/// </summary>
		protected void BeginLoop()
		{
			if (_loopLock == 0)
			{
				_lastTransferStatistics = new FileSystemTransferStatistics();	
			}

			_loopState = LoopState.Operating;
			_loopLock++;
		}

		/// <summary>
		/// Ends a file system operation loop.
		/// </summary>
		protected void EndLoop()
		{
			if (_loopLock > 0)
			{
				_loopLock--;
				if (_loopLock == 0)
				{
					_loopState = LoopState.Ready;
				}
			}
		}

		/// <summary>
		/// Checks whether is in a loop.
		/// </summary>
		/// <returns>
		/// 	<c>true</c> if in a loop; otherwise, <c>false</c>.
		/// </returns>
		protected internal bool IsInLoop()
		{
			return _loopLock > 0;
		}

		#endregion
	
		#region Helper Methods

		protected virtual void EnsuresDirectoryCreated(string directoryPath)
		{
			var portions = directoryPath.Split(DirectorySeparators);
			var currentPath = new StringBuilder();
			foreach (var portion in portions)
			{
				currentPath.Append(portion);
				
				if (portion.Length > 0)
				{
					var path = currentPath.ToString();
					try
					{
						if (!DirectoryExists(path))
						{
							CreateDirectory(path);
						}
					}
					catch {
						// I can safely ignore this exception I hope.
					}
				}
				
				currentPath.Append(DirectorySeparators[0]);
			}
		}

		protected void CheckForCancelation()
		{
			if (IsCancelling())
			{
				throw new FileOperationException("The operation was cancelled.", FileOperationExceptionStatus.OperationCancelled);
			}
		}

		/// <summary>
		/// Deletes directory locally.
		/// </summary>
		/// <param name="path">Path of directory to delete locally. It must be empty.</param>
		/// <param name="recursive">Deletes part or all of directory locally by searching recursively for matching setting option.</param>
		public void DeleteDirectory(string path, bool recursive)
		{
			DeleteDirectory(path, recursive, true, null);
		}

		/// <summary>
		/// Deletes directory locally.
		/// </summary>
		/// <param name="path">Path of directory to delete locally. It must be empty.</param>
		/// <param name="recursive">Deletes part or all of directory locally by searching recursively for matching setting option.</param>
		/// <param name="searchCondition">Specifies custom condition to delete part of the directory.</param>
		public void DeleteDirectory(string path, bool recursive, SearchCondition searchCondition)
		{
			DeleteDirectory(path, recursive, true, searchCondition);
		}

		/// <summary>
		/// Deletes directory locally.
		/// </summary>
		/// <param name="path">Path of local directory to delete locally. It must be empty.</param>
		/// <param name="recursive">Deletes part or all of local directory recursively by searching for matching setting option.</param>
		/// <param name="searchPattern">Specifies a <see cref="NameSearchCondition"/> to delete part of directory.</param>
		/// <seealso cref="NameSearchCondition"/>
		public void DeleteDirectory(string path, bool recursive, string searchPattern)
		{
			DeleteDirectory(path, recursive, true, searchPattern != null ? new NameSearchCondition(searchPattern) : null);
		}

		/// <summary>
		/// Deletes directory locally.
		/// </summary>
		/// <param name="path">Local directory path to delete locally. It must be empty.</param>
		/// <param name="recursive">Deletes part or all of local directory by searching recursively for matching setting option.</param>
		/// <param name="searchCondition">Specifies custom search condition to delete part of local directory.</param>
		/// <param name="deleteEmptyDirectory">Specifies an option to delete directory if directory is empty.</param>
		public virtual void DeleteDirectory(string path, bool recursive, bool deleteEmptyDirectory, SearchCondition searchCondition)
		{
			DeleteDirectoryInternal(path, recursive, deleteEmptyDirectory, searchCondition, false);
		}

		private void DeleteDirectoryInternal(string path, bool recursive, bool deleteEmptyDirectory, SearchCondition searchCondition, bool raiseSyncEvents)
		{
			ValidatePathCanBeEmpty(path, "path");

			string orgDir = null;
			if (ChangeDirectoryBeforeFileOperation || ChangeDirectoryBeforeListing)
			{
				orgDir = GetCurrentDirectory();
			}

			if (!IsPathRooted(path))
			{
				if (orgDir == null)
				{
					orgDir = GetCurrentDirectory();
				}
				path = CombinePath(orgDir, path);
			}

			BeginLoop();
			try
			{
				DeleteDirectoryInt(orgDir, path, recursive, deleteEmptyDirectory, searchCondition, raiseSyncEvents);
			}
			catch {
				if (ChangeDirectoryBeforeFileOperation || ChangeDirectoryBeforeListing)
				{
					try
					{
						SetCurrentDirectory(orgDir);
					}
					catch {
						// I can safely ignore this exception I hope.
					}
				}
				throw;
			}
			finally
			{
				EndLoop();
			}
		}
		
		private bool DeleteDirectoryInt(string previousDir, string remoteDir, bool recursive, bool deleteEmptyDirectory, SearchCondition searchCondition, bool raiseSyncEvents)
		{
			bool currentDirectoryChanged = false;
			
			int deletedItems = 0;

			IFileInfoCollection items;
			if (ChangeDirectoryBeforeListing || ChangeDirectoryBeforeFileOperation)
			{
				SetCurrentDirectory(remoteDir);
				items = ListDirectory(searchCondition, recursive);
			}
			else
			{
				items = ListDirectory(remoteDir, searchCondition, recursive);
			}
			
			foreach (IFileInfo item in items)
			{
				CheckForCancelation();

				string subDirectoryPath = CombinePath(remoteDir, item.Name);
				if (item.IsDirectory)
				{
					if (recursive && (!raiseSyncEvents || !SyncRaiseApplying(SyncChangeType.Delete, null, this, null, item)))
					{
						bool deleted = DeleteDirectoryInt(remoteDir, subDirectoryPath, true, deleteEmptyDirectory, searchCondition, raiseSyncEvents);
						
						if (deleted)
						{
							deletedItems++;
						}

						if (raiseSyncEvents)
						{
							SyncRaiseApplied(SyncChangeType.Delete, null, this, null, item);
						}
					}
				}
				else
				{
					if (!raiseSyncEvents || !SyncRaiseApplying(SyncChangeType.Delete, null, this, null, item))
					{
						FileSystemProgressEventArgs e = new FileSystemProgressEventArgs(null, TransferState.DeletingFile, 0, 0, this,
						                                                                subDirectoryPath, item, null, null, null, null, 0, 0, 0, null);
						OnProgress(e);

						if (!e.Skip)
						{
							if (ChangeDirectoryBeforeFileOperation || ChangeDirectoryBeforeListing)
							{
								DeleteFile(item.Name);
							}
							else
							{
								DeleteFile(item);
							}

							deletedItems++;
						
							if (raiseSyncEvents)
							{
								SyncRaiseApplied(SyncChangeType.Delete, null, this, null, item);
							}
						}
					}
				}
			}

			bool deletedDir = deletedItems == items.UnfilteredCount;
			if (deletedDir)
			{
				if (deleteEmptyDirectory)
				{
					FileSystemProgressEventArgs e = new FileSystemProgressEventArgs(null, TransferState.DeletingDirectory, 0, 0, this,
						remoteDir, null, null, null, null, null, 0, 0, 0, null);
					OnProgress(e);

					if (!e.Skip)
					{
						if (ChangeDirectoryBeforeFileOperation || ChangeDirectoryBeforeListing)
						{
							string parentDir = GetDirectoryName(remoteDir);
							SetCurrentDirectory(parentDir);
							currentDirectoryChanged = parentDir == previousDir;
							DeleteDirectory(GetFileName(remoteDir));
						}
						else
						{
							DeleteDirectory(remoteDir);
						}
					}
					else
					{
						deletedDir = false;
					}
				}
			}

			if (!currentDirectoryChanged)
			{
				if (previousDir != null)
				{
					if (ChangeDirectoryBeforeFileOperation || ChangeDirectoryBeforeListing)
					{
						SetCurrentDirectory(previousDir);
					}
				}
			}
		
			return deletedDir;
		}

		protected virtual void CreateDirectory(IFileInfo sourceDirectory, string path)
		{
			CreateDirectory(path);
		}

		#endregion

		#region Event Handlers

		/// <summary>
		/// Occurs when the file system has detected an issue while transferring files such as file already exists, symlink detected or an transfer error encountered.
		/// </summary>
		/// <remarks>
		/// Severals methods of <see cref="FileSystem"/> such as <see cref="CopyTo(IFileInfo, FileSystem, IFileInfo, long, long)"/>, <see cref="CopyTo(IFileInfo, FileSystem, string)"/>, <see cref="CopyFrom(FileSystem, IFileInfo, IFileInfo)"/> and <see cref="Synchronize(FileSystem, string, string, bool, SyncOptions)"/> are all supported by this event.
		/// This event is also possible to occur when <see cref="ListDirectory(string, SearchCondition, bool)"/> is trying to resolve a symlink.
		/// </remarks>
		[Description("Occurs when the file system has detected an issue while transferring files such as file already exists, symlink detected or an transfer error encountered.")]
		public event TransferConfirmEventHandler TransferConfirm;

		/// <summary>
		/// Raises the <see cref="TransferConfirm"/> event.
		/// </summary>
		/// <param name="sender">The object raising the event.</param>
		/// <param name="e">A <see cref="TransferConfirmEventArgs"/> that contains further information on the event.</param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnTransferConfirm(object sender, TransferConfirmEventArgs e)
		{
			if (TransferConfirm != null)
			{
				TransferConfirm(this, e);
			}
		}

		#endregion
	
		#region Cancel Methods

		/// <summary>
		/// Terminates a pending asynchronous operation.
		/// </summary>
		/// <remarks>
		/// <note type="note">
		/// If you call this method within an event scope such as calling within a progress event, you should set the canceled
		/// parameter in progress event args to <b>true</b> so that the transfer operation will be terminated accurately.
		/// </note>
		/// </remarks>
		public virtual void Cancel()
		{
			if (_loopState == LoopState.Operating)
			{
				_loopState = LoopState.Aborting;
			}
		}

		/// <summary>
		/// Determines whether this instance is cancelling.
		/// </summary>
		/// <returns>
		/// 	<c>true</c> if this instance is cancelling; otherwise, <c>false</c>.
		/// </returns>
		/// <remarks>
		/// This method will only return true while the operation is being canceled, when the operation completes (is done canceling),
		/// calls to <see cref="IsCancelling"/> will then return <c>false</c>.
		/// </remarks>
		public virtual bool IsCancelling()
		{
			return _loopState == LoopState.Aborting;
		}

		/// <summary>
		/// Determines whether the whole loop is being cancelled.
		/// </summary>
		/// <returns>
		/// 	<c>true</c> if the loop is cancelling; otherwise, <c>false</c>.
		/// </returns>
		internal bool IsLoopCancelling()
		{
			return _loopState == LoopState.Aborting;
		}
		#endregion

		#region Properties

		/// <summary>
		/// Gets the identifier of the current <see cref="FileSystem"/> instance. This value is assigned when created by the <see cref="Clone"/> method.
		/// </summary>
		/// <value>The unique identifer.</value>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public virtual int UniqueId
		{
			get
			{
				return _uniqueId;
			}
			internal set
			{
				_uniqueId = value;
			}
		}

		/// <summary>
		/// Gets the identifier of the transfer thread using the current <see cref="FileSystem"/> instance.
		/// </summary>
		/// <value>The thread identifer.</value>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		public virtual int ThreadId
		{
			get
			{
				return _threadId;
			}
			internal set
			{
				_threadId = value;
			}
		}

		#endregion

		#region FileSystem Methods
		
		[UltimateEntity]
		internal static string ValidateMethods()
		{
			return MethodsValidator.Validate(typeof(MethodList));
		}
		#endregion

		#region CreateDirectory Async Support Methods

		/// <summary>
		/// Occurs after a BeginCreateDirectory call has been completed.
		/// </summary>
		[Description("Occurs after a BeginCreateDirectory call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> CreateDirectoryCompleted;

		/// <summary>
		/// Raises the <see cref="CreateDirectoryCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnCreateDirectoryCompleted(IAsyncResult asyncResult)
		{
			if (CreateDirectoryCompleted != null)
			{
				if (_synchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(CreateDirectoryCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
					return;
				}
				
				CreateDirectoryCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}

		/// <summary>
		/// Starts an asynchronous request to create a local directory.
		/// </summary>
		/// <param name="remotePath">The full path of the directory to create locally.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginCreateDirectory(string remotePath, AsyncCallback callback, object state)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			return BeginAsync(callback, state, MethodList.CreateDirectory, remotePath);
		}

		/// <summary>
		/// Starts an asynchronous request to create a local directory.
		/// </summary>
		/// <param name="remotePath">The full local path of the directory to create locally.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginCreateDirectory(string remotePath, object state)
		{
			return BeginCreateDirectory(remotePath, new AsyncCallback(OnCreateDirectoryCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to create a local directory.
		/// </summary>
		/// <param name="remotePath">The full path of the directory to create locally.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginCreateDirectory(string remotePath)
		{
			return BeginCreateDirectory(remotePath, new AsyncCallback(OnCreateDirectoryCompleted), null);
		}

		/// <summary>
		/// Ends an asynchronous request to create a local directory.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		public void EndCreateDirectory(IAsyncResult asyncResult)
		{
			EndAsync(asyncResult, MethodList.CreateDirectory);
		}

		#endregion

		#region SetCurrentDirectory Async Support Methods

		/// <summary>
		/// Occurs after a BeginSetCurrentDirectory call has been completed.
		/// </summary>
		[Description("Occurs after a BeginSetCurrentDirectory call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> SetCurrentDirectoryCompleted;

		/// <summary>
		/// Raises the <see cref="SetCurrentDirectoryCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnSetCurrentDirectoryCompleted(IAsyncResult asyncResult)
		{
			if (SetCurrentDirectoryCompleted != null)
			{
				if (_synchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(SetCurrentDirectoryCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
					return;
				}
				
				SetCurrentDirectoryCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}

		/// <summary>
		/// Starts an asynchronous request to set new current local directory.
		/// </summary>
		/// <param name="remotePath">The full path of directory to set asynchronously.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginSetCurrentDirectory(string remotePath, AsyncCallback callback, object state)
		{
			FileSystemPath.ValidateRemotePathCanBeEmpty(remotePath, "remotePath");
			return BeginAsync(callback, state, MethodList.SetCurrentDirectory, remotePath);
		}

		/// <summary>
		/// Starts an asynchronous request to set new current local directory.
		/// </summary>
		/// <param name="remotePath">The full path of directory to set asynchronously.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginSetCurrentDirectory(string remotePath, object state)
		{
			return BeginSetCurrentDirectory(remotePath, new AsyncCallback(OnSetCurrentDirectoryCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to set new current local directory.
		/// </summary>
		/// <param name="remotePath">The full path of directory to set asynchronously.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginSetCurrentDirectory(string remotePath)
		{
			return BeginSetCurrentDirectory(remotePath, new AsyncCallback(OnSetCurrentDirectoryCompleted), null);
		}

		/// <summary>
		/// Ends an asynchronous request to set new current local directory.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		public void EndSetCurrentDirectory(IAsyncResult asyncResult)
		{
			EndAsync(asyncResult, MethodList.SetCurrentDirectory);
		}

		#endregion

		#region DeleteFile Async Support Methods

		/// <summary>
		/// Occurs after a BeginDeleteFile call has been completed.
		/// </summary>
		[Description("Occurs after a BeginDeleteFile call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> DeleteFileCompleted;

		/// <summary>
		/// Raises the <see cref="DeleteFileCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnDeleteFileCompleted(IAsyncResult asyncResult)
		{
			if (DeleteFileCompleted != null)
			{
				if (_synchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(DeleteFileCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
					return;
				}
				
				DeleteFileCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}

		/// <summary>
		/// Starts an asynchronous request to delete a local file.
		/// </summary>
		/// <param name="remotePath">The full path of the local file to delete.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginDeleteFile(string remotePath, AsyncCallback callback, object state)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			return BeginAsync(callback, state, MethodList.DeleteFile, remotePath);
		}

		/// <summary>
		/// Starts an asynchronous request to delete a local file.
		/// </summary>
		/// <param name="remotePath">The full path of the local file to delete.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginDeleteFile(string remotePath, object state)
		{
			return BeginDeleteFile(remotePath, new AsyncCallback(OnDeleteFileCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to delete a local file.
		/// </summary>
		/// <param name="remotePath">The full path of the local file to delete.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginDeleteFile(string remotePath)
		{
			return BeginDeleteFile(remotePath, new AsyncCallback(OnDeleteFileCompleted), null);
		}

		/// <summary>
		/// Ends an asynchronous request to delete a local file.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		public void EndDeleteFile(IAsyncResult asyncResult)
		{
			EndAsync(asyncResult, MethodList.DeleteFile);
		}

		#endregion

		#region DirectoryExists Async Support Methods

		/// <summary>
		/// Occurs after a BeginDirectoryExists call has been completed.
		/// </summary>
		[Description("Occurs after a BeginDirectoryExists call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> DirectoryExistsCompleted;

		/// <summary>
		/// Raises the <see cref="DirectoryExistsCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnDirectoryExistsCompleted(IAsyncResult asyncResult)
		{
			if (DirectoryExistsCompleted != null)
			{
				if (_synchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(DirectoryExistsCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
					return;
				}
				
				DirectoryExistsCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}

		/// <summary>
		/// Starts an asynchronous request to test whether a local directory exists.
		/// </summary>
		/// <param name="remotePath">The full path of local directory to test.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginDirectoryExists(string remotePath, AsyncCallback callback, object state)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			return BeginAsync(callback, state, MethodList.DirectoryExists, remotePath);
		}

		/// <summary>
		/// Starts an asynchronous request to test whether a local directory exists.
		/// </summary>
		/// <param name="remotePath">The full path of local directory to test.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginDirectoryExists(string remotePath, object state)
		{
			return BeginDirectoryExists(remotePath, new AsyncCallback(OnDirectoryExistsCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to test whether a local directory exists.
		/// </summary>
		/// <param name="remotePath">The full path of local directory to test.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginDirectoryExists(string remotePath)
		{
			return BeginDirectoryExists(remotePath, new AsyncCallback(OnDirectoryExistsCompleted), null);
		}

		/// <summary>
		/// Ends an asynchronous request to test whether a local directory exists.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		public bool EndDirectoryExists(IAsyncResult asyncResult)
		{
			return (bool)EndAsync(asyncResult, MethodList.DirectoryExists);
		}

		#endregion

		#region FileExists Async Support Methods

		/// <summary>
		/// Occurs after a BeginFileExists call has been completed.
		/// </summary>
		[Description("Occurs after a BeginFileExists call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> FileExistsCompleted;

		/// <summary>
		/// Raises the <see cref="FileExistsCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnFileExistsCompleted(IAsyncResult asyncResult)
		{
			if (FileExistsCompleted != null)
			{
				if (_synchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(FileExistsCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
					return;
				}
				
				FileExistsCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}

		/// <summary>
		/// Starts an asynchronous request to test whether a local file exists.
		/// </summary>
		/// <param name="remotePath">The full path of local file to test.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginFileExists(string remotePath, AsyncCallback callback, object state)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			return BeginAsync(callback, state, MethodList.FileExists, remotePath);
		}

		/// <summary>
		/// Starts an asynchronous request to test whether a local file exists.
		/// </summary>
		/// <param name="remotePath">The full path of local file to test.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginFileExists(string remotePath, object state)
		{
			return BeginFileExists(remotePath, new AsyncCallback(OnFileExistsCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to test whether a local file exists.
		/// </summary>
		/// <param name="remotePath">The full path of local file to test.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginFileExists(string remotePath)
		{
			return BeginFileExists(remotePath, new AsyncCallback(OnFileExistsCompleted), null);
		}

		/// <summary>
		/// Ends an asynchronous request to test whether a local file exists.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		public bool EndFileExists(IAsyncResult asyncResult)
		{
			return (bool)EndAsync(asyncResult, MethodList.FileExists);
		}

		#endregion

		#region GetLastWriteTime Async Support Methods

		/// <summary>
		/// Occurs after a BeginGetLastWriteTime call has been completed.
		/// </summary>
		[Description("Occurs after a BeginGetLastWriteTime call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> GetLastWriteTimeCompleted;

		/// <summary>
		/// Raises the <see cref="GetLastWriteTimeCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnGetLastWriteTimeCompleted(IAsyncResult asyncResult)
		{
			if (GetLastWriteTimeCompleted != null)
			{
				if (_synchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(GetLastWriteTimeCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
					return;
				}
				
				GetLastWriteTimeCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}

		/// <summary>
		/// Starts an asynchronous request to get local file or directory last write time.
		/// </summary>
		/// <param name="remotePath">Full path of local file or directory.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginGetLastWriteTime(string remotePath, AsyncCallback callback, object state)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			return BeginAsync(callback, state, MethodList.GetLastWriteTime, remotePath);
		}

		/// <summary>
		/// Starts an asynchronous request to get local file or directory last write time.
		/// </summary>
		/// <param name="remotePath">Full path of local file or directory.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginGetLastWriteTime(string remotePath, object state)
		{
			return BeginGetLastWriteTime(remotePath, new AsyncCallback(OnGetLastWriteTimeCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to get local file or directory last write time.
		/// </summary>
		/// <param name="remotePath">Full path of local file or directory.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginGetLastWriteTime(string remotePath)
		{
			return BeginGetLastWriteTime(remotePath, new AsyncCallback(OnGetLastWriteTimeCompleted), null);
		}

		/// <summary>
		/// Ends an asynchronous request to get local file or directory last write time.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		public DateTime EndGetLastWriteTime(IAsyncResult asyncResult)
		{
			return (DateTime)EndAsync(asyncResult, MethodList.GetLastWriteTime);
		}

		#endregion

		#region GetFileLength Async Support Methods

		/// <summary>
		/// Occurs after a BeginGetFileLength call has been completed.
		/// </summary>
		[Description("Occurs after a BeginGetFileLength call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> GetFileLengthCompleted;

		/// <summary>
		/// Raises the <see cref="GetFileLengthCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnGetFileLengthCompleted(IAsyncResult asyncResult)
		{
			if (GetFileLengthCompleted != null)
			{
				if (_synchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(GetFileLengthCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
					return;
				}
				
				GetFileLengthCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}

		/// <summary>
		/// Starts an asynchronous request to get local file length.
		/// </summary>
		/// <param name="remotePath">Full path of local file to get information.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginGetFileLength(string remotePath, AsyncCallback callback, object state)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			return BeginAsync(callback, state, MethodList.GetFileLength, remotePath);
		}

		/// <summary>
		/// Starts an asynchronous request to get local file length.
		/// </summary>
		/// <param name="remotePath">Full path of local file to get information.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginGetFileLength(string remotePath, object state)
		{
			return BeginGetFileLength(remotePath, new AsyncCallback(OnGetFileLengthCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to get local file length.
		/// </summary>
		/// <param name="remotePath">Full path of local file to get information.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginGetFileLength(string remotePath)
		{
			return BeginGetFileLength(remotePath, new AsyncCallback(OnGetFileLengthCompleted), null);
		}

		/// <summary>
		/// Ends an asynchronous request to get local file length.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		public long EndGetFileLength(IAsyncResult asyncResult)
		{
			return (long)EndAsync(asyncResult, MethodList.GetFileLength);
		}

		#endregion

		#region GetFileInfo Async Support Methods

		/// <summary>
		/// Occurs after a BeginGetFileInfo call has been completed.
		/// </summary>
		[Description("Occurs after a BeginGetFileInfo call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> GetFileInfoCompleted;

		/// <summary>
		/// Raises the <see cref="GetFileInfoCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnGetFileInfoCompleted(IAsyncResult asyncResult)
		{
			if (GetFileInfoCompleted != null)
			{
				if (_synchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(GetFileInfoCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
					return;
				}
				
				GetFileInfoCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}

		/// <summary>
		/// Starts an asynchronous request to get file or directory information.
		/// </summary>
		/// <param name="remotePath">Path of local file or directory.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginGetFileInfo(string remotePath, AsyncCallback callback, object state)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			return BeginAsync(callback, state, MethodList.GetFileInfo, remotePath);
		}

		/// <summary>
		/// Starts an asynchronous request to get file or directory information.
		/// </summary>
		/// <param name="remotePath">Path of local file or directory.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginGetFileInfo(string remotePath, object state)
		{
			return BeginGetFileInfo(remotePath, new AsyncCallback(OnGetFileInfoCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to get file or directory information.
		/// </summary>
		/// <param name="remotePath">Path of local file or directory.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginGetFileInfo(string remotePath)
		{
			return BeginGetFileInfo(remotePath, new AsyncCallback(OnGetFileInfoCompleted), null);
		}

		/// <summary>
		/// Ends an asynchronous request to get file or directory information.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		public IFileInfo EndGetFileInfo(IAsyncResult asyncResult)
		{
			return (IFileInfo)EndAsync(asyncResult, MethodList.GetFileInfo);
		}

		#endregion

		#region ListDirectory Async Support Methods
		
		/// <summary>
		/// Occurs after a BeginListDirectory call has been completed.
		/// </summary>
		[Description("Occurs after a BeginListDirectory call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> ListDirectoryCompleted;

		/// <summary>
		/// Raises the <see cref="ListDirectoryCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnListDirectoryCompleted(IAsyncResult asyncResult)
		{
			if (ListDirectoryCompleted != null)
			{
				if (_synchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(ListDirectoryCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
					return;
				}
				
				ListDirectoryCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}

		/// <summary>
		/// Starts an asynchronous request to get list of files and directories.
		/// </summary>
		/// <param name="path">Path of local directory to list.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginListDirectory(string path, AsyncCallback callback, object state)
		{
			return BeginAsync(callback, state, MethodList.ListDirectory, path, null, false);
		}

		/// <summary>
		/// Starts an asynchronous request to get list of files and directories.
		/// </summary>
		/// <param name="path">Path of local directory to list.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginListDirectory(string path, object state)
		{
			return BeginListDirectory(path, new AsyncCallback(OnListDirectoryCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to get list of files and directories.
		/// </summary>
		/// <param name="path">Path of local directory to list.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginListDirectory(string path)
		{
			return BeginListDirectory(path, new AsyncCallback(OnListDirectoryCompleted), null);
		}

		/// <summary>
		/// Starts an asynchronous request to get list of files and directories.
		/// </summary>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginListDirectory(object state)
		{
			return BeginListDirectory(null, new AsyncCallback(OnListDirectoryCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to get list of files and directories.
		/// </summary>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginListDirectory()
		{
			return BeginListDirectory(null, new AsyncCallback(OnListDirectoryCompleted), null);
		}

		/// <summary>
		/// Ends an asynchronous request to get list of files and directories.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		public IFileInfoCollection EndListDirectory(IAsyncResult asyncResult)
		{
			return (IFileInfoCollection)EndAsync(asyncResult, MethodList.ListDirectory);
		}

		/// <summary>
		/// Occurs after a BeginListName call has been completed.
		/// </summary>
		[Description("Occurs after a BeginListName call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> ListNameCompleted;

		/// <summary>
		/// Raises the <see cref="ListNameCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnListNameCompleted(IAsyncResult asyncResult)
		{
			if (ListNameCompleted != null)
			{
				if (_synchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(ListNameCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
					return;
				}
				
				ListNameCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}

		/// <summary>
		/// Starts an asynchronous request to get names of files and directories, including their absolute paths.
		/// </summary>
		/// <param name="path">Directory path.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginListName(string path, AsyncCallback callback, object state)
		{
			return BeginAsync(callback, state, MethodList.ListName, path);
		}

		/// <summary>
		/// Starts an asynchronous request to get names of files and directories, including their absolute paths.
		/// </summary>
		/// <param name="path">Directory path.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginListName(string path, object state)
		{
			return BeginListName(path, new AsyncCallback(OnListNameCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to get names of files and directories, including their absolute paths.
		/// </summary>
		/// <param name="path">Directory path.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginListName(string path)
		{
			return BeginListName(path, new AsyncCallback(OnListNameCompleted), null);
		}

		/// <summary>
		/// Ends an asynchronous request to get names of files and directories, including their absolute paths.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		public string[] EndListName(IAsyncResult asyncResult)
		{
			return (string[])EndAsync(asyncResult, MethodList.ListName);
		}

		/// <summary>
		/// Occurs after a BeginListRawName call has been completed.
		/// </summary>
		[Description("Occurs after a BeginListRawName call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> ListRawNameCompleted;

		/// <summary>
		/// Raises the <see cref="ListRawNameCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnListRawNameCompleted(IAsyncResult asyncResult)
		{
			if (ListRawNameCompleted != null)
			{
				if (_synchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(ListRawNameCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
					return;
				}
				
				ListRawNameCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}

		/// <summary>
		/// Starts an asynchronous request to get names of files and directories.
		/// </summary>
		/// <param name="path">Directory path.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginListRawName(string path, AsyncCallback callback, object state)
		{
			return BeginAsync(callback, state, MethodList.ListRawName, path);
		}

		/// <summary>
		/// Starts an asynchronous request to get names of files and directories.
		/// </summary>
		/// <param name="path">Directory path.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginListRawName(string path, object state)
		{
			return BeginListRawName(path, new AsyncCallback(OnListRawNameCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to get names of files and directories.
		/// </summary>
		/// <param name="path">Directory path.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginListRawName(string path)
		{
			return BeginListRawName(path, new AsyncCallback(OnListRawNameCompleted), null);
		}

		/// <summary>
		/// Ends an asynchronous request to get names of files and directories.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		public string[] EndListRawName(IAsyncResult asyncResult)
		{
			return (string[])EndAsync(asyncResult, MethodList.ListRawName);
		}

		#endregion

		#region Rename Async Support Methods

		/// <summary>
		/// Occurs after a BeginRename call has been completed.
		/// </summary>
		[Description("Occurs after a BeginRename call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> RenameCompleted;

		/// <summary>
		/// Raises the <see cref="RenameCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnRenameCompleted(IAsyncResult asyncResult)
		{
			if (RenameCompleted != null)
			{
				if (_synchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(RenameCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
					return;
				}
				
				RenameCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}

		/// <summary>
		/// Starts an asynchronous request to rename local file or directory from one name to another.
		/// </summary>
		/// <param name="fromPath">Full path of file or directory to rename locally.</param>
		/// <param name="toPath">New path including the filename of file or directory after renaming.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <remarks>
		/// <note type="note">
		/// To call this method, a file server mush support the Rename command which renames files and directories on a server.
		/// </note>
		/// </remarks>
		public IAsyncResult BeginRename(string fromPath, string toPath, AsyncCallback callback, object state)
		{
			FileSystemPath.ValidateRemotePath(fromPath, "fromPath");
			FileSystemPath.ValidateRemotePath(toPath, "toPath");
			return BeginAsync(callback, state, MethodList.Rename, fromPath, toPath);
		}

		/// <summary>
		/// Starts an asynchronous request to rename local file or directory from one name to another.
		/// </summary>
		/// <param name="fromPath">Full path of file or directory to rename locally.</param>
		/// <param name="toPath">New path including the filename of file or directory after renaming.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <remarks>
		/// <note type="note">
		/// To call this method, a file server mush support the Rename command which renames files and directories on a server.
		/// </note>
		/// </remarks>
		public IAsyncResult BeginRename(string fromPath, string toPath, object state)
		{
			return BeginRename(fromPath, toPath, new AsyncCallback(OnRenameCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to rename local file or directory from one name to another.
		/// </summary>
		/// <param name="fromPath">Full path of file or directory to rename locally.</param>
		/// <param name="toPath">New path including the filename of file or directory after renaming.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <remarks>
		/// <note type="note">
		/// To call this method, a file server mush support the Rename command which renames files and directories on a server.
		/// </note>
		/// </remarks>
		public IAsyncResult BeginRename(string fromPath, string toPath)
		{
			return BeginRename(fromPath, toPath, new AsyncCallback(OnRenameCompleted), null);
		}

		/// <summary>
		/// Ends an asynchronous request to rename local file or directory from one name to another.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		/// <remarks>
		/// <note type="note">
		/// This method will never throw a <see cref="FileOperationException"/> exception
		/// until the file server does not support the Rename command which renames files and directories locally.
		/// </note>
		/// </remarks>
		public void EndRename(IAsyncResult asyncResult)
		{
			EndAsync(asyncResult, MethodList.Rename);
		}

		#endregion
		
		#region SetLastWriteTime Async Support Methods

		/// <summary>
		/// Occurs after a BeginSetLastWriteTime call has been completed.
		/// </summary>
		[Description("Occurs after a BeginSetLastWriteTime call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> SetLastWriteTimeCompleted;

		/// <summary>
		/// Raises the <see cref="SetLastWriteTimeCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnSetLastWriteTimeCompleted(IAsyncResult asyncResult)
		{
			if (SetLastWriteTimeCompleted != null)
			{
				if (_synchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(SetLastWriteTimeCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
					return;
				}
				
				SetLastWriteTimeCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}

		/// <summary>
		/// Starts an asynchronous request to set new local file or directory last write time.
		/// </summary>
		/// <param name="remotePath">Local file or directory path.</param>
		/// <param name="newDateTime">New local file or directory last write time.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginSetLastWriteTime(string remotePath, DateTime newDateTime, AsyncCallback callback, object state)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			return BeginAsync(callback, state, MethodList.SetLastWriteTime, remotePath, newDateTime);
		}

		/// <summary>
		/// Starts an asynchronous request to set new local file or directory last write time.
		/// </summary>
		/// <param name="remotePath">Local file or directory path.</param>
		/// <param name="newDateTime">New local file or directory last write time.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginSetLastWriteTime(string remotePath, DateTime newDateTime, object state)
		{
			return BeginSetLastWriteTime(remotePath, newDateTime, new AsyncCallback(OnSetLastWriteTimeCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to set new local file or directory last write time.
		/// </summary>
		/// <param name="remotePath">Local file or directory path.</param>
		/// <param name="newDateTime">New local file or directory last write time.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginSetLastWriteTime(string remotePath, DateTime newDateTime)
		{
			return BeginSetLastWriteTime(remotePath, newDateTime, new AsyncCallback(OnSetLastWriteTimeCompleted), null);
		}

		/// <summary>
		/// Ends an asynchronous request to set new local file or directory last write time.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		public void EndSetLastWriteTime(IAsyncResult asyncResult)
		{
			EndAsync(asyncResult, MethodList.SetLastWriteTime);
		}

		#endregion

		#region Synchronize Method

		/// <summary>
		/// Occurs when a file change is about to be tried while synchronizing files.
		/// </summary>
		[Description("Occurs when a file change is about to be tried while synchronizing files.")]
		public event SyncApplyingChangeEventHandler SyncApplyingChange;

		/// <summary>
		/// Raises the <see cref="SyncApplyingChange"/> event.
		/// </summary>
		/// <param name="e">A <see cref="SyncApplyingChangeEventArgs"/> that contains further information on the event.</param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling,
		/// but it is only called when there exist differences between compared files.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnSyncApplyingChange(SyncApplyingChangeEventArgs e)
		{
			if (SyncApplyingChange != null)
			{
				SyncApplyingChange(this, e);
			}
		}

		/// <summary>
		/// Occurs when a file change is skipped while synchronizing files.
		/// </summary>
		[Description("Occurs when a file change is skipped while synchronizing files.")]
		public event SyncSkippedChangeEventHandler SyncSkippedChange;

		/// <summary>
		/// Raises the <see cref="SyncSkippedChange"/> event.
		/// </summary>
		/// <param name="e">A <see cref="SyncSkippedChangeEventArgs"/> that contains further information on the event.</param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling,
		/// but it is only called when there exist differences between compared files.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnSyncSkippedChange(SyncSkippedChangeEventArgs e)
		{
			if (SyncSkippedChange != null)
			{
				SyncSkippedChange(this, e);
			}
		}

		/// <summary>
		/// Occurs when a file change has been applied while synchronizing files.
		/// </summary>
		[Description("Occurs when a file change has been applied while synchronizing files.")]
		public event SyncAppliedChangeEventHandler SyncAppliedChange;

		/// <summary>
		/// Raises the <see cref="SyncAppliedChange"/> event.
		/// </summary>
		/// <param name="e">A <see cref="SyncAppliedChangeEventArgs"/> that contains further information on the event.</param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling,
		/// but it is only called when there exist differences between compared files.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnSyncAppliedChange(SyncAppliedChangeEventArgs e)
		{
			if (SyncAppliedChange != null)
			{
				SyncAppliedChange(this, e);
			}
		}

		private static bool SyncRaiseApplying(SyncChangeType changeType, FileSystem source, FileSystem destination, IFileInfo sourceFile, IFileInfo destinationFile)
		{
			SyncApplyingChangeEventArgs e = new SyncApplyingChangeEventArgs(changeType, sourceFile, destinationFile);
			if (source != null)
			{
				source.OnSyncApplyingChange(e);
				if (e.SkipChange)
				{
					SyncSkipChange(changeType, source, destination, sourceFile, destinationFile);
					return true;
				}
			}

			if (destination != null)
			{
				destination.OnSyncApplyingChange(e);
				if (e.SkipChange)
				{
					SyncSkipChange(changeType, source, destination, sourceFile, destinationFile);
					return true;
				}
			}

			return false;
		}
		
		private static void SyncRaiseApplied(SyncChangeType changeType, FileSystem source, FileSystem destination, IFileInfo sourceFile, IFileInfo destinationFile)
		{
			SyncAppliedChangeEventArgs e = new SyncAppliedChangeEventArgs(changeType, sourceFile, destinationFile);
			if (source != null)
			{
				source.OnSyncAppliedChange(e);
			}

			if (destination != null)
			{
				destination.OnSyncAppliedChange(e);
			}
		}

		private static void SyncSkipChange(SyncChangeType changeType, FileSystem source, FileSystem destination, IFileInfo sourceFile, IFileInfo destinationFile)
		{
			SyncSkippedChangeEventArgs e = new SyncSkippedChangeEventArgs(changeType, sourceFile, destinationFile);
			// A deletion inside a deleted directory has no source file system.
			if (source != null)
			{
				source.OnSyncSkippedChange(e);
			}
			destination.OnSyncSkippedChange(e);
		}

		private static void SyncFolder(FileSystem source, FileSystem destination, string sourcePreviousDir, string sourceDirectory, string destPreviousDir, string destDirectory, SyncOptions syncOptions)
		{
			Dictionary<string, IFileInfo> lefts = new Dictionary<string, IFileInfo>();
			Dictionary<string, IFileInfo> rights = new Dictionary<string, IFileInfo>();

			bool srcChangeDir = source.ChangeDirectoryBeforeListing || source.ChangeDirectoryBeforeFileOperation;
			bool destChangeDir = destination.ChangeDirectoryBeforeListing || destination.ChangeDirectoryBeforeFileOperation;
			IFileInfoCollection items;
			if (destChangeDir)
			{
				destination.SetCurrentDirectory(destDirectory);
				items = destination.ListDirectory(syncOptions.SearchConditions, true);
			}
			else
			{
				items = destination.ListDirectory(destDirectory, syncOptions.SearchConditions, true);
			}
			foreach (IFileInfo item in items)
			{
				if (!item.IsSymlink)
				{
					lefts.Add(item.Name, item);
				}
			}

			if (srcChangeDir)
			{
				source.SetCurrentDirectory(sourceDirectory);
				items = source.ListDirectory(syncOptions.SearchConditions, true);
			}
			else
			{
				items = source.ListDirectory(sourceDirectory, syncOptions.SearchConditions, true);
			}
			foreach (IFileInfo item in items)
			{
				if (destination.IsLoopCancelling() || source.IsLoopCancelling())
				{
					throw new FileOperationException("The operation was cancelled.", FileOperationExceptionStatus.OperationCancelled);
				}

				rights.Add(item.Name, item);

				string destFilePath = destination.CombinePath(destDirectory, item.Name);

				#region Check if right is in lefts
				IFileInfo left;
				lefts.TryGetValue(item.Name, out left);

				if (left == null)
				{
					// Left side does not exist, So just create.
					SyncChangeType changeType = SyncChangeType.Create;
					bool applyingState = item.IsFile || (item.IsDirectory && syncOptions.Recursive);
					if (!applyingState || !SyncRaiseApplying(changeType, source, destination, item, left))
					{
						if (item.IsFile)
						{
						    IFileInfo srcFile = srcChangeDir ? null : item;
						    string srcPath = srcChangeDir ? item.Name : null;
						    string dstFile = destChangeDir ? item.Name : destFilePath;
						    source.CopyTo(srcFile, srcPath, item.Length, destination, dstFile);
						}
						else if(item.IsDirectory && syncOptions.Recursive)
						{
							TransferOptions options = new TransferOptions(false, true, true, syncOptions.SearchConditions, FileExistsResolveAction.OverwriteAll, SymlinksResolveAction.Skip, syncOptions.SyncFileDateTime);
							options._raiseSyncEvents = true;
							TransferFiles(source, item.FullName, (IFileInfo[])null, destination, destFilePath, options, 0, false);
						}

						if (item.IsFile && syncOptions._setRemoteDateTime)
						{
							try
							{
								if (destination.ChangeDirectoryBeforeFileOperation || destination.ChangeDirectoryBeforeListing)
								{
									destination.SetLastWriteTime(item.Name, item.LastWriteTime);
								}
								else
								{
									destination.SetLastWriteTime(destFilePath, item.LastWriteTime);
								}
							}
							catch {
								syncOptions._setRemoteDateTime = false;
							}
						}

						if (applyingState)
						{
							SyncRaiseApplied(changeType, source, destination, item, left);
						}
					}
					continue;
				}
				#endregion

				if (item.IsFile)
				{
					FileComparer comparer = syncOptions.Comparer;
					if (comparer == null)
					{
						throw new FileOperationException("Comparer in SyncOptions is null reference.", FileOperationExceptionStatus.InvalidOperation);
					}
					long maxFileSize = item.Length > left.Length ? item.Length : left.Length;
					FileSystemProgressEventArgs compareEvent = new FileSystemProgressEventArgs(null, TransferState.StartComparingFile, 0, 0, source,
						item.FullName, item, destination, left.FullName, left, null, 0, 0, maxFileSize, null);
					source.OnProgress(compareEvent);
					if (compareEvent.Skip)
					{
						continue;
					}
					if (compareEvent.ComparisonResult != FileComparisonResult.NotEqual && compareEvent.ComparisonResult != FileComparisonResult.Resumable)
					{
						if (compareEvent.ComparisonResult == FileComparisonResult.Equal)
						{
							continue;
						}
						destination.OnProgress(compareEvent);
						if (compareEvent.Skip)
						{
							continue;
						}
					}

					if (compareEvent.ComparisonResult != FileComparisonResult.NotEqual && compareEvent.ComparisonResult != FileComparisonResult.Resumable)
					{
						if (compareEvent.ComparisonResult == FileComparisonResult.Equal)
						{
							continue;
						}
						
						compareEvent = new FileSystemProgressEventArgs(null, TransferState.FileCompared, 0, 0, source,
							item.FullName, item, destination, left.FullName, left, null, 0, 0, maxFileSize, null);
						compareEvent.ComparisonResult = comparer.Compare(item, left);
						source.OnProgress(compareEvent);
						destination.OnProgress(compareEvent);
					}
					if (compareEvent.ComparisonResult != FileComparisonResult.Equal)
					{
						#region File mismatch, differences were found
						IFileInfo srcFile = srcChangeDir ? null : item;
						string srcFullPath = srcChangeDir ? item.Name : null;
						
						string dstFullPath = destChangeDir ? item.Name : destFilePath;
						
						SyncChangeType changeType = SyncChangeType.Update;
						bool skip = SyncRaiseApplying(changeType, source, destination, item, left);
						if (!skip)
						{
							switch (compareEvent.ComparisonResult)
							{
								case FileComparisonResult.NotEqual:
									source.CopyTo(srcFile, srcFullPath, item.Length, destination, dstFullPath);
									break;
								case FileComparisonResult.Resumable:
								    source.CopyTo(srcFile, srcFullPath, item.Length, destination, dstFullPath, left.Length, left.Length);
									break;
							}

							if (item.IsFile && syncOptions._setRemoteDateTime)
							{
								try
								{
									if (destination.ChangeDirectoryBeforeFileOperation || destination.ChangeDirectoryBeforeListing)
									{
										destination.SetLastWriteTime(item.Name, item.LastWriteTime);
									}
									else
									{
										destination.SetLastWriteTime(destFilePath, item.LastWriteTime);
									}
								}
								catch {
									syncOptions._setRemoteDateTime = false;
								}
							}
							SyncRaiseApplied(changeType, source, destination, item, left);
						}
						#endregion
					}
				}
				else if(item.IsDirectory && syncOptions.Recursive)
				{
					SyncFolder(source, destination, sourceDirectory, item.FullName, destDirectory, destFilePath, syncOptions);
				}
			}

			foreach (IFileInfo item in lefts.Values)
			{
				if (destination.IsLoopCancelling() || source.IsLoopCancelling())
				{
					throw new FileOperationException("The operation was cancelled.", FileOperationExceptionStatus.OperationCancelled);
				}

				if (!rights.ContainsKey(item.Name))
				{
					if (!item.Matches(syncOptions.SearchConditions))
					{
						continue;
					}

					if (!SyncRaiseApplying(SyncChangeType.Delete, source, destination, null, item))
					{
						if (item.IsFile)
						{
							if (destChangeDir)
							{
								destination.DeleteFile(item.Name);
							}
							else
							{
								destination.DeleteFile(destination.CombinePath(destDirectory, item.Name));
							}
						}
						else if (item.IsDirectory)
						{
							if (destChangeDir)
							{
								destination.DeleteDirectoryInternal(item.Name, true, true, null, true);
							}
							else
							{
								destination.DeleteDirectoryInternal(destination.CombinePath(destDirectory, item.Name), true, true, null, true);
							}
						}

						SyncRaiseApplied(SyncChangeType.Delete, source, destination, null, item);
					}
				}
			}

			if (destination.ChangeDirectoryBeforeFileOperation || destination.ChangeDirectoryBeforeListing)
			{
				destination.SetCurrentDirectory(destPreviousDir);
			}
			
			if (source.ChangeDirectoryBeforeFileOperation  || source.ChangeDirectoryBeforeListing)
			{
				source.SetCurrentDirectory(sourcePreviousDir);
			}
		}

		/// <summary>
		/// Synchronizes the specified local directory with the another source local directory.
		/// </summary>
		/// <param name="sourceDirectory">Source directory path to synchronize from.</param>
		/// <param name="localDirectory">Destination local directory path to synchronize to.</param>
		/// <param name="sourceIsMaster">Specifies that source files are master, you must specify a comparer in <b>syncOptions</b> when specifying this flag as <b>false</b>.</param>
		/// <param name="syncOptions"><see cref="SyncOptions"/> for file synchronization settings.</param>
		/// <remarks>
		/// To synchronize two local directories, this method uses the <see cref="CopyTo(string, FileSystem, string)"/> and the <see cref="FileSystem.DeleteFile(string)"/> methods
		/// of the source <see cref="FileSystem"/>, specifying the specified destination <see cref="FileSystem"/> as target.
		/// </remarks>
		public void Synchronize(string sourceDirectory, string localDirectory, bool sourceIsMaster, SyncOptions syncOptions)
		{
			Synchronize(this, /*destination*/DiskFileSystem.Default, sourceDirectory, localDirectory, sourceIsMaster, syncOptions);
		}

		/// <summary>
		/// Synchronizes the specified directory on the current <see cref="FileSystem"/> with the local directory.
		/// </summary>
		/// <param name="destination">A <see cref="FileSystem"/> object on which to perform synchronization to the specified source local directory.</param>
		/// <param name="sourceDirectory">Source directory path to synchronize from.</param>
		/// <param name="destDirectory">Destination directory path to synchronize to.</param>
		/// <param name="sourceIsMaster">Specifies that source files are master, you must specify a comparer in <b>syncOptions</b> when specifying this flag as <b>false</b>.</param>
		/// <param name="syncOptions"><see cref="SyncOptions"/> for file synchronization settings.</param>
		/// <remarks>
		/// To synchronize two local directories, this method uses the <see cref="CopyTo(string, FileSystem, string)"/> and the <see cref="FileSystem.DeleteFile(string)"/> methods
		/// of the source <see cref="FileSystem"/>, specifying the specified destination <see cref="FileSystem"/> as target.
		/// </remarks>
		public void Synchronize(FileSystem destination, string sourceDirectory, string destDirectory, bool sourceIsMaster, SyncOptions syncOptions)
		{
			Synchronize(this, destination, sourceDirectory, destDirectory, sourceIsMaster, syncOptions);
		}

		/// <summary>
		/// Synchronizes the specified directory on the specified local <see cref="FileSystem"/> with the local directory.
		/// </summary>
		/// <param name="source">A <see cref="FileSystem"/> object representing the source file system.</param>
		/// <param name="destination">A <see cref="FileSystem"/> object on which to perform synchronization to the specified source local directory.</param>
		/// <param name="sourceDirectory">Source directory path to synchronize from.</param>
		/// <param name="destDirectory">Destination directory path to synchronize to.</param>
		/// <param name="sourceIsMaster">Specifies that source files are master, you must specify a comparer in <b>syncOptions</b> when specifying this flag as <b>false</b>.</param>
		/// <param name="syncOptions"><see cref="SyncOptions"/> for file synchronization settings.</param>
		/// <remarks>
		/// To synchronize two local directories, this method uses the <see cref="CopyTo(string, FileSystem, string)"/> and the <see cref="FileSystem.DeleteFile(string)"/> methods
		/// of the specified source <see cref="FileSystem"/>, specifying the specified destination <see cref="FileSystem"/> as target.
		/// </remarks>
		public static void Synchronize(FileSystem source, FileSystem destination, string sourceDirectory, string destDirectory, bool sourceIsMaster, SyncOptions syncOptions)
		{
			if (syncOptions == null)
			{
				throw new ArgumentNullException("syncOptions");
			}

			if (source == null)
			{
				throw new ArgumentNullException("source");
			}

			if (destination == null)
			{
				throw new ArgumentNullException("destination");
			}

			FileSystemPath.ValidateLocalPathCanBeEmpty(destDirectory, "destDirectory");
			FileSystemPath.ValidateRemotePathCanBeEmpty(sourceDirectory, "sourceDirectory");
			
			string srcPreviousDir = null;
			if (source.ChangeDirectoryBeforeFileOperation || source.ChangeDirectoryBeforeListing)
			{
				srcPreviousDir = source.GetCurrentDirectory();
			}

			if (sourceDirectory.Trim().Length == 0)
			{
				if (srcPreviousDir == null)
				{
					srcPreviousDir = source.GetCurrentDirectory();
				}

				sourceDirectory = srcPreviousDir;
			}
			else
			{
				if (!source.IsPathRooted(sourceDirectory))
				{
					if (srcPreviousDir == null)
					{
						srcPreviousDir = source.GetCurrentDirectory();
					}

					sourceDirectory = source.CombinePath(srcPreviousDir, sourceDirectory);
				}
			}

			string destPreviousDir = null;
			if (destination.ChangeDirectoryBeforeFileOperation || destination.ChangeDirectoryBeforeListing)
			{
				destPreviousDir = destination.GetCurrentDirectory();
			}

			if (destDirectory.Trim().Length == 0)
			{
				if (destPreviousDir == null)
				{
					destPreviousDir = destination.GetCurrentDirectory();
				}

				destDirectory = destPreviousDir;
			}
			else
			{
				if (!destination.IsPathRooted(destDirectory))
				{
					if (destPreviousDir == null)
					{
						destPreviousDir = destination.GetCurrentDirectory();
					}

					destDirectory = destination.CombinePath(destPreviousDir, destDirectory);
				}
			}

			source.BeginLoop();
			destination.BeginLoop();
			try
			{
				if (sourceIsMaster)
				{
					SyncFolder(source, destination, srcPreviousDir, sourceDirectory, destPreviousDir, destDirectory, syncOptions);
				}
				else
				{
					SyncFolder(destination, source, destPreviousDir, destDirectory, srcPreviousDir, sourceDirectory, syncOptions);
				}
			}
			catch {
				// Keeps current directory.
				if (source.ChangeDirectoryBeforeFileOperation  || source.ChangeDirectoryBeforeListing)
				{
					try
					{
						source.SetCurrentDirectory(srcPreviousDir);
					}
					catch {
						// I can safely ignore this exception I hope.
					}
				}

				if (destination.ChangeDirectoryBeforeFileOperation || destination.ChangeDirectoryBeforeListing)
				{
					try
					{
						destination.SetCurrentDirectory(destPreviousDir);
					}
					catch {
						// I can safely ignore this exception I hope.
					}
				}
				throw;
			}
			finally
			{
				source.EndLoop();
				destination.EndLoop();
			}
		}

		#endregion

		#region Synchronize Async Support Methods
		
		/// <summary>
		/// Occurs after a BeginSynchronize call has been completed.
		/// </summary>
		[Description("Occurs after a BeginSynchronize call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> SynchronizeCompleted;
		
		/// <summary>
		/// Raises the <see cref="SynchronizeCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnSynchronizeCompleted(IAsyncResult asyncResult)
		{
			if (SynchronizeCompleted != null)
			{
				if (_synchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(SynchronizeCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
					return;
				}
				
				SynchronizeCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}
		
		/// <summary>
		/// Starts an asynchronous request to synchronizes the specified local directory with the another source local directory.
		/// </summary>
		/// <param name="sourceDirectory">Full path to local directory to synchronize from.</param>
		/// <param name="destDirectory">Full path to destination local directory to synchronize to.</param>
		/// <param name="sourceIsMaster">Specifies that source directory is master, you must specify a comparer in <b>syncOptions</b> when specifying this flag as <b>false</b>.</param>
		/// <param name="syncOptions"><see cref="SyncOptions"/> for file synchronization settings.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <seealso cref="Synchronize(string, string, bool, SyncOptions)"/>
		/// <seealso cref="Synchronize(FileSystem, string, string, bool, SyncOptions)"/>
		public IAsyncResult BeginSynchronize(string sourceDirectory, string destDirectory, bool sourceIsMaster, SyncOptions syncOptions, AsyncCallback callback, object state)
		{
			return BeginSynchronize(/*destination*/DiskFileSystem.Default, sourceDirectory, destDirectory, sourceIsMaster, syncOptions, callback, state);
		}

		/// <summary>
		/// Starts an asynchronous request to synchronizes the specified local directory with the another source local directory.
		/// </summary>
		/// <param name="sourceDirectory">Full path to local directory to synchronize from.</param>
		/// <param name="destDirectory">Full path to destination local directory to synchronize to.</param>
		/// <param name="sourceIsMaster">Specifies that source directory is master, you must specify a comparer in <b>syncOptions</b> when specifying this flag as <b>false</b>.</param>
		/// <param name="syncOptions"><see cref="SyncOptions"/> for file synchronization settings.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <seealso cref="Synchronize(string, string, bool, SyncOptions)"/>
		/// <seealso cref="Synchronize(FileSystem, string, string, bool, SyncOptions)"/>
		public IAsyncResult BeginSynchronize(string sourceDirectory, string destDirectory, bool sourceIsMaster, SyncOptions syncOptions, object state)
		{
			return BeginSynchronize(/*destination*/DiskFileSystem.Default, sourceDirectory, destDirectory, sourceIsMaster, syncOptions, new AsyncCallback(OnSynchronizeCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to synchronizes the specified local directory with the another source local directory.
		/// </summary>
		/// <param name="sourceDirectory">Full path to local directory to synchronize from.</param>
		/// <param name="destDirectory">Full path to destination local directory to synchronize to.</param>
		/// <param name="sourceIsMaster">Specifies that source directory is master, you must specify a comparer in <b>syncOptions</b> when specifying this flag as <b>false</b>.</param>
		/// <param name="syncOptions"><see cref="SyncOptions"/> for file synchronization settings.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <seealso cref="Synchronize(string, string, bool, SyncOptions)"/>
		/// <seealso cref="Synchronize(FileSystem, string, string, bool, SyncOptions)"/>
		public IAsyncResult BeginSynchronize(string sourceDirectory, string destDirectory, bool sourceIsMaster, SyncOptions syncOptions)
		{
			return BeginSynchronize(/*destination*/DiskFileSystem.Default, sourceDirectory, destDirectory, sourceIsMaster, syncOptions, new AsyncCallback(OnSynchronizeCompleted), null);
		}

		/// <summary>
		/// Starts an asynchronous request to synchronizes the specified source file system with the another local directory.
		/// </summary>
		/// <param name="destination">A <see cref="FileSystem"/> object on which to perform synchronization to the specified source local directory.</param>
		/// <param name="sourceDirectory">Full path to local directory to synchronize from.</param>
		/// <param name="destDirectory">Full path to destination local directory to synchronize to.</param>
		/// <param name="sourceIsMaster">Specifies that source directory is master, you must specify a comparer in <b>syncOptions</b> when specifying this flag as <b>false</b>.</param>
		/// <param name="syncOptions"><see cref="SyncOptions"/> for file synchronization settings.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <seealso cref="Synchronize(string, string, bool, SyncOptions)"/>
		/// <seealso cref="Synchronize(FileSystem, string, string, bool, SyncOptions)"/>
		public IAsyncResult BeginSynchronize(FileSystem destination, string sourceDirectory, string destDirectory, bool sourceIsMaster, SyncOptions syncOptions, AsyncCallback callback, object state)
		{
			return BeginAsync(callback, state, MethodList.Synchronize, destination, sourceDirectory, destDirectory, sourceIsMaster, syncOptions);
		}

		/// <summary>
		/// Starts an asynchronous request to synchronizes the specified source file system with the another local directory.
		/// </summary>
		/// <param name="destination">A <see cref="FileSystem"/> object on which to perform synchronization to the specified source local directory.</param>
		/// <param name="sourceDirectory">Full path to local directory to synchronize from.</param>
		/// <param name="destDirectory">Full path to destination local directory to synchronize to.</param>
		/// <param name="sourceIsMaster">Specifies that source directory is master, you must specify a comparer in <b>syncOptions</b> when specifying this flag as <b>false</b>.</param>
		/// <param name="syncOptions"><see cref="SyncOptions"/> for file synchronization settings.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <seealso cref="Synchronize(string, string, bool, SyncOptions)"/>
		/// <seealso cref="Synchronize(FileSystem, string, string, bool, SyncOptions)"/>
		public IAsyncResult BeginSynchronize(FileSystem destination, string sourceDirectory, string destDirectory, bool sourceIsMaster, SyncOptions syncOptions, object state)
		{
			return BeginSynchronize(destination, sourceDirectory, destDirectory, sourceIsMaster, syncOptions, new AsyncCallback(OnSynchronizeCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to synchronizes the specified source file system with the another local directory.
		/// </summary>
		/// <param name="destination">A <see cref="FileSystem"/> object on which to perform synchronization to the specified source local directory.</param>
		/// <param name="sourceDirectory">Full path to local directory to synchronize from.</param>
		/// <param name="destDirectory">Full path to destination local directory to synchronize to.</param>
		/// <param name="sourceIsMaster">Specifies that source directory is master, you must specify a comparer in <b>syncOptions</b> when specifying this flag as <b>false</b>.</param>
		/// <param name="syncOptions"><see cref="SyncOptions"/> for file synchronization settings.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <seealso cref="Synchronize(string, string, bool, SyncOptions)"/>
		/// <seealso cref="Synchronize(FileSystem, string, string, bool, SyncOptions)"/>
		public IAsyncResult BeginSynchronize(FileSystem destination, string sourceDirectory, string destDirectory, bool sourceIsMaster, SyncOptions syncOptions)
		{
			return BeginSynchronize(destination, sourceDirectory, destDirectory, sourceIsMaster, syncOptions, new AsyncCallback(OnSynchronizeCompleted), null);
		}

		/// <summary>
		/// Ends an asynchronous request to synchronize local files.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		/// <seealso cref="BeginSynchronize(string, string, bool, SyncOptions)"/>
		public void EndSynchronize(IAsyncResult asyncResult)
		{
			EndAsync(asyncResult, MethodList.Synchronize);
		}
		
		#endregion
	
		#region Copy To Support

		/// <summary>
		/// Copies a file to the specified file system.
		/// </summary>
		/// <param name="sourceFile">The source file to copy.</param>
		/// <param name="destinationFileSystem">The file system to copy the file to.</param>
		/// <param name="destinationFileName">Path of the destination file.</param>
		/// <returns>The number of bytes transferred, or -1 if the file was skipped.</returns>
		public virtual long CopyTo(IFileInfo sourceFile, FileSystem destinationFileSystem, string destinationFileName)
		{
			IFileInfo destinationFile = destinationFileSystem.CreateFileInfo(destinationFileName, FileAttributes.Normal, 0, DefaultFileDateTime);
			return CopyTo(sourceFile, destinationFileSystem, destinationFile);
		}

		/// <summary>
		/// Copies a file to the specified file system.
		/// </summary>
		/// <param name="sourceFilePath">Path of the source file.</param>
		/// <param name="sourceFileSize">Size of the source file.</param>
		/// <param name="destinationFileSystem">The file system to copy the file to.</param>
		/// <param name="destinationFile">The destination file.</param>
		/// <returns>The number of bytes transferred, or -1 if the file was skipped.</returns>
		public virtual long CopyTo(string sourceFilePath, long sourceFileSize, FileSystem destinationFileSystem, IFileInfo destinationFile)
		{
			IFileInfo sourceFile = CreateFileInfo(sourceFilePath, FileAttributes.Normal, sourceFileSize, DefaultFileDateTime);
			return CopyTo(sourceFile, destinationFileSystem, destinationFile);
		}

		/// <summary>
		/// Copies a file to the specified file system.
		/// </summary>
		/// <param name="sourceFilePath">Path of the source file.</param>
		/// <param name="sourceFileSize">Size of the source file.</param>
		/// <param name="destinationFileSystem">The file system to copy the file to.</param>
		/// <param name="destinationFilePath">Path of the destination file.</param>
		/// <returns>The number of bytes transferred, or -1 if the file was skipped.</returns>
		public virtual long CopyTo(string sourceFilePath, long sourceFileSize, FileSystem destinationFileSystem, string destinationFilePath)
		{
			IFileInfo sourceFile = CreateFileInfo(sourceFilePath, FileAttributes.Normal, sourceFileSize, DefaultFileDateTime);
			IFileInfo destinationFile = destinationFileSystem.CreateFileInfo(destinationFilePath, FileAttributes.Normal, 0, DefaultFileDateTime);
			return CopyTo(sourceFile, destinationFileSystem, destinationFile);
		}

		/// <summary>
		/// Copies a file to the specified file system.
		/// </summary>
		/// <param name="sourceFile">The source file, or a null reference to use <b>sourceFilePath</b>.</param>
		/// <param name="sourceFilePath">Path of the source file, used when <b>sourceFile</b> is a null reference.</param>
		/// <param name="sourceFileSize">Size of the source file.</param>
		/// <param name="destinationFileSystem">The file system to copy the file to.</param>
		/// <param name="destinationFilePath">Path of the destination file.</param>
		/// <returns>The number of bytes transferred, or -1 if the file was skipped.</returns>
		public virtual long CopyTo(IFileInfo sourceFile, string sourceFilePath, long sourceFileSize, FileSystem destinationFileSystem, string destinationFilePath)
		{
			if (sourceFile == null)
			{
				sourceFile = CreateFileInfo(sourceFilePath, FileAttributes.Normal, sourceFileSize, DefaultFileDateTime);
			}
			IFileInfo destinationFile = destinationFileSystem.CreateFileInfo(destinationFilePath, FileAttributes.Normal, 0, DefaultFileDateTime);
			return CopyTo(sourceFile, destinationFileSystem, destinationFile);
		}

		/// <summary>
		/// Copies a file to the specified file system, starting at the specified offsets.
		/// </summary>
		/// <param name="sourceFile">The source file, or a null reference to use <b>sourceFilePath</b>.</param>
		/// <param name="sourceFilePath">Path of the source file, used when <b>sourceFile</b> is a null reference.</param>
		/// <param name="sourceFileSize">Size of the source file.</param>
		/// <param name="destinationFileSystem">The file system to copy the file to.</param>
		/// <param name="destinationFilePath">Path of the destination file.</param>
		/// <param name="sourceOffset">Position in the source file at which to begin copying.</param>
		/// <param name="destinationOffset">Position in the destination file at which to begin writing.</param>
		/// <returns>The number of bytes transferred, or -1 if the file was skipped.</returns>
		public virtual long CopyTo(IFileInfo sourceFile, string sourceFilePath, long sourceFileSize, FileSystem destinationFileSystem, string destinationFilePath, long sourceOffset, long destinationOffset)
		{
			if (sourceFile == null)
			{
				sourceFile = CreateFileInfo(sourceFilePath, FileAttributes.Normal, sourceFileSize, DefaultFileDateTime);
			}
			IFileInfo destinationFile = destinationFileSystem.CreateFileInfo(destinationFilePath, FileAttributes.Normal, 0, DefaultFileDateTime);
			return CopyTo(sourceFile, destinationFileSystem, destinationFile, sourceOffset, destinationOffset);
		}

		/// <summary>
		/// Copies a file to the specified file system.
		/// </summary>
		/// <param name="sourceFilePath">Path of the source file.</param>
		/// <param name="destinationFileSystem">The file system to copy the file to.</param>
		/// <param name="destinationFilePath">Path of the destination file.</param>
		/// <returns>The number of bytes transferred, or -1 if the file was skipped.</returns>
		public virtual long CopyTo(string sourceFilePath, FileSystem destinationFileSystem, string destinationFilePath)
		{
			IFileInfo sourceFile = CreateFileInfo(sourceFilePath, FileAttributes.Normal, 0, DefaultFileDateTime);
			IFileInfo destinationFile = destinationFileSystem.CreateFileInfo(destinationFilePath, FileAttributes.Normal, 0, DefaultFileDateTime);
			return CopyTo(sourceFile, destinationFileSystem, destinationFile);
		}

		/// <summary>
		/// Copies a file to the specified file system.
		/// </summary>
		/// <param name="sourceFile">The source file.</param>
		/// <param name="destinationFileSystem">The file system to copy the file to.</param>
		/// <param name="destinationFile">The destination file.</param>
		/// <returns>The number of bytes transferred, or -1 if the file was skipped.</returns>
		public virtual long CopyTo(IFileInfo sourceFile, FileSystem destinationFileSystem, IFileInfo destinationFile)
		{
			return CopyTo(sourceFile, destinationFileSystem, destinationFile, 0, 0);
		}

		/// <summary>
		/// Copies a file to the specified file system, starting at the specified offsets.
		/// </summary>
		/// <param name="sourceFile">The source file.</param>
		/// <param name="destinationFileSystem">The file system to copy the file to.</param>
		/// <param name="destinationFile">The destination file.</param>
		/// <param name="sourceOffset">Position in the source file at which to begin copying.</param>
		/// <param name="destinationOffset">Position in the destination file at which to begin writing.</param>
		/// <returns>The number of bytes transferred, or -1 if the file was skipped.</returns>
		public virtual long CopyTo(IFileInfo sourceFile, FileSystem destinationFileSystem, IFileInfo destinationFile, long sourceOffset, long destinationOffset)
		{
			FileSystemProgressEventArgs e = new FileSystemProgressEventArgs(null, TransferState.StartDownloadFile, 0, 0, this,
				sourceFile.FullName, sourceFile, destinationFileSystem, destinationFile.FullName, destinationFile, null, 0, 0, sourceFile.Length - sourceOffset, null);
			OnProgress(e);
			if (e.Skip)
			{
				return -1;
			}
			if (e.SourcePathChanged)
			{
				sourceFile.UpdateFullName(e.SourcePath);
			}
			if (e.DestinationPathChanged)
			{
				destinationFile.UpdateFullName(e.DestinationPath);
			}

			e = new FileSystemProgressEventArgs(null, TransferState.StartUploadFile, 0, 0, this,
				sourceFile.FullName, sourceFile, destinationFileSystem, destinationFile.FullName, destinationFile, null, 0, 0, sourceFile.Length - sourceOffset, null);
			destinationFileSystem.OnProgress(e);
			if (e.Skip)
			{
				return -1;
			}
			if (e.SourcePathChanged)
			{
				sourceFile.UpdateFullName(e.SourcePath);
			}
			if (e.DestinationPathChanged)
			{
				destinationFile.UpdateFullName(e.DestinationPath);
			}

			long transferred = 0;
			bool transferredDirectly = false;
			for (int attempt = 0; attempt < 2 && !transferredDirectly; attempt++)
			{
				if (destinationFileSystem.CanGetStreamForWriting == CanGetStreamResult.Yes || (destinationFileSystem.CanGetStreamForWriting == CanGetStreamResult.TargetFirst && attempt == 1))
				{
					Stream destinationStream = destinationFileSystem.GetStreamForWriting(destinationFile.FullName, destinationOffset);
					try
					{
						transferred = TransferDataFromFileToStream(sourceFile, destinationFileSystem, destinationFile, destinationStream, false, sourceOffset);
					}
					finally
					{
						destinationStream.Close();
					}
					transferredDirectly = true;
				}
				else if (CanGetStreamForReading == CanGetStreamResult.Yes || (CanGetStreamForReading == CanGetStreamResult.TargetFirst && attempt == 1))
				{
					Stream sourceStream = GetStreamForReading(sourceFile.FullName, sourceOffset);
					try
					{
						transferred = destinationFileSystem.TransferDataFromStreamToFile(this, sourceFile, sourceStream, sourceOffset, destinationFile, destinationOffset, sourceStream.Length - sourceOffset);
					}
					finally
					{
						sourceStream.Close();
					}
					transferredDirectly = true;
				}
			}

			if (!transferredDirectly)
			{
				// Neither side provides a stream, buffer the data in memory.
				MemoryStream buffer = new MemoryStream();
				try
				{
					TransferDataFromFileToStream(sourceFile, destinationFileSystem, destinationFile, buffer, false, sourceOffset);
					buffer.Seek(0, SeekOrigin.Begin);
					transferred = destinationFileSystem.TransferDataFromStreamToFile(this, sourceFile, buffer, 0, destinationFile, destinationOffset, buffer.Length);
				}
				finally
				{
					buffer.Close();
				}
			}

			e = new FileSystemProgressEventArgs(null, TransferState.FileDownloaded, transferred, 0, this,
				sourceFile.FullName, sourceFile, destinationFileSystem, destinationFile.FullName, destinationFile, null, sourceOffset, destinationOffset, sourceFile.Length - sourceOffset, null);
			OnProgress(e);
			e = new FileSystemProgressEventArgs(null, TransferState.FileUploaded, transferred, 0, this,
				sourceFile.FullName, sourceFile, destinationFileSystem, destinationFile.FullName, destinationFile, null, sourceOffset, destinationOffset, sourceFile.Length - sourceOffset, null);
			destinationFileSystem.OnProgress(e);
			return transferred;
		}

		/// <summary>
		/// Copies a file from the specified file system to the current file system.
		/// </summary>
		/// <param name="sourceFileSystem">The file system containing the source file.</param>
		/// <param name="sourceFilePath">Path of the source file.</param>
		/// <param name="destinationFilePath">Path of the destination file.</param>
		/// <returns>The number of bytes transferred, or -1 if the file was skipped.</returns>
		public virtual long CopyFrom(FileSystem sourceFileSystem, string sourceFilePath, string destinationFilePath)
		{
			IFileInfo sourceFile = CreateFileInfo(sourceFilePath, FileAttributes.Normal, 0, DefaultFileDateTime);
			IFileInfo destinationFile = CreateFileInfo(destinationFilePath, FileAttributes.Normal, 0, DefaultFileDateTime);
			return CopyFrom(sourceFileSystem, sourceFile, destinationFile);
		}

		/// <summary>
		/// Copies a file from the specified file system to the current file system.
		/// </summary>
		/// <param name="sourceFileSystem">The file system containing the source file.</param>
		/// <param name="sourceFilePath">Path of the source file.</param>
		/// <param name="sourceFileSize">Size of the source file.</param>
		/// <param name="destinationFile">The destination file.</param>
		/// <returns>The number of bytes transferred, or -1 if the file was skipped.</returns>
		public virtual long CopyFrom(FileSystem sourceFileSystem, string sourceFilePath, long sourceFileSize, IFileInfo destinationFile)
		{
			IFileInfo sourceFile = CreateFileInfo(sourceFilePath, FileAttributes.Normal, 0, DefaultFileDateTime);
			return CopyFrom(sourceFileSystem, sourceFile, destinationFile);
		}

		/// <summary>
		/// Copies a file from the specified file system to the current file system.
		/// </summary>
		/// <param name="sourceFileSystem">The file system containing the source file.</param>
		/// <param name="sourceFile">The source file.</param>
		/// <param name="destinationFile">The destination file.</param>
		/// <returns>The number of bytes transferred, or -1 if the file was skipped.</returns>
		public virtual long CopyFrom(FileSystem sourceFileSystem, IFileInfo sourceFile, IFileInfo destinationFile)
		{
			FileSystemProgressEventArgs e = new FileSystemProgressEventArgs(null, TransferState.StartUploadFile, 0, 0, sourceFileSystem,
				sourceFile.FullName, sourceFile, this, destinationFile.FullName, destinationFile, null, 0, 0, sourceFile.Length, null);
			OnProgress(e);
			if (e.Skip)
			{
				return -1;
			}
			if (e.SourcePathChanged)
			{
				sourceFile.UpdateFullName(e.SourcePath);
			}
			if (e.DestinationPathChanged)
			{
				destinationFile.UpdateFullName(e.DestinationPath);
			}

			e = new FileSystemProgressEventArgs(null, TransferState.StartDownloadFile, 0, 0, sourceFileSystem,
				sourceFile.FullName, sourceFile, this, destinationFile.FullName, destinationFile, null, 0, 0, sourceFile.Length, null);
			sourceFileSystem.OnProgress(e);
			if (e.Skip)
			{
				return -1;
			}
			if (e.SourcePathChanged)
			{
				sourceFile.UpdateFullName(e.SourcePath);
			}
			if (e.DestinationPathChanged)
			{
				destinationFile.UpdateFullName(e.DestinationPath);
			}

			long transferred = 0;
			bool transferredDirectly = false;
			for (int attempt = 0; attempt < 2 && !transferredDirectly; attempt++)
			{
				if (sourceFileSystem.CanGetStreamForReading == CanGetStreamResult.Yes || (sourceFileSystem.CanGetStreamForReading == CanGetStreamResult.TargetFirst && attempt == 1))
				{
					Stream sourceStream = sourceFileSystem.GetStreamForReading(sourceFile.FullName, 0);
					try
					{
						transferred = TransferDataFromStreamToFile(sourceFileSystem, sourceFile, sourceStream, destinationFile);
					}
					finally
					{
						sourceStream.Close();
					}
					transferredDirectly = true;
				}
				else if (CanGetStreamForWriting == CanGetStreamResult.Yes || (CanGetStreamForWriting == CanGetStreamResult.TargetFirst && attempt == 1))
				{
					Stream destinationStream = GetStreamForWriting(destinationFile.FullName, 0);
					try
					{
						transferred = sourceFileSystem.TransferDataFromFileToStream(sourceFile, this, destinationFile, destinationStream, false, 0);
					}
					finally
					{
						destinationStream.Close();
					}
					transferredDirectly = true;
				}
			}

			if (!transferredDirectly)
			{
				// Neither side provides a stream, buffer the data in memory.
				MemoryStream buffer = new MemoryStream();
				try
				{
					sourceFileSystem.TransferDataFromFileToStream(sourceFile, this, destinationFile, buffer, false, 0);
					buffer.Seek(0, SeekOrigin.Begin);
					transferred = TransferDataFromStreamToFile(sourceFileSystem, sourceFile, buffer, destinationFile);
				}
				finally
				{
					buffer.Close();
				}
			}

			e = new FileSystemProgressEventArgs(null, TransferState.FileUploaded, transferred, 0, sourceFileSystem,
				sourceFile.FullName, sourceFile, this, destinationFile.FullName, destinationFile, null, 0, 0, sourceFile.Length, null);
			OnProgress(e);
			e = new FileSystemProgressEventArgs(null, TransferState.FileDownloaded, transferred, 0, sourceFileSystem,
				sourceFile.FullName, sourceFile, this, destinationFile.FullName, destinationFile, null, 0, 0, sourceFile.Length, null);
			sourceFileSystem.OnProgress(e);
			return transferred;
		}

		/// <summary>
		/// Copies the event handlers and the transfer statistics to another file system.
		/// </summary>
		/// <param name="dest">The file system to copy the members to.</param>
		protected void CopyMembersToOtherSystem(FileSystem dest)
		{
			dest.Progress = Progress;
			dest.ThreadCompleted = ThreadCompleted;
			dest.ThreadsCompleted = ThreadsCompleted;
			dest.TransferConfirm = TransferConfirm;
			dest.LastTransferStatistics = LastTransferStatistics;
		}

		/// <summary>
		/// Occurs when a block of data is sent or received.
		/// </summary>
		[Description("Occurs when a block of data is sent or received.")]
		public event FileSystemProgressEventHandler Progress;

		/// <summary>
		/// Raises the <see cref="Progress"/> event.
		/// </summary>
		/// <param name="e">A <see cref="FileSystemProgressEventArgs"/> that contains further information on the event.</param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnProgress(FileSystemProgressEventArgs e)
		{
			if (Progress != null)
			{
				Progress(this, e);
			}
			
			// Update the number of bytes transfered before a new event occurs.
			if (e.State == TransferState.StartDownloadFile || e.State == TransferState.StartUploadFile || e.State == TransferState.StartComparingFile)
			{
				// The transfer is starting, reset number of bytes transfered.
				if (!e.Skip)
				{
					int tickCount = Environment.TickCount;
					if (e.SourceFileSystem != null)
					{
						e.SourceFileSystem.SetProgressInfo(e.UserObject, tickCount, 0, 0);
					}

					if (e.DestinationFileSystem != null)
					{
						e.DestinationFileSystem.SetProgressInfo(e.UserObject, tickCount, 0, 0);
					}
				}
			}
		}

		/// <summary>
		/// Gets a value indicating whether an event handler is attached to the <see cref="Progress"/> event.
		/// </summary>
		/// <value>
		/// 	<c>true</c> if there is an event handler attached; otherwise, <c>false</c>.
		/// </value>
		/// <remarks>
		/// Do not put any code within the <b>if</b> statement when using this property, otherwise the functionality will
		/// be different depending on if event handlers are attached to the event.
		/// </remarks>
		protected bool NeedProgression
		{
			get
			{
				return Progress != null;
			}
		}

		/// <summary>
		/// Sets event time, how many bytes transfered per second and bytes transfered since last event was raised.
		/// </summary>
		/// <param name="id">Identifier.</param>
		/// <param name="eventTime">Milliseconds elasped since the system was started.</param>
		/// <param name="bytesPerSecond">How many bytes transfered per second.</param>
		/// <param name="bytesTransferredSinceLastEvent">Bytes transfered since last event was raised.</param>
		protected internal virtual void SetProgressInfo(object id, int eventTime, long bytesPerSecond, long bytesTransferredSinceLastEvent)
		{
			_eventTime = eventTime;
			_bytesPerSecond = bytesPerSecond;
			_bytesTransferredSinceLastEvent = bytesTransferredSinceLastEvent;
		}

		/// <summary>
		/// Gets event time, how many bytes transfered per second and bytes transfered since last event was raised.
		/// </summary>
		/// <param name="id">Identifier.</param>
		/// <param name="eventTime">Milliseconds elasped since the system was started.</param>
		/// <param name="bytesPerSecond">How many bytes transfered per second.</param>
		/// <param name="bytesTransferredSinceLastEvent">Bytes transfered since last event was raised.</param>
		protected internal virtual void GetProgressInfo(object id, out int eventTime, out long bytesPerSecond, out long bytesTransferredSinceLastEvent)
		{
			eventTime = _eventTime;
			bytesPerSecond = _bytesPerSecond;
			bytesTransferredSinceLastEvent = _bytesTransferredSinceLastEvent;
		}

		/// <summary>
		/// Specifies how many milliseconds to wait until raising the next <see cref="Progress"/> event,
		/// the default value is defined by the DefaultBytesPerSecondUpdateInterval constant.
		/// </summary>
		/// <value>The in milliseconds.</value>
		public static int BytesPerSecondUpdateInterval
		{
			get
			{
				return _bytesPerSecondUpdateInterval;
			}
			set
			{
				_bytesPerSecondUpdateInterval = value;
			}
		}

		#endregion
	
		#region Implementation Background Workers
		
		/// <summary>
		/// Specifies the object used to marshal event-handler calls when an asynchronous operation completes.
		/// </summary>
		[DefaultValue(null)]
		[Category("Behavior")]
		[Description("Specifies the object used to marshal event-handler calls when they are rised.")]
		public ISynchronizeInvoke SynchronizingObject
		{
			get
			{
				if (_synchronizingObject == null && DesignMode)
				{
					IDesignerHost host = (IDesignerHost)GetService(typeof(IDesignerHost));
					if (host != null)
					{
						Object rootComponent = host.RootComponent;
						if (rootComponent != null && (rootComponent is ISynchronizeInvoke))
						{
							_synchronizingObject = (ISynchronizeInvoke)rootComponent;
						}
					}
				}
				
				return _synchronizingObject;
			}
			set
			{
				_synchronizingObject = value;
			}
		}

		/// <summary>
		/// Begins an asynchronous local operation.
		/// </summary>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate that is executed when Operation completes.</param>
		/// <param name="method">User defined object that qualifies or contains information about an asynchronous action operation.</param>
		/// <param name="state">Private state.</param>
		/// <param name="parameters">Method parameters.</param>
		/// <returns>An IAsyncResult that references the asynchronous ping.</returns>
		internal virtual IAsyncResult BeginAsync(AsyncCallback callback, object state, MethodInfo method, params object[] parameters)
		{
			if (parameters == null)
			{
				parameters = new object[1];
			}

			AsyncResultEx asyncResult = new AsyncResultEx(this, method, callback, state, parameters);
			asyncResult.Start();
			return asyncResult;
		}

		/// <summary>
		/// Ends an operation without blocking the calling thread.
		/// </summary>
		/// <param name="asyncResult">Status of an asynchronous operation.</param>
		/// <param name="method">User defined object that qualifies or contains information about an asynchronous action operation.</param>
		/// <returns>Return object of an operation.</returns>
		internal virtual object EndAsync(IAsyncResult asyncResult, MethodBase method)
		{
			AsyncResultEx ar = asyncResult as AsyncResultEx;
			MethodInfo mi = method as MethodInfo;
			if (ar == null || mi == null)
			{
				throw new ArgumentException(String.Format(CultureInfo.InvariantCulture, "The IAsyncResult object supplied to End{0} was not returned from the corresponding Begin{0} method on this class.", method.Name), "asyncResult");
			}

			object result = ar.Finish(this, mi);
			Exception x = result as Exception;
			if (x == null)
			{
				return result;
			}
			else
			{
				FileOperationException fe = x as FileOperationException;
				if (fe != null)
				{
					throw fe;
				}
				else
				{
					throw new FileOperationException("Asynchronous call exception.", x, FileOperationExceptionStatus.AsyncCallError);
				}
			}
		}
		#endregion
		
		#region GetDirectorySize Async Support Methods
		
		/// <summary>
		/// Occurs after a BeginGetDirectorySize call has been completed.
		/// </summary>
		[Description("Occurs after a BeginGetDirectorySize call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> GetDirectorySizeCompleted;
		
		/// <summary>
		/// Raises the <see cref="GetDirectorySizeCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnGetDirectorySizeCompleted(IAsyncResult asyncResult)
		{
			if (GetDirectorySizeCompleted == null)
			{
				return;
			}
			
			if (_synchronizingObject != null)
			{
				SynchronizingObject.BeginInvoke(GetDirectorySizeCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
				return;
			}
			
			GetDirectorySizeCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
		}
		
		/// <summary>
		/// Starts an asynchronous request to calculate total size of directory.
		/// </summary>
		/// <param name="path">Directory path.</param>
		/// <param name="recursive">Sub directories included or not.</param>
		/// <param name="searchConditions"><see cref="SearchCondition"/> to filter directoies and files.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginGetDirectorySize(string path, bool recursive, SearchCondition searchConditions, AsyncCallback callback, object state)
		{
			FileSystemPath.ValidateRemotePathCanBeEmpty(path, "path");
			return BeginAsync(callback, state, MethodList.GetDirectorySize, path, recursive, searchConditions);
		}
		
		/// <summary>
		/// Starts an asynchronous request to caluculate total size of directory.
		/// </summary>
		/// <param name="path">Directory path.</param>
		/// <param name="recursive">Sub directories included or not.</param>
		/// <param name="searchConditions"><see cref="SearchCondition"/> to filter directoies and files.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginGetDirectorySize(string path, bool recursive, SearchCondition searchConditions, object state)
		{
			return BeginGetDirectorySize(path, recursive, searchConditions, new AsyncCallback(OnGetDirectorySizeCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to caluculate total size of directory.
		/// </summary>
		/// <param name="path">Directory path.</param>
		/// <param name="recursive">Sub directories included or not.</param>
		/// <param name="searchConditions"><see cref="SearchCondition"/> to filter directoies and files.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		public IAsyncResult BeginGetDirectorySize(string path, bool recursive, SearchCondition searchConditions)
		{
			return BeginGetDirectorySize(path, recursive, searchConditions, new AsyncCallback(OnGetDirectorySizeCompleted), null);
		}
		
		/// <summary>
		/// Ends an asynchronous request to calculate total size of directory.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		public long EndGetDirectorySize(IAsyncResult asyncResult)
		{
			return (long)EndAsync(asyncResult, MethodList.GetDirectorySize);
		}

		#endregion
	
		#region DeleteDirectory Async Support Methods

		/// <summary>
		/// Occurs after a BeginDeleteDirectory call has been completed.
		/// </summary>
		[Description("Occurs after a BeginDeleteDirectory call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> DeleteDirectoryCompleted;

		/// <summary>
		/// Raises the <see cref="DeleteDirectoryCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult"></param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnDeleteDirectoryCompleted(IAsyncResult asyncResult)
		{
			if (DeleteDirectoryCompleted != null)
			{
				if (_synchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(DeleteDirectoryCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
					return;
				}
				
				DeleteDirectoryCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}

		/// <summary>
		/// Starts an asynchronous request to delete a direcotry and it's children.
		/// </summary>
		/// <param name="path">The full path of the local directory to delete.</param>
		/// <param name="recursive">Works with the <b>searchConditions</b> parameter to delete files and sub directories.</param>
		/// <param name="searchConditions"><see cref="SearchCondition"/> to filter local files and sub directories.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <remarks>
		/// To delete all files and directories in a local directory, you must specify <b>true</b> to recursive parameter.
		/// </remarks>
		/// <overloads>
		/// Starts an asynchronous request to delete a direcotry on local file system.
		/// </overloads>
		public IAsyncResult BeginDeleteDirectory(string path, bool recursive, SearchCondition searchConditions, AsyncCallback callback, object state)
		{
			FileSystemPath.ValidateRemotePath(path, "path");
			return BeginAsync(callback, state, MethodList.DeleteDirectory, path, recursive, searchConditions);
		}

		/// <summary>
		/// Starts an asynchronous request to delete a direcotry and it's children.
		/// </summary>
		/// <param name="path">The full path of the local directory to delete.</param>
		/// <param name="recursive">Works with the <b>searchConditions</b> parameter to delete files and sub directories.</param>
		/// <param name="searchConditions"><see cref="SearchCondition"/> to filter local files and sub directories.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <remarks>
		/// To delete all files and directories in a local directory, you must specify <b>true</b> to recursive parameter.
		/// </remarks>
		/// <overloads>
		/// Starts an asynchronous request to delete a direcotry on local file system.
		/// </overloads>
		public IAsyncResult BeginDeleteDirectory(string path, bool recursive, SearchCondition searchConditions, object state)
		{
			return BeginDeleteDirectory(path, recursive, searchConditions, new AsyncCallback(OnDeleteDirectoryCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to delete a direcotry and it's children.
		/// </summary>
		/// <param name="path">The full path of the local directory to delete.</param>
		/// <param name="recursive">Works with the <b>searchConditions</b> parameter to delete files and sub directories.</param>
		/// <param name="searchConditions"><see cref="SearchCondition"/> to filter local files and sub directories.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <remarks>
		/// To delete all files and directories in a local directory, you must specify <b>true</b> to recursive parameter.
		/// </remarks>
		/// <overloads>
		/// Starts an asynchronous request to delete a direcotry on local file system.
		/// </overloads>
		public IAsyncResult BeginDeleteDirectory(string path, bool recursive, SearchCondition searchConditions)
		{
			return BeginDeleteDirectory(path, recursive, searchConditions, new AsyncCallback(OnDeleteDirectoryCompleted), null);
		}
		
		/// <summary>
		/// Starts an asynchronous request to delete a direcotry and it's children.
		/// </summary>
		/// <param name="path">The full path of the local directory to delete.</param>
		/// <param name="recursive">Works with the <b>searchConditions</b> parameter to delete files and sub directories.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <remarks>
		/// To delete all files and directories in a local directory, you must specify <b>true</b> to recursive parameter.
		/// </remarks>
		/// <overloads>
		/// Starts an asynchronous request to delete a direcotry on local file system.
		/// </overloads>
		public IAsyncResult BeginDeleteDirectory(string path, bool recursive, AsyncCallback callback, object state)
		{
			FileSystemPath.ValidateRemotePath(path, "path");
			return BeginAsync(callback, state, MethodList.DeleteDirectory, path, recursive, null);
		}

		/// <summary>
		/// Starts an asynchronous request to delete a direcotry and it's children.
		/// </summary>
		/// <param name="path">The full path of the local directory to delete.</param>
		/// <param name="recursive">Works with the <b>searchConditions</b> parameter to delete files and sub directories.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <remarks>
		/// To delete all files and directories in a local directory, you must specify <b>true</b> to recursive parameter.
		/// </remarks>
		/// <overloads>
		/// Starts an asynchronous request to delete a direcotry on local file system.
		/// </overloads>
		public IAsyncResult BeginDeleteDirectory(string path, bool recursive, object state)
		{
			return BeginDeleteDirectory(path, recursive, new AsyncCallback(OnDeleteDirectoryCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to delete a direcotry and it's children.
		/// </summary>
		/// <param name="path">The full path of the local directory to delete.</param>
		/// <param name="recursive">Works with the <b>searchConditions</b> parameter to delete files and sub directories.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <remarks>
		/// To delete all files and directories in a local directory, you must specify <b>true</b> to recursive parameter.
		/// </remarks>
		/// <overloads>
		/// Starts an asynchronous request to delete a direcotry on local file system.
		/// </overloads>
		public IAsyncResult BeginDeleteDirectory(string path, bool recursive)
		{
			return BeginDeleteDirectory(path, recursive, (SearchCondition)null);
		}

		/// <summary>
		/// Starts an asynchronous request to delete a local directory if the directory is empty.
		/// </summary>
		/// <param name="remotePath">The full path of the directory to delete.</param>
		/// <param name="callback">The <see cref="AsyncCallback"/> delegate.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <remarks>
		/// If the specified directory is not empty, then <see cref="FileOperationException"/> will be thrown.
		/// </remarks>
		/// <overloads>
		/// Starts an asynchronous request to delete a local directory.
		/// </overloads>
		public IAsyncResult BeginDeleteDirectory(string remotePath, AsyncCallback callback, object state)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			return BeginAsync(callback, state, MethodList.DeleteDirectory, remotePath, false, null);
		}

		/// <summary>
		/// Starts an asynchronous request to delete a local directory if the directory is empty.
		/// </summary>
		/// <param name="remotePath">The full path of the directory to delete.</param>
		/// <param name="state"></param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <remarks>
		/// If the specified directory is not empty, then <see cref="FileOperationException"/> will be thrown.
		/// </remarks>
		/// <overloads>
		/// Starts an asynchronous request to delete a local directory.
		/// </overloads>
		public IAsyncResult BeginDeleteDirectory(string remotePath, object state)
		{
			return BeginDeleteDirectory(remotePath, new AsyncCallback(OnDeleteDirectoryCompleted), state);
		}
		
		/// <summary>
		/// Starts an asynchronous request to delete a local directory if the directory is empty.
		/// </summary>
		/// <param name="remotePath">The full path of the directory to delete.</param>
		/// <returns>An <see cref="IAsyncResult"/> that represents the asynchronous operation, and references the user-supplied state object.</returns>
		/// <remarks>
		/// If the specified directory is not empty, then <see cref="FileOperationException"/> will be thrown.
		/// </remarks>
		/// <overloads>
		/// Starts an asynchronous request to delete a local directory.
		/// </overloads>
		public IAsyncResult BeginDeleteDirectory(string remotePath)
		{
			return BeginDeleteDirectory(remotePath, new AsyncCallback(OnDeleteDirectoryCompleted), null);
		}

		/// <summary>
		/// Ends an asynchronous request to delete a local directory and it's children.
		/// </summary>
		/// <param name="asyncResult">The <see cref="IAsyncResult"/> for this request.</param>
		/// <seealso cref="BeginDeleteDirectory(string, bool, SearchCondition)"/>
		/// <seealso cref="BeginDeleteDirectory(string, bool)"/>
		public void EndDeleteDirectory(IAsyncResult asyncResult)
		{
			EndAsync(asyncResult, MethodList.DeleteDirectory);
		}

		#endregion

		#region Thread shared functions

		private FileSystemTransferStatistics _lastTransferStatistics = new FileSystemTransferStatistics();

		/// <summary>
		/// Gets a <see cref="FileSystemTransferStatistics"/> object containing information about last file systems operation.
		/// </summary>
		/// <value>The last transfer statistics.</value>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public FileSystemTransferStatistics LastTransferStatistics
		{
			get { return _lastTransferStatistics; }
			internal set { _lastTransferStatistics = value; }
		}

		/// <summary>
		/// Stops the file system operation, including other threads.
		/// </summary>
		public void StopThread()
		{
			_threadsState = MultiThreadsState.Stopped;
			Cancel();
		}

		/// <summary>
		/// Pauses the file operation.
		/// </summary>
		public void PauseThread()
		{
			_threadsState = MultiThreadsState.Paused;
		}

		/// <summary>
		/// Determines whether the current thread is paused.
		/// </summary>
		/// <returns>If the current thread is paused return <c>true</c>; otherwise, <c>false</c>.</returns>
		public bool IsThreadPaused()
		{
			return _threadsState == MultiThreadsState.Paused;
		}

		/// <summary>
		/// Unpauses (relaunches) the paused thread.
		/// </summary>
		public void UnpauseThread()
		{
			if (_threadsState == MultiThreadsState.Paused)
			{
				_threadsState = MultiThreadsState.Ready;
			}
		}
		#endregion

		#region MultiThreads
		private enum LoopState
		{
			Ready,
			Operating,
			Aborting
		}

		private enum MultiThreadsState
		{
			Ready,
			Idle,
			Paused,
			Stopped,
			AbortAll
		}

		private static bool MakeSureRemoteFileSystemConnected(IFileSystem system, object[] connectParams, object[] authParams)
		{
			IRemoteFileSystem remoteFileSystem = system as IRemoteFileSystem;

			if (remoteFileSystem == null)
			{
				return false;
			}

			if (!remoteFileSystem.IsConnected)
			{
				if (connectParams != null && connectParams.Length > 0)
				{
					remoteFileSystem.Connect(connectParams);
				}
				else
				{
					remoteFileSystem.Connect(remoteFileSystem.GetConnectionParameters());
				}

				try
				{
					if (authParams != null && authParams.Length > 0)
					{
						remoteFileSystem.Authenticate(authParams);
					}
					else
					{
						remoteFileSystem.Authenticate(remoteFileSystem.GetAuthenticationParameters());
					}

					return true;
				}
				catch {
					remoteFileSystem.Disconnect();
					throw;
				}
			}
			return false;
		}

		private class FileListItemInfo
		{
			public IFileInfo Info;
			public bool TargetFolderCreated;
			public bool Errored; // An error occured while processing this item or one of it's parent.
			public bool Skipped; // The user chose to skip this folder when it could not be created, and so its items.

			public readonly FileListItemInfo Parent;
			public readonly bool CreateParentDirectory;
			public int ChildrenCount;

			public FileListItemInfo(IFileInfo info, FileListItemInfo parent, bool createParentDirectory)
			{
				Info = info;
				Parent = parent;
				CreateParentDirectory = createParentDirectory;
			}
		}

		private class TransferGlobalInfo
		{
			public string SourceRootPath;
			public string DestinationRootPath;

			public string SourceOrgDir;
			public string DestinationOrgDir;

			public TransferOptions Options;

			private readonly Dictionary<string, bool> _addedFiles = new Dictionary<string, bool>();

			public readonly Dictionary<string, bool> OnDemandCreatedDirectories = new Dictionary<string, bool>();

			public long TotalSize;
			public int TotalFiles;
			public int StartTime;
			private int _fileListIndex;
			public List<FileListItemInfo> FileList;

			public readonly ManualResetEvent ResetEvent = new ManualResetEvent(false);

			public int Threads;

			/// <summary>
			/// Increased by one when a thread transfered all files and is waiting to exit.
			/// </summary>
			public int ThreadDone;

			/// <summary>
			/// Increased by one when a thread transfered all files but it can't exit yet.
			/// </summary>
			public int ThreadIdle;

			public bool Finish;

			public FileListItemInfo AddFile(IFileInfo file, FileListItemInfo parent, bool createParentDirectory)
			{
				if (_addedFiles.ContainsKey(file.FullName))
				{
					string message = string.Format("Recursive link or duplicate item '{0}' detected. This might be caused my an incorrect setting in the TransferOptions object, please make sure there is no duplicate item in the list of files to transfer and the buildTree parameter does cause any confliction.", file.FullName);
					throw new FileOperationException(message, FileOperationExceptionStatus.RecursiveLinkDetected);
				}

				FileListItemInfo item = new FileListItemInfo(file, parent, createParentDirectory);
				FileList.Add(item);
				_addedFiles.Add(file.FullName, true);

				if (file.IsFile)
				{
					TotalSize += file.Length;
					TotalFiles++;
				}

				if (parent != null)
				{
					parent.ChildrenCount++;
				}
				
				return item;
			}
			public void AddFile(FileListItemInfo item)
			{
				if (_addedFiles.ContainsKey(item.Info.FullName))
				{
					return;
				}

				FileList.Add(item);
				_addedFiles.Add(item.Info.FullName, true);
				
				if (item.Info.IsFile)
				{
					TotalSize += item.Info.Length;
				}
			}

			public FileListItemInfo GetFile()
			{
				lock (FileList)
				{
					if (_fileListIndex >= FileList.Count)
					{
						return null;
					}

					return FileList[_fileListIndex++];
				}
			}
		}

		private class TransferThreadInfo
		{
			private string _destCurrentDirectory;
			private string _srcCurrentDirectory;

			private Exception _lastException;
			public int ThreadId;
			public TransferGlobalInfo Info;
			public FileSystem SourceOrg;
			public FileSystem DestOrg;
			public FileSystem Source;
			public FileSystem Destination;

			public bool DisconnectSourceWhenFinish;
			public bool DisconnectDestinationWhenFinish;

			private bool SetIdle()
			{
				lock (Info)
				{
					Info.ThreadIdle++;
					if (Info.ThreadIdle == Info.Threads - Info.ThreadDone)
					{
						Info.Finish = true;
						return true;
					}
				}
				return false;
			}

			public void Start()
			{
				try
				{
					while ((Source._threadsState != MultiThreadsState.Stopped || Source._threadsState == MultiThreadsState.AbortAll) &&
							(Destination._threadsState != MultiThreadsState.Stopped || Destination._threadsState == MultiThreadsState.AbortAll) &&
						   !(SourceOrg._threadsState == MultiThreadsState.AbortAll || DestOrg._threadsState == MultiThreadsState.AbortAll) &&
						   !(Info.ThreadIdle + Info.ThreadDone >= Info.Threads || Info.Finish))
					{
						if (Source._threadsState == MultiThreadsState.Ready || Source._threadsState == MultiThreadsState.Idle)
						{
							FileListItemInfo file = Info.GetFile();
							if (file == null)
							{
								if (Source._threadsState != MultiThreadsState.Idle)
								{
									Source._threadsState = MultiThreadsState.Idle;
									Destination._threadsState = MultiThreadsState.Idle;
									if (SetIdle())
									{
										break;
									}
								}

								Thread.Sleep(50);
							}
							else
							{
								if (Source._threadsState == MultiThreadsState.Idle)
								{
									Source._threadsState = MultiThreadsState.Ready;
									Destination._threadsState = MultiThreadsState.Ready;
									lock (Info)
									{
										Info.ThreadIdle--;
									}
								}
								try
								{
									if (!TransferFile(file))
									{
										SetIdle();
										break;
									}
								}
								catch {
									file.Errored = true;
									throw;
								}
							}
						}
						else
						{
							Thread.Sleep(200);
						}
					}
				}
				catch (Exception x)
				{
					XTrace.WriteLine(null, Source, TraceEventType.Verbose, 0, "Error while starting a thread: " + x.Message, "FileSystem");
					FileOperationException foe = x as FileOperationException;
					if (foe == null || foe.Status != FileOperationExceptionStatus.OperationCancelled)
					{
						_lastException = x;
					}
				}

				// Disconnect a previously connected source file system.
				if (DisconnectSourceWhenFinish)
				{
					var rfs = Source as IRemoteFileSystem;
					if (rfs != null)
					{
						try
						{
							rfs.Disconnect();
						}
						catch {
							// I can safely ignore this exception I hope.
						}
					}
				}
				SourceOrg.OnThreadCompleted(new ThreadCompletedEventArgs(Source, _lastException));


				if (SourceOrg != DestOrg)
				{
					// Disconnect a previously connected destination file system.
					if (DisconnectDestinationWhenFinish)
					{
						var rfs = Destination as IRemoteFileSystem;
						if (rfs != null)
						{
							try
							{
								rfs.Disconnect();
							}
							catch {
								// I can safely ignore this exception I hope.
							}
						}
					}
					DestOrg.OnThreadCompleted(new ThreadCompletedEventArgs(Destination, _lastException));
				}

				lock (Info)
				{
					Info.ThreadDone++;
					if (Info.ThreadDone == Info.Threads)
					{
						// Restore file systems cursor.
						if (Info.SourceOrgDir != null)
						{
							if (SourceOrg.ChangeDirectoryBeforeFileOperation || SourceOrg.ChangeDirectoryBeforeListing)
							{
								try
								{
									SourceOrg.SetCurrentDirectory(Info.SourceOrgDir);
								}
								catch {
									// I can safely ignore this exception I hope.
								}
							}
						}

						SourceOrg.OnThreadsCompleted(new ThreadsCompletedEventArgs());

						if (SourceOrg != DestOrg)
						{
							// Restore file systems cursor.
							if (Info.DestinationOrgDir != null)
							{
								if (DestOrg.ChangeDirectoryBeforeFileOperation || DestOrg.ChangeDirectoryBeforeListing)
								{
									try
									{
										DestOrg.SetCurrentDirectory(Info.DestinationOrgDir);
									}
									catch {
										// I can safely ignore this exception I hope.
									}
								}
							}

							DestOrg.OnThreadsCompleted(new ThreadsCompletedEventArgs());
						}

						// Update global transfer info.
						int duration = Environment.TickCount - Info.StartTime;
						SourceOrg.LastTransferStatistics._transferTime = DestOrg.LastTransferStatistics._transferTime = duration;
						SourceOrg.LastTransferStatistics._lastTransferBytesPerSecond = DestOrg.LastTransferStatistics._lastTransferBytesPerSecond = duration > 0 ? (int)((SourceOrg.LastTransferStatistics._totalBytesTransferred * 1000) / duration) : 0;
						
						SourceOrg.EndLoop();
						SourceOrg._threadsState = MultiThreadsState.Ready;

						if (SourceOrg != DestOrg)
						{
							DestOrg.EndLoop();
							DestOrg._threadsState = MultiThreadsState.Ready;
						}
						Info.ResetEvent.Set();
					}
				}

			}

			public bool TransferFile(FileListItemInfo file)
			{
				// Reconnect this file system just in case.
				MakeSureRemoteFileSystemConnected(Source, Info.Options.SrcConnectionParameters, Info.Options.SrcAuthenticationParameters);
				MakeSureRemoteFileSystemConnected(Destination, Info.Options.DestConnectionParameters, Info.Options.DestAuthenticationParameters);

				// Resolve symlinks
				TransferConfirmNextActions nextAction = TransferConfirmNextActions.Cancel;
				if (file.Info.IsSymlink)
				{
					if (Info.Options.SymlinksResolveAction != SymlinksResolveAction.DoNothing)
					{
                        if (Info.Options.SymlinksResolveAction == SymlinksResolveAction.Skip)
						{
							return true;
						}

						string message = string.Format("Link '{0}' found.", file.Info.FullName);
						TransferConfirmEventArgs e = new TransferConfirmEventArgs(message, Source, file.Info, Destination, null, TransferConfirmNextActions.FollowLink, TransferConfirmNextActions.FollowLink | TransferConfirmNextActions.Skip | TransferConfirmNextActions.Cancel, null, TransferConfirmReason.SymlinkDetected);
						Source.OnTransferConfirm(Source, e);
						if (SourceOrg != DestOrg)
						{
							Destination.OnTransferConfirm(Destination, e);
						}
						if (e.NextAction == TransferConfirmNextActions.Skip)
						{
							return true;
						}
						else if (e.NextAction == TransferConfirmNextActions.Cancel)
						{
							throw new FileOperationException(message, FileOperationExceptionStatus.LinkDetected);
						}
					}
                    if ((Source.FileSystemFeatures & FileSystemFeatures.ResolveSymlink) == 0)
					{
						return true;
					}

					while (true)
					{
						string fullName = file.Info.FullName;
						try
						{
							file.Info = Source.GetFileInfo(fullName);
							break;
						}
						catch (Exception x)
						{
							XTrace.WriteLine(null, Source, TraceEventType.Verbose, 0, string.Format("Error while following the link '{0}': {1}", fullName, x.Message), "FileSystem");
							string message = string.Format("Link '{0}' not found.", fullName);
							TransferConfirmEventArgs e = new TransferConfirmEventArgs(message, Source, file.Info, Destination, null, TransferConfirmNextActions.Cancel, TransferConfirmNextActions.Retry | TransferConfirmNextActions.Skip | TransferConfirmNextActions.Cancel, x, TransferConfirmReason.LinkNotFound);
							Source.OnTransferConfirm(Source, e);
							if (SourceOrg != DestOrg)
							{
								Destination.OnTransferConfirm(Destination, e);
							}
							if (e.NextAction == TransferConfirmNextActions.Retry)
							{
								continue;
							}
							else if (e.NextAction == TransferConfirmNextActions.Cancel)
							{
								throw new FileOperationException(message, x, FileOperationExceptionStatus.LinkNotFound);
							}
							else
							{
								return true;
							}
						}
					}
				}

				try
				{
					// Make sure the directory is created
					if (file.CreateParentDirectory)
					{
						string newPath = Info.DestinationRootPath + Destination.NormalizePath(file.Info.FullName.Substring(Info.SourceRootPath.Length));
						newPath = Destination.GetDirectoryName(newPath);
						if (newPath.Length > 0)
						{
							lock (Info.OnDemandCreatedDirectories)
							{
								if (!Info.OnDemandCreatedDirectories.ContainsKey(newPath))
								{
									Destination.EnsuresDirectoryCreated(newPath);
									Info.OnDemandCreatedDirectories.Add(newPath, true);
								}
							}
						}
					}

					if (file.Info.IsDirectory && !Info.Options._internalMoveAll)
					{
						IFileInfoCollection subItems = null;
						if (!Info.Options.BuildDirectoryTreeBeforeTransfer)
						{
							if (Source.ChangeDirectoryBeforeListing)
							{
								_srcCurrentDirectory = file.Info.FullName;
								Source.SetCurrentDirectory(file.Info.FullName);
								subItems = Source.ListDirectory(Info.Options.SearchCondition, Info.Options.Recursive && Info.Options.ScanSubDirectoriesMatchedSearchCondition);
							}
							else
							{
								subItems = Source.ListDirectory(file.Info.FullName, Info.Options.SearchCondition, Info.Options.Recursive && Info.Options.ScanSubDirectoriesMatchedSearchCondition);
							}
						}

						if (Info.Options._internalMove && Info.Options.DeleteEmptyDirectories)
						{
							if ((subItems != null && subItems.Count == 0) || file.ChildrenCount == 0)
							{
								CheckAndDeleteDir(file);
							}
						}

						bool createFolderFailed = false;
						if (file.ChildrenCount > 0 || Info.Options.CreateEmptyDirectories || (subItems != null && subItems.Count > 0))
						{
							lock (file)
							{
								// Waiting for parent's creation
								if (file.Parent != null)
								{
									while (!file.Parent.TargetFolderCreated)
									{
										FileListItemInfo ancestor = file.Parent;
										do
										{
											if (ancestor.Errored)
											{
												return false;
											}
											if (ancestor.Skipped)
											{
												return true;
											}
											ancestor = ancestor.Parent;
										} while (ancestor != null);
										Thread.Sleep(20);
									}
								}

								if (!file.TargetFolderCreated)
								{
									string newPath = Info.DestinationRootPath + Destination.NormalizePath(file.Info.FullName.Substring(Info.SourceRootPath.Length));
									while (true)
									{
										try
										{
											// decrease risk of race conditions
											if (!Destination.DirectoryExists(newPath))
											{
												if (Destination.ChangeDirectoryBeforeFileOperation)
												{
													string parentDir;
													string name;
													FileSystemPath.SplitPath(newPath, out parentDir, out name);
													if (parentDir.Length > 0 && parentDir != _destCurrentDirectory)
													{
														Destination.SetCurrentDirectory(parentDir);
													}

													Destination.CreateDirectory(file.Info, name);
												}
												else
												{
													Destination.CreateDirectory(file.Info, newPath);
												}
											}

											file.TargetFolderCreated = true;
											break;
										}
										catch (Exception x)
										{
											XTrace.WriteLine(null, Source, TraceEventType.Verbose, 0, string.Format("Error while creating a new directory '{0}': {1}", newPath, x.Message), "FileSystem");
											string message = string.Format("Unable to create directory '{0}'.", newPath);
											TransferConfirmEventArgs e = new TransferConfirmEventArgs(message, Source, file.Info, Destination, Destination.CreateFileInfo(newPath, FileAttributes.Directory, 0, DefaultFileDateTime), TransferConfirmNextActions.Cancel, TransferConfirmNextActions.Rename | TransferConfirmNextActions.Retry | TransferConfirmNextActions.Skip | TransferConfirmNextActions.Cancel, x, TransferConfirmReason.CannotCreateDirectory);
											Source.OnTransferConfirm(Source, e);
											if (SourceOrg != DestOrg)
											{
												Destination.OnTransferConfirm(Destination, e);
											}

											if (e.NextAction == TransferConfirmNextActions.Retry)
											{
												continue;
											}
											else if (e.NextAction == TransferConfirmNextActions.Rename)
											{
												string parentDir;
												string name;
												FileSystemPath.SplitPath(newPath, out parentDir, out name);

												newPath = Destination.CombinePath(parentDir, e.NewName);
												continue;
											}
											else if (e.NextAction == TransferConfirmNextActions.Cancel)
											{
												throw new FileOperationException(message, x, FileOperationExceptionStatus.CannotCreateDirectory);
											}
											else
											{
												createFolderFailed = true;
												file.Skipped = true;
												break;
											}
										}
									}
								}
							}
						}
						
						if (!createFolderFailed)
						{
							if (subItems != null && subItems.Count > 0)
							{
								lock (Info.FileList)
								{
									foreach (IFileInfo subItem in subItems)
									{
										if (Info.Options.Recursive || !subItem.IsDirectory)
										{
											Info.AddFile(subItem, file, false);
										}
									}
								}
							}
						}
					}
					else
					{
						// Start waiting for parent directory creation
						if (file.Parent != null)
						{
							while (!file.Parent.TargetFolderCreated)
							{
								FileListItemInfo ancestor = file.Parent;
								do
								{
									if (ancestor.Errored)
									{
										return false;
									}
									if (ancestor.Skipped)
									{
										return true;
									}
									ancestor = ancestor.Parent;
								} while (ancestor != null);
								
								Thread.Sleep(20);
							}
						}

						string newPath = Info.DestinationRootPath + Destination.NormalizePath(file.Info.FullName.Substring(Info.SourceRootPath.Length));
						IFileInfo fileExistInfo = null;
						bool skipExistenceCheck = false;
						while (true)
						{
							try
							{
								bool skip = false;
								if (!skipExistenceCheck)
								{
									if (Destination.ChangeDirectoryBeforeFileOperation)
									{
										string parentDir = Destination.GetDirectoryName(newPath);
										if (parentDir != _destCurrentDirectory)
										{
											_destCurrentDirectory = parentDir;
											if (_destCurrentDirectory.Length > 0)
											{
												Destination.SetCurrentDirectory(_destCurrentDirectory);
											}
										}
									}

									if (Info.Options.FileExistsResolveAction != FileExistsResolveAction.OverwriteAll)
									{
										fileExistInfo = Destination.GetFileInfo(newPath);
										if (fileExistInfo != null)
										{
										    switch (Info.Options.FileExistsResolveAction)
										    {
										        case FileExistsResolveAction.SkipAll:
										            skip = true;
										            break;
										        case FileExistsResolveAction.OverwriteFilesWithDifferentSizes:
                                                    if (fileExistInfo.Length == file.Info.Length)
										                skip = true;
										            else
										                nextAction = TransferConfirmNextActions.Overwrite;
										            break;
										        case FileExistsResolveAction.OverwriteOlderFiles:
										            if (fileExistInfo.LastWriteTime >= file.Info.LastWriteTime)
                                                        skip = true;
										            else
										                nextAction = TransferConfirmNextActions.Overwrite;
										            break;
										        case FileExistsResolveAction.ResumeFileTransfer:
                                                    if (file.Info.Length > fileExistInfo.Length)
                                                        nextAction = TransferConfirmNextActions.ResumeFileTransfer;
										            break;
										        case FileExistsResolveAction.CustomCompare:
										            var comparer = Info.Options.Comparer;
										            if (comparer == null)
										                throw new ArgumentException("CustomCompare mode selected but the custom Comparer is null reference.");
                                                    if (comparer.Compare(file.Info, fileExistInfo) == FileComparisonResult.Equal)
										                skip = true;
										            break;
										        case FileExistsResolveAction.Confirm:
										            string message = string.Format("File '{0}' already exists.", newPath);
										            var nextActions = TransferConfirmNextActions.Overwrite |
										                              TransferConfirmNextActions.
										                                  CheckAndOverwriteFilesWithDifferentSizes |
										                              TransferConfirmNextActions.
										                                  CheckAndOverwriteOlderFiles |
										                              TransferConfirmNextActions.Rename |
										                              TransferConfirmNextActions.Retry |
										                              TransferConfirmNextActions.Skip |
										                              TransferConfirmNextActions.Cancel;

                                                    if (file.Info.Length > fileExistInfo.Length)
                                                        nextActions |= TransferConfirmNextActions.ResumeFileTransfer;

										            var e = new TransferConfirmEventArgs(message, Source, file.Info, Destination,
										                                                 fileExistInfo,
										                                                 TransferConfirmNextActions.Cancel, nextActions,
										                                                 null,
										                                                 TransferConfirmReason.FileAlreadyExists);
										            Source.OnTransferConfirm(Source, e);
										            if (SourceOrg != DestOrg)
										            {
										                Destination.OnTransferConfirm(Destination, e);
										            }
										            nextAction = e.NextAction;
										            if (e.NextAction == TransferConfirmNextActions.Retry)
										            {
										                continue;
										            }

										            if (e.NextAction == TransferConfirmNextActions.Rename)
										            {
										                string parentDir;
										                string name;
										                FileSystemPath.SplitPath(newPath, out parentDir, out name);
										                newPath = Destination.CombinePath(parentDir, e.NewName);
										                continue;
										            }

										            if (e.NextAction == TransferConfirmNextActions.Cancel)
										            {
										                throw new FileOperationException(message, FileOperationExceptionStatus.FileAlreadyExists);
										            }

										            if (e.NextAction != TransferConfirmNextActions.Overwrite && 
                                                        e.NextAction != TransferConfirmNextActions.ResumeFileTransfer)
										            {
										                if (e.NextAction ==
										                    TransferConfirmNextActions.CheckAndOverwriteFilesWithDifferentSizes)
										                {
                                                            skip = fileExistInfo.Length == file.Info.Length;
										                }
										                else
										                {
										                    skip = e.NextAction != TransferConfirmNextActions.CheckAndOverwriteOlderFiles ||
										                           fileExistInfo.LastWriteTime >= file.Info.LastWriteTime;
										                }
										            }
										            break;
										    }
										}
									}
								}

								if (!skip)
								{
									// Check whether source or target path changed to the child directory or file name is specified.
									bool changingSrcDir = false;
									bool changingDstDir = false;
									if (Source.ChangeDirectoryBeforeFileOperation || Source.ChangeDirectoryBeforeListing)
									{
										string parentDir = Source.GetDirectoryName(file.Info.FullName);
										changingSrcDir = parentDir == _srcCurrentDirectory;
										if (!changingSrcDir && Source.ChangeDirectoryBeforeFileOperation)
										{
											_srcCurrentDirectory = parentDir;
											if (_srcCurrentDirectory.Length > 0)
											{
												Source.SetCurrentDirectory(_srcCurrentDirectory);
											}
											changingSrcDir = true;
										}
									}

									if (!Info.Options._internalMove)
									{
										if (Destination.ChangeDirectoryBeforeFileOperation || Destination.ChangeDirectoryBeforeListing)
										{
											string parentDir = Destination.GetDirectoryName(newPath);
											changingDstDir = parentDir == _destCurrentDirectory;
											if (!changingDstDir && Destination.ChangeDirectoryBeforeFileOperation)
											{
												_destCurrentDirectory = parentDir;
												if (_destCurrentDirectory.Length > 0)
												{
													Destination.SetCurrentDirectory(_destCurrentDirectory);
												}
												changingDstDir = true;
											}
										}
									}

									bool fileExists;
									if (fileExistInfo == null)
									{
										fileExistInfo = Destination.CreateFileInfo(newPath, FileAttributes.Normal, file.Info.Length, DefaultFileDateTime);
										fileExists = false;
									}
									else
									{
										fileExists = true;
									}

									if (!Info.Options._raiseSyncEvents || !SyncRaiseApplying(SyncChangeType.Create, Source, Destination, file.Info, fileExistInfo))
									{
										if (!Info.Options._internalMove)
										{
											long fileTransfered;
											if (nextAction == TransferConfirmNextActions.ResumeFileTransfer)
											{
												SourceOrg.LastTransferStatistics._totalBytesTransferred += fileExistInfo.Length;
												if (SourceOrg != DestOrg)
												{
													DestOrg.LastTransferStatistics._totalBytesTransferred += fileExistInfo.Length;
												}
												fileTransfered = Source.CopyTo(file.Info, Destination, fileExistInfo,
																		fileExistInfo.Length,
																		fileExistInfo.Length);
											}
											else
											{
												fileTransfered = Source.CopyTo(file.Info, Destination, fileExistInfo);
											}

											if (fileTransfered != -1)
											{
												if (Info.Options._raiseSyncEvents)
												{
													SyncRaiseApplied(SyncChangeType.Create, Source, Destination, file.Info, fileExistInfo);
												}

												if (Info.Options.SetFileDateTime)
												{
													// Reflection implementation does not support setting a file write time with Windows API.
													if (!(Source is IDiskCompatibleFileSystem) || !(Destination is IDiskCompatibleFileSystem))
													{
														try
														{
															Destination.SetLastWriteTime(changingDstDir ? fileExistInfo.Name : fileExistInfo.FullName, file.Info.LastWriteTime);
														}
														catch {
															if (Info.Options.FailedOnSetFileDateTimeError)
															{
																throw;
															}
															else
															{
																Info.Options.SetFileDateTime = false;
															}
														}
													}
												}

												SourceOrg.LastTransferStatistics._totalBytesTransferred += fileTransfered;
												SourceOrg.LastTransferStatistics._filesTransferred++;
												if (SourceOrg != DestOrg)
												{
													DestOrg.LastTransferStatistics._totalBytesTransferred += fileTransfered;
													DestOrg.LastTransferStatistics._filesTransferred++;
												}

												if (Info.Options.MoveFiles)
												{
													FileSystemProgressEventArgs e = new FileSystemProgressEventArgs(null, TransferState.DeletingFile, 0, 0, Source,
																													file.Info.FullName, file.Info, Destination, newPath, null, null, 0, 0, file.Info.Length, null);
													SourceOrg.OnProgress(e);
													if (!e.Skip)
													{
														try
														{
															Source.DeleteFile(changingSrcDir ? file.Info.Name : file.Info.FullName);
														}
														catch {
															// Change file attributes to readable if file is read-only and we support file attributes.
															var fsAttrs = Source as IDiskCompatibleFileSystem;
															if (fsAttrs != null && (file.Info.Attributes & FileAttributes.ReadOnly) != 0)
															{
																fsAttrs.SetFileAttributes(file.Info, FileAttributes.Normal);
																Source.DeleteFile(changingSrcDir ? file.Info.Name : file.Info.FullName);
															}
														}
														
														if (file.Parent != null)
														{
															lock (file.Parent)
															{
																file.Parent.ChildrenCount--;
																CheckAndDeleteDir(file.Parent);
															}
														}
													}
												}

												return true;
											}
										}
										else
										{
											// Only Rename/Move file
											FileSystemProgressEventArgs e = new FileSystemProgressEventArgs(null, TransferState.StartMovingItem, 0, 0, Source,
																											file.Info.FullName, file.Info, Destination, newPath, null, null, 0, 0, file.Info.Length, null);
											SourceOrg.OnProgress(e);
											if (!e.Skip)
											{
												if (Info.Options.FileExistsResolveAction == FileExistsResolveAction.OverwriteAll)
												{
													fileExists = Destination.FileExists(newPath) || Destination.DirectoryExists(newPath);
												}

												if (fileExists)
												{
													if (file.Info.IsDirectory)
													{
														Destination.DeleteDirectory(fileExistInfo.FullName, true);
													}
													else
													{
														Destination.DeleteFile(fileExistInfo.FullName);
													}
												}

												Source.Rename(file.Info.FullName, newPath);
												
												if (file.Parent != null)
												{
													lock (file.Parent)
													{
														file.Parent.ChildrenCount--;
														if (Info.Options.DeleteEmptyDirectories)
														{
															CheckAndDeleteDir(file.Parent);
														}
													}
												}

												SourceOrg.LastTransferStatistics._totalBytesTransferred += file.Info.Length;
												SourceOrg.LastTransferStatistics._filesTransferred++;

												e = new FileSystemProgressEventArgs(null, TransferState.ItemMoved, 0, 0, Source,
													file.Info.FullName, file.Info, Destination, newPath, null, null, 0, 0, file.Info.Length, null);
												SourceOrg.OnProgress(e);

												return true;
											}
										}
									}
								}

								// The file is skipped.
								SourceOrg.LastTransferStatistics._totalBytesSkipped += file.Info.Length;
								SourceOrg.LastTransferStatistics._filesSkipped++;
								if (SourceOrg != DestOrg)
								{
									DestOrg.LastTransferStatistics._filesSkipped += 1;
									DestOrg.LastTransferStatistics._totalBytesSkipped += file.Info.Length;
								}
								break;
							}
							catch (Exception x)
							{
								XTrace.WriteLine(null, Source, TraceEventType.Verbose, 0, string.Format("Error while transfer file '{0}': {1}", newPath, x.Message), "FileSystem");
								FileOperationException fe = x as FileOperationException;
								if (fe != null)
								{
									throw;
								}
								string message = string.Format("Unable to transfer file '{0}'.", newPath);
								TransferConfirmEventArgs e = new TransferConfirmEventArgs(message, Source, file.Info, Destination, fileExistInfo != null ? fileExistInfo : Destination.CreateFileInfo(newPath, FileAttributes.Normal, file.Info.Length, DefaultFileDateTime), TransferConfirmNextActions.Cancel, TransferConfirmNextActions.Rename | TransferConfirmNextActions.Retry | TransferConfirmNextActions.Skip | TransferConfirmNextActions.Cancel, x, TransferConfirmReason.FileTransferFailed);
								Source.OnTransferConfirm(Source, e);
								if (SourceOrg != DestOrg)
								{
									Destination.OnTransferConfirm(Destination, e);
								}

								if (e.NextAction == TransferConfirmNextActions.Retry)
								{
									skipExistenceCheck = true; 
									continue;
								}
								else if (e.NextAction == TransferConfirmNextActions.Rename)
								{
									if (Destination.IsPathRooted(e.NewName))
									{
										newPath = e.NewName;
									}
									else
									{
										string parentDir;
										string name;
										FileSystemPath.SplitPath(newPath, out parentDir, out name);
										newPath = Destination.CombinePath(parentDir, e.NewName);
									}

									skipExistenceCheck = true; // To avoid acquire all file info again.
									continue;
								}
								else if (e.NextAction == TransferConfirmNextActions.Cancel)
								{
									throw new FileOperationException(message, x, FileOperationExceptionStatus.TransferFailed);
								}

								// Skip this file
								SourceOrg.LastTransferStatistics._totalBytesSkipped += file.Info.Length;
								SourceOrg.LastTransferStatistics._filesSkipped++;
								if (SourceOrg != DestOrg)
								{
									DestOrg.LastTransferStatistics._filesSkipped += 1;
									DestOrg.LastTransferStatistics._totalBytesSkipped += file.Info.Length;
								}
								break;
							}
						}
					}
				}
				catch (Exception x)
				{
					XTrace.WriteLine(null, this, TraceEventType.Verbose, 0, "Error: " + x.Message, "FileSystem");
					if (ThreadId == -1)
					{
						throw;
					}
					FileOperationException fe = x as FileOperationException;
					if (fe == null || fe.Status != FileOperationExceptionStatus.OperationCancelled)
					{
						_lastException = x;
						return false;
					}
				}

				return true;
			}

			private void CheckAndDeleteDir(FileListItemInfo dirInfo)
			{
				if (dirInfo.ChildrenCount <= 0)
				{
					if (Source.ChangeDirectoryBeforeFileOperation || Source.ChangeDirectoryBeforeListing)
					{
						string parentDir = Source.GetDirectoryName(dirInfo.Info.FullName);
						if (parentDir != _srcCurrentDirectory)
						{
							_srcCurrentDirectory = parentDir;
							if (_srcCurrentDirectory.Length > 0)
							{
								Source.SetCurrentDirectory(_srcCurrentDirectory);
							}
						}

						try
						{
							Source.DeleteDirectory(dirInfo.Info.Name);
							if (dirInfo.Parent != null)
							{
								dirInfo.Parent.ChildrenCount -= 1;
								CheckAndDeleteDir(dirInfo.Parent);
							}
						}
						catch {
							// I can safely ignore this exception, the folder resource might be busy or it might not be empty.
						}
					}
					else
					{
						try
						{
							Source.DeleteDirectory(dirInfo.Info.FullName);
							if (dirInfo.Parent != null)
							{
								dirInfo.Parent.ChildrenCount -= 1;
								CheckAndDeleteDir(dirInfo.Parent);
							}
						}
						catch {
							// I can safely ignore this exception, the folder resource might be busy or it might not be empty.
						}
					}
				}
			}
		}

		/// <summary>
		/// Add files into a <see cref="TransferGlobalInfo"/> object.
		/// </summary>
		/// <param name="source"><see cref="FileSystem"/> to add files from.</param>
		/// <param name="destination"><see cref="FileSystem"/> to add files to.</param>
		/// <param name="directoryInfo"><see cref="FileListItemInfo"/> object representing current directory.</param>
		/// <param name="sourceDirectory">Directory to add files from.</param>
		/// <param name="info"><see cref="TransferGlobalInfo"/> object to add files to.</param>
		private static void AddDirectoryInfo(FileSystem source, FileSystem destination, FileListItemInfo directoryInfo, string sourceDirectory, TransferGlobalInfo info)
		{
			FileSystemProgressEventArgs e = new FileSystemProgressEventArgs(null, TransferState.BuildingDirectoryStructure, 0, 0, source,
				sourceDirectory, null, destination, null, null, null, 0, 0, 0, null);
			source.OnProgress(e);
			destination.OnProgress(e);
			if (e.Skip)
			{
				return;
			}

			// List files.
			IFileInfoCollection items;
			if (source.ChangeDirectoryBeforeListing)
			{
				source.SetCurrentDirectory(sourceDirectory);
				items = source.ListDirectory(info.Options.SearchCondition, info.Options.Recursive && info.Options.ScanSubDirectoriesMatchedSearchCondition);
			}
			else
			{
				items = source.ListDirectory(sourceDirectory, info.Options.SearchCondition, info.Options.Recursive && info.Options.ScanSubDirectoriesMatchedSearchCondition);
			}
			
			foreach (IFileInfo fileInfo in items)
			{
				if (destination.IsLoopCancelling() || source.IsLoopCancelling())
				{
					throw new FileOperationException("The operation was cancelled.", FileOperationExceptionStatus.OperationCancelled);
				}
				
				if (!fileInfo.IsSymlink && !fileInfo.IsDirectory)
				{
					info.AddFile(fileInfo, directoryInfo, false);
				}
			}

			if (info.Options.Recursive)
			{
				// Add directories into global file transfer object.
				foreach (IFileInfo fileInfo in items)
				{
					if (destination.IsLoopCancelling() || source.IsLoopCancelling())
					{
						throw new FileOperationException("The operation was cancelled.", FileOperationExceptionStatus.OperationCancelled);
					}

					if (fileInfo.IsDirectory)
					{
						FileListItemInfo currentDirInfo = new FileListItemInfo(fileInfo, directoryInfo, false);
						info.AddFile(currentDirInfo);
						if (directoryInfo != null)
						{
							directoryInfo.ChildrenCount++;
						}

						if (info.Options.BuildDirectoryTreeBeforeTransfer && !info.Options._internalMoveAll)
						{
							AddDirectoryInfo(source, destination, currentDirInfo, fileInfo.FullName, info);
						}
					}
				}
			}
		}

		/// <summary>
		/// Copies a full directory tree to another <see cref="FileSystem"/>, all transfer files resolve events are handled by the source file system.
		/// </summary>
		/// <param name="sourceFileSystem">A <see cref="FileSystem"/> object representing the source file system containing the source directory.</param>
		/// <param name="sourceDirectoryPath">The source directory to copy files from.</param>
		/// <param name="sourceFilesToTransfer">A <see cref="IFileInfo"/> List object representing files to transfer, or <b>null</b> if you want to transfer all files and directories under source directory.</param>
        /// <param name="destinationFileSystem">A <see cref="FileSystem"/> object representing the source file system containing the destination directory.</param>
        /// <param name="destinationDirectoryPath">The source directory to copy files into.</param>
		/// <param name="options"><see cref="TransferOptions"/> used for specifying file transfer behaviour.</param>
		public static void TransferFiles(FileSystem sourceFileSystem, string sourceDirectoryPath, IFileInfo[] sourceFilesToTransfer, FileSystem destinationFileSystem, string destinationDirectoryPath, TransferOptions options)
		{
		    TransferFiles(sourceFileSystem, sourceDirectoryPath, sourceFilesToTransfer, destinationFileSystem, destinationDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Copies files of a directory tree to another <see cref="FileSystem"/> in parallel, all transfer files resolve events are handled by the source file system.
		/// </summary>
        /// <param name="sourceFileSystem">A <see cref="FileSystem"/> object representing the source file system containing the source directory.</param>
        /// <param name="sourceDirectoryPath">The source directory to copy files from.</param>
		/// <param name="sourceFilesToTransfer">A string array object representing files to transfer, or <b>null</b> if you want to transfer all files and directories under source directory.</param>
        /// <param name="destinationFileSystem">A <see cref="FileSystem"/> object representing the source file system containing the destination directory.</param>
        /// <param name="destinationDirectoryPath">The source directory to copy files into.</param>
		/// <param name="options"><see cref="TransferOptions"/> used for specifying file transfer behaviour.</param>
		/// <param name="threads">Number of total threads to use, including the main thread.</param>
		/// <param name="waitForThreads">Specifies if you want to make <see cref="TransferFiles(FileSystem, string, string[], FileSystem, string, TransferOptions, int, bool)"/> wait until all threads are finished, otherwise,
		/// you should wait for the <see cref="ThreadsCompleted"/> event.</param>
		/// <returns>
		/// An array of <see cref="IFileSystem"/> objects representing the auxiliary local threads if <b>waitForThreads</b> was set to <b>false</b>, or a null reference (Nothing in Visual Basic) if <b>waitForThreads</b> was set to <b>true</b>.
		/// </returns>
		public static SourceDestinationFileSystemsPair[] TransferFiles(FileSystem sourceFileSystem, string sourceDirectoryPath, string[] sourceFilesToTransfer, FileSystem destinationFileSystem, string destinationDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			return TransferFilesInternal(sourceFileSystem, sourceDirectoryPath, null, sourceFilesToTransfer, destinationFileSystem, destinationDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Copies files of a directory tree to another <see cref="FileSystem"/> in parallel, all transfer files resolve events are handled by the source file system.
		/// </summary>
        /// <param name="sourceFileSystem">A <see cref="FileSystem"/> object representing the source file system containing the source directory.</param>
        /// <param name="sourceDirectoryPath">The source directory to copy files from.</param>
		/// <param name="sourceFilesToTransfer">A <see cref="IFileInfo"/> List object representing files to transfer, or <b>null</b> if you want to transfer all files and directories under source directory.</param>
        /// <param name="destinationFileSystem">A <see cref="FileSystem"/> object representing the source file system containing the destination directory.</param>
        /// <param name="destinationDirectoryPath">The source directory to copy files into.</param>
		/// <param name="options"><see cref="TransferOptions"/> used for specifying file transfer behaviour.</param>
		/// <param name="threads">Number of total threads to use, including the main thread.</param>
		/// <param name="waitForThreads">Specifies if you want to make <see cref="TransferFiles(FileSystem, string, IFileInfo[], FileSystem, string, TransferOptions, int, bool)"/> wait until all threads are finished, otherwise,
		/// you should wait for the <see cref="ThreadsCompleted"/> event.</param>
		/// <returns>
		/// An array of <see cref="IFileSystem"/> objects representing the auxiliary local threads if <b>waitForThreads</b> was set to <b>false</b>, or a null reference (Nothing in Visual Basic) if <b>waitForThreads</b> was set to <b>true</b>.
		/// </returns>
		public static SourceDestinationFileSystemsPair[] TransferFiles(FileSystem sourceFileSystem, string sourceDirectoryPath, IFileInfo[] sourceFilesToTransfer, FileSystem destinationFileSystem, string destinationDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			return TransferFilesInternal(sourceFileSystem, sourceDirectoryPath, sourceFilesToTransfer, null, destinationFileSystem, destinationDirectoryPath, options, threads, waitForThreads);
		}

		private static void ExtractMasks(ref string path, TransferOptions options)
		{
			// Detect masks
			if (path.IndexOfAny(FileSystemPath.Wildcards) != -1)
			{
				// Detect search condition, local directory path and search pattern will be automatically extracted if source string contains masks.
				string dir;
				string pattern;
				FileSystemPath.SplitPath(path, out dir, out pattern);

				// SearchCondition
				path = dir;
				if (pattern != "*" && pattern != "*.*")
				{
					if (options.SearchCondition == null)
					{
						options.SearchCondition = new NameSearchCondition(pattern);
					}
					else
					{
						if (options.SearchConditionCombinedWithMasksInSourcePath)
						{
							options.SearchCondition = new AndSearchCondition(options.SearchCondition, new NameSearchCondition(pattern));
						}
						else
						{
							options.SearchCondition = new OrSearchCondition(options.SearchCondition, new NameSearchCondition(pattern));
						}
					}
				}
			}
		}

        private static SourceDestinationFileSystemsPair[] TransferFilesInternal(FileSystem sourceFileSystem, string sourceDirectoryPath, IFileInfo[] sourceFilesToTransferFileInfo, string[] sourceFilesToTransferString, FileSystem destinationFileSystem, string destinationDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			if (sourceFileSystem == null)
			{
				throw new ArgumentNullException("sourceFileSystem");
			}

			if (destinationFileSystem == null)
			{
				throw new ArgumentNullException("destinationFileSystem");
			}

			sourceFileSystem.ValidatePathCanBeEmpty(sourceDirectoryPath, "sourceDirectoryPath");
			destinationFileSystem.ValidatePathCanBeEmpty(destinationDirectoryPath, "destinationDirectoryPath");

			// Initialize transfer statistics.
			sourceFileSystem.LastTransferStatistics._filesTransferred = 0;
			sourceFileSystem.LastTransferStatistics._totalBytesTransferred = 0;
			sourceFileSystem.LastTransferStatistics._filesSkipped = 0;
			sourceFileSystem.LastTransferStatistics._totalBytesSkipped = 0;
			destinationFileSystem.LastTransferStatistics._filesTransferred = 0;
			destinationFileSystem.LastTransferStatistics._totalBytesTransferred = 0;
			destinationFileSystem.LastTransferStatistics._filesSkipped = 0;
			destinationFileSystem.LastTransferStatistics._totalBytesSkipped = 0;

			ExtractMasks(ref sourceDirectoryPath, options);
			
			if (options == null)
			{
				throw new ArgumentNullException("options");
			}

			options._internalMove = sourceFileSystem == destinationFileSystem && options.MoveFiles;
			NameSearchCondition nameSearchCondition;
			options._internalMoveAll = options._internalMove && (options.SearchCondition == null || ((nameSearchCondition = options.SearchCondition as NameSearchCondition) != null && nameSearchCondition.IsSearchingAll()));
			
			// Adjust share path
			DiskFileSystem sourceDiskFileSystem = sourceFileSystem as DiskFileSystem;
			DiskFileSystem destinationDiskFileSystem = destinationFileSystem as DiskFileSystem;
			if (sourceDiskFileSystem != null)
			{
				sourceDirectoryPath = sourceDirectoryPath.Trim().Length == 0 ? sourceDiskFileSystem.GetCurrentDirectory() : System.IO.Path.GetFullPath(sourceDirectoryPath);
			}

			if (destinationDiskFileSystem != null)
			{
				destinationDirectoryPath = destinationDirectoryPath.Trim().Length == 0 ? destinationDiskFileSystem.GetCurrentDirectory() : System.IO.Path.GetFullPath(destinationDirectoryPath);
			}

			// Make sure source file system is connected (when it is a remote file system).
			bool disconnectSourceWhenFinish = MakeSureRemoteFileSystemConnected(sourceFileSystem, options.SrcConnectionParameters, options.SrcAuthenticationParameters);

			// Retrieve the original current directory.
			string orgSrcDir = null;
			if (sourceFileSystem.ChangeDirectoryBeforeFileOperation || sourceFileSystem.ChangeDirectoryBeforeListing)
			{
				orgSrcDir = sourceFileSystem.GetCurrentDirectory();
			}

			if (sourceDirectoryPath.Trim().Length == 0)
			{
				if (orgSrcDir == null)
				{
					orgSrcDir = sourceFileSystem.GetCurrentDirectory();
				}

				sourceDirectoryPath = orgSrcDir;
			}
			else
			{
				if (!sourceFileSystem.IsPathRooted(sourceDirectoryPath))
				{
					if (orgSrcDir == null)
					{
						orgSrcDir = sourceFileSystem.GetCurrentDirectory();
					}

					sourceDirectoryPath = sourceFileSystem.CombinePath(orgSrcDir, sourceDirectoryPath);
				}
			}

			// Make sure destination file system is connected (when it is a remote file system).
			bool disconnectDestinationWhenFinish = MakeSureRemoteFileSystemConnected(destinationFileSystem, options.DestConnectionParameters, options.DestAuthenticationParameters);

			// Retrieve the original current directory.
			string orgDestDir = null;
			if (destinationFileSystem.ChangeDirectoryBeforeFileOperation || destinationFileSystem.ChangeDirectoryBeforeListing)
			{
				orgDestDir = destinationFileSystem.GetCurrentDirectory();
			}

			if (destinationDirectoryPath.Trim().Length == 0)
			{
				if (orgDestDir == null)
				{
					orgDestDir = destinationFileSystem.GetCurrentDirectory();
				}

				destinationDirectoryPath = orgDestDir;
			}
			else
			{
				if (!destinationFileSystem.IsPathRooted(destinationDirectoryPath))
				{
					if (orgDestDir == null)
					{
						orgDestDir = destinationFileSystem.GetCurrentDirectory();
					}
					
					destinationDirectoryPath = destinationFileSystem.CombinePath(orgDestDir, destinationDirectoryPath);
				}
			}

			// Initializes transfer info.
			TransferGlobalInfo transferInfo = new TransferGlobalInfo();
			transferInfo.FileList = new List<FileListItemInfo>();
			transferInfo.Threads = threads;
			transferInfo.Options = options;
			
			sourceFileSystem.BeginLoop();
			destinationFileSystem.BeginLoop();
			bool loopCreated = false;
			try
			{
				if (sourceFilesToTransferString != null)
				{
					sourceFilesToTransferFileInfo = new IFileInfo[sourceFilesToTransferString.Length];
					for (int i = 0; i < sourceFilesToTransferString.Length; i++)
					{
						string path = sourceFilesToTransferString[i];
						if (!string.IsNullOrEmpty(path))
						{
							if (!sourceFileSystem.IsPathRooted(path))
							{
								path = sourceFileSystem.CombinePath(sourceDirectoryPath, path);
							}
							IFileInfo fileInfo = sourceFileSystem.GetFileInfo(path);
							if (fileInfo == null)
							{
								throw new FileOperationException(string.Format("File or directory '{0}' not found", path), FileOperationExceptionStatus.FileOrDirectoryNotFound);
							}
							sourceFilesToTransferFileInfo[i] = fileInfo;
						}
					}
				}

				bool isFileCollectionProvided = sourceFilesToTransferFileInfo != null && sourceFilesToTransferFileInfo.Length > 0;
				if (isFileCollectionProvided)
				{
					// Calculate source remote path prefix for security check.
					int length = sourceDirectoryPath.Length;
					string prefixDir = sourceDirectoryPath;
					if (length > 0 && (sourceDirectoryPath[length - 1] == '/' || sourceDirectoryPath[length - 1] == '\\'))
					{
						prefixDir = sourceDirectoryPath.Substring(0, length - 1);
					}

					// Add specified files into global file transfer system.
					foreach (IFileInfo sourceFile in sourceFilesToTransferFileInfo)
					{
						if (sourceFile != null)
						{
							if (destinationFileSystem.IsLoopCancelling() || sourceFileSystem.IsLoopCancelling())
							{
								throw new FileOperationException("The operation was cancelled.", FileOperationExceptionStatus.OperationCancelled);
							}

							if (sourceFileSystem.IsPathRooted(sourceFile.FullName))
							{
								bool underSourceDirectory = false;
								foreach (char separator in sourceFileSystem.DirectorySeparators)
								{
									if (sourceFile.FullName.IndexOf(prefixDir + separator, 0, StringComparison.InvariantCultureIgnoreCase) != -1)
									{
										underSourceDirectory = true;
										break;
									}
								}

								if (!underSourceDirectory)
								{
									throw new ArgumentException(string.Format("File or directory '{0}' is invalid, it must be under '{1}'", sourceFile.FullName, sourceDirectoryPath), "sourceFilesToTransferFileInfo");
								}
							}

							FileListItemInfo item = transferInfo.AddFile(sourceFile, null, true);
							if (sourceFile.IsDirectory && options.BuildDirectoryTreeBeforeTransfer && !options._internalMoveAll)
							{
								AddDirectoryInfo(sourceFileSystem, destinationFileSystem, item, sourceFile.FullName, transferInfo);
							}
						}
					}
				}
				else
				{
					AddDirectoryInfo(sourceFileSystem, destinationFileSystem, null, sourceDirectoryPath, transferInfo);
				}

				FileSystemProgressEventArgs progressEvent = new FileSystemProgressEventArgs(null, TransferState.DirectoryStructureBuilt, 0, 0, sourceFileSystem,
					sourceDirectoryPath, null, destinationFileSystem, destinationDirectoryPath, null, null, 0, 0, 0, null);
				sourceFileSystem.OnProgress(progressEvent);
				if (destinationFileSystem != sourceFileSystem)
				{
					destinationFileSystem.OnProgress(progressEvent);
				}
				
				if (progressEvent.Skip)
				{
					return null;
				}

				if (options.BuildDirectoryTreeBeforeTransfer)
				{
					sourceFileSystem.LastTransferStatistics._totalSize = transferInfo.TotalSize;
					sourceFileSystem.LastTransferStatistics._totalFiles = transferInfo.TotalFiles;
					destinationFileSystem.LastTransferStatistics._totalSize = transferInfo.TotalSize;
					destinationFileSystem.LastTransferStatistics._totalFiles = transferInfo.TotalFiles;
				}
				else
				{
					sourceFileSystem.LastTransferStatistics._totalSize = 0;
					sourceFileSystem.LastTransferStatistics._totalFiles = 0;
					destinationFileSystem.LastTransferStatistics._totalSize = 0;
					destinationFileSystem.LastTransferStatistics._totalFiles = 0;					
				}

				// Change local directory if needs
				if (sourceFileSystem.ChangeDirectoryBeforeListing)
				{
					sourceFileSystem.SetCurrentDirectory(sourceDirectoryPath);
				}
				if (destinationFileSystem != sourceFileSystem && destinationDirectoryPath.Length > 0 && !destinationFileSystem.DirectoryExists(destinationDirectoryPath))
				{
					destinationFileSystem.CreateDirectory(destinationDirectoryPath);
				}

				// Just for path concat later.
				if (sourceDirectoryPath.Length > 0)
				{
					char c = sourceDirectoryPath[sourceDirectoryPath.Length - 1];
					if (c != '/' && c != '\\')
					{
						sourceDirectoryPath += sourceFileSystem.DirectorySeparators[0];
					}
				}

				if (destinationDirectoryPath.Length > 0)
				{
					char c = destinationDirectoryPath[destinationDirectoryPath.Length - 1];
					if (c != '/' && c != '\\')
					{
						destinationDirectoryPath += destinationFileSystem.DirectorySeparators[0];
					}
				}

				// Save current directory and its children to global file transfer list.
				transferInfo.SourceRootPath = sourceDirectoryPath;
				transferInfo.DestinationRootPath = destinationDirectoryPath;

				transferInfo.SourceOrgDir = disconnectSourceWhenFinish ? null : orgSrcDir;
				transferInfo.DestinationOrgDir = disconnectDestinationWhenFinish ? null : orgDestDir;

				transferInfo.StartTime = Environment.TickCount;
				if (threads == 0)
				{
					// Just single threaded transfer
					TransferThreadInfo threadInfo = new TransferThreadInfo();
					threadInfo.ThreadId = -1;
					threadInfo.Info = transferInfo;

					threadInfo.Source = sourceFileSystem;
					threadInfo.Destination = destinationFileSystem;
					threadInfo.SourceOrg = sourceFileSystem;
					threadInfo.DestOrg = destinationFileSystem;

					for (int i = 0; i < transferInfo.FileList.Count; i++)
					{
						if (destinationFileSystem.IsLoopCancelling() || sourceFileSystem.IsLoopCancelling())
						{
							throw new FileOperationException("The operation was cancelled.", FileOperationExceptionStatus.OperationCancelled);
						}
						
						threadInfo.TransferFile(transferInfo.FileList[i]);
					}
					return null;
				}
				else
				{
					sourceFileSystem._threadsState = MultiThreadsState.Ready;
					SourceDestinationFileSystemsPair[] infosArray = new SourceDestinationFileSystemsPair[threads];

					// More threads, resource are only shared after all threads exit and the ThreadsCompleted event is raised.
					for (int i = 0; i < threads; i++)
					{
						TransferThreadInfo threadInfo = new TransferThreadInfo();
						threadInfo.ThreadId = i;
						threadInfo.Info = transferInfo;

						if (i == 0)
						{
							threadInfo.Source = sourceFileSystem;
							threadInfo.Destination = destinationFileSystem;

							// Main thread reconnecting file systems, disconnect them when done.
							threadInfo.DisconnectSourceWhenFinish = disconnectSourceWhenFinish;
							threadInfo.DisconnectDestinationWhenFinish = disconnectDestinationWhenFinish;
						}
						else
						{
							FileSystem srcClone = (FileSystem)sourceFileSystem.Clone();
							srcClone.ThreadId = i;
							FileSystem dstClone = (FileSystem)destinationFileSystem.Clone();
							dstClone.ThreadId = i;
							threadInfo.Source = srcClone;
							threadInfo.Destination = dstClone;

							// Other threads are connected automatically, I will disconnect them when done.
							threadInfo.DisconnectSourceWhenFinish = true;
							threadInfo.DisconnectDestinationWhenFinish = true;
						}
						threadInfo.SourceOrg = sourceFileSystem;
						threadInfo.DestOrg = destinationFileSystem;
						Thread transferThread = new Thread(threadInfo.Start);
						infosArray[i] = new SourceDestinationFileSystemsPair(threadInfo.Source, threadInfo.Destination);
						transferThread.Start();

						// The threads restore the file systems when done.
						loopCreated = true;
					}

					if (waitForThreads)
					{
						// Waits for threads finish.
						transferInfo.ResetEvent.WaitOne();
					}
					
					return infosArray;
				}
			}
			finally
			{
				// If an exception occurs before loop was created
				if (!loopCreated)
				{
					// Restore to original local directory of source file system
					if (!disconnectSourceWhenFinish)
					{
						if (sourceFileSystem.ChangeDirectoryBeforeFileOperation || sourceFileSystem.ChangeDirectoryBeforeListing)
						{
							try
							{
								sourceFileSystem.SetCurrentDirectory(orgSrcDir);
							}
							catch {
								// I can safely ignore this exception I hope.
							}
						}
					}

					// Disconnect a previously connected source file system.
					var sourceSystem = sourceFileSystem as IRemoteFileSystem;
					if (disconnectSourceWhenFinish && sourceSystem.IsConnected)
					{
						sourceSystem.Disconnect();
					}
					sourceFileSystem.EndLoop();

					if (destinationFileSystem != sourceFileSystem)
					{
						// Restore to original local directory of destination file system
						if (!disconnectDestinationWhenFinish)
						{
							if (destinationFileSystem.ChangeDirectoryBeforeFileOperation || destinationFileSystem.ChangeDirectoryBeforeListing)
							{
								try
								{
									destinationFileSystem.SetCurrentDirectory(orgDestDir);
								}
								catch {
									// I can safely ignore this exception I hope.
								}
							}
						}
						
						// Disconnect a previously connected destination file system.
						var destinationSystem = destinationFileSystem as IRemoteFileSystem;
						if (disconnectDestinationWhenFinish && destinationSystem.IsConnected)
						{
							destinationSystem.Disconnect();
						}
						destinationFileSystem.EndLoop();
					}

					// Update global transfer info.
					int duration = Environment.TickCount - transferInfo.StartTime;
					sourceFileSystem.LastTransferStatistics._transferTime = destinationFileSystem.LastTransferStatistics._transferTime = duration;
					sourceFileSystem.LastTransferStatistics._lastTransferBytesPerSecond = destinationFileSystem.LastTransferStatistics._lastTransferBytesPerSecond = duration > 0 ? (int)((sourceFileSystem.LastTransferStatistics._totalBytesTransferred * 1000) / duration) : 0;
				}
			}
		}

		/// <summary>
		/// Occurs when all threads used to upload or download files have been completed.
		/// </summary>
		[Description("Occurs after all threads used to upload or download files have been completed.")]
		public event ThreadsCompletedEventHandler ThreadsCompleted;

		/// <summary>
		/// Raises the <see cref="ThreadsCompleted"/> event.
		/// </summary>
		/// <param name="e">A <see cref="ThreadsCompletedEventArgs"/> that contains further information on the event.</param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnThreadsCompleted(ThreadsCompletedEventArgs e)
		{
			if (ThreadsCompleted != null)
			{
				ThreadsCompleted(this, e);
			}
		}

		/// <summary>
		/// Occurs when thread used to upload or download files has been completed.
		/// </summary>
		[Description("Occurs after the thread using this class instance has been completed.")]
		public event ThreadCompletedEventHandler ThreadCompleted;

		/// <summary>
		/// Raises the <see cref="ThreadCompleted"/> event.
		/// </summary>
		/// <param name="e">A <see cref="ThreadCompletedEventArgs"/> that contains further information on the event.</param>
		/// <remarks>
		/// <para>
		/// You can implement this method in classes that inherits from this class to customize the event handling.
		/// </para>
		/// <para>
		/// <note type="caution">
		/// Always call the <b>Base Class</b>'s OnXXX method at the beginning of your overridden method
		/// to ensure all the delegates are invoked.
		/// </note>
		/// </para>
		/// </remarks>
		protected virtual void OnThreadCompleted(ThreadCompletedEventArgs e)
		{
			if (ThreadCompleted != null)
			{
				ThreadCompleted(this, e);
			}
		}
		#endregion
	}
}
