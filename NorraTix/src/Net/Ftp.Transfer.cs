using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Security.Authentication;
using System.Text;
using System.Threading;
using System.Reflection;
using System.Runtime.CompilerServices;
using Quatezo;
using Quatezo.IO;

namespace NorraTix.Net
{
	public partial class Ftp: FileSystem, IRemoteFileSystem
	{
		/// <summary>
		/// Reads a response from the control connection, sending keep-alive commands while waiting if enabled.
		/// </summary>
		internal FtpResponse TryReadResponse(bool immediate)
		{
			switch (connectionState) {
				case RemoteFileSystemState.Ready:
				case RemoteFileSystemState.Reading:
					if (optionFlags.KeepAliveDuringTransfer()) {
						int now = Environment.TickCount;
						// Subtracting two TickCount values stays correct when the counter wraps
						// past Int32.MaxValue, because the difference is taken in unchecked int
						// arithmetic.
						int elapsed = now - lastCommandTick;
						if (elapsed > keepAliveMilliseconds) {
							TraceCommand("NOOP");
							controlConnection.SendNoop();
							lastCommandTick = now;
							// Counts NOOPs whose replies are still due, so the reply filter below
							// hides only that many replies and no more.
							pendingCommands++;
						}
					}
					
					// A zero timeout only polls the control socket. Otherwise the wait is a single
					// short interval so the caller's loop keeps control, and null means nothing
					// has arrived yet.
					int pollTimeout = immediate ? 0 : 1;
					if (!controlConnection.HasPendingData(pollTimeout))
						return null;
					
					FtpResponse response;
					try {
						response = controlConnection.ReadResponse();
					} catch (FtpException ex) {
						// Only a closed connection discards the session. Other FTP errors leave
						// the control connection usable and are rethrown unchanged.
						if (ex.Status == FtpExceptionStatus.ConnectionClosed)
							ResetConnection();
						throw;
					} catch (SocketException ex) {
						ResetConnection();
						throw new FtpException(ex, FtpExceptionStatus.SocketError);
					}
					
					// Swallow replies to the keep-alive commands sent above.
					if (response != null && optionFlags.KeepAliveDuringTransfer()) {
						// These are the replies a server may give to NOOP: 211 to 213, a 200 with
						// one of the known texts, or a 451 refusing it while a transfer runs. They
						// are dropped only while pendingCommands is above zero, so a real reply
						// with the same code is not lost once the NOOP replies are used up.
						if (response.Code >= 211 && response.Code <= 213 ||
							(response.Code == 200 && (response.InfoText.StartsWith("NOOP") || response.InfoText.StartsWith("No-operation ") || response.InfoText.StartsWith("No operation ") || response.InfoText.StartsWith("Command okay")) ||
							response.Code == 451 && response.InfoText.StartsWith("Another command is currently pending"))) {
							if (pendingCommands > 0) {
								pendingCommands--;
								response = null;
							}
						}
					}
					
					if (response != null) {
						// A 3xx reply keeps the Reading state because the command sequence is not
						// finished. Final replies (2xx, 4xx, 5xx) make the object Ready for the
						// next command.
						switch (response.codeGroup) {
							case 2:
							case 4:
							case 5:
								SetState(RemoteFileSystemState.Ready);
								return response;
							case 3:
								return response;
						}
					}
					return response;
					
				case RemoteFileSystemState.Disposed:
					throw new ObjectDisposedException("Ftp");
					
				default:
					throw new InvalidOperationException("No response from the server is expected.");
			}
		}
		
		/// <summary>
		/// Secures the control connection using AUTH TLS, falling back to AUTH SSL when allowed.
		/// </summary>
		private void SecureConnect(SslOptions options, AccessMode mode)
		{
			// The caller's options are cloned so that setting the target host below does not
			// change the caller's object.
			options = options == null ? new SslOptions() : options.Clone();
			// Only the Read and Write bits matter. ReadWrite means "try TLS, then fall back to
			// SSL".
			mode &= AccessMode.ReadWrite;
			
			while (true) {
				// Write selects AUTH SSL. Read and ReadWrite start with AUTH TLS.
				if (mode == AccessMode.Write)
					WriteCommand("AUTH SSL");
				else
					WriteCommand("AUTH TLS");
				
				FtpResponse response = ReadResponse(0);
				if (response.codeGroup == 2)
					break;
				
				// A 3xx reply to AUTH is treated as acceptance. The state is reset to Ready by
				// hand because ReadResponse leaves it at Reading for 3xx.
				if (response.codeGroup == 3) {
					SetState(RemoteFileSystemState.Ready);
					break;
				}
				
				// A refusal is final unless both methods were allowed. In that case the loop
				// retries once with AUTH SSL, and a second refusal throws because mode is then
				// Write.
				if (mode != AccessMode.ReadWrite)
					throw new FtpException(response);
				
				mode = AccessMode.Write;
			}
			
			// Records which AUTH variant succeeded. SetDataProtection later relaxes the PBSZ reply
			// check for the SSL variant.
			authMechanism = mode == AccessMode.Write ? AccessMode.Write : AccessMode.Read;
			if (string.IsNullOrEmpty(options.GetTargetHost()))
				options.SetTargetHost(hostName);
			
			controlConnection.SecureConnection(options);
			sslOptions = options;
			// The control channel is now encrypted. Data channel protection is negotiated
			// separately, before the first transfer.
			dataProtection = ConnectionPhase.Connected;
			connectionSecured = true;
		}
		
