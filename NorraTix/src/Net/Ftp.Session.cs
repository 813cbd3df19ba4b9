using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using Quatezo;
using Quatezo.IO;
using Quatezo.Net;

namespace NorraTix.Net
{
	/// <summary>
	/// The session steps and the public file operations that the other parts of Ftp, its
	/// asynchronous wrappers, its method cache and IRemoteFileSystem call.
	/// </summary>
	public partial class Ftp : FileSystem, IRemoteFileSystem
	{
		// TLS settings of the session: set by implicit and explicit FTPS, used for data connections.
		private SslOptions sslOptions;
		// The local ports that active-mode data connections listen on (SetLocalPortRange).
		internal DefaultSettings localPortRange;
		// Connections made by this source instead of through Proxy, while one is set.
		private INetworkSocketFactory proxyServer;
		private X509Certificate clientCertificate;

		#region Session steps

		/// <summary>
		/// The constructors' last step, after the licence check: the state of an unconnected session.
		/// </summary>
		private void AdditionalConstructor()
		{
			ClearState();
		}

		/// <summary>
		/// Connect's last step: the keep-alive and timeout clocks start from the finished connection.
		/// </summary>
		private void FinishedEvent()
		{
			lastCommandTick = ResetLastTickCount();
		}

		private void EnsureConnected()
		{
			if (!connected || controlConnection == null)
				throw new InvalidOperationException("Not connected to the server.");
		}

		/// <summary>
		/// True when no operation holds the object and no asynchronous call other than one running on
		/// this thread is still running. Called under syncRoot.
		/// </summary>
		private bool CheckPendingOperation()
		{
			if (locked)
				return false;
			AsyncResultEx operation = asyncOperation;
			return operation == null || operation.IsCompleted || operation.IsRunningOnCurrentThread;
		}

		/// <summary>
		/// Throws when nothing has come from the server for longer than Timeout.
		/// </summary>
		internal void CheckTimeouts()
		{
			if (connectionTimeoutMilliseconds > 0 && Environment.TickCount - lastActivityTick > connectionTimeoutMilliseconds)
				throw new FtpException("The operation has timed out.", FtpExceptionStatus.Timeout);
		}

		/// <summary>
		/// Cancel's step for a running transfer, before it is flagged: the transfer loops stop at the
		/// flag and end the transfer (a download with ABOR).
		/// </summary>
		private void ObjectCancel()
		{
			TraceEvent(TraceEventType.Verbose, FtpTraceCategory.Info, "Cancelling the transfer.");
		}

		internal override void CancelTransfer()
		{
			lock (syncRoot)
			{
				if (locked && !cancelRequested)
				{
					ObjectCancel();
					cancelRequested = true;
				}
			}
		}

		/// <summary>
		/// Waits for the server's reply to the last command: a reply of another group than
		/// expectedCode (0 takes any) throws.
		/// </summary>
		internal FtpResponse ReadResponse(int expectedCode)
		{
			ResetLastTickCount();
			FtpResponse response;
			while ((response = TryReadResponse(false)) == null)
			{
				CheckTimeouts();
				Thread.Sleep(1);
			}
			if (expectedCode != 0 && response.codeGroup != expectedCode)
				throw new FtpException(response);
			return response;
		}

		/// <summary>
		/// FEAT: the feature lines, one per line without the leading space, are kept for GetFeature;
		/// the features that the session uses are taken from them.
		/// </summary>
		private void DetectFeatures()
		{
			WriteCommand("FEAT");
			FtpResponse response = ReadResponse(0);
			System.Text.StringBuilder lines = new System.Text.StringBuilder();
			if (response.codeGroup == 2)
			{
				string[] raw = response.RawResponse.Replace("\r", "").Split('\n');
				for (int i = 1; i < raw.Length - 2; i++)
					lines.Append(raw[i].Trim()).Append('\n');
			}
			featureLines = lines.ToString();
			featuresParsed = true;
			serverFeatures = ProtocolFeatures.None;
			if (GetFeature("MLST") != null)
				serverFeatures |= ProtocolFeatures.Mode1;
			if (GetFeature("PRET") != null)
				serverFeatures |= ProtocolFeatures.Mode8;
			string mode = GetFeature("MODE");
			if (mode != null && mode.ToUpperInvariant().IndexOf('Z') >= 0)
				serverFeatures |= ProtocolFeatures.Mode256;
			if (GetFeature("HOST") != null)
				serverFeatures |= ProtocolFeatures.Mode512;
			if (GetFeature("UTF8") != null)
				serverFeatures |= ProtocolFeatures.Mode1024;
			DetectServerType();
		}

