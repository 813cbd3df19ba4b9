/*
 * Exposes FTP transfers of files and directories as overloads that all end in the shared
 * FileSystem.TransferFiles routine. This instance is the source for downloads and the destination
 * for uploads. Overloads that take a local path use DiskFileSystem.Default on the other side, and
 * those that take a FileSystem let that file system take the role. Void overloads pass zero
 * threads and false for waiting and drop the result, while the others return the
 * SourceDestinationFileSystemsPair array. Directory overloads split the path and send its last
 * name as the one entry to copy from its parent. The file also declares the connection state
 * fields and the synchronized UploadFilesCompleted event with its raiser.
 */
using System;
using System.Net.Security;
using System.Runtime.CompilerServices;
using System.Security;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using Quatezo;
using Quatezo.IO;
using Quatezo.Net;
using NorraTix.Net;
using NorraTix.Security;

namespace NorraTix.Net
{
	/// <summary>
	/// Ftp allows you to transfer files and directories directly from your application using FTP/SSL.
	/// </summary>
	[System.ComponentModel.Description("Ftp allows you to transfer files and directories directly from your application using FTP/SSL.")]
	[System.ComponentModel.ToolboxItem(true)]
	public partial class Ftp : FileSystem, IRemoteFileSystem
	{
		/// <summary>
		/// 1024 * 64 works out to 65536 bytes.
		/// </summary>
		private const Int32 ReadBufferSize = 1024 * 64; // In bytes.
		/// <summary>
		/// Also 65536 bytes, the same size as the read buffer, so both directions work in blocks of
		/// equal size.
		/// </summary>
		private const Int32 WriteBufferSize = 1024 * 64; // In bytes.
		/// <summary>
		/// Stream is the transfer mode this class treats as its default.
		/// </summary>
		private const FtpTransferMode DefaultTransferMode = FtpTransferMode.Stream;
		/// <summary>
		/// Public constant for the standard FTP control port; as a const, its value is compiled
		/// into calling assemblies, so changing it only reaches callers that are rebuilt.
		/// </summary>
		public const Int32 DefaultPort = 21;