		/// <summary>
		/// Sends the ABOR command to the server.
		/// </summary>
		private void Abort()
		{
			bool urgent = true;
			// The urgent form of ABOR is skipped when the command state says so, when no proxy is
			// used, or for the two server types listed, so a plain ABOR is sent instead.
			if (optionFlags.SkipAbortSignal())
				urgent = false;
			else if (proxy.ProxyType == FtpProxyType.None)
				urgent = false;
			else if (serverType == ServerType.FileZilla || serverType == ServerType.GlobalScape)
				urgent = false;
			
			controlConnection.SendAbort(urgent);
			TraceCommand("ABOR");
		}
		
		/// <summary>
		/// Changes the state of the connection and raises the state changed event.
		/// </summary>
		private void SetState(RemoteFileSystemState state)
		{
			// Setting the current state again does nothing and raises no event.
			if (connectionState == state)
				return;
			
			RemoteFileSystemState oldState = connectionState;
			// A disconnected object can only start connecting or be disposed. Any other command
			// needs a connection first.
			if (oldState == RemoteFileSystemState.Disconnected) {
				if (state != RemoteFileSystemState.Connecting && state != RemoteFileSystemState.Disposed)
					throw new InvalidOperationException("Not connected to the server.");
			} else {
				if (oldState == RemoteFileSystemState.Disposed)
					throw new ObjectDisposedException("Ftp");
				
				if (state == RemoteFileSystemState.Connecting)
					throw new InvalidOperationException("The connection is already established.");
				
				// A new command may be sent only after the previous reply arrived (Ready) or while
				// the object is Processing. This keeps replies and commands paired one to one.
				if (state == RemoteFileSystemState.Sending && oldState != RemoteFileSystemState.Ready && oldState != RemoteFileSystemState.Processing)
					throw new InvalidOperationException("Response for the last command has not been received. This command cannot be sent.");
			}
			
			connectionState = state;
			OnStateChanged(new RemoteFileSystemStateChangedEventArgs(oldState, state));
		}
		
		/// <summary>
		/// Sends the MODE command if the requested transfer mode differs from the current one.
		/// </summary>
		private void SetTransferMode(FtpTransferMode mode)
		{
			// Compression is used only when the server advertises it and the feature is also
			// enabled locally. Otherwise the request falls back to Stream.
			if (mode == FtpTransferMode.ZlibCompressed && (serverFeatures & features & ProtocolFeatures.Mode256) == 0)
				mode = FtpTransferMode.Stream;
			
			// Block mode is requested only from the MsFtp7 server type. Any other server gets
			// Stream.
			if (mode == FtpTransferMode.Block && serverType != ServerType.MsFtp7)
				mode = FtpTransferMode.Stream;
			
			if (transferMode == mode)
				return;
			
			char code;
			switch (mode) {
				case FtpTransferMode.Stream:
					code = 'S';
					break;
				case FtpTransferMode.ZlibCompressed:
					code = 'Z';
					break;
				case FtpTransferMode.Block:
					code = 'B';
					break;
				default:
					throw new ArgumentOutOfRangeException("transferMode", mode, "Argument is out of range of valid values.");
			}
			
			WriteCommand("MODE " + code);
			// The cached mode changes only on a 2xx reply, so a refused MODE command is sent again
			// on the next transfer.
			if (ReadResponse(0).codeGroup == 2)
				transferMode = mode;
		}
		
		/// <summary>
		/// Updates the transfer state and optionally raises the progress event.
		/// </summary>
		private void RaiseTransferProgress(bool download, bool raiseEvent, TransferState state, string remotePath, Stream stream, FileSystem localFileSystem, string localPath, long remoteOffset, long localOffset, long length, Stream targetStream)
		{
			// Progress events fire only on a change of state. Repeated calls with the same state
			// are silent.
			if (transferState == state)
				return;
			
			// transferState is read by other threads, for example during cancellation, so the
			// write happens under syncRoot.
			lock (syncRoot) {
				transferState = state;
			}
			
			if (raiseEvent) {
				FileSystemProgressEventArgs e;
				// The source and destination arguments are swapped for downloads, so the event
				// always reports data flowing from source to destination.
				if (download)
					e = new FileSystemProgressEventArgs(null, state, 0L, 0, this, remotePath, null, localFileSystem, localPath, null, stream, remoteOffset, localOffset, length, targetStream);
				else
					e = new FileSystemProgressEventArgs(null, state, 0L, 0, localFileSystem, localPath, null, this, remotePath, null, stream, localOffset, remoteOffset, length, targetStream);
				OnProgress(e);
			}
		}
		