		/// <summary>
		/// The data connections of the session are made the way its control connection was.
		/// </summary>
		internal INetworkSocket CreateSocket()
		{
			return proxyServer != null ? proxyServer.CreateSocket() : sessionProxy.CreateSocket(localPortRange);
		}

		private void CreateDirectoryPath(string remotePath)
		{
			WriteCommand("MKD " + QuotePath(remotePath));
			ReadResponse(2);
		}

		/// <summary>
		/// IsDirectory may leave the working directory at the path (CWD), so it is set back.
		/// </summary>
		private bool DirectoryExistsFtp(string remotePath)
		{
			string previousDirectory = workingDirectory;
			if (previousDirectory == null)
			{
				WriteCommand("PWD");
				previousDirectory = FtpResponseParser.ParseQuotedPath(ReadResponse(2).RawResponse);
			}
			if (!IsDirectory(remotePath))
				return false;
			ChangeWorkingDirectory(previousDirectory);
			return true;
		}

		/// <summary>
		/// A download stream closed before its end: ABOR is sent (unless SendAbortCommand is off) and
		/// the transfer's hold on the object ends; the replies still due are read by WaitForAbort
		/// once the data connection is closed.
		/// </summary>
		internal void AbortTransfer(FtpDataStream dataStream, long transferred)
		{
			try
			{
				TraceEvent(TraceEventType.Verbose, FtpTraceCategory.Info, "Aborting the transfer after {0} bytes.", transferred);
				if (!optionFlags.GetNoAbortCommand())
					Abort();
				abortState = 1;
			}
			finally
			{
				if (transferMode != FtpTransferMode.Block)
					currentDataStream = null;
				transferStream = null;
				RaiseTransferProgress(false, false, TransferState.Unknown, null, null, null, null, 0, 0, 0, null);
				Unlock();
			}
		}

		/// <summary>
		/// Reads up to the given number of replies that an aborted transfer leaves (the transfer's own
		/// and the one to ABOR), for at most the abort timeout.
		/// </summary>
		internal void WaitForAbort(int replies)
		{
			int start = Environment.TickCount;
			try
			{
				while (replies > 0 && Environment.TickCount - start < abortTimeout)
				{
					if (controlConnection.ReadResponse() != null)
						replies--;
					else
						Thread.Sleep(1);
				}
			}
			finally
			{
				abortState = 0;
			}
		}

		/// <summary>
		/// Runs the command exchange of a public operation: under the lock, on a connected session,
		/// with an error passed through ProcessException.
		/// </summary>
		private T Locked<T>(Func<T> operation)
		{
			Lock();
			try
			{
				try
				{
					EnsureConnected();
					return operation();
				}
				catch (Exception e)
				{
					ProcessException(e);
					throw;
				}
			}
			finally
			{
				Unlock();
			}
		}

		internal IAsyncResult BeginInvoke(AsyncCallback callback, object state, MethodInfo method, params object[] args)
		{
			return BeginAsync(callback, state, method, args);
		}

		internal object EndInvoke(IAsyncResult asyncResult, MethodBase method)
		{
			return EndAsync(asyncResult, method);
		}

		#endregion

		#region Login and commands

		public void Authenticate(string userName, string password)
		{
			if (userName == null)
				throw new ArgumentNullException("userName");
			if (userName.Length == 0)
				throw new ArgumentException("User name cannot be empty.", "userName");
			Locked<object>(() =>
			{
				authParameters = new object[] { userName, password };
				// Through an FTP USER proxy the target host follows the user name
				// ("user@host"), and the proxy password follows the password.
				WriteCommand("USER " + userName + userNameSuffix);
				FtpResponse response = ReceiveResponse(0);
				if (response.codeGroup == 3)
				{
					SendCommandLogged("PASS " + password + passwordSuffix, "PASS ********");
					response = ReceiveResponse(0);
				}
				if (response.codeGroup != 2)
					throw new FtpException(response);
				this.userName = userName;
				if (!featuresParsed)
					DetectFeatures();
				EnableUtf8();
				EnforceCommandSecurityPolicy();
				return null;
			});
		}

