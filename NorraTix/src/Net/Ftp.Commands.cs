using System;
using System.IO;
using System.Threading;
using System.Reflection;
using System.Diagnostics;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Text;
using System.ComponentModel;
using System.ComponentModel.Design;
using Quatezo;
using Quatezo.IO;
using Quatezo.Net;

using UltimateFtp = global::NorraTix.Licensing.Ftp.UltimateLicenseManager;


namespace NorraTix.Net
{
	public partial class Ftp : FileSystem, IRemoteFileSystem
	{
		[Description("Occurs after a BeginDownloadFiles call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> DownloadFilesCompleted
		{
			// Synchronized add and remove let handlers be attached from any thread while the
			// completion path reads the delegate.
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.downloadFilesCompleted += value;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.downloadFilesCompleted -= value;
			}
		}
		/// <summary>
		/// With a SynchronizingObject, for example a form, the handler is queued to that object's
		/// thread without waiting. Otherwise it runs on the thread that finished the download.
		/// </summary>
		protected virtual void OnDownloadFilesCompleted(IAsyncResult asyncResult)
		{
			if(this.downloadFilesCompleted != null) {
				if(this.SynchronizingObject != null) {
					this.SynchronizingObject.BeginInvoke(this.downloadFilesCompleted, new object[] {this, new AsyncMethodCompletedEventArgs(asyncResult)});
				} else {
					this.downloadFilesCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
				}
			}
		}


		/// <summary>
		/// Begins an asynchronous recursive upload of a file or a directory with all its contents to the specified remote directory using the specified transfer options.
		/// </summary>
		/// <param name="localPath">Local path to a file or directory.</param>
		/// <param name="remoteDirectoryPath">Remote path to a directory. If null this method uses the current directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <param name="callback">Optional callback.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous upload.</returns>
		public IAsyncResult BeginUploadFiles(string localPath, string remoteDirectoryPath, TransferOptions transferOptions, AsyncCallback callback, object state)
		{
			return this.BeginInvoke(callback, state, FtpMethodCache.UploadFilesWithOptionsMethod, new object[] { localPath, remoteDirectoryPath, transferOptions });
		}
		/// <summary>
		/// Begins an asynchronous recursive upload of a file or a directory with all its contents to the specified remote directory using the specified transfer options.
		/// </summary>
		/// <param name="localPath">Local path to a file or directory.</param>
		/// <param name="remoteDirectoryPath">Remote path to a directory. If null this method uses the current directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous upload.</returns>
		public IAsyncResult BeginUploadFiles(string localPath, string remoteDirectoryPath, TransferOptions transferOptions, object state)
		{
			// Overloads without a callback pass OnUploadFilesCompleted, so the completion event is
			// raised. Passing your own callback to the full overload skips it.
			return this.BeginUploadFiles(localPath, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, state);
		}
		/// <summary>
		/// Begins an asynchronous recursive upload of a file or a directory with all its contents to the specified remote directory using the specified transfer options.
		/// </summary>
		/// <param name="localPath">Local path to a file or directory.</param>
		/// <param name="remoteDirectoryPath">Remote path to a directory. If null this method uses the current directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous upload.</returns>
		public IAsyncResult BeginUploadFiles(string localPath, string remoteDirectoryPath, TransferOptions transferOptions)
		{
			return this.BeginUploadFiles(localPath, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, null);
		}

		/// <summary>
		/// Begins an asynchronous recursive upload of the specified local files and directories using the specified transfer options.
		/// </summary>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="localFiles">Array of file and directory names in the specified local directory.</param>
		/// <param name="remoteDirectoryPath">Remote path to a directory. If null this method uses the current directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <param name="callback">Optional callback.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous upload.</returns>
		public IAsyncResult BeginUploadFiles(string localDirectoryPath, string[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions, AsyncCallback callback, object state)
		{
			return this.BeginInvoke(callback, state, FtpMethodCache.UploadFilesFromNamesMethod, new object[] { localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions });
		}
		/// <summary>
		/// Begins an asynchronous recursive upload of the specified local files and directories using the specified transfer options.
		/// </summary>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="localFiles">Array of file and directory names in the specified local directory.</param>
		/// <param name="remoteDirectoryPath">Remote path to a directory. If null this method uses the current directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous upload.</returns>
		public IAsyncResult BeginUploadFiles(string localDirectoryPath, string[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions, object state)
		{
			return this.BeginUploadFiles(localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, state);
		}
		/// <summary>
		/// Begins an asynchronous recursive upload of the specified local files and directories using the specified transfer options.
		/// </summary>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="localFiles">Array of file and directory names in the specified local directory.</param>
		/// <param name="remoteDirectoryPath">Remote path to a directory. If null this method uses the current directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous upload.</returns>
		public IAsyncResult BeginUploadFiles(string localDirectoryPath, string[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions)
		{
			return this.BeginUploadFiles(localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, null);
		}


		/// <summary>
		/// Begins an asynchronous recursive upload of the specified local files and directories using the specified transfer options.
		/// </summary>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="localFiles">Array of file and directory info objects in the specified local directory.</param>
		/// <param name="remoteDirectoryPath">Remote path to a directory. If null this method uses the current directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <param name="callback">Optional callback.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous upload.</returns>
		public IAsyncResult BeginUploadFiles(string localDirectoryPath, IFileInfo[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions, AsyncCallback callback, object state)
		{
			return this.BeginInvoke(callback, state, FtpMethodCache.UploadFilesFromInfosMethod, new object[] { localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions });
		}
		/// <summary>
		/// Begins an asynchronous recursive upload of the specified local files and directories using the specified transfer options.
		/// </summary>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="localFiles">Array of file and directory info objects in the specified local directory.</param>
		/// <param name="remoteDirectoryPath">Remote path to a directory. If null this method uses the current directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous upload.</returns>
		public IAsyncResult BeginUploadFiles(string localDirectoryPath, IFileInfo[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions, object state)
		{
			return this.BeginUploadFiles(localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, state);
		}
		/// <summary>
		/// Begins an asynchronous recursive upload of the specified local files and directories using the specified transfer options.
		/// </summary>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="localFiles">Array of file and directory info objects in the specified local directory.</param>
		/// <param name="remoteDirectoryPath">Remote path to a directory. If null this method uses the current directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous upload.</returns>
		public IAsyncResult BeginUploadFiles(string localDirectoryPath, IFileInfo[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions)
		{
			return this.BeginUploadFiles(localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, null);
		}

		/// <summary>
		/// Begins an asynchronous recursive upload of the files in the specified local directory based on the specified search pattern.
		/// </summary>
		/// <param name="localDirectoryPath">Path to the local directory.</param>
		/// <param name="remoteDirectoryPath">Remote path to a directory. If null this method uses the current directory.</param>
		/// <param name="searchPattern">String to match against the names of files, can contain a combination of valid literal path and wildcard (* and ?) characters, but it doesn't support regular expressions. The syntax of the search pattern is the same as the syntax supported by <see cref="Directory.GetFiles(string, string)" />.</param>
		/// <param name="callback">Optional callback.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous upload.</returns>
		public IAsyncResult BeginUploadFiles(string localDirectoryPath, string remoteDirectoryPath, string searchPattern, AsyncCallback callback, object state)
		{
			return this.BeginInvoke(callback, state, FtpMethodCache.UploadFilesFromDirectoryMethod, new object[] { localDirectoryPath, remoteDirectoryPath, searchPattern });
		}
		/// <summary>
		/// Begins an asynchronous recursive upload of the files in the specified local directory based on the specified search pattern.
		/// </summary>
		/// <param name="localDirectoryPath">Path to the local directory.</param>
		/// <param name="remoteDirectoryPath">Remote path to a directory. If null this method uses the current directory.</param>
		/// <param name="searchPattern">String to match against the names of files, can contain a combination of valid literal path and wildcard (* and ?) characters, but it doesn't support regular expressions. The syntax of the search pattern is the same as the syntax supported by <see cref="Directory.GetFiles(string, string)" />.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous upload.</returns>
		public IAsyncResult BeginUploadFiles(string localDirectoryPath, string remoteDirectoryPath, string searchPattern, object state)
		{
			return this.BeginUploadFiles(localDirectoryPath, remoteDirectoryPath, searchPattern, OnUploadFilesCompleted, state);
		}
		/// <summary>
		/// Begins an asynchronous recursive upload of the files in the specified local directory based on the specified search pattern.
		/// </summary>
		/// <param name="localDirectoryPath">Path to the local directory.</param>
		/// <param name="remoteDirectoryPath">Remote path to a directory. If null this method uses the current directory.</param>
		/// <param name="searchPattern">String to match against the names of files, can contain a combination of valid literal path and wildcard (* and ?) characters, but it doesn't support regular expressions. The syntax of the search pattern is the same as the syntax supported by <see cref="Directory.GetFiles(string, string)" />.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous upload.</returns>
		public IAsyncResult BeginUploadFiles(string localDirectoryPath, string remoteDirectoryPath, string searchPattern)
		{
			return this.BeginUploadFiles(localDirectoryPath, remoteDirectoryPath, searchPattern, OnUploadFilesCompleted, null);
		}


		/// <summary>
		/// Ends a pending asynchronous file or directory upload.
		/// </summary>
		/// <param name="asyncResult">The IAsyncResult instance returned by the BeginUploadFiles call.</param>
		public void EndUploadFiles(IAsyncResult asyncResult)
		{
			// This always ends the call through UploadFilesWithOptionsMethod, whichever
			// BeginUploadFiles overload started it.
			this.EndInvoke(asyncResult, FtpMethodCache.UploadFilesWithOptionsMethod);
		}


		/// <summary>
		/// Begins an asynchronous recursive download of a file or a directory with all its content from the specified remote path to the specified local directory using the specified transfer options.
		/// </summary>
		/// <param name="remotePath">Remote path to a file or directory.</param>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <param name="callback">Optional callback.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous download.</returns>
		public IAsyncResult BeginDownloadFiles(string remotePath, string localDirectoryPath, TransferOptions transferOptions, AsyncCallback callback, object state)
		{
			return this.BeginInvoke(callback, state, FtpMethodCache.DownloadFilesWithOptionsMethod, new object[] { remotePath, localDirectoryPath, transferOptions });
		}
		/// <summary>
		/// Begins an asynchronous recursive download of a file or a directory with all its content from the specified remote path to the specified local directory using the specified transfer options.
		/// </summary>
		/// <param name="remotePath">Remote path to a file or directory.</param>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous download.</returns>
		public IAsyncResult BeginDownloadFiles(string remotePath, string localDirectoryPath, TransferOptions transferOptions, object state)
		{
			return this.BeginDownloadFiles(remotePath, localDirectoryPath, transferOptions, OnDownloadFilesCompleted, state);
		}
		/// <summary>
		/// Begins an asynchronous recursive download of a file or a directory with all its content from the specified remote path to the specified local directory using the specified transfer options.
		/// </summary>
		/// <param name="remotePath">Remote path to a file or directory.</param>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous download.</returns>
		public IAsyncResult BeginDownloadFiles(string remotePath, string localDirectoryPath, TransferOptions transferOptions)
		{
			return this.BeginDownloadFiles(remotePath, localDirectoryPath, transferOptions, OnDownloadFilesCompleted, null);
		}

		/// <summary>
		/// Begins an asynchronous recursive download of the specified remote files and directories to the specified local directory using the specified transfer options.
		/// </summary>
		/// <param name="remoteDirectoryPath">Remote path to a directory.</param>
		/// <param name="remoteFiles">Array of file and directory names in the specified remote directory.</param>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <param name="callback">Optional callback.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous download.</returns>
		public IAsyncResult BeginDownloadFiles(string remoteDirectoryPath, string[] remoteFiles, string localDirectoryPath, TransferOptions transferOptions, AsyncCallback callback, object state)
		{
			return this.BeginInvoke(callback, state, FtpMethodCache.DownloadFilesFromNamesMethod, new object[] { remoteDirectoryPath, remoteFiles, localDirectoryPath, transferOptions });
		}
		/// <summary>
		/// Begins an asynchronous recursive download of the specified remote files and directories to the specified local directory using the specified transfer options.
		/// </summary>
		/// <param name="remoteDirectoryPath">Remote path to a directory.</param>
		/// <param name="remoteFiles">Array of file and directory names in the specified remote directory.</param>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous download.</returns>
		public IAsyncResult BeginDownloadFiles(string remoteDirectoryPath, string[] remoteFiles, string localDirectoryPath, TransferOptions transferOptions, object state)
		{
			return this.BeginDownloadFiles(remoteDirectoryPath, remoteFiles, localDirectoryPath, transferOptions, OnDownloadFilesCompleted, state);
		}
		/// <summary>
		/// Begins an asynchronous recursive download of the specified remote files and directories to the specified local directory using the specified transfer options.
		/// </summary>
		/// <param name="remoteDirectoryPath">Remote path to a directory.</param>
		/// <param name="remoteFiles">Array of file and directory names in the specified remote directory.</param>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous download.</returns>
		public IAsyncResult BeginDownloadFiles(string remoteDirectoryPath, string[] remoteFiles, string localDirectoryPath, TransferOptions transferOptions)
		{
			return this.BeginDownloadFiles(remoteDirectoryPath, remoteFiles, localDirectoryPath, transferOptions, OnDownloadFilesCompleted, null);
		}

		/// <summary>
		/// Begins an asynchronous recursive download of the specified remote files and directories to the specified local directory using the specified transfer options.
		/// </summary>
		/// <param name="remoteDirectoryPath">Remote path to a directory.</param>
		/// <param name="remoteFiles">Array of file and directory info objects in the specified remote directory.</param>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <param name="callback">Optional callback.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous download.</returns>
		public IAsyncResult BeginDownloadFiles(string remoteDirectoryPath, IFileInfo[] remoteFiles, string localDirectoryPath, TransferOptions transferOptions, AsyncCallback callback, object state)
		{
			return this.BeginInvoke(callback, state, FtpMethodCache.DownloadFilesFromInfosMethod, new object[] { remoteDirectoryPath, remoteFiles, localDirectoryPath, transferOptions });
		}
		/// <summary>
		/// Begins an asynchronous recursive download of the specified remote files and directories to the specified local directory using the specified transfer options.
		/// </summary>
		/// <param name="remoteDirectoryPath">Remote path to a directory.</param>
		/// <param name="remoteFiles">Array of file and directory info objects in the specified remote directory.</param>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous download.</returns>
		public IAsyncResult BeginDownloadFiles(string remoteDirectoryPath, IFileInfo[] remoteFiles, string localDirectoryPath, TransferOptions transferOptions, object state)
		{
			return this.BeginDownloadFiles(remoteDirectoryPath, remoteFiles, localDirectoryPath, transferOptions, OnDownloadFilesCompleted, state);
		}
		/// <summary>
		/// Begins an asynchronous recursive download of the specified remote files and directories to the specified local directory using the specified transfer options.
		/// </summary>
		/// <param name="remoteDirectoryPath">Remote path to a directory.</param>
		/// <param name="remoteFiles">Array of file and directory info objects in the specified remote directory.</param>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="transferOptions">File and directory transfer options and optionally the callback.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous download.</returns>
		public IAsyncResult BeginDownloadFiles(string remoteDirectoryPath, IFileInfo[] remoteFiles, string localDirectoryPath, TransferOptions transferOptions)
		{
			return this.BeginDownloadFiles(remoteDirectoryPath, remoteFiles, localDirectoryPath, transferOptions, OnDownloadFilesCompleted, null);
		}

		/// <summary>
		/// Begins an asynchronous recursive download of the files in the specified remote directory based on the specified search pattern.
		/// </summary>
		/// <param name="remoteDirectoryPath">Path to a remote directory.</param>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="searchPattern">String to match against the names of files, can contain a combination of valid literal path and wildcard (* and ?) characters, but it doesn't support regular expressions. The syntax of the search pattern is similar to the syntax supported by <see cref="Directory.GetFiles(string, string)" />, but be aware of differences in the filename wildcard matching used by server and client.</param>
		/// <param name="callback">Optional callback.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous download.</returns>
		public IAsyncResult BeginDownloadFiles(string remoteDirectoryPath, string localDirectoryPath, string searchPattern, AsyncCallback callback, object state)
		{
			return this.BeginInvoke(callback, state, FtpMethodCache.DownloadFilesToDirectoryMethod, new object[] { remoteDirectoryPath, localDirectoryPath, searchPattern });
		}
		/// <summary>
		/// Begins an asynchronous recursive download of the files in the specified remote directory based on the specified search pattern.
		/// </summary>
		/// <param name="remoteDirectoryPath">Path to a remote directory.</param>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="searchPattern">String to match against the names of files, can contain a combination of valid literal path and wildcard (* and ?) characters, but it doesn't support regular expressions. The syntax of the search pattern is similar to the syntax supported by <see cref="Directory.GetFiles(string, string)" />, but be aware of differences in the filename wildcard matching used by server and client.</param>
		/// <param name="state">Optional callback user defined state object.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous download.</returns>
		public IAsyncResult BeginDownloadFiles(string remoteDirectoryPath, string localDirectoryPath, string searchPattern, object state)
		{
			return this.BeginDownloadFiles(remoteDirectoryPath, localDirectoryPath, searchPattern, OnDownloadFilesCompleted, state);
		}
		/// <summary>
		/// Begins an asynchronous recursive download of the files in the specified remote directory based on the specified search pattern.
		/// </summary>
		/// <param name="remoteDirectoryPath">Path to a remote directory.</param>
		/// <param name="localDirectoryPath">Local path to a directory.</param>
		/// <param name="searchPattern">String to match against the names of files, can contain a combination of valid literal path and wildcard (* and ?) characters, but it doesn't support regular expressions. The syntax of the search pattern is similar to the syntax supported by <see cref="Directory.GetFiles(string, string)" />, but be aware of differences in the filename wildcard matching used by server and client.</param>
		/// <returns>An IAsyncResult instance that represents the status of the asynchronous download.</returns>
		public IAsyncResult BeginDownloadFiles(string remoteDirectoryPath, string localDirectoryPath, string searchPattern)
		{
			return this.BeginDownloadFiles(remoteDirectoryPath, localDirectoryPath, searchPattern, OnDownloadFilesCompleted, null);
		}


		/// <summary>
		/// Ends a pending asynchronous file or directory download.
		/// </summary>
		/// <param name="asyncResult">The IAsyncResult instance returned by the BeginDownloadFiles call.</param>
		public void EndDownloadFiles(IAsyncResult asyncResult)
		{
			// This always ends the call through DownloadFilesWithOptionsMethod, whichever
			// BeginDownloadFiles overload started it.
			this.EndInvoke(asyncResult, FtpMethodCache.DownloadFilesWithOptionsMethod);
		}


		/// <summary>
		/// Creates a new instance of the Ftp class with default values.
		/// </summary>
		/// <param name="container">Required parameter. The container to which the Ftp class will be added.</param>
		public Ftp(System.ComponentModel.IContainer container)
		{
			// Both constructors must assign the same field defaults, because CFCreate does not set
			// them. A change to one list must be made in the other too.
			abortTimeout = 3000;
			downloadBuffer = new byte[65536];
			uploadBuffer = new byte[65536];
			localPortRange = DefaultSettings.Default;
			requestedTransferMode = FtpTransferMode.Stream;
			// Every protocol feature is enabled except Mode1.
			features = ProtocolFeatures.All & ~ProtocolFeatures.Mode1;
			encoding = Encoding.Default;
			keepAliveMilliseconds = 600000;
			optionFlags = new FeatureFlags();
			passive = true;
			proxy = new FtpProxy();
			secureDataTransfers = true;
			syncRoot = new object();
			connectionTimeoutMilliseconds = 60000;
			// Both block sizes start at 65536 bytes, the length of the two buffers above.
			uploadBlockSize = 65536;
			downloadBlockSize = 65536;
			changeDirBeforeListing = true;

			#region Validate parameters
			// The container is checked after the field setup and before CFCreate, so a null
			// container throws before the license check and the instance count increment.
			if(container == null)
				throw new ArgumentNullException("container");
			#endregion

			// The component is added to the container only after the license check in CFCreate has
			// passed.
			CFCreate();
			container.Add(this);
		}

		void CFCreate()
		{
			// Compact Framework hosts are refused at construction, before the license is checked
			// or the instance is counted.
			if(Environment.OSVersion.Platform == PlatformID.WinCE)
				throw new NotSupportedException("This version of Ultimate FTP does not support .NET Compact Framework. Please use the CF version instead.");

			restOffset = 0;

			UltimateFtp.ValidateLicense();

			// Enables counting of the number of Ultimate Ftp classes that exist.
			instanceId = Interlocked.Increment(ref instanceCount);

			AdditionalConstructor();
		}

		/// <summary>
		/// Creates a new instance of the Ftp class with default values.
		/// </summary>
		public Ftp()
		{
			abortTimeout = 3000;
			downloadBuffer = new byte[65536];
			uploadBuffer = new byte[65536];
			localPortRange = DefaultSettings.Default;
			requestedTransferMode = FtpTransferMode.Stream;
			features = ProtocolFeatures.All & ~ProtocolFeatures.Mode1;
			encoding = Encoding.Default;
			keepAliveMilliseconds = 600000;
			optionFlags = new FeatureFlags();
			passive = true;
			proxy = new FtpProxy();
			secureDataTransfers = true;
			syncRoot = new object();
			connectionTimeoutMilliseconds = 60000;
			uploadBlockSize = 65536;
			downloadBlockSize = 65536;
			changeDirBeforeListing = true;

			CFCreate();
		}



		/// <summary>
		/// Cancels any asynchronous operation currently in process.
		/// </summary>
		public override void Cancel()
		{
			// The lock makes the check and set of cancelRequested atomic, so ObjectCancel runs at
			// most once per transfer even if Cancel is called from several threads.
			lock(syncRoot)
			{
				base.Cancel();
				// Cancelling the transfer only applies while one is running. Otherwise only the
				// base cancel state is set.
				if(locked && !cancelRequested)
				{
					ObjectCancel();
					cancelRequested = true;
				}
			}
		}

		/// <summary>
		/// Determines whether an asynchronous operation is attempting to cancel the remote file system operation.
		/// </summary>
		/// <returns>True if the asynchronous operation is attempting to cancel; otherwise false.</returns>
		public override bool IsCancelling()
		{
			bool result;
			lock(syncRoot)
			{
				result = base.IsCancelling() || cancelRequested;
			}
			return result;
		}

		/// <summary>
		/// Appends the data to a remote file.
		/// </summary>
		/// <param name="data">The data to append.</param>
		/// <param name="remotePath">The remote path of the file to append.</param>
		/// <returns>The number of bytes appended to the remote file.</returns>
		public long AppendFile(Stream data, string remotePath)
		{
			// -1 as the length means append until the end of the stream.
			return UploadStream("APPE", remotePath, null, null, data, 0, 0, -1, true).Bytes;
		}
		/// <summary>
		/// Appends the data in a local file to a remote file.
		/// </summary>
		/// <param name="localPath">The path of the local file to append.</param>
		/// <param name="remotePath">The remote path of the file to append.</param>
		/// <returns>The number of bytes appended to the remote file.</returns>
		public long AppendFile(string localPath, string remotePath)
		{
			// APPE appends to the remote file and creates it if it does not exist. The remote
			// offset of 0 is not used for appends.
			return UploadLocalFile("APPE", remotePath, localPath, 0, 0, -1, false).Bytes;
		}
		/// <summary>
		/// Appends the data starting at the specified local offset to a remote file.
		/// </summary>
		/// <param name="data">The data to append.</param>
		/// <param name="remotePath">The remote path of the file to append.</param>
		/// <param name="length">The number of bytes to append, or -1 to append all the data.</param>
		/// <returns>The number of bytes appended to the remote file.</returns>
		public long AppendFile(Stream data, string remotePath, long length)
		{
			return UploadStream("APPE", remotePath, null, null, data, 0, 0, length, true).Bytes;
		}
		/// <summary>
		/// Appends the data starting at the specified local offset and the specified number of bytes to a remote file.
		/// </summary>
		/// <param name="localPath">The path of the local file to append.</param>
		/// <param name="remotePath">The remote path of the file to append.</param>
		/// <param name="localOffset">The position in the file to start the copy operation.</param>
		/// <param name="length">The number of bytes to append, or -1 to append all the data.</param>
		/// <returns>The number of bytes appended to the remote file.</returns>
		public long AppendFile(string localPath, string remotePath, long localOffset, long length)
		{
			return UploadLocalFile("APPE", remotePath, localPath, 0, localOffset, length, false).Bytes;
		}
		/// <summary>
		/// Appends the data starting at the specified local offset and the specified number of bytes to a remote file.
		/// </summary>
		/// <param name="data">The data to append.</param>
		/// <param name="remotePath">The remote path of the file to append.</param>
		/// <param name="localOffset">The position in the file to start the copy operation.</param>
		/// <param name="length">The number of bytes to append, or -1 to append all the data.</param>
		/// <returns>The number of bytes appended to the remote file.</returns>
		public long AppendFile(Stream data, string remotePath, long localOffset, long length)
		{
			#region Validate parameters
			if(data == null)
				throw new ArgumentNullException("data");
			#endregion

			// Seek to the local offset.
			long prevPosition = data.Position;
			// The stream is positioned at localOffset for the upload, then set back to where the
			// caller left it. If UploadStream throws, the position is not restored, and a
			// non-seekable stream fails here.
			data.Seek(localOffset, SeekOrigin.Begin);
			// localOffset is also passed in, so the upload can account for the starting position.
			long ret = UploadStream("APPE", remotePath, null, null, data, 0, localOffset, length, true).Bytes;
			data.Seek(prevPosition, SeekOrigin.Begin);

			return ret;
		}

		internal bool ChangeWorkingDirectory(string remotePath)
		{
			WriteCommand("CWD " + remotePath);
			// Only a 2xx reply counts as success. A failure is reported as false and not thrown.
			return ReadResponse(0).codeGroup == 2;
		}

		public override void SetCurrentDirectory(string remotePath)
		{
			// The cached directory is cleared before validation and set only once the server has
			// accepted a CWD. It is kept only for rooted paths without "..", because a relative or
			// ".."-containing path cannot be resolved without asking the server.
			if(remotePath == workingDirectory)
				return;
			workingDirectory = null;

			#region Validate parameters
			if(remotePath == null)
				throw new ArgumentNullException("remotePath", "Path cannot be null.");

			// An empty path sends a bare CWD. How that is handled is up to the server.
			if(remotePath.Length == 0)
			{
				SendCommand("CWD");
				return;
			}

			if(remotePath.IndexOfAny(FileSystemPath.InvalidRemotePathChars) >= 0)
				throw new ArgumentException("Illegal characters in path.", "remotePath");
			#endregion

			// Nothing to do.
			if(remotePath == ".")
				return;

			// Parent directory.
			if(remotePath == "..")
			{
				SendCommand("CDUP");
				return;
			}

			SendCommand("CWD " + remotePath);
			if(this.IsPathRooted(remotePath) && remotePath.IndexOf("..") == -1)
				workingDirectory = remotePath;
		}


		/// <summary>
		/// Sends the CCC command, which tells the FTP server to stop encrypting the command channel.
		/// If you are experiencing firewall problems or problems behind a NAT device, try sending Clear Command Channel after authenticating.
		/// </summary>
		public void ClearCommandChannel()
		{
			SslSocket sslSocket = null;
			SslOptionFlags savedFlags = 0;

			Lock();
			try
			{
				EnsureConnected();
				sslSocket = controlConnection.GetSslSocket();
				if(sslSocket == null)
					throw new InvalidOperationException("TLS/SSL not present.");

				// Save the current flags.
				savedFlags = sslSocket.GetOptions().GetFlags();

				// CCC on its own leaves data-channel protection as it was. The protection setting
				// is applied first, while the command channel is still encrypted.
				SetDataProtection(secureDataTransfers);

				SslOptions options = sslSocket.GetOptions();
				options.SetFlags(options.GetFlags() | SslOptionFlags.AllowNotDisposableData);
				// The CCC reply arrives in cleartext, or during the TLS shutdown. For the listed
				// products, and when the flags ask for it, data received during the shutdown is
				// accepted as trusted.
				bool trustReply = optionFlags.TrustCccReply();
				if(!trustReply &&
					(serverType == ServerType.GlobalScape ||
					serverType == ServerType.ConnectEnterpriseUnix ||
					serverType == ServerType.WsFtp ||
					serverType == ServerType.Tumbleweed))
				{
					trustReply = true;
				}
				if(trustReply)
				{
					SslOptions trustedOptions = sslSocket.GetOptions();
					trustedOptions.SetFlags(trustedOptions.GetFlags() | SslOptionFlags.AllowTrustedData);
				}
				WriteCommand("CCC");
				ReadResponse(2);

				// Close channel.
				controlConnection.UnsecureConnection();
				// After the unsecure call the socket is no longer TLS. Clearing sslSocket stops the
				// finally block from restoring flags onto it. On failure the saved flags are
				// restored instead.
				sslSocket = null;

				// connectionSecured is cleared because the command channel is now plain.
				this.connectionSecured = false;
			}
			catch(Exception ex)
			{
				this.ProcessException(ex);
				throw;
			}
			finally
			{
				// Restore the flags.
				if(sslSocket != null)
					sslSocket.GetOptions().SetFlags(savedFlags);

				Unlock();
			}
		}

		#region Connect methods
		/// <summary>
		/// Establishes the control connection to the FTP server on the specified port.
		/// </summary>
		/// <param name="serverName">The IP address or domain name of the server.</param>
		/// <param name="serverPort">The port to connect to on the server.</param>
		public void Connect(string serverName, int serverPort)
		{
			Connect(serverName, serverPort, null, SecurityMode.Clear);
		}
		/// <summary>
		/// Establishes the control connection to the FTP server.
		/// </summary>
		/// <param name="serverName">The IP address or domain name of the server.</param>
		public void Connect(string serverName)
		{
			Connect(serverName, DefaultPort, null, SecurityMode.Clear);
		}
		/// <summary>
		/// Establishes the control connection to the FTP server on the specified port.
		/// </summary>
		/// <param name="serverName">The IP address or domain name of the server.</param>
		/// <param name="serverPort">The port to connect to on the server.</param>
		/// <param name="security">Specifies if SSL/TLS encrypted session should be requested, and if implicit or explicit mode should be used.</param>
		public void Connect(string serverName, int serverPort, SecurityMode security)
		{
			SslOptions secureSocketClientConnection = new SslOptions();
			secureSocketClientConnection.SetCertificateRequiredHandler(new CertificateRequiredAdapter(this, new NorraTix.Security.CertificateRequiredEventHandler(this.OnCertificateRequired)));
			secureSocketClientConnection.SetCertificateReceivedHandler(new CertificateReceivedAdapter(this, new NorraTix.Security.CertificateReceivedEventHandler(this.OnCertificateReceived)));
			secureSocketClientConnection.HostName = serverName;
			Connect(serverName, serverPort, secureSocketClientConnection, security);
		}

		public void Connect(Object[] parameters)
		{
			#region Validate parameters
			if(parameters == null)
				throw new ArgumentNullException("parameters");
			if(parameters.Length < 2 || parameters.Length > 3)
				throw new ArgumentException("First item must be server address, the second item must be port number and the third parameter can optionally be the security mode.", "parameters");
			string serverAddress;
			int serverPort;
			SecurityMode securityMode;
			try
			{
				serverAddress = (string)parameters[0];
				serverPort = (int)parameters[1];
				securityMode = parameters.Length > 2 ? (SecurityMode)parameters[2] : SecurityMode.Clear;
			}
			catch
			{
				throw new ArgumentException("First item must be server address, the second item must be port number and the third parameter can optionally be the security mode.", "parameters");
			}
			#endregion
			Connect(serverAddress, serverPort, securityMode);
		}


		/// <summary>
		/// Establishes the control connection to the FTP server on the specified port.
		/// </summary>
		/// <param name="serverName">The IP address or domain name of the server.</param>
		/// <param name="serverPort">The port to connect to on the server.</param>
		internal string Connect(string serverName, int serverPort, SslOptions secureSocketClientConnection, SecurityMode security)
		{
			#region Validate parameters
			if(serverName == null)
				throw new ArgumentNullException("serverName", "Hostname cannot be null.");
			serverName = serverName.Trim();
			if(serverName.Length == 0)
				throw new ArgumentException("Hostname cannot be empty.", "serverName");
			if(serverName.StartsWith(Uri.UriSchemeFtp + "://"))
			{
				Uri uri;
				try
				{
					uri = new Uri(serverName);
				}
				catch
				{
					uri = null;
				}
				if(uri != null)
				{
					if(uri.Port != Ftp.DefaultPort && uri.Port != serverPort)
					{
						if(serverPort != Ftp.DefaultPort)
							throw new InvalidOperationException("Two different server ports specified.");
						serverPort = uri.Port;
					}
					serverName = uri.Host;
				}
			}
			if(!ProxySocket.IsValidHost(serverName))
				throw new ArgumentException("Hostname is invalid.", "serverName");
			if(serverPort < 1 || serverPort > 65535)
				throw new ArgumentOutOfRangeException("serverPort", serverPort, "Port is out of range of valid values.");
			#endregion

			Lock();
			connectionParameters = new object[] { serverName, serverPort, security };
			string result;
			try
			{
				try
				{
					// An explicit proxyServer, or a host on the proxy's bypass list, means the
					// FTP-level proxy is skipped. In both cases the connection uses a fresh
					// FtpProxy with no settings.
					if(proxy.IsBypassed(serverName, serverPort) || proxyServer != null)
						sessionProxy = new FtpProxy(); // No proxy.
					else
						sessionProxy = proxy;

					// SITE, USER and OPEN proxies relay FTP commands in plain text, so any TLS
					// mode is rejected for them before anything is sent.
					if(security != SecurityMode.Clear)
						if(sessionProxy.ProxyType == FtpProxyType.Site || sessionProxy.ProxyType == FtpProxyType.User || sessionProxy.ProxyType == FtpProxyType.Open)
							throw new InvalidOperationException("Invalid operation. TLS/SSL cannot be used with FTP proxy.");

					// Set the current state.
					SetState(RemoteFileSystemState.Connecting);

					string proxyName = (proxyServer != null ? proxyServer.ToString() : proxy.ToString());
					TraceEvent(TraceEventType.Information, FtpTraceCategory.Ftp, "Connecting to {0}:{1} through proxy {4} [{2} v{3} (Registered Version)].", serverName, serverPort, "UltimateFtp", GetType().Assembly.GetName().Version, proxyName);
					controlConnection = new FtpConnection(this, proxyServer, serverName, serverPort);

					this.hostName = serverName;
					this.port = serverPort;

					if(security == SecurityMode.Implicit)
					{
						// The options are cloned, so setting HostName for certificate checks does
						// not change the caller's SslOptions. A null value gets fresh defaults.
						secureSocketClientConnection = (secureSocketClientConnection == null ? new SslOptions() : secureSocketClientConnection.Clone());
						if (String.IsNullOrEmpty(secureSocketClientConnection.HostName))
							secureSocketClientConnection.HostName = this.hostName;
						try
						{
							controlConnection.SecureConnection(secureSocketClientConnection);
						}
						catch(SecureSocketException e)
						{
							object data = e.GetData(null);
							string reply;
							// Implicit mode failed during the TLS handshake. If the exception
							// carries the peer's first plain-text reply, that reply is inspected
							// to tell the caller what kind of server answered, so the error can
							// say more than a bare handshake failure.
							if((reply = data as string) != null)
							{
								if(reply.StartsWith("SSH-"))
									throw new FtpException("You are trying to connect to an SSH server that is not supported by UltimateFtp. Please use UltimateSftp or UltimateSshShellTelnet instead. It is available at http://www.vendor.example/component/sftp/", e, FtpExceptionStatus.InvalidResponse);
								// Three digits followed by a space or hyphen is the form of an FTP
								// reply line. Getting one here means the server talks plain FTP on
								// this port and expects explicit negotiation, not a TLS handshake
								// at connect time.
								if (reply.Length >= 4 && Char.IsNumber(reply[0]) && Char.IsNumber(reply[1]) && Char.IsNumber(reply[2]) && (reply[3] == ' ' || reply[3] == '-'))
									throw new FtpException("You are trying to connect to an ordinary FTP or explicitly secured FTP/SSL server using the Implicit FTP/SSL mode. Please use Explicit security mode instead.", e, FtpExceptionStatus.InvalidResponse);
							}
							// Any other handshake failure is rethrown wrapped, with the original
							// as the inner exception.
							throw new SecureSocketException(e.Message, e);
						}

						authMechanism = AccessMode.Write;
						sslOptions = secureSocketClientConnection;
						securityMode = security;
						connectionSecured = true;
					}

					SetState(RemoteFileSystemState.Connected);

					FtpResponse response;
					try
					{
						// Receive the welcome message.
						response = ReadResponse(2);
					}
					catch(FtpException e)
					{
						// A timeout while waiting for the greeting is reported with a hint about
						// security settings. An implicit-TLS client on a plain port, or the
						// reverse, typically sees silence rather than an error. Other FTP failures
						// are only wrapped.
						if(e.Status == FtpExceptionStatus.Timeout)
							throw new FtpException("No welcome message received within the allowed time. It is possible that you have tried to connect to the server with wrong security settings, be sure that the server is an ordinary FTP or explicitly secured FTP/SSL server and your security settings are correct.", e, FtpExceptionStatus.Timeout);
						else
							throw new FtpException(e);
					}

					// The proxy switch below may put a suffix after the login user name and one
					// after the password. Both are reset first so values from an earlier connection
					// on this instance never carry over.
					userNameSuffix = "";
					passwordSuffix = "";

					// The proxy type is captured before the switch because each proxy branch
					// replaces sessionProxy with a fresh FtpProxy. Without this, the type would be
					// lost.
					FtpProxyType actualProxyType = sessionProxy.ProxyType;
					// From here on serverName carries ":port" when the port is not the default
					// one. The SITE, USER, OPEN and HOST commands below all send this combined
					// form.
					if(serverPort != DefaultPort)
						serverName += ":" + serverPort;
					string rawResponse = response.RawResponse;
					switch (actualProxyType)
					{
						// SITE proxy: the target host is named with a SITE command. Its reply
						// replaces the greeting as the response used for server detection and as
						// the method's return value.
						case FtpProxyType.Site:
							WriteCommand("SITE " + serverName);

							//save last response
							response = ReadResponse(2);

							//Not used any more
							sessionProxy = new FtpProxy();
							// Only the proxy type is kept on the new empty proxy. Later code can
							// still tell how the connection was made, while the proxy settings are
							// no longer applied.
							sessionProxy.ProxyType = actualProxyType;
							break;

						// USER proxy: nothing is sent now. The target host is folded into the
						// user name for the later login, for example "@ftp.host:2121".
						case FtpProxyType.User:
							userNameSuffix = "@" + serverName;

							if (!String.IsNullOrEmpty(sessionProxy.UserName))
							{
								// A greeting containing "Blue Coat" marks the proxy as BlueCoat.
								// That type expects the proxy user after the host, separated by a
								// space, for example "@host user". Other proxies get "@user@host",
								// with "@proxyPassword" as a separate suffix when a proxy password
								// is set.
								if (rawResponse.IndexOf("Blue Coat") != -1)
									serverType = ServerType.BlueCoat;

								if (serverType == ServerType.BlueCoat)
									userNameSuffix = "@" + serverName + " " + sessionProxy.UserName;
								else
								{
									userNameSuffix = "@" + sessionProxy.UserName + userNameSuffix;
									if (!String.IsNullOrEmpty(sessionProxy.Password))
										passwordSuffix = "@" + sessionProxy.Password;
								}
							}

							//Not used any more
							sessionProxy = new FtpProxy();
							sessionProxy.ProxyType = actualProxyType;
							break;

						// OPEN proxy: the target host is named with an OPEN command. Its reply
						// replaces the greeting, as in the SITE case.
						case FtpProxyType.Open:
							WriteCommand("OPEN " + serverName);

							//save last response
							response = ReadResponse(2);

							//Not used any more
							sessionProxy = new FtpProxy();
							sessionProxy.ProxyType = actualProxyType;
							break;

						// Direct connection. Feature detection runs here only for implicit TLS,
						// because the channel is already encrypted. For explicit mode it is
						// expected to run after SecureConnect. A greeting from "ICC FTP Service"
						// also suppresses detection here.
						default:
							bool detectFeatures = true;

							if (rawResponse != null)
							{
								if (rawResponse.IndexOf("Microsoft FTP Service (Version 5.0)") >= 0)
									serverType = ServerType.MsFtp5;
								else if (rawResponse.IndexOf("ICC FTP Service") >= 0)
									detectFeatures = false;
							}

							if (security != SecurityMode.Implicit)
								detectFeatures = false;

							if (detectFeatures)
								DetectFeatures();

							// The proxy is cloned so the connection keeps its own copy, and later
							// edits to the public proxy settings do not affect the live session.
							sessionProxy = sessionProxy.Clone();
							break;
					}

					// The greeting is read again because the SITE and OPEN branches replaced the
					// response. Server detection below uses the last reply received, which may be
					// the proxy's.
					rawResponse = response.RawResponse;

					// Checks run in order and the first match wins. The order matters when a
					// greeting contains more than one product name.
					if(rawResponse != null)
					{
						if(rawResponse.IndexOf("Microsoft FTP Service (Version 5.0)") >= 0)
							serverType = ServerType.MsFtp5;
						else if(rawResponse.IndexOf("GlobalSCAPE") >= 0)
							serverType = ServerType.GlobalScape;
						else if(rawResponse.IndexOf("WS_FTP") >= 0)
							serverType = ServerType.WsFtp;
						else if(rawResponse.IndexOf("XFB Gateway") >= 0)
							serverType = ServerType.Xfb;
						else if(rawResponse.IndexOf("zFTPServer") >= 0)
							serverType = ServerType.Zftp;
						else if(rawResponse.IndexOf("Serv-U") >= 0)
							serverType = ServerType.Servu;
						else if(rawResponse.IndexOf("SecureTransport") >= 0)
							serverType = ServerType.Tumbleweed;
						else if(rawResponse.IndexOf("VShell") >= 0)
							serverType = ServerType.VShell;
						else if(rawResponse.IndexOf("Cerberus") >= 0)
							serverType = ServerType.Cerberus;
						else if(rawResponse.IndexOf("Gene6") >= 0)
						{
							serverType = ServerType.Gene6;
							// For Gene6 and vsFTPd, serverVersion records a version band taken from
							// the greeting. Elsewhere it can select server-specific behaviour. The
							// vsFTPd checks go from the most specific version text to a catch-all
							// of 21.
							if(rawResponse.IndexOf("v3.0") >= 0 || rawResponse.IndexOf("v3.1") >= 0)
								serverVersion = 30;
						}
						else if(rawResponse.IndexOf("vsFTPd") >= 0)
						{
							serverType = ServerType.VsFtpd;
							if(rawResponse.IndexOf("vsFTPd 1.") >= 0)
								serverVersion = 10;
							else if(rawResponse.IndexOf("vsFTPd 2.0") >= 0)
								serverVersion = 20;
							else
								serverVersion = 21;
						}
					}

					//HOST <server> <CRLF>
					if((serverFeatures & features & ProtocolFeatures.Mode512) != 0)
					{
						WriteCommand("HOST " + serverName);
						ReadResponse(0);
					}

					// connected is set before the explicit TLS upgrade, because SecureConnect
					// sends commands over the now-connected control channel.
					connected = true;

					if(security == SecurityMode.Explicit)
					{
						// Initiate TLS/SSL connection on the client side.
						SecureConnect(secureSocketClientConnection, secureSocketClientConnection.GetCertificateStatus() == CertificateStatus.Accepted ? AccessMode.Write : AccessMode.ReadWrite);
						securityMode = security;
					}

					FinishedEvent();
					// Unlock here runs only on success. Every failure path below runs
					// ResetConnection and rethrows, and the lock is not released on those paths.
					Unlock();

					result = rawResponse;
				}
				catch(System.Net.Sockets.SocketException e)
				{
					ResetConnection();
					throw new FtpException(e, FtpExceptionStatus.SocketError);
				}
				catch(ProxySocketException e)
				{
					ResetConnection();
					FtpExceptionStatus status;
					switch (e.Status)
					{
						case ProxySocketExceptionStatus.ConnectionFailed		: status = FtpExceptionStatus.ConnectionFailed; break;
						case ProxySocketExceptionStatus.ConnectionClosed		: status = FtpExceptionStatus.ConnectionClosed; break;
						case ProxySocketExceptionStatus.UnknownHost				: status = FtpExceptionStatus.UnknownHost; break;
						default													: status = FtpExceptionStatus.SocketError; break;
					}
					throw new FtpException(e.Message, e, status);
				}
				catch(SecureSocketException e)
				{
					ResetConnection();
					throw new SecureSocketException(e.Message, e);
				}
				catch
				{
					ResetConnection();
					throw;
				}
			}
			catch(Exception e)
			{
				ProcessException(e);
				throw;
			}

			return result;
		}
		#endregion

		public override void CreateDirectory(string remotePath)
		{
			#region Validate parameters
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			#endregion

			Lock();

			try
			{
				EnsureConnected();
				// Creation goes through CreateDirectoryPath under the lock, so another operation
				// on this instance cannot run between its commands.
				CreateDirectoryPath(remotePath);
			}
			catch(Exception e)
			{
				ProcessException(e);
				throw;
			}
			finally
			{
				Unlock();
			}
		}

		public override void DeleteFile(string remotePath)
		{
			#region Validate parameters
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			#endregion

			// This goes straight to SendCommand without taking the lock here.
			SendCommand("DELE " + remotePath);
		}

		public override bool DirectoryExists(string remotePath)
		{
			#region Validate parameters
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			#endregion

			Lock();

			try
			{
				EnsureConnected();
				return (DirectoryExistsFtp(remotePath));
			}
			catch(Exception e)
			{
				ProcessException(e);
				throw;
			}
			finally
			{
				Unlock();
			}
		}
	}
}