		/// <summary>
		/// Sends the TYPE command to the server.
		/// </summary>
		private void SetTransferType(FtpTransferType type)
		{
			char code;
			switch (type) {
				case FtpTransferType.Ascii:
					code = 'A';
					break;
				case FtpTransferType.Binary:
					code = 'I';
					break;
				default:
					throw new ArgumentOutOfRangeException("transferType", type, "Argument is out of range of valid values.");
			}
			
			WriteCommand("TYPE " + code);
			ReadResponse(2);
			currentTransferType = (int)type;
		}
		
		/// <summary>
		/// Closes the control and data connections after a fatal error.
		/// </summary>
		private void ResetConnection()
		{
			// Local copies are used so that a field cleared at the same time does not cause a null
			// dereference between the check and the call.
			FtpConnection connection = controlConnection;
			if (connection != null)
				connection.Dispose();
			
			FtpDataStream dataStream = currentDataStream;
			if (dataStream != null)
				dataStream.CloseDataConnection();
			
			// Clears the transfer state without raising an event, because the session is being
			// torn down.
			RaiseTransferProgress(false, false, TransferState.None, null, null, null, null, 0L, 0L, 0L, null);
			
			// A disposed object stays Disposed. Moving it to Disconnected would let it be reused.
			if (connectionState != RemoteFileSystemState.Disposed) {
				SetState(RemoteFileSystemState.Disconnected);
				ClearState();
			}
		}
		
		/// <summary>
		/// Requests a passive mode data connection end point from the server.
		/// </summary>
		private EndPoint GetPassiveEndPoint()
		{
			string command = "PASV";
			IPEndPoint controlEndPoint = controlConnection.GetSocket().RemoteEndPoint as IPEndPoint;
			// PASV returns only IPv4 addresses, so EPSV is used when the control connection is not
			// IPv4.
			if (controlEndPoint != null && controlEndPoint.Address.AddressFamily != AddressFamily.InterNetwork)
				command = "EPSV";
			
			WriteCommand(command);
			FtpResponse response = ReadResponse(2);
			
			// The EdiPubnet server type may send an extra reply after the passive reply. It is
			// read and discarded here, so it is not taken as the reply to the next command.
			if (serverType == ServerType.EdiPubnet && controlConnection.HasPendingData(500000)) {
				connectionState = RemoteFileSystemState.Reading;
				ReadResponse(2);
			}
			
			IPEndPoint endPoint = FtpResponseParser.ParseDataEndPoint(controlEndPoint, command, response.RawResponse);
			
			// The address fix is applied only to direct IPv4 connections. Through a proxy, the
			// reported address is the one to use.
			if (controlEndPoint != null && controlEndPoint.AddressFamily == AddressFamily.InterNetwork && sessionProxy.ProxyType == FtpProxyType.None) {
				// Servers behind NAT often report their private address; use the control connection address instead.
				bool useControlAddress = optionFlags.UseControlAddressForPassive();
				if (!useControlAddress && !optionFlags.IgnorePassiveAddressFix())
					useControlAddress = !IsPrivateAddress(controlEndPoint.Address) && IsPrivateAddress(endPoint.Address);
				
				if (useControlAddress)
					return new IPEndPoint(controlEndPoint.Address, endPoint.Port);
			}
			
			return endPoint;
		}
		