		public void Authenticate(object[] parameters)
		{
			if (parameters == null)
				throw new ArgumentNullException("parameters");
			if (parameters.Length != 2 || !(parameters[0] is string) || !(parameters[1] is string))
				throw new ArgumentException("First item must be the user name, the second item must be the password.", "parameters");
			Authenticate((string)parameters[0], (string)parameters[1]);
		}

		/// <summary>
		/// Sends QUIT (after the Telnet interrupt signal when SendTelnetInterruptSignal is set) and
		/// closes the connection, also when the server does not answer.
		/// </summary>
		public void Disconnect()
		{
			Lock();
			try
			{
				if (connected && controlConnection != null)
				{
					try
					{
						if (!optionFlags.GetNoTelnetInterrupt())
							controlConnection.SendData(new byte[] { 0xFF, 0xF4 });
						WriteCommand("QUIT");
						ReadResponse(0);
					}
					catch (Exception e)
					{
						TraceEvent(TraceEventType.Verbose, FtpTraceCategory.Info, "Error while disconnecting: {0}", e.Message);
					}
				}
			}
			finally
			{
				ResetConnection();
				Unlock();
			}
		}

		/// <summary>
		/// Sends a command and reads its reply, which must be a positive completion (2xx).
		/// </summary>
		public void SendCommand(string command)
		{
			if (command == null)
				throw new ArgumentNullException("command");
			if (command.Length == 0)
				throw new ArgumentException("Command has zero length.", "command");
			ExecuteSimpleCommand(command);
		}

		/// <summary>
		/// Waits for a reply from the server.
		/// </summary>
		public FtpResponse ReadResponse()
		{
			return Locked(() => ReadResponse(0));
		}

		/// <summary>
		/// Sends NOOP, so that the server does not close an idle connection.
		/// </summary>
		public void KeepAlive()
		{
			ExecuteSimpleCommand("NOOP");
		}

		#endregion

		#region File system operations

		public override string GetCurrentDirectory()
		{
			return Locked(() =>
			{
				WriteCommand("PWD");
				string path = FtpResponseParser.ParseQuotedPath(ReadResponse(2).RawResponse);
				workingDirectory = path;
				return path;
			});
		}

		public override void DeleteDirectory(string remotePath)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			SendCommand("RMD " + remotePath);
		}

		public override void Rename(string fromPath, string toPath)
		{
			FileSystemPath.ValidateRemotePath(fromPath, "fromPath");
			FileSystemPath.ValidateRemotePath(toPath, "toPath");
			Locked<object>(() =>
			{
				WriteCommand("RNFR " + fromPath);
				ReceiveResponse(3);
				WriteCommand("RNTO " + toPath);
				ReadResponse(2);
				return null;
			});
		}

