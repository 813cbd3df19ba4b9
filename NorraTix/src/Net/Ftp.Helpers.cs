/*
 * Helpers for the partial Ftp class that sit between the public operations and the control
 * connection: commands go out through WriteCommand, and ReceiveResponse polls for the reply,
 * updates the connection state and can demand a reply group. Server quirks are learned once per
 * session and kept in fields: DetectServerType, the MDTM and SIZE probes, and the SIZE and PRET
 * support flags. IsFile, IsDirectory, GetFileInfo and GetRemoteFileLength read these fields to
 * choose between MLST, MDTM/SIZE, CWD and a directory listing. ReceiveData takes the lock with
 * Lock and copies the data stream into the destination, while FinishTransfer checks the closing
 * reply and ends with Unlock. ClearState returns every one of these fields to its unprobed value.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Quatezo.Diagnostics;
using Quatezo.IO;
using Quatezo.Net;

namespace NorraTix.Net
{
	public partial class Ftp: FileSystem, IRemoteFileSystem
	{
		/// <summary>
		/// Identifies the server family from the FEAT text and a few probe commands, in this order:
		/// SITE ABOUT if it is advertised, then SYST when CLNT is listed bare, then the exact AUTH
		/// feature value. A match sets serverType, and the first two matches also return at once.
		/// If nothing matches, serverType keeps its previous value.
		/// </summary>
		private void DetectServerType()
		{
			FtpResponse response;
			// Wrapping the value in semicolons lets ";ABOUT;" match only a whole token. A missing
			// SITE feature gives null, which concatenates as empty, so the result is ";;". The
			// Tumbleweed test below relies on that.
			string siteFeatures = (";" + GetFeature("SITE") + ";").ToUpper();
			if (siteFeatures.IndexOf(";ABOUT;") >= 0)
			{
				WriteCommand("SITE ABOUT");
				response = ReceiveResponse(0);
				if (response.codeGroup == 2 && response.RawResponse.IndexOf("Nofeel FTP") >= 0)
				{
					serverType = ServerType.Nofeel;
					return;
				}
			}
			// GetFeature returns "" only when CLNT is listed with no parameter, so SYST is sent
			// only in that case, and never for Gene6.
			if (GetFeature("CLNT") == "" && serverType != ServerType.Gene6)
			{
				WriteCommand("SYST");
				response = ReceiveResponse(0);
				if (response.codeGroup == 2 && response.RawResponse.IndexOf("FileZilla") >= 0)
				{
					serverType = ServerType.FileZilla;
					return;
				}
			}
			string authenticationSecurityMechanisms = GetFeature("AUTH");
			if (authenticationSecurityMechanisms != null)
			{
				// This is an exact string comparison, so the mechanisms must appear in this order
				// and end with a semicolon to count as MS FTP 7.
				if (authenticationSecurityMechanisms == "TLS;TLS-C;SSL;TLS-P;")
				{
					WriteCommand("SITE");
					response = ReceiveResponse(0);
					if (response.codeGroup == 2 && response.RawResponse.IndexOf("DIRSTYLE") >= 0)
						serverType = ServerType.MsFtp7;
				}
				else if (authenticationSecurityMechanisms == "" && siteFeatures == ";;" && GetFeature("SYST") == "" && GetFeature("QUIT") == "")
				{
					WriteCommand("SITE FEAT");
					response = ReceiveResponse(0);
					if (response.codeGroup == 2 && response.RawResponse.IndexOf("FEATURES") >= 0)
					{
						serverType = ServerType.Tumbleweed;
						return;
					}
				}
			}
		}
		/// <summary>
		/// UTF-8 is requested only when Mode1024 is set both in the server's advertised features
		/// and in the client's allowed features. Gene6 first receives a CLNT command, and its reply
		/// is ignored. utf8Enabled follows the OPTS reply, and GetEncoding reads it.
		/// </summary>
		private void EnableUtf8()
		{
			if ((serverFeatures & features & ProtocolFeatures.Mode1024) == 0)
			{
				utf8Enabled = false;
				return;
			}
			if (serverType == ServerType.Gene6)
			{
				WriteCommand("CLNT UltimateFtp");
				ReceiveResponse(0);
			}
			WriteCommand("OPTS UTF8 ON");
			utf8Enabled = ReceiveResponse(0).codeGroup == 2;
		}
		/// <summary>
		/// Decides in stages. MLST gives the type fact directly. Otherwise, when the MDTM probe
		/// showed MDTM works on directories and the SIZE probe showed SIZE fails on them, the two
		/// replies decide. As a last resort, the result of ChangeWorkingDirectory is used.
		/// </summary>
		private bool IsDirectory(string path)
		{
			FtpResponse response;
			// Gene6 uses MLST only when serverVersion is 32 or more; other servers use it whenever
			// bit 1 is enabled on both sides.
			if (serverType != ServerType.Gene6 || serverType == ServerType.Gene6 && serverVersion >= 32)
			{
				// Once MLST is used, any reply other than 250 with type "dir" yields false, and no
				// other method is tried.
				if ((serverFeatures & features & ProtocolFeatures.Mode1) != 0)
				{
					WriteCommand("MLST " + QuotePath(path));
					response = ReceiveResponse(0);
					return response.Code == 250 && FtpListParser.ParseTypeFact(FtpResponseParser.ParseMlstLine(response.RawResponse)) == "dir";
				}
			}
			// Switch to binary before SIZE is sent. currentTransferType caches the last type set
			// and is -1 after ClearState.
			if (currentTransferType != (int)FtpTransferType.Binary)
				SetTransferType(FtpTransferType.Binary);
			CheckSizeSupport();
			CheckMdtmSupport();
			// Error means "MDTM ." succeeded, so MDTM also answers for directories. Off means SIZE
			// was refused on ".", so SIZE answers only for files.
			if (mdtmProbe == Verbosity.Error && sizeProbe == Verbosity.Off)
			{
				// On FileZilla the root path skips this test and goes straight to the CWD check.
				if (serverType != ServerType.FileZilla || path != "/")
				{
					WriteCommand("MDTM " + path);
					response = ReceiveResponse(0);
					// A 500 means the command is unknown and falls through to CWD. Any other
					// failure means the path does not exist. After MDTM succeeds, a successful
					// SIZE means a file; a non-500 failure means a directory.
					if (response.Code != 500)
					{
						if (response.codeGroup != 2)
							return false;
						WriteCommand("SIZE " + path);
						response = ReceiveResponse(0);
						if (response.codeGroup == 2)
							return false;
						if (response.Code != 500)
							return true;
					}
				}
			}
			// The last resort: the path is treated as a directory when changing into it succeeds.
			return ChangeWorkingDirectory(path);
		}
		/// <summary>
		/// The state change and its event happen only once, under syncRoot. After that, Lock throws
		/// ObjectDisposedException for any waiting caller. Only an explicit dispose calls
		/// ResetConnection; the finalizer path only clears fields.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			RemoteFileSystemState previousState;
			lock (syncRoot)
			{
				if (connectionState != RemoteFileSystemState.Disposed)
				{
					previousState = connectionState;
					connectionState = RemoteFileSystemState.Disposed;
					OnStateChanged(new RemoteFileSystemStateChangedEventArgs(previousState, RemoteFileSystemState.Disposed));
				}
			}
			if (disposing)
			{
				ResetConnection();
				return;
			}
			ClearState();
		}
		/// <summary>
		/// Copies the reply data of receiveCommand into destinationStream and returns the byte
		/// count. It returns -1 when a progress handler skips the file. A fileLength of -1 means
		/// unknown and is looked up only when progress is needed.
		/// </summary>
		internal long ReceiveData(string receiveCommand, string serverFileValue, long fileLength, FileSystem destinationFileSystem, string destinationPath, Stream destinationStream, long beginOffset, bool raiseEvents, bool ignoreFloatingNotifications)
		{
			if (NeedProgression && fileLength == -1)
				fileLength = GetFileLength(serverFileValue);
			// Converts the length into the remaining amount. For example, a 1000-byte file resumed
			// at 300 gives 700. A length at or below the offset is left unchanged.
			if (fileLength > beginOffset)
				fileLength -= beginOffset;
			long result;
			LineCollectingStream lineStream = destinationStream as LineCollectingStream;
			// Only RETR counts as a file reception. For "RETR /a/b.txt", remotePath is "/a/b.txt".
			// Listing commands raise no progress events.
			bool fileReception = receiveCommand.StartsWith("RETR ");
			string remotePath = fileReception ? receiveCommand.Substring(5) : null;
			FileSystemProgressEventArgs args;
			// The handler of this event can set Skip, which returns before any data command is
			// sent, or replace SourcePath.
			if (fileReception && raiseEvents)
			{
				args = new FileSystemProgressEventArgs(null, TransferState.FileIsNewerOrSameDateSize, 0, 0, this, remotePath, null, destinationFileSystem, destinationPath, null, null, beginOffset, 0, fileLength, destinationStream);
				OnProgress(args);
				if (args.Skip)
					return -1;
				serverFileValue = args.SourcePath;
			}
			// Only a failure while the transfer starts releases the lock here. On success the lock
			// stays held when this method returns; FinishTransfer ends with Unlock.
			Lock();
			try
			{
				// In Block mode the previous currentDataStream is passed in so the new download
				// stream can reuse it. ThrottledStream then applies both speed limits.
				currentDataStream = new FtpDownloadStream(this, currentDataStream, receiveCommand, beginOffset, 0);
				transferStream = new ThrottledStream(currentDataStream);
				transferStream.SetReadLimit(downloadSpeedLimit);
				transferStream.SetWriteLimit(uploadSpeedLimit);
				TransferData(true, receiveCommand, currentDataStream, destinationFileSystem, destinationPath, beginOffset, 0, ignoreFloatingNotifications ? TransferState.ReceivingAbortRequested : TransferState.ReceivingFile, remotePath, null, fileLength, destinationStream);
			}
			catch (Exception exception)
			{
				Unlock();
				ProcessException(exception);
				throw;
			}
			Stream stream = transferStream;
			// In zlib mode the data is inflated above the throttle, so the speed limit counts
			// compressed bytes.
			if (transferMode == FtpTransferMode.ZlibCompressed)
				stream = new HeaderedDeflateStream(stream, CompressionMode.Decompress, false);
			try
			{
				try
				{
					long bytesReceived = 0;
					bool aborting = false;
					// The loop ends on end of data, on a cancelled LineCollectingStream, or when
					// cancelRequested is seen under syncRoot. Only the last of these turns into a
					// Cancelled exception; the other two return the bytes received so far.
					for (; ; )
					{
						// downloadBlockSize is used as the read size for downloadBuffer, so it must
						// not exceed the buffer length.
						int bytesRead = stream.Read(downloadBuffer, 0, downloadBlockSize);
						if (bytesRead == 0)
							break;
						destinationStream.Write(downloadBuffer, 0, bytesRead);
						bytesReceived += bytesRead;
						// Refreshes lastActivityTick for each block, so the timestamp follows the
						// data flow as well as the control replies.
						ResetLastTickCount();
						if (fileReception)
						{
							args = new FileSystemProgressEventArgs(null, ignoreFloatingNotifications ? TransferState.ReceivingAbortRequested : TransferState.ReceivingFile, bytesReceived, bytesRead, this, remotePath, null, destinationFileSystem, destinationPath, null, null, beginOffset, 0, fileLength, destinationStream);
							OnProgress(args);
						}
						if (lineStream != null && lineStream.IsCancelled)
							break;
						lock (syncRoot)
						{
							if (cancelRequested)
							{
								aborting = true;
								break;
							}
						}
					}
					if (aborting)
						throw new FileOperationException("The operation was cancelled.", FileOperationExceptionStatus.Cancelled);
					result = bytesReceived;
				}
				catch (Exception exception)
				{
					ProcessException(exception);
					throw;
				}
			}
			finally
			{
				// The throttled stream is closed and cleared on every exit path, including a
				// cancel.
				if (transferStream != null)
				{
					transferStream.Close();
					transferStream = null;
				}
				// In Block mode the download stream stays in currentDataStream for reuse; other
				// modes drop it.
				if (transferMode != FtpTransferMode.Block)
					currentDataStream = null;
			}
			// The final ReceivedFile event carries the total byte count and is raised only for
			// RETR with raiseEvents set.
			if (fileReception)
			{
				if (raiseEvents)
				{
					args = new FileSystemProgressEventArgs(null, TransferState.ReceivedFile, result, 0, this, remotePath, null, destinationFileSystem, destinationPath, null, null, beginOffset, 0, fileLength, destinationStream);
					OnProgress(args);
				}
			}
			return result;
		}
		/// <summary>
		/// Checks the reply that ends a transfer. A preliminary 1xx reply is followed by a read of
		/// the final reply. A non-2xx reply throws FtpException unless a SIZE check confirms the
		/// expected length for a known server quirk. Whatever happens, the finally block clears the
		/// stream fields, raises a reset progress event and calls Unlock.
		/// </summary>
		internal void FinishTransfer(FtpDataStream dataStream, FtpResponse response, string command, long expectedLength, string remotePath, bool serverEndedUpload)
		{
			try
			{
				if (response.codeGroup == 1)
				{
					// Leaving early here still runs the finally block, so the lock is released.
					if (connectionState != RemoteFileSystemState.Transmitting)
						return;
					response = ReceiveResponse(0);
				}
				bool transferComplete = false;
				if (response.codeGroup != 2)
				{
					this.TraceEvent(TraceEventType.Verbose, FtpTraceCategory.Info, "Error code received after transferring data: {0}.", response.Code);
					// For FileZilla, a 426 on an upload other than APPE is accepted when SIZE
					// reports exactly expectedLength. For example, 5000 expected and 5000 reported
					// counts as complete, while 4096 throws.
					if (serverType == ServerType.FileZilla && response.Code == 426 && dataProtection == ConnectionPhase.Connecting && transferState == TransferState.SendingFile && remotePath != null && !optionFlags.AllDataTransferred() && !command.StartsWith("APPE "))
					{
						WriteCommand("SIZE " + remotePath);
						FtpResponse sizeResponse = ReceiveResponse(0);
						if (sizeResponse.codeGroup == 2 && FtpResponseParser.ParseSize(sizeResponse.RawResponse) == expectedLength)
							transferComplete = true;
					}
					else if (serverType == ServerType.Cerberus && response.Code == 550 && dataProtection == ConnectionPhase.Connecting && transferState == TransferState.ReceivingFile && !optionFlags.AllDataTransferred() && command.StartsWith("RETR "))
					{
						// The RETR command text is turned into SIZE for the same path, so the
						// Cerberus 550 is checked against the file's real size.
						WriteCommand(command.Replace("RETR ", "SIZE "));
						FtpResponse sizeResponse = ReceiveResponse(0);
						if (sizeResponse.codeGroup == 2 && FtpResponseParser.ParseSize(sizeResponse.RawResponse) == expectedLength)
							transferComplete = true;
					}
					if (!transferComplete)
						throw new FtpException(response);
				}
				if (serverEndedUpload)
				{
					this.TraceEvent(TraceEventType.Verbose, FtpTraceCategory.Info, "The server has ended the upload operation.");
					// Even after a good reply, an upload that the server ended is reported as a
					// socket error with native code 10054.
					throw new SocketException(10054);
				}
				this.TraceEvent(TraceEventType.Verbose, FtpTraceCategory.Info, "Data transfer completed.");
				// When commands were pipelined under AllDataTransferred, leftover replies are read
				// and discarded while HasPendingData(500000) reports input, and the counter is
				// then reset.
				if (optionFlags.AllDataTransferred() && pendingCommands > 0)
				{
					while (controlConnection.HasPendingData(500000))
						controlConnection.DrainInput();
					pendingCommands = 0;
				}
				// With dataProtection at Connecting, the closing reply is taken from the data
				// stream.
				if (dataProtection == ConnectionPhase.Connecting)
					lastResponse = dataStream.GetServerResponse();
			}
			finally
			{
				try
				{
					if (transferMode != FtpTransferMode.Block)
						currentDataStream = null;
					transferStream = null;
					RaiseTransferProgress(false, false, TransferState.Unknown, null, null, null, null, 0, 0, 0, null);
				}
				finally
				{
					Unlock();
				}
			}
		}
		/// <summary>
		/// Every command except NOOP waits in 70 ms steps while commandBusy is set. The command
		/// then runs under Lock and must get a 2xx reply, or ReceiveResponse throws.
		/// </summary>
		private FtpResponse ExecuteSimpleCommand(string command)
		{
			if (command != "NOOP")
			{
				while (commandBusy)
					Thread.Sleep(70);
			}
			Lock();
			try
			{
				EnsureConnected();
				WriteCommand(command);
				return ReceiveResponse(2);
			}
			catch (Exception e)
			{
				ProcessException(e);
				throw;
			}
			finally
			{
				Unlock();
			}
		}
		/// <summary>
		/// Uses MLST when both sides allow it. Otherwise it uses SIZE unless SIZE is known to be
		/// unsupported, and finally a listing of the parent directory filtered by name.
		/// </summary>
		private bool IsFile(string path)
		{
			FtpResponse response;
			if ((serverFeatures & features & ProtocolFeatures.Mode1) != 0)
			{
				WriteCommand("MLST " + QuotePath(path));
				response = ReceiveResponse(0);
				return response.Code == 250 && FtpListParser.ParseTypeFact(FtpResponseParser.ParseMlstLine(response.RawResponse)) == "file";
			}
			if (currentTransferType != (int)FtpTransferType.Binary)
				SetTransferType(FtpTransferType.Binary);
			if (sizeCommandSupport != ConnectionPhase.Closed)
			{
				CheckSizeSupport();
				WriteCommand("SIZE " + path);
				response = ReceiveResponse(0);
				if (response.codeGroup == 2 && sizeProbe == Verbosity.Off)
				{
					sizeCommandSupport = ConnectionPhase.Connecting;
					return true;
				}
				// A 500, or a 5xx reply saying "is not support", marks SIZE as unsupported for the
				// rest of the session and falls through to the listing.
				if (response.Code == 500 || (response.codeGroup == 5 && response.InfoText.IndexOf("is not support") != -1))
				{
					sizeCommandSupport = ConnectionPhase.Closed;
				}
				else
				{
					if (response.Code == 550)
						return false;
					return sizeProbe != Verbosity.Off && !ChangeWorkingDirectory(path);
				}
			}
			// Splits at the last separator. "/pub/a.txt" gives directory "/pub" and name "a.txt",
			// "/a.txt" gives "/", and "a.txt" is listed in the current directory.
			int separatorIndex = path.LastIndexOfAny(FileSystemPath.WindowsDirectorySeparators);
			string previousDirectory = null;
			string name;
			string directory;
			FtpFileInfoCollection listing;
			bool result;
			try
			{
				if (separatorIndex == -1)
				{
					name = path;
				}
				else
				{
					directory = separatorIndex == 0 ? path[0].ToString() : path.Substring(0, separatorIndex);
					name = path.Substring(separatorIndex + 1);
					// The working directory from PWD is cached in workingDirectory so later
					// lookups skip PWD.
					if (workingDirectory == null)
					{
						WriteCommand("PWD");
						previousDirectory = FtpResponseParser.ParseQuotedPath(ReceiveResponse(2).RawResponse);
						workingDirectory = previousDirectory;
					}
					else
						previousDirectory = workingDirectory;
					// previousDirectory stays non-null only when a CWD was really sent, so the
					// finally block changes back only in that case.
					if (directory != previousDirectory)
					{
						WriteCommand("CWD " + directory);
						ReceiveResponse(2);
					}
					else
						previousDirectory = null;
				}
				// With fileTransferActive set, Lock returns at once and ProcessException skips its
				// work. This lets ListDirectory run nested inside the caller's command sequence.
				fileTransferActive = true;
				listing = (FtpFileInfoCollection) ListDirectory(new NameSearchCondition(name));
				// Any entry that matches the name counts; the entry's type is not checked.
				result = listing.Count != 0;
			}
			finally
			{
				if (previousDirectory != null)
				{
					WriteCommand("CWD " + previousDirectory);
					ReceiveResponse(2);
				}
				fileTransferActive = false;
			}
			return result;
		}
		/// <summary>
		/// Returns null when the control socket looks alive and a SocketException when it does not.
		/// Errors other than a failed connect are passed through ProcessException and rethrown.
		/// </summary>
		private SocketException CheckConnection()
		{
			Lock();
			SocketException result;
			try
			{
				try
				{
					EnsureConnected();
					INetworkSocket controlSocket = controlConnection.GetSocket();
					NetworkSocket tcpConnection = controlSocket as NetworkSocket;
					if (tcpConnection == null)
					{
						// Sockets that are not a NetworkSocket cannot be probed this way, so
						// their reported state is trusted instead.
						if (controlSocket.GetConnectionState() != SocketState.Connected)
							return new SocketException(10054);
						return null;
					}
					// A zero-byte non-blocking send tests the socket. Native code 10035 is
					// tolerated; any other error resets the connection and is returned.
					Socket socket = tcpConnection.Socket;
					bool blocking = socket.Blocking;
					try
					{
						socket.Blocking = false;
						socket.Send(new byte[1], 0, 0, SocketFlags.None);
					}
					catch (SocketException socketException)
					{
						int errorCode = socketException.NativeErrorCode;
						if (errorCode != 10035)
						{
							ResetConnection();
							return socketException;
						}
					}
					socket.Blocking = blocking;
					result = null;
				}
				catch (Exception exception)
				{
					ProcessException(exception);
					throw;
				}
			}
			finally
			{
				Unlock();
			}
			return result;
		}
		/// <summary>
		/// UTF-8 is used once OPTS UTF8 ON has succeeded; otherwise the configured encoding
		/// applies.
		/// </summary>
		internal Encoding GetEncoding()
		{
			if (utf8Enabled)
				return Encoding.UTF8;
			return encoding;
		}
		/// <summary>
		/// Searches the multi-line FEAT text for a line that starts with the name, ignoring case.
		/// It returns null when FEAT was not read or the name is absent, "" when the name stands
		/// alone, and otherwise the text after the first space. For example, "AUTH TLS;SSL" gives
		/// "TLS;SSL".
		/// </summary>
		private string GetFeature(string featureName)
		{
			if (featureLines == null)
				return null;
			string pattern = "^{0}(?:\\x20(.*))?$";
			Match match = new Regex(string.Format(CultureInfo.InvariantCulture, pattern, featureName), RegexOptions.IgnoreCase | RegexOptions.Multiline).Match(featureLines);
			if (!match.Success)
				return null;
			return match.Result("$1");
		}
		/// <summary>
		/// Returns the size from SIZE while SIZE may be supported. A failure other than
		/// "unsupported" throws FtpException. After the fallback, the length of the first entry in
		/// the parent-directory listing is used, and an empty listing throws "not found".
		/// </summary>
		private long GetRemoteFileLength(string path)
		{
			FtpResponse response;
			if (sizeCommandSupport != ConnectionPhase.Closed)
			{
				if (currentTransferType != (int)FtpTransferType.Binary)
					SetTransferType(FtpTransferType.Binary);
				WriteCommand("SIZE " + path);
				response = ReceiveResponse(0);
				if (response.codeGroup == 2)
				{
					sizeCommandSupport = ConnectionPhase.Connecting;
					return FtpResponseParser.ParseSize(response.RawResponse);
				}
				if (response.Code == 500 || (response.codeGroup == 5 && response.InfoText.IndexOf("is not support") != -1))
				{
					sizeCommandSupport = ConnectionPhase.Closed;
				}
				else
					throw new FtpException(response);
			}
			int separatorIndex = path.LastIndexOfAny(FileSystemPath.WindowsDirectorySeparators);
			string previousDirectory = null;
			string name, directory;
			FtpFileInfoCollection listing;
			long length;
			try
			{
				if (separatorIndex == -1)
				{
					name = path;
				}
				else
				{
					directory = separatorIndex == 0 ? path[0].ToString() : path.Substring(0, separatorIndex);
					name = path.Substring(separatorIndex + 1);
					if (workingDirectory == null)
					{
						WriteCommand("PWD");
						previousDirectory = FtpResponseParser.ParseQuotedPath(ReceiveResponse(2).RawResponse);
						workingDirectory = previousDirectory;
					}
					else
						previousDirectory = workingDirectory;
					if (directory != previousDirectory)
					{
						WriteCommand("CWD " + directory);
						ReceiveResponse(2);
					}
					else
						previousDirectory = null;
				}
				fileTransferActive = true;
				listing = (FtpFileInfoCollection) ListDirectory(new NameSearchCondition(name));
				if (listing.Count == 0)
					throw new FtpException(string.Format("'{0}' not found", path));
				length = listing[0].Length;
			}
			finally
			{
				if (previousDirectory != null)
				{
					WriteCommand("CWD " + previousDirectory);
					ReceiveResponse(2);
				}
				fileTransferActive = false;
			}
			return length;
		}
		/// <summary>
		/// Returns null for a missing path. It tries MLST first, where 550 means missing and 500
		/// falls through. Next come MDTM and SIZE, read according to their probe results. Remaining
		/// unknowns are settled by CWD or a listing, and a new FtpFileInfo is built from the
		/// result.
		/// </summary>
		public override IFileInfo GetFileInfo(string remotePath)
		{
			FtpResponse response = null;
			if (serverType != ServerType.Gene6 || serverType == ServerType.Gene6 && serverVersion >= 32)
			{
				if ((serverFeatures & features & ProtocolFeatures.Mode1) != 0)
				{
					WriteCommand("MLST " + QuotePath(remotePath));
					response = ReceiveResponse(0);
					if (response.Code != 500)
					{
						if (response.Code == 550)
							return null;
						if (response.Code != 250)
							throw new FtpException(response);
						return FtpFileInfo.FromListing(this, FtpResponseParser.ParseMlstLine(response.RawResponse), FtpListingCommand.Mlsd);
					}
				}
			}
			if (currentTransferType != (int)FtpTransferType.Binary)
				SetTransferType(FtpTransferType.Binary);
			CheckSizeSupport();
			CheckMdtmSupport();
			// In this method ConnectionPhase is used as three states: Connected means unknown,
			// Connecting means yes, and Closed means no.
			ConnectionPhase isFile = ConnectionPhase.Connected;
			ConnectionPhase exists = ConnectionPhase.Connected;
			long length = 0;
			DateTime lastWriteTimeUtc = DateTime.MinValue;
			// MDTM is skipped when the probe found it unsupported (Trace). With Off, success means
			// a file and failure means not a file. With Error, success means the item exists and
			// failure means it does not. On success the modification time is also kept.
			if (mdtmProbe != Verbosity.Trace)
			{
				WriteCommand("MDTM " + remotePath);
				response = ReceiveResponse(0);
				if (response.codeGroup == 2)
				{
					if (mdtmProbe == Verbosity.Off)
						isFile = ConnectionPhase.Connecting;
					exists = ConnectionPhase.Connecting;
					lastWriteTimeUtc = FtpResponseParser.ParseModifiedTime(response.RawResponse);
				}
				else if (mdtmProbe == Verbosity.Off)
					isFile = ConnectionPhase.Closed;
				else if (mdtmProbe == Verbosity.Error)
					exists = ConnectionPhase.Closed;
			}
			bool listBasedOnSize = false;
			// sizeProbe is read as for MDTM: Off means SIZE succeeds only on files, Error means
			// it works on both.
			if (exists != ConnectionPhase.Closed && sizeProbe != Verbosity.Trace)
			{
				listBasedOnSize = true;
				WriteCommand("SIZE " + remotePath);
				response = ReceiveResponse(0);
				if (response.codeGroup == 2)
				{
					if (sizeProbe == Verbosity.Off)
						isFile = ConnectionPhase.Connecting;
					exists = ConnectionPhase.Connecting;
					length = FtpResponseParser.ParseSize(response.RawResponse);
				}
				else if (sizeProbe == Verbosity.Off)
					isFile = ConnectionPhase.Closed;
				else if (sizeProbe == Verbosity.Error)
					exists = ConnectionPhase.Closed;
			}
			// When the probe-based SIZE was skipped and something is still unknown, SIZE is tried
			// as a plain existence and length check, which also updates sizeCommandSupport.
			if (!listBasedOnSize)
			{
				if (exists == ConnectionPhase.Connected || isFile == ConnectionPhase.Connected)
				{
					if (sizeCommandSupport != ConnectionPhase.Closed)
					{
						WriteCommand("SIZE " + remotePath);
						response = ReceiveResponse(0);
						if (response.codeGroup == 2)
						{
							sizeCommandSupport = ConnectionPhase.Connecting;
							exists = ConnectionPhase.Connecting;
							length = FtpResponseParser.ParseSize(response.RawResponse);
						}
						else if (response.Code == 500 || (response.codeGroup == 5 && response.InfoText.IndexOf("is not support") != -1))
						{
							sizeCommandSupport = ConnectionPhase.Closed;
						}
					}
				}
			}
			// Runs when existence is unknown, or when the item may exist but its type is unknown.
			// The first pass tries CWD. A second pass, or unsupported SIZE, lists the parent
			// directory and takes the first entry's type and length.
			if (exists == ConnectionPhase.Connected || (exists != ConnectionPhase.Closed && isFile == ConnectionPhase.Connected))
			{
				bool listDirectoryAgain = false;
				for (; ; )
				{
					if (sizeCommandSupport == ConnectionPhase.Closed || listDirectoryAgain)
					{
						// use directory listing because SIZE is not supported
						int lastDirectorySeparatorCharacterIndex = remotePath.LastIndexOfAny(FileSystemPath.WindowsDirectorySeparators);
						string previousDirectory = null;
						try
						{
							string directory;
							string name;
							if (lastDirectorySeparatorCharacterIndex == -1)
							{
								name = remotePath;
							}
							else
							{
								directory = lastDirectorySeparatorCharacterIndex == 0 ? remotePath[0].ToString() : remotePath.Substring(0, lastDirectorySeparatorCharacterIndex);
								name = remotePath.Substring(lastDirectorySeparatorCharacterIndex + 1);
								if (workingDirectory == null)
								{
									WriteCommand("PWD");
									previousDirectory = FtpResponseParser.ParseQuotedPath(ReceiveResponse(2).RawResponse);
									workingDirectory = previousDirectory;
								}
								else
									previousDirectory = workingDirectory;
								if (directory != previousDirectory)
								{
									WriteCommand("CWD " + directory);
									ReceiveResponse(2);
								}
								else
									previousDirectory = null;
							}
							fileTransferActive = true;
							FtpFileInfoCollection listing = (FtpFileInfoCollection) ListDirectory(new NameSearchCondition(name));
							if (listing.Count == 0)
								exists = ConnectionPhase.Closed;
							else
							{
								exists = ConnectionPhase.Connecting;
								FtpFileInfo targetFileInfo = listing[0];
								isFile = targetFileInfo.IsFile ? ConnectionPhase.Connecting : ConnectionPhase.Closed;
								length = targetFileInfo.Length;
							}
						}
						finally
						{
							if (previousDirectory != null)
							{
								WriteCommand("CWD " + previousDirectory);
								ReceiveResponse(2);
							}
							fileTransferActive = false;
						}
						break;
					}
					if (ChangeWorkingDirectory(remotePath))
					{
						exists = ConnectionPhase.Connecting;
						isFile = ConnectionPhase.Closed;
						break;
					}
					// CWD failed and the item is already known not to be a file, so it does not
					// exist.
					if (isFile == ConnectionPhase.Closed)
					{
						exists = ConnectionPhase.Closed;
						break;
					}
					// CWD failed on an item that is known to exist, so it is taken to be a file.
					if (exists == ConnectionPhase.Connecting)
					{
						isFile = ConnectionPhase.Connecting;
						break;
					}
					listDirectoryAgain = true;
				}
			}
			// Null is returned only when a reply established that the item is missing. If
			// existence or type is still unknown, the method throws.
			if (exists == ConnectionPhase.Closed && response != null)
				return null;
			if (exists != ConnectionPhase.Connecting || isFile == ConnectionPhase.Connected)
				throw new FtpException("This FTP file system does not support necessary commands to determine whether this FTP item exists or not.", FtpExceptionStatus.OperationFailed);
			if (isFile == ConnectionPhase.Closed)
				length = 0;
			// Directories report length 0. The name comes from the path with trailing separators
			// removed, so "/pub/dir/" gives "dir".
			return new FtpFileInfo(this, remotePath, Path.GetFileName(remotePath.TrimEnd(FileSystemPath.WindowsDirectorySeparators)), length, isFile != ConnectionPhase.Closed ? FtpFileType.File : FtpFileType.Directory, lastWriteTimeUtc, null, null, null, null);
		}
		/// <summary>
		/// A one-time probe that runs while mdtmProbe is still Warning. "MDTM ." on a 2xx sets
		/// Error (MDTM works on directories). A 500, or a 5xx reply saying "not supported", sets
		/// Trace (unsupported). A 550 sets Off (MDTM works only on files). Any other reply keeps
		/// Warning, so the probe runs again on the next call.
		/// </summary>
		private void CheckMdtmSupport()
		{
			if (mdtmProbe == Verbosity.Warning)
			{
				WriteCommand("MDTM .");
				FtpResponse response = ReceiveResponse(0);
				if (response.codeGroup == 2)
				{
					mdtmProbe = Verbosity.Error;
					return;
				}
				if (response.Code == 500 || response.InfoText.IndexOf("not supported") != -1 && response.codeGroup == 5)
				{
					mdtmProbe = Verbosity.Trace;
					return;
				}
				if (response.Code == 550)
					mdtmProbe = Verbosity.Off;
			}
		}
		private void CheckSizeSupport()
		{
			if (sizeProbe == Verbosity.Warning)
			{
				// Same one-time probe for SIZE, stored in sizeProbe.
				WriteCommand("SIZE .");
				FtpResponse response = ReceiveResponse(0);
				if (response.codeGroup == 2)
				{
					sizeProbe = Verbosity.Error;
					return;
				}
				if (response.Code == 500 || response.InfoText.IndexOf("not supported") != -1 && response.codeGroup == 5)
				{
					sizeProbe = Verbosity.Trace;
					return;
				}
				if (response.Code == 550)
					sizeProbe = Verbosity.Off;
			}
		}
		/// <summary>
		/// Under syncRoot, returns every session field to its starting value. The probes go back to
		/// Warning (not yet probed), the support flags to Connected (unknown), and
		/// currentTransferType to -1, so the next binary check sends TYPE again. connectionState is
		/// not changed here.
		/// </summary>
		private void ClearState()
		{
			lock (syncRoot)
			{
				controlConnection = null;
				asyncOperation = null;
				locked = false;
				cancelRequested = false;
				lastActivityTick = 0;
				connected = false;
				featureLines = null;
				utf8Enabled = false;
				featuresParsed = false;
				serverFeatures = ProtocolFeatures.None;
				transferType = FtpTransferType.Binary;
				currentTransferType = -1;
				requestedTransferMode = FtpTransferMode.Stream;
				transferMode = FtpTransferMode.Stream;
				sessionProxy = null;
				userNameSuffix = null;
				passwordSuffix = null;
				lastCommandTick = 0;
				pendingCommands = 0;
				serverType = ServerType.Unknown;
				serverVersion = 0;
				sizeProbe = Verbosity.Warning;
				sizeCommandSupport = ConnectionPhase.Connected;
				mdtmProbe = Verbosity.Warning;
				pretSupport = ConnectionPhase.Connected;
				hostName = null;
				connectionSecured = false;
				dataProtection = ConnectionPhase.Connected;
				clientCertificate = null;
				authMechanism = AccessMode.ReadWrite;
				lastResponse = null;
				securityMode = SecurityMode.None;
				userName = null;
				port = 0;
				workingDirectory = null;
			}
		}
		private static bool IsPrivateAddress(IPAddress address)
		{
			if (address.AddressFamily != AddressFamily.InterNetwork)
				return false;
			byte[] bytes = address.GetAddressBytes();
			if (bytes.Length != 4)
				return false;
			if (BitConverter.IsLittleEndian)
				Array.Reverse(bytes, 0, bytes.Length);
			uint value = BitConverter.ToUInt32(bytes, 0);
			// 10.0.0.0 - 10.255.255.255
			// 172.16.0.0 - 172.31.255.255
			// 192.168.0.0 - 192.168.255.255
			// 127.0.0.0 - 127.255.255.255 (IPv4 loopback - localhost)
			return (value & 0xff000000) == 0x0a000000 || (value & 0xfff00000) == 0xac100000 || (value & 0xffff0000) == 0xc0a80000 || (value & 0xffff0000) == 0xc0a80000 || (value & 0xff000000) == 0x7f000000;
		}
		/// <summary>
		/// Polls every 1 ms until CheckPendingOperation allows the operation, then sets locked. It
		/// throws once the object is disposed. It returns immediately while fileTransferActive is
		/// set, so nested helpers do not wait for the lock their caller holds.
		/// </summary>
		private void Lock()
		{
			if (fileTransferActive)
				return;
			for (;;)
			{
				lock (syncRoot)
				{
					if (connectionState == RemoteFileSystemState.Disposed)
						throw new ObjectDisposedException("Ftp", "Ftp object was disposed.");
					if (CheckPendingOperation())
					{
						locked = true;
						break;
					}
				}
				Thread.Sleep(1);
			}
		}
		/// <summary>
		/// Each of the three overloads forwards to XTrace with this instance's UniqueId and the
		/// category name.
		/// </summary>
		internal void TraceEvent(TraceEventType type, FtpTraceCategory category, string message)
		{
			XTrace.WriteLine(null, this, type, UniqueId, message, category.ToString());
		}
		internal void TraceEvent(TraceEventType type, FtpTraceCategory category, string format, params object[] args)
		{
			XTrace.WriteLine(null, this, type, category.ToString(), UniqueId, format, args);
		}
		internal void TraceEvent(TraceEventType type, FtpTraceCategory category, string message, byte[] buffer, int offset, int count)
		{
			XTrace.WriteLine(null, this, type, UniqueId, message, category.ToString(), buffer, offset, count);
		}
		/// <summary>
		/// For Tumbleweed on a secured control connection that has an SSL session, sends SITE AUTH
		/// and ignores the reply.
		/// </summary>
		private void EnforceCommandSecurityPolicy()
		{
			if (serverType == ServerType.Tumbleweed && connectionSecured)
			{
				SslSocket sslSocket = controlConnection.GetSslSocket();
				if (sslSocket != null && sslSocket.GetSession() != null)
				{
					WriteCommand("SITE AUTH");
					ReceiveResponse(0);
				}
			}
		}
		/// <summary>
		/// PORT needs an IP endpoint. The command text comes from CreatePortCommand, and a 2xx
		/// reply is required.
		/// </summary>
		private void SendPortCommand(EndPoint endPoint)
		{
			IPEndPoint ipEndPoint = endPoint as IPEndPoint;
			if (ipEndPoint == null)
				throw new FtpException("The FTP control channel is running over a non-TCP socket.", FtpExceptionStatus.OperationFailed);
			string command = FtpResponseParser.CreatePortCommand(ipEndPoint);
			WriteCommand(command);
			ReceiveResponse(2);
		}
		/// <summary>
		/// Skipped once PRET is known to be unsupported. A 5xx reply marks it unsupported but still
		/// throws for this call, a 4xx reply throws without changing the flag, and a 2xx reply
		/// marks it supported.
		/// </summary>
		private void SendPret(string command)
		{
			if (pretSupport == ConnectionPhase.Closed)
				return;
			WriteCommand("PRET " + command);
			FtpResponse response = ReceiveResponse(0);
			if (response.codeGroup != 2)
			{
				if (response.codeGroup == 5)
					pretSupport = ConnectionPhase.Closed;
				throw new FtpException(response);
			}
			pretSupport = ConnectionPhase.Connecting;
		}
		/// <summary>
		/// Returns x unchanged so callers can rethrow it. It traces nothing while a nested listing
		/// runs. If the object was disposed during the operation, x is wrapped in an FtpException,
		/// which is thrown instead.
		/// </summary>
		protected override Exception ProcessException(Exception x)
		{
			if (fileTransferActive)
				return x;
			this.TraceEvent(TraceEventType.Error, FtpTraceCategory.Info, x.Message);
			if (connectionState == RemoteFileSystemState.Disposed && !(x is ObjectDisposedException))
				throw new FtpException("Ftp object was disposed while an operation was in progress.", x, FtpExceptionStatus.OperationFailed);
			return x;
		}
		/// <summary>
		/// Only WsFtp paths are quoted, and only when they contain a space or a quote; inner quotes
		/// are doubled. For example, my "a" becomes "my ""a""". A null path is returned as is.
		/// </summary>
		private string QuotePath(string path)
		{
			if (path != null)
			{
				if (serverType != ServerType.WsFtp)
					return path;
				if (path.IndexOf(' ') >= 0 || path.IndexOf('"') >= 0)
					return "\"" + path.Replace("\"", "\"\"") + "\"";
			}
			return path;
		}
		/// <summary>
		/// Only valid while Transmitting. It polls ReadResponse every 1 ms and calls CheckTimeouts
		/// between reads. A 1xx reply leaves the state alone, a 3xx reply sets Authenticated, and
		/// any other reply sets Connected. An expectedCode of 0 accepts any group; for example, 2
		/// accepts 200 to 299 and throws on anything else.
		/// </summary>
		internal FtpResponse ReceiveResponse(int expectedCode)
		{
			if (connectionState != RemoteFileSystemState.Transmitting)
			{
				if (connectionState == RemoteFileSystemState.Disposed)
					throw new ObjectDisposedException("Ftp");
				throw new InvalidOperationException("Unexpected response from the server.");
			}
			FtpResponse response;
			try
			{
				ResetLastTickCount();
				for (;;)
				{
					response = controlConnection.ReadResponse();
					if (response != null)
					{
						if (response.codeGroup != 1)
						{
							if (response.codeGroup == 3)
								SetState(RemoteFileSystemState.Authenticated);
							else
								SetState(RemoteFileSystemState.Connected);
						}
						if (response.codeGroup != expectedCode && expectedCode != 0)
							throw new FtpException(response);
						break;
					}
					CheckTimeouts();
					Thread.Sleep(1);
				}
			}
			catch (FtpException exception)
			{
				// A closed connection is reset before rethrowing, and socket errors are reset and
				// wrapped in FtpException.
				if (exception.Status == FtpExceptionStatus.ConnectionClosed)
					ResetConnection();
				throw;
			}
			catch (SocketException exception)
			{
				ResetConnection();
				throw new FtpException(exception, FtpExceptionStatus.SocketError);
			}
			return response;
		}
		/// <summary>
		/// The command is traced and raised as an event whose response is null; TraceResponse does
		/// the opposite.
		/// </summary>
		private void TraceCommand(string command)
		{
			this.TraceEvent(TraceEventType.Information, FtpTraceCategory.Command, command);
			OnCommandResponse(new CommandResponseEventArgs(command, null));
		}
		internal void TraceResponse(string response)
		{
			this.TraceEvent(TraceEventType.Information, FtpTraceCategory.Response, response);
			OnCommandResponse(new CommandResponseEventArgs(null, response));
		}
		/// <summary>
		/// Once a cancel is requested, the timestamp stops advancing, but the stored value is still
		/// returned.
		/// </summary>
		internal int ResetLastTickCount()
		{
			if (!cancelRequested)
				lastActivityTick = Environment.TickCount;
			return lastActivityTick;
		}
		/// <summary>
		/// APPE never gets REST, and a negative offset becomes 0. REST is skipped only when both
		/// the new offset and restOffset are 0. For example, restOffset 500 with offset 0 sends
		/// "REST 0", and a 3xx reply is required.
		/// </summary>
		private void SendRestart(string command, long offset)
		{
			if (!command.StartsWith("APPE"))
			{
				if (offset < 0)
					offset = 0;
				if (restOffset != offset || offset != 0)
				{
					WriteCommand("REST " + offset);
					ReceiveResponse(3);
					restOffset = offset;
				}
			}
		}
	}
}