		/// <summary>
		/// Opens the data connection and sends the transfer command.
		/// </summary>
		private void TransferData(bool download, string command, FtpDataStream dataStream, FileSystem localFileSystem, string localPath, long remoteOffset, long localOffset, TransferState state, string remotePath, Stream stream, long length, Stream targetStream)
		{
			TraceEvent(TraceEventType.Verbose, FtpTraceCategory.Info, "Data transfer started.");
			
			if (connectionSecured)
				SetDataProtection(secureDataTransfers);
			
			FtpTransferType type;
			bool raiseEvent;
			// Directory listings always use ASCII type and raise no progress events. Other
			// commands use the configured type and report progress.
			if (command != null && (command.StartsWith("LIST", StringComparison.InvariantCultureIgnoreCase) ||
				command.StartsWith("MLSD", StringComparison.InvariantCultureIgnoreCase) ||
				command.StartsWith("NLST", StringComparison.InvariantCultureIgnoreCase))) {
				type = FtpTransferType.Ascii;
				raiseEvent = false;
			} else {
				type = transferType;
				raiseEvent = true;
			}
			
			if ((int)type != currentTransferType)
				SetTransferType(type);
			
			if (requestedTransferMode != transferMode)
				SetTransferMode(requestedTransferMode);
			
			// When PrepareConnection returns true the data connection is already set up, for
			// example a reused block-mode connection, so no PASV or PORT is sent.
			bool connected = dataStream.PrepareConnection(transferMode, localPortRange, dataProtection);
			try {
				FtpResponse response;
				if (connected) {
					SendRestart(command, remoteOffset);
					RaiseTransferProgress(download, raiseEvent, state, remotePath, stream, localFileSystem, localPath, remoteOffset, localOffset, length, targetStream);
					WriteCommand(command);
					response = ReadResponse(0);
					// Both 1xx (transfer starting) and 2xx (already complete) are accepted as
					// replies to the transfer command.
					if (response.codeGroup != 1 && response.codeGroup != 2)
						throw new FtpException(response);
				} else {
					bool xfb = serverType == ServerType.Xfb;
					if (passive || sessionProxy.ProxyType == FtpProxyType.HttpConnect) {
						// Passive mode.
						if ((serverFeatures & features & ProtocolFeatures.Mode8) != 0)
							SendPret(command);
						
						EndPoint endPoint = GetPassiveEndPoint();
						// REST must come after PASV or PORT and immediately before the transfer
						// command, or some servers ignore the offset.
						SendRestart(command, remoteOffset);
						dataStream.Connect(endPoint);
						RaiseTransferProgress(download, raiseEvent, state, remotePath, stream, localFileSystem, localPath, remoteOffset, localOffset, length, targetStream);
						
						// For the Xfb server type, TLS on the data connection is negotiated before
						// the transfer command is sent. For all other servers it happens after the
						// reply.
						if (dataProtection == ConnectionPhase.Connecting && xfb)
							dataStream.SecureDataConnection(sslOptions, lastResponse, optionFlags, state);
						
						WriteCommand(command);
						response = ReadResponse(0);
						if (response.codeGroup != 1 && response.codeGroup != 2)
							throw new FtpException(response);
					} else {
						// Active mode.
						EndPoint endPoint = dataStream.AcceptConnection(controlConnection.GetSocket());
						SendPortCommand(endPoint);
						SendRestart(command, remoteOffset);
						WriteCommand(command);
						
						try {
							response = ReadResponse(0);
						} catch (FtpException ex) {
							// A timeout here usually means the server could not connect back to
							// the client, so the message says so.
							if (ex.Status == FtpExceptionStatus.Timeout)
								throw new FtpException("No response received from the server. The server was probably unable to establish the active mode data connection.", ex, ex.Status);
							throw new FtpException(ex);
						}
						
						if (response.codeGroup != 1 && response.codeGroup != 2)
							throw new FtpException(response);
						
						// Resets the idle timer so that CheckTimeouts below measures the wait for
						// the incoming connection, not the time spent before it.
						ResetLastTickCount();
						IAsyncResult acceptResult = dataStream.BeginAccept();
						while (!acceptResult.IsCompleted) {
							// While waiting for the server to connect, an error reply to the
							// transfer command ends the wait. Otherwise the loop would run until
							// the timeout.
							if (response.codeGroup == 1 && controlConnection.HasPendingData(1)) {
								response = ReadResponse(0);
								if (response.codeGroup != 2) {
									// The pending accept is finished with the abort flag set
									// before the error is thrown, so the listening socket is
									// released.
									dataStream.FinishOperation(acceptResult, true);
									throw new FtpException(response);
								}
							}
							
							CheckTimeouts();
							Thread.Sleep(1);
						}
						
						dataStream.FinishOperation(acceptResult, false);
						RaiseTransferProgress(download, raiseEvent, state, remotePath, stream, localFileSystem, localPath, remoteOffset, localOffset, length, targetStream);
					}
					
					// Xfb passive connections were already secured before the command was sent and
					// are skipped here.
					if (dataProtection == ConnectionPhase.Connecting && (!xfb || !passive)) {
						try {
							dataStream.SecureDataConnection(sslOptions, lastResponse, optionFlags, state);
						} catch (SecureSocketException ex) {
							// A failed TLS handshake often means the server refused the transfer.
							// Its 4xx or 5xx reply, if one arrives within a second, is a more
							// useful error than the handshake failure.
							if (controlConnection.HasPendingData(1000)) {
								response = ReadResponse(0);
								if (response.codeGroup == 4 || response.codeGroup == 5)
									throw new FtpException(response);
							}
							throw new FtpException("The server has closed the connection.", ex, FtpExceptionStatus.ConnectionClosed);
						}
					}
				}
				
				// Keep-alive accounting restarts here. Replies to earlier NOOPs are no longer
				// expected, and the next NOOP waits a full interval.
				pendingCommands = 0;
				lastCommandTick = Environment.TickCount;
				dataStream.SetResponse(response);
			} catch (Exception ex) {
				TraceEvent(TraceEventType.Verbose, FtpTraceCategory.Info, "An error has encountered: {0}", ex.Message);
				RaiseTransferProgress(false, false, TransferState.None, null, null, null, null, 0L, 0L, 0L, null);
				dataStream.CloseDataConnection();
				throw;
			}
		}
		