		public override bool FileExists(string remotePath)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			return Locked(() => IsFile(remotePath));
		}

		public override long GetFileLength(string remotePath)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			return Locked(() => GetRemoteFileLength(remotePath));
		}

		/// <summary>
		/// The modification time that MDTM reports, in the server's time (UTC by RFC 3659).
		/// </summary>
		public override DateTime GetLastWriteTime(string remotePath)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			return Locked(() =>
			{
				WriteCommand("MDTM " + remotePath);
				return FtpResponseParser.ParseModifiedTime(ReadResponse(2).RawResponse);
			});
		}

		/// <summary>
		/// Sets the modification time with MDTM's two-argument form; a local time is sent as UTC.
		/// </summary>
		public override void SetLastWriteTime(string remotePath, DateTime lastWriteTime)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			if (lastWriteTime.Kind == DateTimeKind.Local)
				lastWriteTime = lastWriteTime.ToUniversalTime();
			SendCommand("MDTM " + lastWriteTime.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture) + " " + remotePath);
		}

		#endregion

		#region Listings

		public override IFileInfoCollection ListDirectory()
		{
			return ListDirectory(null, null, false);
		}

		public override IFileInfoCollection ListDirectory(SearchCondition searchCondition)
		{
			return ListDirectory(null, searchCondition, false);
		}

		public override IFileInfoCollection ListDirectory(SearchCondition searchCondition, bool alwaysIncludeDirectories)
		{
			return ListDirectory(null, searchCondition, alwaysIncludeDirectories);
		}

		public override IFileInfoCollection ListDirectory(string remotePath)
		{
			return ListDirectory(remotePath, null, false);
		}

		public override IFileInfoCollection ListDirectory(string remotePath, SearchCondition searchCondition)
		{
			return ListDirectory(remotePath, searchCondition, false);
		}

		/// <summary>
		/// Lists a directory (the current one when remotePath is null) with MLSD when UseMlst is set
		/// and the server has it, else with LIST, and parses each line. The full names start at the
		/// directory's absolute path.
		/// </summary>
		public override IFileInfoCollection ListDirectory(string remotePath, SearchCondition searchCondition, bool alwaysIncludeDirectories)
		{
			FtpListingCommand command = (serverFeatures & features & ProtocolFeatures.Mode1) != 0 ? FtpListingCommand.Mlsd : FtpListingCommand.List;
			string directory = remotePath;
			if (directory == null || !IsPathRooted(directory))
			{
				string current = workingDirectory ?? GetCurrentDirectory();
				directory = directory == null ? current : FileSystemPath.Combine(current, directory);
			}
			FtpListingCollector collector = new FtpListingCollector(this, searchCondition, alwaysIncludeDirectories, directory, listingHandler, command);
			ReceiveData((command == FtpListingCommand.Mlsd ? "MLSD" : "LIST") + (remotePath == null ? "" : " " + remotePath), null, 0, null, null, collector, 0, false, false);
			collector.Close();
			return collector.GetFileList();
		}

		public override string[] ListName()
		{
			return ListName(null);
		}

		/// <summary>
		/// The names that NLST gives.
		/// </summary>
		public override string[] ListName(string remotePath)
		{
			return ListLines("NLST", FtpListingCommand.Nlst, remotePath);
		}

		public override string[] ListRawName()
		{
			return ListRawName(null);
		}

		/// <summary>
		/// The lines of a LIST listing as the server sends them.
		/// </summary>
		public override string[] ListRawName(string remotePath)
		{
			return ListLines("LIST", FtpListingCommand.List, remotePath);
		}

		private string[] ListLines(string command, FtpListingCommand listingCommand, string remotePath)
		{
			ArrayList lines = new ArrayList();
			LineCollectingStream collector = new LineCollectingStream(this, null, false, remotePath, listingHandler, listingCommand, lines);
			ReceiveData(command + (remotePath == null ? "" : " " + remotePath), null, 0, null, null, collector, 0, false, false);
			collector.Close();
			return (string[])lines.ToArray(typeof(string));
		}

		#endregion

		#region Downloads and uploads

		/// <summary>
		/// Downloads a remote file, from remoteOffset on, into a local file from localOffset on
		/// (the local file is cut there). Returns the bytes received, or -1 when a progress handler
		/// skipped the file.
		/// </summary>
		public long DownloadFile(string remotePath, string localPath, long remoteOffset, long localOffset)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			FileSystemPath.ValidateLocalPath(localPath, "localPath");
			if (remoteOffset < 0)
				throw new ArgumentOutOfRangeException("remoteOffset", remoteOffset, "Argument is out of range of valid values.");
			if (localOffset < 0)
				throw new ArgumentOutOfRangeException("localOffset", localOffset, "Argument is out of range of valid values.");
			using (FileStream stream = new FileStream(localPath, localOffset > 0 ? FileMode.OpenOrCreate : FileMode.Create, FileAccess.Write))
			{
				stream.SetLength(localOffset);
				stream.Seek(localOffset, SeekOrigin.Begin);
				return ReceiveData("RETR " + remotePath, remotePath, -1, DiskFileSystem.Default, localPath, stream, remoteOffset, true, false);
			}
		}

		/// <summary>
		/// Downloads a remote file, from remoteOffset on, into a stream.
		/// </summary>
		public long DownloadFile(string remotePath, Stream outputStream, long remoteOffset)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			if (outputStream == null)
				throw new ArgumentNullException("outputStream", "Stream cannot be null.");
			if (remoteOffset < 0)
				throw new ArgumentOutOfRangeException("remoteOffset", remoteOffset, "Argument is out of range of valid values.");
			return ReceiveData("RETR " + remotePath, remotePath, -1, null, null, outputStream, remoteOffset, true, false);
		}

		public long UploadFile(string localPath, string remotePath)
		{
			return UploadFile(localPath, remotePath, 0, 0, -1);
		}

		/// <summary>
		/// Uploads length bytes (-1: to the end) of a local file from localOffset on into the
		/// remote file from remoteOffset on (REST).
		/// </summary>
		public long UploadFile(string localPath, string remotePath, long localOffset, long remoteOffset, long length)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			return UploadLocalFile("STOR", remotePath, localPath, remoteOffset, localOffset, length, false).Bytes;
		}

		/// <summary>
		/// Uploads length bytes (-1: all) of a stream into the remote file from remoteOffset on.
		/// </summary>
		public long UploadFile(Stream sourceStream, string remotePath, long remoteOffset, long length)
		{
			return UploadStream("STOR", remotePath, null, null, sourceStream, remoteOffset, 0, length, true).Bytes;
		}

		/// <summary>
		/// Uploads a local file under a name that the server chooses (STOU) and returns that name.
		/// </summary>
		public string UploadUniqueFile(string localPath)
		{
			return GetUniqueName(UploadLocalFile("STOU", null, localPath, 0, 0, -1, false));
		}

		public string UploadUniqueFile(Stream sourceStream)
		{
			return GetUniqueName(UploadStream("STOU", null, null, null, sourceStream, 0, 0, -1, true));
		}

		private static string GetUniqueName(TransferResult result)
		{
			return result.Response == null ? null : FtpResponseParser.ParseStouName(result.Response.InfoText);
		}

		public Stream GetDownloadStream(string remotePath)
		{
			return GetDownloadStream(remotePath, SeekOrigin.Begin, 0);
		}

		/// <summary>
		/// A stream that reads the remote file from the given position on; the Ftp object is busy
		/// with the transfer until the stream is closed.
		/// </summary>
		public Stream GetDownloadStream(string remotePath, SeekOrigin origin, long offset)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			long remoteOffset = GetRemoteOffset(remotePath, origin, offset);
			string command = "RETR " + remotePath;
			Lock();
			try
			{
				EnsureConnected();
				currentDataStream = new FtpDownloadStream(this, currentDataStream, command, remoteOffset, 0);
				transferStream = new ThrottledStream(currentDataStream);
				transferStream.SetReadLimit(downloadSpeedLimit);
				TransferData(true, command, currentDataStream, null, null, remoteOffset, 0, TransferState.ReceivingFile, remotePath, null, -1, null);
			}
			catch (Exception e)
			{
				Unlock();
				ProcessException(e);
				throw;
			}
			if (transferMode == FtpTransferMode.ZlibCompressed)
				return new HeaderedDeflateStream(transferStream, System.IO.Compression.CompressionMode.Decompress, false);
			return transferStream;
		}

		public Stream GetUploadStream(string remotePath)
		{
			return GetUploadStream(remotePath, SeekOrigin.Begin, 0);
		}

		/// <summary>
		/// A stream that writes the remote file from the given position on; the Ftp object is busy
		/// with the transfer until the stream is closed.
		/// </summary>
		public Stream GetUploadStream(string remotePath, SeekOrigin origin, long offset)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			long remoteOffset = GetRemoteOffset(remotePath, origin, offset);
			string command = "STOR " + remotePath;
			Lock();
			try
			{
				EnsureConnected();
				currentDataStream = new FileTransferStream(this, currentDataStream, command, remoteOffset, -1, remotePath);
				transferStream = new ThrottledStream(currentDataStream);
				transferStream.SetWriteLimit(uploadSpeedLimit);
				TransferData(false, command, currentDataStream, null, null, remoteOffset, 0, TransferState.Uploading, remotePath, null, -1, null);
			}
			catch (Exception e)
			{
				Unlock();
				ProcessException(e);
				throw;
			}
			if (transferMode == FtpTransferMode.ZlibCompressed)
				return new HeaderedDeflateStream(transferStream, System.IO.Compression.CompressionMode.Compress, false);
			return transferStream;
		}

		/// <summary>
		/// The offset from the start of the remote file; from its end it is counted on its length.
		/// </summary>
		private long GetRemoteOffset(string remotePath, SeekOrigin origin, long offset)
		{
			if (origin == SeekOrigin.End)
				offset += GetFileLength(remotePath);
			if (offset < 0)
				throw new ArgumentOutOfRangeException("offset", offset, "Argument is out of range of valid values.");
			return offset;
		}

		#endregion
	}
}
