using System;
using System.IO;
using System.Linq;
using System.Resources;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;

using Quatezo.IO;


namespace Quatezo.Net
{
	/// <summary>
	/// Sftp provides secure file system access over an SSH channel.
	/// </summary>
	[ToolboxItem(true), Description("Sftp provides secure file system access over an SSH channel.")]
	[SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "Sftp")]
	public partial class Sftp : FileSystem, IRemoteFileSystem, IDisposable
	{

		#region Constants

		/// <summary>
		/// Class-wide default for the number of download blocks.
		/// </summary>
		private const int DefaultDownloadBlocks = 4;
		/// <summary>
		/// 28 * 1024 = 28672 bytes.
		/// </summary>
		private const int DefaultDownloadBuffer = 28 * 1024;
		private const string Source = "Sftp";
		/// <summary>
		/// The default port for the SSH File Transfer Protocol (22).
		/// </summary>
		public const int DefaultPort = 22;

		#endregion

		#region Private Members

		/// <summary>
		/// Off by default, so directory paths are not checked on creation unless this is switched
		/// on.
		/// </summary>
		private bool _checkDirectoryPathOnCreation = false;
		private bool _connected;
		private bool _connecting;
		private object _stateObject;
		private string _currentPath;
		private string _serverName;
		private int _port;
		private string _userName;
		/// <summary>
		/// The field stays null until a secure channel is assigned to it.
		/// </summary>
		private SecureChannel _channel = null;
		private bool _enableCompression;
		private INetworkSocketFactory _factory;
		private object[] _connParams;
		private object[] _authParams;
		private MainCommunicator _ftp;

		/// <summary>
		/// This counter is static, so every Sftp instance in the process shares one sequence.
		/// </summary>
		private static int _nextId;
		private SftpServers _serverBrand;
		private RemoteServerOs _serverType;

		private SshCom _session;
		private INetworkSocket _socket;
		private RemoteFileSystemState _state;
		private SftpTransferMode _transferMode;

		#endregion

		#region Public Downloading Methods

		/// <summary>
		/// Downloads multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="remoteFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="destinationFileSystem">The destination file system.</param>
		/// <param name="destinationDirectoryPath">A fully-qualified path to a destination directory.</param>
		/// <param name="options">The transfer options.</param>
		public void DownloadFiles(string remoteDirectoryPath, IFileInfo[] remoteFilesToTransfer, FileSystem destinationFileSystem, string destinationDirectoryPath, TransferOptions options)
		{
			// Passing threads 0 and waitForThreads false is how every overload without a thread
			// count asks for a plain transfer. The returned pair array is discarded, so these
			// overloads return void.
			TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, destinationFileSystem, destinationDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Downloads multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="remoteFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="destinationFileSystem">The destination file system.</param>
		/// <param name="destinationDirectoryPath">A fully-qualified path to a destination directory.</param>
		/// <param name="options">The transfer options.</param>
		public void DownloadFiles(string remoteDirectoryPath, string[] remoteFilesToTransfer, FileSystem destinationFileSystem, string destinationDirectoryPath, TransferOptions options)
		{
			TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, destinationFileSystem, destinationDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Downloads multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="remoteFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="destinationFileSystem">The destination file system.</param>
		/// <param name="destinationDirectoryPath">A fully-qualified path to a destination directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of concurrent operations to perform.</param>
		/// <param name="waitForThreads">True to wait for threads to be completed, false otherwise.</param>
		public SourceDestinationFileSystemsPair[] DownloadFiles(string remoteDirectoryPath, IFileInfo[] remoteFilesToTransfer, FileSystem destinationFileSystem, string destinationDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			// The thread count and wait flag pass through unchanged. The returned pairs are handed
			// back to the caller, who needs them when the threads are not waited on.
			return TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, destinationFileSystem, destinationDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Downloads multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="remoteFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="destinationFileSystem">The destination file system.</param>
		/// <param name="destinationDirectoryPath">A fully-qualified path to a destination directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of concurrent operations to perform.</param>
		/// <param name="waitForThreads">True to wait for threads to be completed, false otherwise.</param>
		public SourceDestinationFileSystemsPair[] DownloadFiles(string remoteDirectoryPath, string[] remoteFilesToTransfer, FileSystem destinationFileSystem, string destinationDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			return TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, destinationFileSystem, destinationDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Downloads multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="remoteFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="options">The transfer options.</param>
		public void DownloadFiles(string remoteDirectoryPath, IFileInfo[] remoteFilesToTransfer, string localDirectoryPath, TransferOptions options)
		{
			TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, DiskFileSystem.Default, localDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Downloads multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="remoteFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="options">The transfer options.</param>
		public void DownloadFiles(string remoteDirectoryPath, string[] remoteFilesToTransfer, string localDirectoryPath, TransferOptions options)
		{
			TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, DiskFileSystem.Default, localDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Downloads files in the given remote directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for all threads to complete; false otherwise.</param>
		public SourceDestinationFileSystemsPair[] DownloadFiles(string remoteDirectoryPath, string localDirectoryPath, int threads, bool waitForThreads)
		{
			// A null SearchCondition puts no filter on the file names, and existing destination
			// files are replaced.
			TransferOptions options = new TransferOptions((SearchCondition)null, FileExistsResolveAction.Replace, false);
			// A null file list, as opposed to an empty one, means every entry found in
			// remoteDirectoryPath.
			return TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, DiskFileSystem.Default, localDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Downloads multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="remoteFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for all threads to complete; false otherwise.</param>
		public SourceDestinationFileSystemsPair[] DownloadFiles(string remoteDirectoryPath, IFileInfo[] remoteFilesToTransfer, string localDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			return TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, DiskFileSystem.Default, localDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Downloads multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="remoteFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for all threads to complete; false otherwise.</param>
		public SourceDestinationFileSystemsPair[] DownloadFiles(string remoteDirectoryPath, string[] remoteFilesToTransfer, string localDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			return TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, DiskFileSystem.Default, localDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Downloads files from a remote directory using the provided transfer options.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="options">The transfer options.</param>
		public void DownloadFiles(string remoteDirectoryPath, string localDirectoryPath, TransferOptions options)
		{
			// The null list takes the whole directory, filtered only by whatever the caller set in
			// options.
			TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, DiskFileSystem.Default, localDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Downloads files in the given remote directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="searchPattern">A search pattern to check remote files for.</param>
		public void DownloadFiles(string remoteDirectoryPath, string localDirectoryPath, string searchPattern)
		{
			// The pattern filters names inside remoteDirectoryPath, and matching files already at
			// the destination are replaced without asking.
			TransferOptions options = new TransferOptions(searchPattern, FileExistsResolveAction.Replace, false);
			TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, DiskFileSystem.Default, localDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Downloads files in the given remote directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="recursive">Determines whether to recurse through directories.</param>
		/// <param name="fileExistsResolveAction">Indicates what action to take if a file exists.</param>
		/// <param name="symlinksResolveAction">Indicates what action to take if a symlink is encountered.</param>
		public void DownloadFiles(string remoteDirectoryPath, string localDirectoryPath, bool recursive, FileExistsResolveAction fileExistsResolveAction, SymlinksResolveAction symlinksResolveAction)
		{
			// Only the recursion, exists and symlink choices come from the caller here. The other
			// constructor arguments are fixed, and no search condition is set.
			TransferOptions options = new TransferOptions(true, recursive, true, null, fileExistsResolveAction, symlinksResolveAction, false);
			TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, DiskFileSystem.Default, localDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Downloads files in the given remote directory.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		public void DownloadFiles(string remoteDirectoryPath, string localDirectoryPath)
		{
			// This uses the same defaults as the threaded overload above: no filter and Replace on
			// conflict.
			TransferOptions options = new TransferOptions((SearchCondition)null, FileExistsResolveAction.Replace, false);
			TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, DiskFileSystem.Default, localDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Downloads files from a remote directory using the provided transfer options.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for all threads to complete; false otherwise.</param>
		public SourceDestinationFileSystemsPair[] DownloadFiles(string remoteDirectoryPath, string localDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			return TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, DiskFileSystem.Default, localDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Downloads an entire directory from a remote file system to a local file system.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		public void DownloadDirectory(string remoteDirectoryPath, string localDirectoryPath)
		{
			DownloadDirectory(remoteDirectoryPath, DiskFileSystem.Default, localDirectoryPath, true);
		}

		/// <summary>
		/// Downloads an entire directory from a remote file system to a local file system.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="recursive">Determines whether to locate all subdirectories beneath the provided directory.</param>
		public void DownloadDirectory(string remoteDirectoryPath, string localDirectoryPath, bool recursive)
		{
			DownloadDirectory(remoteDirectoryPath, DiskFileSystem.Default, localDirectoryPath, recursive);
		}

		/// <summary>
		/// Downloads an entire directory from a remote file system to a local file system.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="options">The transfer options.</param>
		public void DownloadDirectory(string remoteDirectoryPath, string localDirectoryPath, TransferOptions options)
		{
			DownloadDirectory(remoteDirectoryPath, DiskFileSystem.Default, localDirectoryPath, options);
		}

		/// <summary>
		/// Downloads an entire directory from a remote file system to a local file system.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="destinationFileSystem">The destination file system.</param>
		/// <param name="destinationDirectoryPath">A fully-qualified path to a destination directory.</param>
		public void DownloadDirectory(string remoteDirectoryPath, FileSystem destinationFileSystem, string destinationDirectoryPath)
		{
			DownloadDirectory(remoteDirectoryPath, destinationFileSystem, destinationDirectoryPath, true);
		}

		/// <summary>
		/// Downloads an entire directory from a remote file system to a local file system.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="destinationFileSystem">The destination file system.</param>
		/// <param name="destinationDirectoryPath">A fully-qualified path to a destination directory.</param>
		/// <param name="recursive">Determines whether to locate all subdirectories beneath the provided directory.</param>
		public void DownloadDirectory(string remoteDirectoryPath, FileSystem destinationFileSystem, string destinationDirectoryPath, bool recursive)
		{
			// The directory overloads default to replacing existing files and following symlinks.
			// Following links on the source side can pull in content from outside the named
			// directory.
			TransferOptions options = new TransferOptions(true, recursive, true, null, FileExistsResolveAction.Replace, SymlinksResolveAction.Follow, false);
			DownloadDirectory(remoteDirectoryPath, destinationFileSystem, destinationDirectoryPath, options);
		}

		/// <summary>
		/// Downloads an entire directory from a remote file system to a local file system.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="destinationFileSystem">The destination file system.</param>
		/// <param name="destinationDirectoryPath">A fully-qualified path to a destination directory.</param>
		/// <param name="options">The transfer options.</param>
		public void DownloadDirectory(string remoteDirectoryPath, FileSystem destinationFileSystem, string destinationDirectoryPath, TransferOptions options)
		{
			// This forwards to the threaded form with 0 threads and no waiting, keeping a single
			// code path for the split-and-transfer logic.
			DownloadDirectory(remoteDirectoryPath, destinationFileSystem, destinationDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Downloads an entire directory from a remote file system to a local file system.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="recursive">Determines whether to locate all subdirectories beneath the provided directory.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for all threads to complete; false otherwise.</param>
		public SourceDestinationFileSystemsPair[] DownloadDirectory(string remoteDirectoryPath, string localDirectoryPath, bool recursive, int threads, bool waitForThreads)
		{
			return DownloadDirectory(remoteDirectoryPath, DiskFileSystem.Default, localDirectoryPath, recursive, threads, waitForThreads);
		}

		/// <summary>
		/// Downloads an entire directory from a remote file system to a local file system.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for all threads to complete; false otherwise.</param>
		public SourceDestinationFileSystemsPair[] DownloadDirectory(string remoteDirectoryPath, string localDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			return DownloadDirectory(remoteDirectoryPath, DiskFileSystem.Default, localDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Downloads an entire directory from a remote file system to a local file system.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="destinationFileSystem">The destination file system.</param>
		/// <param name="destinationDirectoryPath">A fully-qualified path to a destination directory.</param>
		/// <param name="recursive">Determines whether to locate all subdirectories beneath the provided directory.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for all threads to complete; false otherwise.</param>
		public SourceDestinationFileSystemsPair[] DownloadDirectory(string remoteDirectoryPath, FileSystem destinationFileSystem, string destinationDirectoryPath, bool recursive, int threads, bool waitForThreads)
		{
			// These defaults match the non-threaded recursive overload, so both paths behave alike
			// apart from threading.
			TransferOptions options = new TransferOptions(true, recursive, true, null, FileExistsResolveAction.Replace, SymlinksResolveAction.Follow, false);
			return DownloadDirectory(remoteDirectoryPath, destinationFileSystem, destinationDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Downloads an entire directory from a remote file system to a local file system.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="destinationFileSystem">The destination file system.</param>
		/// <param name="destinationDirectoryPath">A fully-qualified path to a destination directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for all threads to complete; false otherwise.</param>
		public SourceDestinationFileSystemsPair[] DownloadDirectory(string remoteDirectoryPath, FileSystem destinationFileSystem, string destinationDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			string parentDirectory;
			string directoryName;

			// Splitting the path makes the named directory itself the single item transferred from
			// its parent, so the destination receives the directory and not only its contents. For
			// example, "/data/logs" becomes parent "/data" and the one-item list { "logs" }, which
			// arrives as "logs" under destinationDirectoryPath.
			FileSystemPath.SplitPath(remoteDirectoryPath, out parentDirectory, out directoryName);
			// The recursive flag, symlink rule and search condition in options then apply to that
			// one entry and everything beneath it.
			return TransferFiles(this, parentDirectory, new string[] { directoryName }, destinationFileSystem, destinationDirectoryPath, options, threads, waitForThreads);
		}
		
		#endregion

		#region Public Uploading Methods

		/// <summary>
		/// Uploads multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="sourceFileSystem">The source file system.</param>
		/// <param name="sourceDirectoryPath">A fully-qualified path to a source directory.</param>
		/// <param name="sourceFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="options">The transfer options.</param>
		public void UploadFiles(FileSystem sourceFileSystem, string sourceDirectoryPath, IFileInfo[] sourceFilesToTransfer, string remoteDirectoryPath, TransferOptions options)
		{
			// For uploads, this Sftp instance is the destination and sourceFileSystem supplies the
			// files.
			TransferFiles(sourceFileSystem, sourceDirectoryPath, sourceFilesToTransfer, this, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Uploads multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="sourceFileSystem">The source file system.</param>
		/// <param name="sourceDirectoryPath">A fully-qualified path to a source directory.</param>
		/// <param name="sourceFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="options">The transfer options.</param>
		public void UploadFiles(FileSystem sourceFileSystem, string sourceDirectoryPath, string[] sourceFilesToTransfer, string remoteDirectoryPath, TransferOptions options)
		{
			TransferFiles(sourceFileSystem, sourceDirectoryPath, sourceFilesToTransfer, this, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Uploads the specified directory or files to the remote server.
		/// </summary>
		/// <param name="sourceFileSystem">The source file system.</param>
		/// <param name="sourceDirectoryPath">A fully-qualified path to a source directory.</param>
		/// <param name="sourceFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of concurrent operations to perform.</param>
		/// <param name="waitForThreads">True to wait for threads to be completed, false otherwise.</param>
		public SourceDestinationFileSystemsPair[] UploadFiles(FileSystem sourceFileSystem, string sourceDirectoryPath, IFileInfo[] sourceFilesToTransfer, string remoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			return TransferFiles(sourceFileSystem, sourceDirectoryPath, sourceFilesToTransfer, this, remoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Uploads the specified directory or files to the remote server.
		/// </summary>
		/// <param name="sourceFileSystem">The source file system.</param>
		/// <param name="sourceDirectoryPath">A fully-qualified path to a source directory.</param>
		/// <param name="sourceFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of concurrent operations to perform.</param>
		/// <param name="waitForThreads">True to wait for threads to be completed, false otherwise.</param>
		public SourceDestinationFileSystemsPair[] UploadFiles(FileSystem sourceFileSystem, string sourceDirectoryPath, string[] sourceFilesToTransfer, string remoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			return TransferFiles(sourceFileSystem, sourceDirectoryPath, sourceFilesToTransfer, this, remoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Uploads multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="localFilesToTransfer">An IFileInfo collection of files to transfer.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="options">The transfer options.</param>
		public void UploadFiles(string localDirectoryPath, IFileInfo[] localFilesToTransfer, string remoteDirectoryPath, TransferOptions options)
		{
			// DiskFileSystem.Default stands for the local disk in every local-path overload.
			TransferFiles(DiskFileSystem.Default, localDirectoryPath, localFilesToTransfer, this, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Uploads multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="localFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="options">The transfer options.</param>
		public void UploadFiles(string localDirectoryPath, string[] localFilesToTransfer, string remoteDirectoryPath, TransferOptions options)
		{
			TransferFiles(DiskFileSystem.Default, localDirectoryPath, localFilesToTransfer, this, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Uploads the specified directory or files to the remote server.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="localFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of concurrent operations to perform.</param>
		/// <param name="waitForThreads">True to wait for threads to be completed, false otherwise.</param>
		public SourceDestinationFileSystemsPair[] UploadFiles(string localDirectoryPath, IFileInfo[] localFilesToTransfer, string remoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			return TransferFiles(DiskFileSystem.Default, localDirectoryPath, localFilesToTransfer, this, remoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Uploads the specified directory or files to the remote server.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="localFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of concurrent operations to perform.</param>
		/// <param name="waitForThreads">True to wait for threads to be completed, false otherwise.</param>
		public SourceDestinationFileSystemsPair[] UploadFiles(string localDirectoryPath, string[] localFilesToTransfer, string remoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			return TransferFiles(DiskFileSystem.Default, localDirectoryPath, localFilesToTransfer, this, remoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Uploads files in the given directory.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="options">The transfer options.</param>
		public void UploadFiles(string localDirectoryPath, string remoteDirectoryPath, TransferOptions options)
		{
			// The null list uploads every entry in localDirectoryPath that options admits.
			TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Uploads the specified directory or files to the remote server.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for threads to be completed, false otherwise.</param>
		public SourceDestinationFileSystemsPair[] UploadFiles(string localDirectoryPath, string remoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			return TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Uploads files in the given directory.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="searchPattern">A search pattern to check remote files for.</param>
		public void UploadFiles(string localDirectoryPath, string remoteDirectoryPath, string searchPattern)
		{
			// The pattern is applied to names in the local source directory, since that side is
			// listed here.
			TransferOptions options = new TransferOptions(searchPattern, FileExistsResolveAction.Replace, false);
			TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Uploads files in the given directory.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="recursive">Determines whether to recurse through directories.</param>
		/// <param name="fileExistsResolveAction">Indicates what action to take if a file exists.</param>
		/// <param name="symlinksResolveAction">Indicates what action to take if a symlink is encountered.</param>
		public void UploadFiles(string localDirectoryPath, string remoteDirectoryPath, bool recursive, FileExistsResolveAction fileExistsResolveAction, SymlinksResolveAction symlinksResolveAction)
		{
			TransferOptions options = new TransferOptions(true, recursive, true, null, fileExistsResolveAction, symlinksResolveAction, false);
			TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Uploads files in the given directory.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		public void UploadFiles(string localDirectoryPath, string remoteDirectoryPath)
		{
			TransferOptions options = new TransferOptions((SearchCondition)null, FileExistsResolveAction.Replace, false);
			TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Uploads the specified directory or files to the remote server.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for threads to be completed, false otherwise.</param>
		public SourceDestinationFileSystemsPair[] UploadFiles(string localDirectoryPath, string remoteDirectoryPath, int threads, bool waitForThreads)
		{
			TransferOptions options = new TransferOptions((SearchCondition)null, FileExistsResolveAction.Replace, false);
			return TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Uploads files from a local directory to a remote directory.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		public void UploadDirectory(string localDirectoryPath)
		{
			// With no remote path given, the target is whatever GetCurrentDirectory returns at the
			// time of the call. The result therefore depends on any earlier directory change on
			// this connection.
			UploadDirectory(DiskFileSystem.Default, localDirectoryPath, this.GetCurrentDirectory(), true);
		}

		/// <summary>
		/// Uploads files from a local directory to a remote directory.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="recursive">Determines whether to locate all subdirectories beneath the provided directory.</param>
		public void UploadDirectory(string localDirectoryPath, bool recursive)
		{
			UploadDirectory(DiskFileSystem.Default, localDirectoryPath, this.GetCurrentDirectory(), recursive);
		}

		/// <summary>
		/// Uploads files from a local directory to a remote directory.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		public void UploadDirectory(string localDirectoryPath, string remoteDirectoryPath)
		{
			UploadDirectory(DiskFileSystem.Default, localDirectoryPath, remoteDirectoryPath, true);
		}

		/// <summary>
		/// Uploads files from a local directory to a remote directory.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="recursive">Determines whether to locate all subdirectories beneath the provided directory.</param>
		public void UploadDirectory(string localDirectoryPath, string remoteDirectoryPath, bool recursive)
		{
			UploadDirectory(DiskFileSystem.Default, localDirectoryPath, remoteDirectoryPath, recursive);
		}

		/// <summary>
		/// Uploads files from a local directory to a remote directory.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="options">The transfer options.</param>
		public void UploadDirectory(string localDirectoryPath, string remoteDirectoryPath, TransferOptions options)
		{
			UploadDirectory(DiskFileSystem.Default, localDirectoryPath, remoteDirectoryPath, options);
		}

		/// <summary>
		/// Uploads files from a local area to a remote directory.
		/// </summary>
		/// <param name="sourceFileSystem">The source file system.</param>
		/// <param name="sourceDirectoryPath">A fully-qualified path to a source directory.</param>
		public void UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath)
		{
			// This overload also uploads into the current remote directory, as read when the call
			// is made.
			UploadDirectory(sourceFileSystem, sourceDirectoryPath, this.GetCurrentDirectory(), true);
		}

		/// <summary>
		/// Uploads files from a local area to a remote directory.
		/// </summary>
		/// <param name="sourceFileSystem">The source file system.</param>
		/// <param name="sourceDirectoryPath">A fully-qualified path to a source directory.</param>
		/// <param name="recursive">Determines whether to locate all subdirectories beneath the provided directory.</param>
		public void UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath, bool recursive)
		{
			UploadDirectory(sourceFileSystem, sourceDirectoryPath, this.GetCurrentDirectory(), recursive);
		}

		/// <summary>
		/// Uploads files from a local area to a remote directory.
		/// </summary>
		/// <param name="sourceFileSystem">The source file system.</param>
		/// <param name="sourceDirectoryPath">A fully-qualified path to a source directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		public void UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath, string remoteDirectoryPath)
		{
			UploadDirectory(sourceFileSystem, sourceDirectoryPath, remoteDirectoryPath, true);
		}

		/// <summary>
		/// Uploads files from a local area to a remote directory.
		/// </summary>
		/// <param name="sourceFileSystem">The source file system.</param>
		/// <param name="sourceDirectoryPath">A fully-qualified path to a source directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="recursive">Determines whether to locate all subdirectories beneath the provided directory.</param>
		public void UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath, string remoteDirectoryPath, bool recursive)
		{
			// This uses the same Replace and Follow defaults as the download directory overloads.
			TransferOptions options = new TransferOptions(true, recursive, true, null, FileExistsResolveAction.Replace, SymlinksResolveAction.Follow, false);
			UploadDirectory(sourceFileSystem, sourceDirectoryPath, remoteDirectoryPath, options);
		}

		/// <summary>
		/// Uploads files from a local area to a remote directory.
		/// </summary>
		/// <param name="sourceFileSystem">The source file system.</param>
		/// <param name="sourceDirectoryPath">A fully-qualified path to a source directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="options">The transfer options.</param>
		public void UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath, string remoteDirectoryPath, TransferOptions options)
		{
			UploadDirectory(sourceFileSystem, sourceDirectoryPath, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Uploads files from a local directory to a remote directory.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="recursive">Determines whether to locate all subdirectories beneath the provided directory.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for all threads to complete; false otherwise.</param>
		public SourceDestinationFileSystemsPair[] UploadDirectory(string localDirectoryPath, bool recursive, int threads, bool waitForThreads)
		{
			// The current remote directory is read once, before any threads start, so every file
			// goes under the same target.
			return UploadDirectory(DiskFileSystem.Default, localDirectoryPath, this.GetCurrentDirectory(), recursive, threads, waitForThreads);
		}

		/// <summary>
		/// Uploads files from a local directory to a remote directory.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="recursive">Determines whether to locate all subdirectories beneath the provided directory.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for all threads to complete; false otherwise.</param>
		public SourceDestinationFileSystemsPair[] UploadDirectory(string localDirectoryPath, string remoteDirectoryPath, bool recursive, int threads, bool waitForThreads)
		{
			return UploadDirectory(DiskFileSystem.Default, localDirectoryPath, remoteDirectoryPath, recursive, threads, waitForThreads);
		}

		/// <summary>
		/// Uploads files from a local directory to a remote directory.
		/// </summary>
		/// <param name="localDirectoryPath">A fully-qualified path to a local directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for all threads to complete; false otherwise.</param>
		public SourceDestinationFileSystemsPair[] UploadDirectory(string localDirectoryPath, string remoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			return UploadDirectory(DiskFileSystem.Default, localDirectoryPath, remoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Uploads files from a local area to a remote directory.
		/// </summary>
		/// <param name="sourceFileSystem">The source file system.</param>
		/// <param name="sourceDirectoryPath">A fully-qualified path to a source directory.</param>
		/// <param name="recursive">Determines whether to locate all subdirectories beneath the provided directory.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for all threads to complete; false otherwise.</param>
		public SourceDestinationFileSystemsPair[] UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath, bool recursive, int threads, bool waitForThreads)
		{
			return UploadDirectory(sourceFileSystem, sourceDirectoryPath, this.GetCurrentDirectory(), recursive, threads, waitForThreads);
		}

		/// <summary>
		/// Uploads files from a local area to a remote directory.
		/// </summary>
		/// <param name="sourceFileSystem">The source file system.</param>
		/// <param name="sourceDirectoryPath">A fully-qualified path to a source directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="recursive">Determines whether to locate all subdirectories beneath the provided directory.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for all threads to complete; false otherwise.</param>
		public SourceDestinationFileSystemsPair[] UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath, string remoteDirectoryPath, bool recursive, int threads, bool waitForThreads)
		{
			// These are the recursive defaults for the threaded form, matching the non-threaded
			// overload.
			TransferOptions options = new TransferOptions(true, recursive, true, null, FileExistsResolveAction.Replace, SymlinksResolveAction.Follow, false);
			return UploadDirectory(sourceFileSystem, sourceDirectoryPath, remoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Uploads files from a local area to a remote directory.
		/// </summary>
		/// <param name="sourceFileSystem">The source file system.</param>
		/// <param name="sourceDirectoryPath">A fully-qualified path to a source directory.</param>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of threads to use in transfers.</param>
		/// <param name="waitForThreads">True to wait for all threads to complete; false otherwise.</param>
		public SourceDestinationFileSystemsPair[] UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath, string remoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			string parentDirectory;
			string directoryName;
			// The source path is split the same way as in DownloadDirectory, so the uploaded
			// directory keeps its own name under remoteDirectoryPath. For example, "C:\work\site"
			// becomes parent "C:\work" and name "site".
			FileSystemPath.SplitPath(sourceDirectoryPath, out parentDirectory, out directoryName);
			// When the path has no last segment to split off, such as a root, the list is null
			// instead of a one-item list holding an empty name. A null list is the same value the
			// whole-directory overloads pass, so everything in parentDirectory is transferred.
			return TransferFiles(sourceFileSystem, parentDirectory, string.IsNullOrEmpty(directoryName) ? null : new string[] { directoryName }, this, remoteDirectoryPath, options, threads, waitForThreads);
		}
		#endregion

		#region Public Moving Methods

		/// <summary>
		/// Transfers multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="destinationRemoteDirectoryPath">A fully-qualified path to a destination remote directory.</param>
		/// <param name="threads">The number of concurrent operations to perform.</param>
		/// <param name="waitForThreads">True to wait for threads to be completed, false otherwise.</param>
		public SourceDestinationFileSystemsPair[] MoveFiles(string remoteDirectoryPath, string destinationRemoteDirectoryPath, int threads, bool waitForThreads)
		{
			TransferOptions options = new TransferOptions((SearchCondition)null, FileExistsResolveAction.Replace, false);
			// This instance is created locally, so setting MoveFiles here affects nothing the
			// caller holds.
			options.MoveFiles = true;
			// The same Sftp instance is passed as both source and destination, so files are moved
			// from one remote directory to another on the same server.
			return TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, this, destinationRemoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Transfers multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="destinationRemoteDirectoryPath">A fully-qualified path to a destination remote directory.</param>
		/// <param name="options">The transfer options.</param>
		public void MoveFiles(string remoteDirectoryPath, string destinationRemoteDirectoryPath, TransferOptions options)
		{
			// This sets MoveFiles on the caller's own options object, and it stays true after the
			// call returns. Reusing the same instance for a later download or upload would also
			// move files. A null options throws here, before any transfer starts.
			options.MoveFiles = true;
			TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, this, destinationRemoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Transfers files in the given remote directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="destinationRemoteDirectoryPath">A fully-qualified path to a destination remote directory.</param>
		/// <param name="searchPattern">A search pattern to check remote files for.</param>
		public void MoveFiles(string remoteDirectoryPath, string destinationRemoteDirectoryPath, string searchPattern)
		{
			TransferOptions options = new TransferOptions(searchPattern, FileExistsResolveAction.Replace, false);
			options.MoveFiles = true;
			TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, this, destinationRemoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Transfers files in the given remote directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="destinationRemoteDirectoryPath">A fully-qualified path to a destination remote directory.</param>
		/// <param name="recursive">Determines whether to recurse through directories.</param>
		/// <param name="fileExistsResolveAction">Indicates what action to take if a file exists.</param>
		/// <param name="symlinksResolveAction">Indicates what action to take if a symlink is encountered.</param>
		public void MoveFiles(string remoteDirectoryPath, string destinationRemoteDirectoryPath, bool recursive, FileExistsResolveAction fileExistsResolveAction, SymlinksResolveAction symlinksResolveAction)
		{
			// The move keeps the caller's choices for recursion, conflicts and symlinks, and
			// MoveFiles is forced on after construction.
			TransferOptions options = new TransferOptions(true, recursive, true, null, fileExistsResolveAction, symlinksResolveAction, false);
			options.MoveFiles = true;
			TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, this, destinationRemoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Transfers files in the given remote directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="destinationRemoteDirectoryPath">A fully-qualified path to a destination remote directory.</param>
		public void MoveFiles(string remoteDirectoryPath, string destinationRemoteDirectoryPath)
		{
			// No filter is set, so every file in remoteDirectoryPath is moved and same-named
			// destination files are replaced.
			TransferOptions options = new TransferOptions((SearchCondition)null, FileExistsResolveAction.Replace, false);
			options.MoveFiles = true;
			TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, this, destinationRemoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Moves files from one remote directory to another.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="destinationRemoteDirectoryPath">A fully-qualified path to a destination remote directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of concurrent operations to perform.</param>
		/// <param name="waitForThreads">True to wait for threads to be completed, false otherwise.</param>
		public SourceDestinationFileSystemsPair[] MoveFiles(string remoteDirectoryPath, string destinationRemoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			// The caller's options instance is changed here, as in the other move overloads. Pass
			// a fresh instance if the same options are reused for copying.
			options.MoveFiles = true;
			return TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, this, destinationRemoteDirectoryPath, options, threads, waitForThreads);
		}
		
		/// <summary>
		/// Moves multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="remoteFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="destinationRemoteDirectoryPath">A fully-qualified path to a destination remote directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of concurrent operations to perform.</param>
		/// <param name="waitForThreads">True to wait for threads to be completed, false otherwise.</param>
		public SourceDestinationFileSystemsPair[] MoveFiles(string remoteDirectoryPath, IFileInfo[] remoteFilesToTransfer, string destinationRemoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			// The caller's options is changed here too, and a null options fails before anything
			// is sent.
			options.MoveFiles = true;
			return TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, this, destinationRemoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Moves multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="remoteFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="destinationRemoteDirectoryPath">A fully-qualified path to a destination remote directory.</param>
		/// <param name="options">The transfer options.</param>
		/// <param name="threads">The number of concurrent operations to perform.</param>
		/// <param name="waitForThreads">True to wait for threads to be completed, false otherwise.</param>
		public SourceDestinationFileSystemsPair[] MoveFiles(string remoteDirectoryPath, string[] remoteFilesToTransfer, string destinationRemoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
		{
			// The caller's options is changed here too, and a null options fails before anything
			// is sent.
			options.MoveFiles = true;
			return TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, this, destinationRemoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Moves multiple files in the given directory using the specified list of filenames.
		/// </summary>
		/// <param name="remoteDirectoryPath">A fully-qualified path to a remote directory.</param>
		/// <param name="remoteFilesToTransfer">An collection of files to transfer.</param>
		/// <param name="destinationRemoteDirectoryPath">A fully-qualified path to a destination remote directory.</param>
		/// <param name="options">The transfer options.</param>
		public void MoveFiles(string remoteDirectoryPath, IFileInfo[] remoteFilesToTransfer, string destinationRemoteDirectoryPath, TransferOptions options)
		{
			// The caller's options is changed here too, and a null options fails before anything
			// is sent.
			options.MoveFiles = true;
			TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, this, destinationRemoteDirectoryPath, options, 0, false);
		}
		#endregion

	}
}