		/// <summary>
		/// Sends the PBSZ and PROT commands to enable or disable data channel protection.
		/// </summary>
		private void SetDataProtection(bool enable)
		{
			ConnectionPhase phase = enable ? ConnectionPhase.Connecting : ConnectionPhase.Closed;
			// PBSZ and PROT are sent only when the protection level actually changes.
			if (phase == dataProtection)
				return;
			
			WriteCommand("PBSZ 0");
			FtpResponse response = ReadResponse(0);
			// A non-2xx reply to PBSZ is tolerated after AUTH SSL and in implicit mode. Otherwise
			// it aborts the command.
			if (authMechanism != AccessMode.Write && securityMode != SecurityMode.Implicit && response.codeGroup != 2)
				throw new FtpException(response);
			
			if (enable)
				WriteCommand("PROT P");
			else
				WriteCommand("PROT C");
			
			response = ReadResponse(0);
			if (securityMode != SecurityMode.Implicit && response.codeGroup != 2)
				throw new FtpException(response);
			
			dataProtection = phase;
		}
		
		/// <summary>
		/// Releases the lock taken for a file operation.
		/// </summary>
		internal void Unlock()
		{
			// While UploadLocalFile keeps the transfer active, the inner call must not release the
			// lock.
			if (fileTransferActive)
				return;
			
			lock (syncRoot) {
				// Unlocking an object that is not locked is an error, except after disconnection
				// or disposal, where the lock may already have been cleared.
				if (!locked && connectionState != RemoteFileSystemState.Disconnected && connectionState != RemoteFileSystemState.Disposed) {
					TraceEvent(TraceEventType.Error, FtpTraceCategory.Info, "Ftp object is not locked.");
					throw new InvalidOperationException("Ftp object is not locked.");
				}
				
				locked = false;
				cancelRequested = false;
			}
		}
		