		/// <summary>
		/// Backing delegate for the UploadFilesCompleted event; it is null while no handler is
		/// attached, and OnUploadFilesCompleted returns early in that case.
		/// </summary>
		private EventHandler<AsyncMethodCompletedEventArgs> uploadFilesCompleted;
		/// <summary>
		/// Backing delegate of the same event handler type, held for the completion of a multi-file
		/// download.
		/// </summary>
		private EventHandler<AsyncMethodCompletedEventArgs> downloadFilesCompleted;
		private Boolean cancelRequested;
		private Int32 abortTimeout;
		/// <summary>
		/// Internal rather than private, so other types in this assembly can read or replace it
		/// directly.
		/// </summary>
		internal FtpProxy sessionProxy;
		private FtpTransferMode transferMode;
		private Int32 currentTransferType;
		private String passwordSuffix;
		private String userNameSuffix;
		private Byte[] downloadBuffer;
		private Byte[] uploadBuffer;
		/// <summary>
		/// Holds the AsyncResultEx for an asynchronous operation, so the operation can be tracked
		/// across calls.
		/// </summary>
		private AsyncResultEx asyncOperation;
		private Verbosity mdtmProbe;
		private ConnectionPhase pretSupport;
		private Verbosity sizeProbe;
		private ConnectionPhase sizeCommandSupport;
		private Boolean connected;
		private FtpConnection controlConnection;
		private FtpDataStream currentDataStream;
		private ThrottledStream transferStream;
		private FtpTransferMode requestedTransferMode;
		private FtpTransferType transferType;
		private ProtocolFeatures features;
		private Encoding encoding;
		private String featureLines;
		private Boolean featuresParsed;
		/// <summary>
		/// Per-instance number, kept beside the static instanceCount below.
		/// </summary>
		private Int32 instanceId;
		internal Boolean fileTransferActive;
		private Int32 keepAliveMilliseconds;
		private Int64 restOffset;
		private Boolean locked;
		private Int32 downloadSpeedLimit;
		private Int32 uploadSpeedLimit;
		/// <summary>
		/// Static, so one counter is shared by every Ftp object in the process rather than kept per
		/// instance.
		/// </summary>
		private static Int32 instanceCount;
		private Int32 pendingCommands;
		private Int32 lastCommandTick;
		/// <summary>
		/// Internal flags field, reachable from the rest of the assembly as well as from this
		/// class.
		/// </summary>
		internal FeatureFlags optionFlags;
		private Boolean passive;
		private FtpProxy proxy;
		private Boolean connectionSecured;
		private ConnectionPhase dataProtection;
		private Boolean secureDataTransfers;
		private SecurityMode securityMode;
		private String hostName;
		private ServerType serverType;
		internal Int32 serverVersion;
		private String lastResponse;
		private RemoteFileSystemState connectionState;
		private ProtocolFeatures serverFeatures;
		/// <summary>
		/// Readonly, so the reference can be set only at declaration or in a constructor and stays
		/// the same object for the instance's lifetime.
		/// </summary>
		private readonly Object syncRoot;
		private Int32 connectionTimeoutMilliseconds;
		private Int32 lastActivityTick;
		private TransferState transferState;
		private AccessMode authMechanism;
		private Int32 uploadBlockSize;
		private Int32 downloadBlockSize;
		private Boolean commandBusy;
		private Boolean utf8Enabled;
		private String workingDirectory;
		internal Int32 abortState;
		/// <summary>
		/// This field and the ones after it of the same type each hold the subscriber delegates for
		/// one completion notification, following the pattern of uploadFilesCompleted.
		/// </summary>
		private EventHandler<AsyncMethodCompletedEventArgs> keepAliveCompleted;
		private EventHandler<AsyncMethodCompletedEventArgs> authenticateCompletedHandler;
		private EventHandler<AsyncMethodCompletedEventArgs> uploadFileCompleted;
		private EventHandler<AsyncMethodCompletedEventArgs> uploadUniqueFileCompleted;
		private EventHandler<AsyncMethodCompletedEventArgs> readResponseCompleted;
		private EventHandler<AsyncMethodCompletedEventArgs> sendCommandCompleted;
		private EventHandler<AsyncMethodCompletedEventArgs> clearCommandChannelCompletedHandler;
		private EventHandler<AsyncMethodCompletedEventArgs> connectCompletedHandler;
		private EventHandler<AsyncMethodCompletedEventArgs> disconnectCompletedHandler;
		private EventHandler<AsyncMethodCompletedEventArgs> getCurrentDirectoryCompleted;
		private EventHandler<AsyncMethodCompletedEventArgs> downloadFileCompleted;
		private EventHandler<AsyncMethodCompletedEventArgs> appendFileCompletedHandler;
		private EventHandler<AsyncMethodCompletedEventArgs> setFilePermissionsCompleted;
		private EventHandler<AsyncMethodCompletedEventArgs> getServerTimeDifferenceCompleted;
		private EventHandler<AsyncMethodCompletedEventArgs> setMultipleFilesPermissionsCompleted;
		private CommandResponseEventHandler commandResponseHandler;
		private FtpListingEventHandler listingHandler;
		private RemoteFileSystemStateChangedEventHandler stateChangedHandler;
		private CertificateReceivedEventHandler certificateReceivedHandler;
		private CertificateRequiredEventHandler certificateRequiredHandler;
		/// <summary>
		/// Array of objects, with no fixed element types, kept for connection-related values.
		/// </summary>
		private Object[] connectionParameters;
		/// <summary>
		/// Array of objects kept for authentication-related values, in the same way as
		/// connectionParameters.
		/// </summary>
		private Object[] authParameters;
		private Boolean changeDirBeforeListing;
		private Boolean changeDirBeforeFileOperation;
		private Int32 port;
		private String userName;
		private EventHandler<AsyncMethodCompletedEventArgs> resumeUploadFileCompleted;
		private EventHandler<AsyncMethodCompletedEventArgs> resumeDownloadHandler;