		/// <summary>
		/// Uploads data from a source stream to the file at the specified remote path.
		/// </summary>
		internal TransferResult UploadStream(string command, string remotePath, FileSystem sourceFileSystem, string sourcePath, Stream source, long remoteOffset, long sourceOffset, long length, bool raiseEvents)
		{
			if (command == null)
				throw new ArgumentNullException("command");
			if (command.Length == 0)
				throw new ArgumentException("Command has zero length.", "command");
			
			if (remotePath == null) {
				// Only STOU may omit the path, because the server chooses the file name.
				if (command != "STOU")
					throw new ArgumentNullException("remotePath", "Path cannot be null.");
			} else {
				if (remotePath.IndexOfAny(FileSystemPath.InvalidRemotePathChars) >= 0)
					throw new ArgumentException("Illegal characters in path.", "remotePath");
				if (remotePath.Length == 0)
					throw new ArgumentException("Path cannot be empty.", "remotePath");
			}
			
			if (source == null)
				throw new ArgumentNullException("sourceStream", "Stream cannot be null.");
			if (remoteOffset < 0L)
				throw new ArgumentOutOfRangeException("remoteOffset", remoteOffset, "Argument is out of range of valid values.");
			if (length < -1L)
				throw new ArgumentOutOfRangeException("length", length, "Argument is out of range of valid values.");
			
			// A length of -1 means "to the end of the stream", counted from sourceOffset. Example:
			// stream length 1000 and offset 200 give 800 bytes.
			if (length == -1L)
				length = source.Length - sourceOffset;
			
			if (command != "STOU")
				command = command + " " + remotePath;
			
			TransferResult result;
			FileSystemProgressEventArgs e;
			if (raiseEvents) {
				e = new FileSystemProgressEventArgs(null, TransferState.StartingFile, 0L, 0, sourceFileSystem, sourcePath, null, this, remotePath, null, source, sourceOffset, remoteOffset, length, null);
				OnProgress(e);
				// When a handler sets Skip, the method returns with Bytes set to -1 and no
				// connection is made. A handler may also redirect the destination path.
				if (e.Skip) {
					TransferResult skipped = default(TransferResult);
					skipped.Response = null;
					skipped.Bytes = -1L;
					return skipped;
				}
				remotePath = e.DestinationPath;
			}
			
			Lock();
			try {
				EnsureConnected();
				currentDataStream = new FileTransferStream(this, currentDataStream, command, remoteOffset, length, remotePath);
				transferStream = new ThrottledStream(currentDataStream);
				transferStream.SetReadLimit(downloadSpeedLimit);
				// Argument checks run before Lock, so invalid input never takes the lock. Failures
				// after Lock release it before the exception propagates.
				transferStream.SetWriteLimit(uploadSpeedLimit);
				TransferData(false, command, currentDataStream, sourceFileSystem, sourcePath, remoteOffset, sourceOffset, TransferState.Uploading, remotePath, source, length, null);
			} catch (Exception ex) {
				Unlock();
				ProcessException(ex);
				throw;
			}
			
			try {
				try {
					DeflateReadStream deflateStream;
					if (transferMode == FtpTransferMode.ZlibCompressed) {
						deflateStream = new DeflateReadStream(source, length);
						source = deflateStream;
					} else {
						deflateStream = null;
					}
					
					long transferred = 0L;
					bool cancelled = false;
					long lastRead = 0L;
					while (true) {
						int count = UploadBlockSize;
						if (deflateStream != null) {
							count = source.Read(uploadBuffer, 0, count);
							if (count == 0)
								break;
							
							transferStream.Write(uploadBuffer, 0, count);
							ResetLastTickCount();
							// With compression, Write takes the compressed bytes, but progress
							// reports the uncompressed bytes consumed from the source. The
							// difference from the previous total gives the block count for the
							// event.
							transferred = deflateStream.BytesRead;
							count = (int)(transferred - lastRead);
							lastRead = transferred;
						} else {
							// Without compression the read is limited to the remaining length, so
							// reading stops exactly at length even if the stream is longer.
							if (length >= 0L)
								count = (int)Math.Min(length - transferred, count);
							if (count != 0)
								count = source.Read(uploadBuffer, 0, count);
							if (count == 0)
								break;
							
							transferStream.Write(uploadBuffer, 0, count);
							transferred += count;
							ResetLastTickCount();
						}
						
						if (count > 0) {
							e = new FileSystemProgressEventArgs(null, transferState, transferred, count, sourceFileSystem, sourcePath, null, this, remotePath, null, source, sourceOffset, remoteOffset, length, null);
							OnProgress(e);
						}
						
						// Cancellation is checked once per block under syncRoot. A cancelled
						// upload throws after the current block has been written.
						lock (syncRoot) {
							if (cancelRequested) {
								cancelled = true;
								break;
							}
						}
					}
					
					if (cancelled)
						throw new FileOperationException("The operation was cancelled.", FileOperationExceptionStatus.Cancelled);
					
					TransferResult completed = default(TransferResult);
					// The server's final reply is read only after the loop has written every
					// block.
					completed.Response = currentDataStream.GetResponse();
					completed.Bytes = transferred;
					result = completed;
				} catch (Exception ex) {
					ProcessException(ex);
					throw;
				}
			} finally {
				// The stream is closed in all cases so the data connection ends and the server can
				// complete the file.
				if (transferStream != null) {
					transferStream.Close();
					transferStream = null;
				}
				
				// In Block mode the data stream is kept for the next transfer. In other modes it
				// is dropped after each file.
				if (transferMode != FtpTransferMode.Block)
					currentDataStream = null;
			}
			
			if (raiseEvents) {
				e = new FileSystemProgressEventArgs(null, TransferState.FileUploaded, result.Bytes, 0, sourceFileSystem, sourcePath, null, this, remotePath, null, source, sourceOffset, remoteOffset, length, null);
				OnProgress(e);
			}
			
			return result;
		}
		
		/// <summary>
		/// Uploads a local file to the specified remote path.
		/// </summary>
		internal TransferResult UploadLocalFile(string command, string remotePath, string localPath, long remoteOffset, long localOffset, long length, bool keepTransferActive)
		{
			FileSystemPath.ValidateLocalPath(localPath, "localPath");
			if (localOffset < 0L)
				throw new ArgumentOutOfRangeException("localOffset", localOffset, "Argument is out of range of valid values.");
			
			TransferResult result;
			FileSystemProgressEventArgs e = new FileSystemProgressEventArgs(null, TransferState.StartingFile, 0L, 0, DiskFileSystem.Default, localPath, null, this, remotePath, null, null, localOffset, remoteOffset, length, null);
			OnProgress(e);
			if (e.Skip) {
				TransferResult skipped = default(TransferResult);
				skipped.Response = null;
				skipped.Bytes = -1L;
				return skipped;
			}
			
			localPath = e.SourcePath;
			remotePath = e.DestinationPath;
			
			FileStream stream = null;
			try {
				stream = File.OpenRead(localPath);
				// A non-zero local offset moves the file position before upload. remoteOffset is
				// sent separately to the server with REST.
				if (localOffset > 0L)
					stream.Seek(localOffset, SeekOrigin.Begin);
				
				if (keepTransferActive)
					fileTransferActive = true;
				
				// Events are suppressed in the inner call because this method raises its own
				// StartingFile and FileUploaded events.
				result = UploadStream(command, remotePath, DiskFileSystem.Default, localPath, stream, remoteOffset, localOffset, length, false);
			} finally {
				if (keepTransferActive)
					fileTransferActive = false;
				if (stream != null)
					stream.Close();
			}
			
			e = new FileSystemProgressEventArgs(null, TransferState.FileUploaded, 0L, 0, DiskFileSystem.Default, localPath, null, this, remotePath, null, null, localOffset, remoteOffset, length, null);
			OnProgress(e);
			return result;
		}
		
		private void WriteCommand(string command)
		{
			SendCommandLogged(command, null);
		}
		
		/// <summary>
		/// Sends a command to the server, writing <paramref name="logText"/> to the log instead of the command when specified.
		/// </summary>
		private void SendCommandLogged(string command, string logText)
		{
			if (connectionState == RemoteFileSystemState.Disposed)
				throw new ObjectDisposedException("Ftp");
			
			// NOOP bypasses the busy wait so keep-alives can be sent while another command holds
			// the connection.
			if (command != "NOOP") {
				while (commandBusy)
					Thread.Sleep(70);
			}
			
			try {
				SetState(RemoteFileSystemState.Sending);
				ResetLastTickCount();
				// Every command ends with CRLF, as the FTP control protocol requires.
				byte[] data = GetEncoding().GetBytes(command + "\r\n");
				controlConnection.SendData(data);
				// logText lets the log show something other than the command text sent.
				if (logText != null)
					TraceCommand(logText);
				else
					TraceCommand(command);
				SetState(RemoteFileSystemState.Reading);
			} catch (FtpException ex) {
				if (ex.Status == FtpExceptionStatus.ConnectionClosed)
					ResetConnection();
				throw;
			} catch (SocketException ex) {
				ResetConnection();
				throw new FtpException(ex, FtpExceptionStatus.SendFailed);
			}
		}
		
		internal override IAsyncResult BeginAsync(AsyncCallback callback, object state, MethodInfo method, params object[] args)
		{
			// A null argument array becomes a one-element array so the method invocation always
			// receives an array.
			if (args == null)
				args = new object[1];
			
			while (true) {
				lock (syncRoot) {
					if (connectionState == RemoteFileSystemState.Disposed)
						throw new ObjectDisposedException("Ftp", "Ftp object was disposed.");
					
					// Only one asynchronous operation may run at a time. The loop polls every
					// millisecond until the previous one is finished.
					if (CheckPendingOperation()) {
						try {
							asyncOperation = new AsyncResultEx(this, method, callback, state, args);
							asyncOperation.Start();
							return asyncOperation;
						} catch {
							asyncOperation = null;
							throw;
						}
					}
				}
				
				Thread.Sleep(1);
			}
		}
		
		internal override object EndAsync(IAsyncResult asyncResult, MethodBase method)
		{
			return EndOperation(asyncResult, method, false);
		}
		
		private object EndOperation(IAsyncResult asyncResult, MethodBase method, bool typed)
		{
			AsyncResultEx operation = asyncResult as AsyncResultEx;
			MethodInfo methodInfo = method as MethodInfo;
			// The result must belong to this object's current operation. A result from another
			// object or another method is rejected.
			if (operation == null || methodInfo == null || asyncOperation != null && operation != asyncOperation) {
				throw new ArgumentException(string.Format("The IAsyncResult object supplied to End{0} was not " +
					"returned from the corresponding Begin{0} method on this class.", method.Name), "asyncResult");
			}
			
			object result = operation.Finish(this, methodInfo);
			
			lock (syncRoot) {
				// Clearing asyncOperation allows the next Begin call. A leftover cancel request
				// must not affect that next operation.
				asyncOperation = null;
				cancelRequested = false;
			}
			
			Exception error = result as Exception;
			if (error == null)
				return result;
			
			// FtpException and FileOperationException reach the caller as they are. Any other
			// exception is wrapped with the AsyncCallError status.
			FtpException ftpError = error as FtpException;
			if (ftpError != null)
				throw ftpError;
			
			FileOperationException fileError = error as FileOperationException;
			if (fileError != null)
				throw fileError;
			
			throw new FtpException("Asynchronous call exception.", error, FtpExceptionStatus.AsyncCallError);
		}
		
		/// <summary>
		/// Initializes an asynchronous request for a stream used to upload data to the file at a specified remote path.
		/// </summary>
		///
		/// <param name="remotePath">The path that describes the file on the server.</param>
		/// <param name="origin">The reference point used to obtain the new position.</param>
		/// <param name="offset">The location within the remote file relative to <i>origin</i>.</param>
		/// <param name="callback">An <see cref="AsyncCallback"/> delegate that is invoked when the operation completes.</param>
		/// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
		///
		/// <returns>Asynchronous operation status.</returns>
		public IAsyncResult BeginGetUploadStream(string remotePath, SeekOrigin origin, long offset, AsyncCallback callback, object state)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			return BeginInvoke(callback, state, FtpMethodCache.GetUploadStreamMethod, remotePath, origin, offset);
		}
		