		/// <summary>
		/// Downloads the given remote entries into another file system on the calling thread;
		/// passing 0 threads and false for waiting discards the returned pairs.
		/// </summary>
		public void DownloadFiles(String remoteDirectoryPath, IFileInfo[] remoteFilesToTransfer, FileSystem destinationFileSystem, String destinationDirectoryPath, TransferOptions options)
		{
			FileSystem.TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, destinationFileSystem, destinationDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Same as the overload above, but the entries are named by string instead of by IFileInfo.
		/// </summary>
		public void DownloadFiles(String remoteDirectoryPath, String[] remoteFilesToTransfer, FileSystem destinationFileSystem, String destinationDirectoryPath, TransferOptions options)
		{
			FileSystem.TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, destinationFileSystem, destinationDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Passes threads and waitForThreads through unchanged and returns the
		/// SourceDestinationFileSystemsPair array that TransferFiles produces.
		/// </summary>
		public SourceDestinationFileSystemsPair[] DownloadFiles(String remoteDirectoryPath, IFileInfo[] remoteFilesToTransfer, FileSystem destinationFileSystem, String destinationDirectoryPath, TransferOptions options, Int32 threads, Boolean waitForThreads)
		{
			return FileSystem.TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, destinationFileSystem, destinationDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// String-name form of the threaded download into an arbitrary destination file system.
		/// </summary>
		public SourceDestinationFileSystemsPair[] DownloadFiles(String remoteDirectoryPath, String[] remoteFilesToTransfer, FileSystem destinationFileSystem, String destinationDirectoryPath, TransferOptions options, Int32 threads, Boolean waitForThreads)
		{
			return FileSystem.TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, destinationFileSystem, destinationDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Local-disk form: DiskFileSystem.Default is the destination, so localDirectoryPath is a
		/// path on the local machine.
		/// </summary>
		public void DownloadFiles(String remoteDirectoryPath, IFileInfo[] remoteFilesToTransfer, String localDirectoryPath, TransferOptions options)
		{
			FileSystem.TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, DiskFileSystem.Default, localDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Local-disk form taking entry names as strings.
		/// </summary>
		public void DownloadFiles(String remoteDirectoryPath, String[] remoteFilesToTransfer, String localDirectoryPath, TransferOptions options)
		{
			FileSystem.TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, DiskFileSystem.Default, localDirectoryPath, options, 0, false);
		}
		
		/// <summary>
		/// Builds default options with no search condition and FileExistsResolveAction.Overwrite,
		/// and passes a null entry list so that no explicit selection is made and the options
		/// decide what is transferred.
		/// </summary>
		public SourceDestinationFileSystemsPair[] DownloadFiles(String remoteDirectoryPath, String localDirectoryPath, Int32 threads, Boolean waitForThreads)
		{
			TransferOptions options = new TransferOptions((SearchCondition)null, FileExistsResolveAction.Overwrite, false);
			return FileSystem.TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, DiskFileSystem.Default, localDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Threaded local-disk download of chosen IFileInfo entries, returning the pairs.
		/// </summary>
		public SourceDestinationFileSystemsPair[] DownloadFiles(String remoteDirectoryPath, IFileInfo[] remoteFilesToTransfer, String localDirectoryPath, TransferOptions options, Int32 threads, Boolean waitForThreads)
		{
			return FileSystem.TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, DiskFileSystem.Default, localDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Threaded local-disk download of chosen entries named by string.
		/// </summary>
		public SourceDestinationFileSystemsPair[] DownloadFiles(String remoteDirectoryPath, String[] remoteFilesToTransfer, String localDirectoryPath, TransferOptions options, Int32 threads, Boolean waitForThreads)
		{
			return FileSystem.TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, DiskFileSystem.Default, localDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Caller-supplied options with a null entry list, so only the options control which files
		/// under remoteDirectoryPath are taken.
		/// </summary>
		public void DownloadFiles(String remoteDirectoryPath, String localDirectoryPath, TransferOptions options)
		{
			FileSystem.TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, DiskFileSystem.Default, localDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// The search pattern is wrapped into TransferOptions together with Overwrite, so local
		/// files that already exist are replaced.
		/// </summary>
		public void DownloadFiles(String remoteDirectoryPath, String localDirectoryPath, String searchPattern)
		{
			TransferOptions options = new TransferOptions(searchPattern, FileExistsResolveAction.Overwrite, false);
			FileSystem.TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, DiskFileSystem.Default, localDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Uses the seven-argument TransferOptions constructor so the caller sets recursion, the
		/// action for existing files and the handling of symlinks.
		/// </summary>
		public void DownloadFiles(String remoteDirectoryPath, String localDirectoryPath, Boolean recursive, FileExistsResolveAction fileExistsResolveAction, SymlinksResolveAction symlinksResolveAction)
		{
			TransferOptions options = new TransferOptions(true, recursive, true, (SearchCondition)null, fileExistsResolveAction, symlinksResolveAction, false);
			FileSystem.TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, DiskFileSystem.Default, localDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Simplest download, with the same defaults as the threaded overload that takes no
		/// options: no search condition and Overwrite.
		/// </summary>
		public void DownloadFiles(String remoteDirectoryPath, String localDirectoryPath)
		{
			TransferOptions options = new TransferOptions((SearchCondition)null, FileExistsResolveAction.Overwrite, false);
			FileSystem.TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, DiskFileSystem.Default, localDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Threaded download with caller options and a null entry list.
		/// </summary>
		public SourceDestinationFileSystemsPair[] DownloadFiles(String remoteDirectoryPath, String localDirectoryPath, TransferOptions options, Int32 threads, Boolean waitForThreads)
		{
			return FileSystem.TransferFiles(this, remoteDirectoryPath, (IFileInfo[])null, DiskFileSystem.Default, localDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Recursive by default, forwarding to the FileSystem overload with the local disk as
		/// destination.
		/// </summary>
		public void DownloadDirectory(String remoteDirectoryPath, String localDirectoryPath)
		{
			this.DownloadDirectory(remoteDirectoryPath, DiskFileSystem.Default, localDirectoryPath, true);
		}

		/// <summary>
		/// Lets the caller turn recursion off while still targeting the local disk.
		/// </summary>
		public void DownloadDirectory(String remoteDirectoryPath, String localDirectoryPath, Boolean recursive)
		{
			this.DownloadDirectory(remoteDirectoryPath, DiskFileSystem.Default, localDirectoryPath, recursive);
		}

		/// <summary>
		/// Local-disk form that takes full TransferOptions instead of a recursion flag.
		/// </summary>
		public void DownloadDirectory(String remoteDirectoryPath, String localDirectoryPath, TransferOptions options)
		{
			this.DownloadDirectory(remoteDirectoryPath, DiskFileSystem.Default, localDirectoryPath, options);
		}
		
		/// <summary>
		/// Recursive by default for an arbitrary destination file system.
		/// </summary>
		public void DownloadDirectory(String remoteDirectoryPath, FileSystem destinationFileSystem, String destinationDirectoryPath)
		{
			this.DownloadDirectory(remoteDirectoryPath, destinationFileSystem, destinationDirectoryPath, true);
		}

		/// <summary>
		/// Builds options with Overwrite for existing files and SymlinksResolveAction.Ignore,
		/// passing the recursive flag through to the options.
		/// </summary>
		public void DownloadDirectory(String remoteDirectoryPath, FileSystem destinationFileSystem, String destinationDirectoryPath, Boolean recursive)
		{
			TransferOptions options = new TransferOptions(true, recursive, true, (SearchCondition)null, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Ignore, false);
			this.DownloadDirectory(remoteDirectoryPath, destinationFileSystem, destinationDirectoryPath, options);
		}

		/// <summary>
		/// Forwards with 0 threads and false for waiting, and discards the returned pairs.
		/// </summary>
		public void DownloadDirectory(String remoteDirectoryPath, FileSystem destinationFileSystem, String destinationDirectoryPath, TransferOptions options)
		{
			this.DownloadDirectory(remoteDirectoryPath, destinationFileSystem, destinationDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Threaded local-disk form; the recursive flag becomes options in the FileSystem overload
		/// below.
		/// </summary>
		public SourceDestinationFileSystemsPair[] DownloadDirectory(String remoteDirectoryPath, String localDirectoryPath, Boolean recursive, Int32 threads, Boolean waitForThreads)
		{
			return this.DownloadDirectory(remoteDirectoryPath, DiskFileSystem.Default, localDirectoryPath, recursive, threads, waitForThreads);
		}

		/// <summary>
		/// Threaded local-disk form with caller options.
		/// </summary>
		public SourceDestinationFileSystemsPair[] DownloadDirectory(String remoteDirectoryPath, String localDirectoryPath, TransferOptions options, Int32 threads, Boolean waitForThreads)
		{
			return this.DownloadDirectory(remoteDirectoryPath, DiskFileSystem.Default, localDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Same defaults as the non-threaded recursive overload (Overwrite, Ignore for symlinks),
		/// but keeps threads and waitForThreads and returns the pairs.
		/// </summary>
		public SourceDestinationFileSystemsPair[] DownloadDirectory(String remoteDirectoryPath, FileSystem destinationFileSystem, String destinationDirectoryPath, Boolean recursive, Int32 threads, Boolean waitForThreads)
		{
			TransferOptions options = new TransferOptions(true, recursive, true, (SearchCondition)null, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Ignore, false);
			return this.DownloadDirectory(remoteDirectoryPath, destinationFileSystem, destinationDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Every DownloadDirectory overload ends here. The path is split so the directory is
		/// transferred as one named entry of its parent: a path like /pub/docs yields parent /pub
		/// and name docs, and TransferFiles is called on /pub with the single entry docs.
		/// </summary>
		public SourceDestinationFileSystemsPair[] DownloadDirectory(String remoteDirectoryPath, FileSystem destinationFileSystem, String destinationDirectoryPath, TransferOptions options, Int32 threads, Boolean waitForThreads)
		{
			String parentDirectoryPath;
			String directoryName;
			FileSystemPath.SplitPath(remoteDirectoryPath, out parentDirectoryPath, out directoryName);
			return FileSystem.TransferFiles(this, parentDirectoryPath, new String[] { directoryName }, destinationFileSystem, destinationDirectoryPath, options, threads, waitForThreads);
		}
		
		/// <summary>
		/// Upload mirror of the download overloads: the given file system is the source and this
		/// instance is the destination.
		/// </summary>
		public void UploadFiles(FileSystem sourceFileSystem, String sourceDirectoryPath, IFileInfo[] sourceFilesToTransfer, String remoteDirectoryPath, TransferOptions options)
		{
			FileSystem.TransferFiles(sourceFileSystem, sourceDirectoryPath, sourceFilesToTransfer, this, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Same upload, with entries named by string.
		/// </summary>
		public void UploadFiles(FileSystem sourceFileSystem, String sourceDirectoryPath, String[] sourceFilesToTransfer, String remoteDirectoryPath, TransferOptions options)
		{
			FileSystem.TransferFiles(sourceFileSystem, sourceDirectoryPath, sourceFilesToTransfer, this, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Threaded upload from any source file system, returning the pairs from TransferFiles.
		/// </summary>
		public SourceDestinationFileSystemsPair[] UploadFiles(FileSystem sourceFileSystem, String sourceDirectoryPath, IFileInfo[] sourceFilesToTransfer, String remoteDirectoryPath, TransferOptions options, Int32 threads, Boolean waitForThreads)
		{
			return FileSystem.TransferFiles(sourceFileSystem, sourceDirectoryPath, sourceFilesToTransfer, this, remoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Threaded upload of entries named by string.
		/// </summary>
		public SourceDestinationFileSystemsPair[] UploadFiles(FileSystem sourceFileSystem, String sourceDirectoryPath, String[] sourceFilesToTransfer, String remoteDirectoryPath, TransferOptions options, Int32 threads, Boolean waitForThreads)
		{
			return FileSystem.TransferFiles(sourceFileSystem, sourceDirectoryPath, sourceFilesToTransfer, this, remoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Local-disk upload: DiskFileSystem.Default is the source, so localDirectoryPath is a
		/// local path.
		/// </summary>
		public void UploadFiles(String localDirectoryPath, IFileInfo[] localFilesToTransfer, String remoteDirectoryPath, TransferOptions options)
		{
			FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, localFilesToTransfer, this, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Local-disk upload of entries named by string.
		/// </summary>
		public void UploadFiles(String localDirectoryPath, String[] localFilesToTransfer, String remoteDirectoryPath, TransferOptions options)
		{
			FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, localFilesToTransfer, this, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Threaded local-disk upload of chosen IFileInfo entries.
		/// </summary>
		public SourceDestinationFileSystemsPair[] UploadFiles(String localDirectoryPath, IFileInfo[] localFilesToTransfer, String remoteDirectoryPath, TransferOptions options, Int32 threads, Boolean waitForThreads)
		{
			return FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, localFilesToTransfer, this, remoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Threaded local-disk upload of chosen entries named by string.
		/// </summary>
		public SourceDestinationFileSystemsPair[] UploadFiles(String localDirectoryPath, String[] localFilesToTransfer, String remoteDirectoryPath, TransferOptions options, Int32 threads, Boolean waitForThreads)
		{
			return FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, localFilesToTransfer, this, remoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Null entry list, so the caller's options alone decide what under localDirectoryPath is
		/// sent.
		/// </summary>
		public void UploadFiles(String localDirectoryPath, String remoteDirectoryPath, TransferOptions options)
		{
			FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, 0, false);
		}
		
		/// <summary>
		/// Threaded form of the options-only upload.
		/// </summary>
		public SourceDestinationFileSystemsPair[] UploadFiles(String localDirectoryPath, String remoteDirectoryPath, TransferOptions options, Int32 threads, Boolean waitForThreads)
		{
			return FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, threads, waitForThreads);
		}
		
		/// <summary>
		/// The search pattern is wrapped with Overwrite, so remote files that already exist are
		/// replaced.
		/// </summary>
		public void UploadFiles(String localDirectoryPath, String remoteDirectoryPath, String searchPattern)
		{
			TransferOptions options = new TransferOptions(searchPattern, FileExistsResolveAction.Overwrite, false);
			FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Caller controls recursion, the action for existing files and the handling of symlinks
		/// through the seven-argument options constructor.
		/// </summary>
		public void UploadFiles(String localDirectoryPath, String remoteDirectoryPath, Boolean recursive, FileExistsResolveAction fileExistsResolveAction, SymlinksResolveAction symlinksResolveAction)
		{
			TransferOptions options = new TransferOptions(true, recursive, true, (SearchCondition)null, fileExistsResolveAction, symlinksResolveAction, false);
			FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Defaults of no search condition and Overwrite, run on the calling thread.
		/// </summary>
		public void UploadFiles(String localDirectoryPath, String remoteDirectoryPath)
		{
			TransferOptions options = new TransferOptions((SearchCondition)null, FileExistsResolveAction.Overwrite, false);
			FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Same defaults as above, but threaded, and returns the pairs.
		/// </summary>
		public SourceDestinationFileSystemsPair[] UploadFiles(String localDirectoryPath, String remoteDirectoryPath, Int32 threads, Boolean waitForThreads)
		{
			TransferOptions options = new TransferOptions((SearchCondition)null, FileExistsResolveAction.Overwrite, false);
			return FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, threads, waitForThreads);	
		}

		/// <summary>
		/// Targets the remote current directory; GetCurrentDirectory is evaluated as an argument,
		/// so it runs before any transfer starts, and its result at that moment is used as the
		/// destination.
		/// </summary>
		public void UploadDirectory(String localDirectoryPath)
		{
			this.UploadDirectory(DiskFileSystem.Default, localDirectoryPath, this.GetCurrentDirectory(), true);
		}

		/// <summary>
		/// Current remote directory as the target, with the caller's recursion flag.
		/// </summary>
		public void UploadDirectory(String localDirectoryPath, Boolean recursive)
		{
			this.UploadDirectory(DiskFileSystem.Default, localDirectoryPath, this.GetCurrentDirectory(), recursive);
		}

		/// <summary>
		/// Recursive upload of a local directory into the named remote directory.
		/// </summary>
		public void UploadDirectory(String localDirectoryPath, String remoteDirectoryPath)
		{
			this.UploadDirectory(DiskFileSystem.Default, localDirectoryPath, remoteDirectoryPath, true);
		}

		/// <summary>
		/// Local source with an explicit remote target and a recursion flag.
		/// </summary>
		public void UploadDirectory(String localDirectoryPath, String remoteDirectoryPath, Boolean recursive)
		{
			this.UploadDirectory(DiskFileSystem.Default, localDirectoryPath, remoteDirectoryPath, recursive);
		}

		/// <summary>
		/// Local source with caller-supplied TransferOptions.
		/// </summary>
		public void UploadDirectory(String localDirectoryPath, String remoteDirectoryPath, TransferOptions options)
		{
			this.UploadDirectory(DiskFileSystem.Default, localDirectoryPath, remoteDirectoryPath, options);
		}
		
		/// <summary>
		/// Any source file system, uploaded recursively into the remote current directory as read
		/// at call time.
		/// </summary>
		public void UploadDirectory(FileSystem sourceFileSystem, String sourceDirectoryPath)
		{
			this.UploadDirectory(sourceFileSystem, sourceDirectoryPath, this.GetCurrentDirectory(), true);
		}

		/// <summary>
		/// Any source file system into the remote current directory, with a recursion flag.
		/// </summary>
		public void UploadDirectory(FileSystem sourceFileSystem, String sourceDirectoryPath, Boolean recursive)
		{
			this.UploadDirectory(sourceFileSystem, sourceDirectoryPath, this.GetCurrentDirectory(), recursive);
		}

		/// <summary>
		/// Any source file system into a named remote directory, recursively.
		/// </summary>
		public void UploadDirectory(FileSystem sourceFileSystem, String sourceDirectoryPath, String remoteDirectoryPath)
		{
			this.UploadDirectory(sourceFileSystem, sourceDirectoryPath, remoteDirectoryPath, true);
		}

		/// <summary>
		/// Builds the same default options as the download side, Overwrite and
		/// SymlinksResolveAction.Ignore, with the caller's recursion flag.
		/// </summary>
		public void UploadDirectory(FileSystem sourceFileSystem, String sourceDirectoryPath, String remoteDirectoryPath, Boolean recursive)
		{
			TransferOptions options = new TransferOptions(true, recursive, true, (SearchCondition)null, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Ignore, false);
			this.UploadDirectory(sourceFileSystem, sourceDirectoryPath, remoteDirectoryPath, options);
		}

		/// <summary>
		/// Forwards with 0 threads and false for waiting, discarding the returned pairs.
		/// </summary>
		public void UploadDirectory(FileSystem sourceFileSystem, String sourceDirectoryPath, String remoteDirectoryPath, TransferOptions options)
		{
			this.UploadDirectory(sourceFileSystem, sourceDirectoryPath, remoteDirectoryPath, options, 0, false);
		}

		/// <summary>
		/// Threaded local upload into the remote current directory.
		/// </summary>
		public SourceDestinationFileSystemsPair[] UploadDirectory(String localDirectoryPath, Boolean recursive, Int32 threads, Boolean waitForThreads)
		{
			return this.UploadDirectory(DiskFileSystem.Default, localDirectoryPath, this.GetCurrentDirectory(), recursive, threads, waitForThreads);
		}

		/// <summary>
		/// Threaded local upload into a named remote directory.
		/// </summary>
		public SourceDestinationFileSystemsPair[] UploadDirectory(String localDirectoryPath, String remoteDirectoryPath, Boolean recursive, Int32 threads, Boolean waitForThreads)
		{
			return this.UploadDirectory(DiskFileSystem.Default, localDirectoryPath, remoteDirectoryPath, recursive, threads, waitForThreads);
		}

		/// <summary>
		/// Threaded local upload with caller options.
		/// </summary>
		public SourceDestinationFileSystemsPair[] UploadDirectory(String localDirectoryPath, String remoteDirectoryPath, TransferOptions options, Int32 threads, Boolean waitForThreads)
		{
			return this.UploadDirectory(DiskFileSystem.Default, localDirectoryPath, remoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Threaded upload from any file system into the remote current directory, read before the
		/// transfer begins.
		/// </summary>
		public SourceDestinationFileSystemsPair[] UploadDirectory(FileSystem sourceFileSystem, String sourceDirectoryPath, Boolean recursive, Int32 threads, Boolean waitForThreads)
		{
			return this.UploadDirectory(sourceFileSystem, sourceDirectoryPath, this.GetCurrentDirectory(), recursive, threads, waitForThreads);
		}

		/// <summary>
		/// Threaded form with the default Overwrite and Ignore options.
		/// </summary>
		public SourceDestinationFileSystemsPair[] UploadDirectory(FileSystem sourceFileSystem, String sourceDirectoryPath, String remoteDirectoryPath, Boolean recursive, Int32 threads, Boolean waitForThreads)
		{
			TransferOptions options = new TransferOptions(true, recursive, true, (SearchCondition)null, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Ignore, false);
			return this.UploadDirectory(sourceFileSystem, sourceDirectoryPath, remoteDirectoryPath, options, threads, waitForThreads);
		}

		/// <summary>
		/// Every UploadDirectory overload ends here. The source path is split so the directory is
		/// passed as the single entry of its parent, so a source like C:\data\logs sends logs from
		/// C:\data into remoteDirectoryPath.
		/// </summary>
		public SourceDestinationFileSystemsPair[] UploadDirectory(FileSystem sourceFileSystem, String sourceDirectoryPath, String remoteDirectoryPath, TransferOptions options, Int32 threads, Boolean waitForThreads)
		{
			String parentDirectoryPath;
			String directoryName;
			FileSystemPath.SplitPath(sourceDirectoryPath, out parentDirectoryPath, out directoryName);
			return FileSystem.TransferFiles(sourceFileSystem, parentDirectoryPath, new String[] { directoryName }, this, remoteDirectoryPath, options, threads, waitForThreads);
		}

		#region " UploadFilesAsync "

		/// <summary>
		/// Raised through OnUploadFilesCompleted when a BeginUploadFiles call finishes.
		/// </summary>
		[System.ComponentModel.Description("Occurs after a BeginUploadFiles call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> UploadFilesCompleted
		{
			// Synchronized on an instance accessor locks this object, so concurrent subscribes and
			// unsubscribes are applied one after another and no handler is lost.
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.uploadFilesCompleted += value;
			}
			// Same lock as add, so removal cannot interleave with an addition on another thread.
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.uploadFilesCompleted -= value;
			}
		}

		/// <summary>
		/// Virtual and protected, so a derived class can override how the completion is reported.
		/// </summary>
		protected virtual void OnUploadFilesCompleted(IAsyncResult asyncResult)
		{
			// With no subscribers there is nothing to raise, and no event args are created.
			if (this.uploadFilesCompleted == null)
				return;
			// When a SynchronizingObject is set, BeginInvoke queues the handlers to its thread and
			// returns without waiting; otherwise the handlers run on the thread that completed the
			// upload.
			if (this.SynchronizingObject != null)
				this.SynchronizingObject.BeginInvoke(this.uploadFilesCompleted, new Object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
			else
				this.uploadFilesCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
		}

		#endregion
	}
}