		/// <summary>
		/// Completes request for a stream used to upload data to a remote file.
		/// </summary>
		///
		/// <param name="asyncResult">
		/// Asynchronous operation status.
		/// </param>
		///
		/// <returns>The stream to write the data to.</returns>
		public Stream EndGetUploadStream(IAsyncResult asyncResult)
		{
			return (Stream)EndOperation(asyncResult, FtpMethodCache.GetUploadStreamMethod, true);
		}

		/// <summary>
		/// Occurs after a <see cref="BeginKeepAlive()"/> call has been completed.
		/// </summary>
		[Description("Occurs after a BeginKeepAlive call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> KeepAliveCompleted
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				keepAliveCompleted += value;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				keepAliveCompleted -= value;
			}
		}
		
		/// <summary>
		/// Raises the <see cref="KeepAliveCompleted"/> event.
		/// </summary>
		///
		/// <param name="asyncResult">
		/// The status of the asynchronous operation.
		/// </param>
		protected virtual void OnKeepAliveCompleted(IAsyncResult asyncResult)
		{
			EventHandler<AsyncMethodCompletedEventArgs> asyncEvent = keepAliveCompleted;
			if (asyncEvent != null) {
				// With a synchronizing object, handlers run through its BeginInvoke (for example
				// on a UI thread) and this call does not wait for them.
				if (SynchronizingObject != null)
					SynchronizingObject.BeginInvoke(asyncEvent, new object [] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
				else
					asyncEvent(this, new AsyncMethodCompletedEventArgs(asyncResult));
			}
		}
		
		/// <summary>
		/// Initializes an asynchronous <see cref="KeepAlive()"/> operation.
		/// </summary>
		///
		/// <param name="callback">
		/// An <see cref="AsyncCallback"/> delegate that is invoked when the operation completes.
		/// </param>
		///
		/// <param name="state">
		/// A user-provided object that distinguishes this particular asynchronous request from other request.
		/// </param>
		///
		/// <returns>Asynchronous operation status.</returns>
		///
		/// <exception cref="SocketException">
		/// An error occurred in socket communications.
		/// </exception>
		///
		/// <remarks>
		/// The <i>callback</i> delegate is typically raised on a background thread that has no user interface.
		/// To obtain the results of the operation and prevent exceptions from being lost, the client application must call the
		/// <see cref="EndKeepAlive"/> method from the <i>callback</i> method.
		/// </remarks>
		public IAsyncResult BeginKeepAlive(AsyncCallback callback, object state)
		{
			return BeginInvoke(callback, state, FtpMethodCache.KeepAliveMethod, new object[0]);
		}
		
		/// <summary>
		/// Initializes an asynchronous <see cref="KeepAlive()"/> operation.
		/// </summary>
		///
		/// <param name="state">
		/// A user-provided object that distinguishes this particular asynchronous request from other requests.
		/// </param>
		///
		/// <returns>Asynchronous operation status.</returns>
		///
		/// <exception cref="SocketException">
		/// An error occurred in socket communications.
		/// </exception>
		///
		/// <remarks>
		/// When this asynchronous operation is completed, the <see cref="KeepAliveCompleted"/> event is raised.
		/// </remarks>
		public IAsyncResult BeginKeepAlive(object state)
		{
			return BeginKeepAlive(new AsyncCallback(OnKeepAliveCompleted), state);
		}
		
		/// <summary>
		/// Initializes an asynchronous <see cref="KeepAlive()"/> operation.
		/// </summary>
		///
		/// <returns>Asynchronous operation status.</returns>
		///
		/// <exception cref="SocketException">
		/// An error occurred in socket communications.
		/// </exception>
		///
		/// <remarks>
		/// When this asynchronous operation is completed, the <see cref="KeepAliveCompleted"/> event is raised.
		/// </remarks>
		public IAsyncResult BeginKeepAlive()
		{
			return BeginKeepAlive(new AsyncCallback(OnKeepAliveCompleted), null);
		}
		
		/// <summary>
		/// Completes request for connection keep-alive.
		/// </summary>
		///
		/// <param name="asyncResult">
		/// The IAsyncResult object returned by a call to
		/// <see cref="BeginKeepAlive()"/>.
		/// </param>
		///
		/// <exception cref="SocketException">
		/// An error occurred in socket communications.
		/// </exception>
		public void EndKeepAlive(IAsyncResult asyncResult)
		{
			EndInvoke(asyncResult, FtpMethodCache.KeepAliveMethod);
		}

		/// <summary>
		/// Occurs after a <see cref="BeginAuthenticate()"/> call has been completed.
		/// </summary>
		[Description("Occurs after a BeginAuthenticate call has been completed.")]
		public event EventHandler<AsyncMethodCompletedEventArgs> AuthenticateCompleted
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				authenticateCompletedHandler += value;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				authenticateCompletedHandler -= value;
			}
		}
	}
}
