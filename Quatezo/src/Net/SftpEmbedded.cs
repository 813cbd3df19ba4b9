/*
 * Implements uploads to an SFTP server, together with directory deletion, rename, symlink reading,
 * attribute and write-time changes, session start and shutdown, and tracing of packets sent and
 * received. The delete, rename, symlink, attribute and upload methods share one pattern. They
 * validate the path, then under _sync check authentication, copy _ftp into a local and resolve the
 * absolute path. They leave the lock before talking to the server. SocketException and
 * SshException are rethrown through ProcessExceptionInt, and other exceptions pass through
 * ProcessException before being rethrown. An upload registers an AbortSignal in _transfers, and
 * its write loop polls that signal under the same lock before each block.
 */
using System;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Text;
using System.Diagnostics;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Threading;
using Quatezo.IO;

namespace Quatezo.Net
{
    public partial class Sftp
    {
        /// <summary>
        /// Writes sourceStream to remotePath from remoteOffset and returns the bytes written, or -1
        /// when a Starting handler sets Skip. Reads of up to _uploadBlockSize bytes become
        /// pipelined writes, and at most _uploadBlocks of them stay unacknowledged. In ASCII mode
        /// against a Unix server, CRLF is sent as LF, so the return value counts converted bytes
        /// rather than source bytes.
        /// </summary>
        [UltimateEntity]
        internal long UploadFileInternal(
            RemoteFileOpenMode mode,
            object state,
            string remotePath,
            FileSystem source,
            string sourceFilePath,
            Stream sourceStream,
            long remoteOffset,
            long localOffset,
            long length,
            bool fireEvent)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            if (sourceStream == null)
            {
                throw new ArgumentNullException("sourceStream", "Stream cannot be null.");
            }
            if (remoteOffset < 0)
            {
                throw new ArgumentOutOfRangeException(
                    "remoteOffset",
                    remoteOffset,
                    "Argument is out of range of valid values.");
            }
            // A length of -1 means the rest of the stream, and any lower value is rejected. A
            // length of 0 still opens or creates the remote file, finds nothing to read on the
            // first pass and returns 0.
            if (length < -1)
            {
                throw new ArgumentOutOfRangeException(
                    "length",
                    length,
                    "Argument is out of range of valid values.");
            }

            if (length == -1)
            {
                // This assumes the stream is already positioned at localOffset. For example, a
                // 1000-byte stream with localOffset 200 gives a length of 800.
                length = sourceStream.Length - localOffset;
            }
            // Progress events carry the starting remote offset, because remoteOffset itself
            // advances after every block.
            var progressRemotePos = remoteOffset;

            FileSystemProgressEventArgs progressArgs;
            // When fireEvent is false, the path-based overload raises Starting and Transferred
            // itself, so they are not raised twice.
            if (fireEvent)
            {
                // Raising an event to notify that we're about to start uploading the file.
                // The callback may skip the file or change the remote path.
                progressArgs = new FileSystemProgressEventArgs(state,
                                                               TransferState.Starting,
                                                               0,
                                                               0,
                                                               source,
                                                               sourceFilePath,
                                                               null,
                                                               this,
                                                               remotePath,
                                                               null,
                                                               sourceStream,
                                                               progressRemotePos,
                                                               localOffset,
                                                               length,
                                                               null);
                OnProgress(progressArgs);
                if (progressArgs.Skip)
                {
                    return -1;
                }

                // The handler may redirect the upload, and the new path is resolved to an absolute
                // path below.
                remotePath = progressArgs.DestinationPath;
            }

            // The signal is added to _transfers under _sync so that its Aborting flag can be set
            // while the loop runs. The inner finally and the outer finally both remove it.
            var abortSignal = new AbortSignal(state);
            try
            {
                MainCommunicator ftp;
                lock (_sync)
                {
                    CheckAuthenticated();
                    // Everything after the lock uses this local communicator, so server round
                    // trips do not hold _sync.
                    ftp = _ftp;
                    _transfers.Add(abortSignal);

                    remotePath = GetAbsolutePath(remotePath);
                }

                mode = mode | RemoteFileOpenMode.Write;

                SftpHandle handle = null;
                // The file is first opened without Create only when writing past offset 0 without
                // Truncate, so the bytes before the offset are kept, or for the server brand
                // tested here. For example, no Truncate flag and remoteOffset 500 opens the
                // existing file.
                if ((mode & RemoteFileOpenMode.Truncate) == 0 && remoteOffset > 0 ||
                    _serverBrand == SftpServers.GlobalScape)
                {
                    handle = ftp.Open(remotePath, mode, false);
                }

                // When no handle was obtained, the open is retried with Create added.
                if (handle == null)
                {
                    mode = mode | RemoteFileOpenMode.Create;
                    handle = ftp.Open(remotePath, mode, true);
                }

                // Holds the request ids of writes that were sent but not yet awaited, in the order
                // they were sent.
                var writes = new Queue();

                // A zero-byte Transferring event is raised before any data moves, whether or not
                // fireEvent is set.
                OnProgress(
                    new FileSystemProgressEventArgs(state,
                                                    TransferState.Transferring,
                                                    0,
                                                    0,
                                                    source,
                                                    sourceFilePath,
                                                    null,
                                                    this,
                                                    remotePath,
                                                    null,
                                                    sourceStream,
                                                    progressRemotePos,
                                                    localOffset,
                                                    length,
                                                    null));

                var transferSuccessful = false;
                long totalRead = 0;
                try
                {
                    var buf = new byte[_uploadBlockSize + 1];
                    // Set when ASCII conversion held back a trailing CR, because its LF may arrive
                    // at the start of the next read.
                    var endedWithCr = false;
                    while (true)
                    {
                        lock (_sync)
                        {
                            // Cancellation throws OperationCancelled. The finally below still
                            // awaits the pending writes and closes the handle.
                            if (abortSignal.Aborting)
                            {
                                Thread.Sleep(1);
                                throw new FileOperationException("The operation was cancelled.", FileOperationExceptionStatus.OperationCancelled);
                            }
                        }

                        var count = _uploadBlockSize;
                        if (!endedWithCr)
                        {
                            if (length >= 0)
                            {
                                // This caps the read at the bytes still owed. For example, with
                                // length 10000, a block of 4096 and totalRead 8192, count becomes
                                // 1808.
                                count = (int)Math.Min(length - totalRead, count);
                            }
                            if (count > 0)
                            {
                                // The read may return fewer bytes than requested, and a result of
                                // 0 ends the transfer below.
                                count = sourceStream.Read(buf, 0, count);
                            }
                        }
                        else
                        {
                            // Previous block ended with CR
                            endedWithCr = false;
                            if (length >= 0)
                            {
                                count = (int)Math.Min(length - totalRead, count);
                            }
                            // The held-back CR goes back to the front of the buffer, and count
                            // includes it.
                            buf[0] = (byte)'\r';
                            if (count > 1)
                            {
                                count = 1 + sourceStream.Read(buf, 1, count - 1);
                            }
                            // Only the CR is left, either because the stream ended or because
                            // length was reached. It is written on its own with a blocking Write,
                            // counted, and count is set to 0 so the transfer finishes.
                            if (count <= 1)
                            {
                                ftp.Write(handle, remoteOffset, buf, 0, 1);
                                totalRead++;
                                remoteOffset++;
                                OnProgress(
                                    new FileSystemProgressEventArgs(state,
                                                                    TransferState.Transferring,
                                                                    totalRead,
                                                                    1,
                                                                    source,
                                                                    sourceFilePath,
                                                                    null,
                                                                    this,
                                                                    remotePath,
                                                                    null,
                                                                    sourceStream,
                                                                    progressRemotePos,
                                                                    localOffset,
                                                                    length, null));
                                count = 0;
                            }
                        }
                        // End of input. The success flag lets the finally raise Transferred, and
                        // the finally also awaits outstanding writes and closes the handle before
                        // totalRead is returned.
                        if (count == 0)
                        {
                            transferSuccessful = true;


                            OnProgress(
                                new FileSystemProgressEventArgs(state,
                                                                TransferState.Transferring,
                                                                totalRead,
                                                                0,
                                                                source,
                                                                sourceFilePath,
                                                                null,
                                                                this,
                                                                remotePath,
                                                                null,
                                                                sourceStream,
                                                                progressRemotePos,
                                                                localOffset,
                                                                length, null));

                            return totalRead;
                        }
                        // Line endings are converted only in ASCII mode and only when the detected
                        // server OS is Unix.
                        if (_transferMode == SftpTransferMode.Ascii && _serverType == RemoteServerOs.
                                                                                         Unix)
                        {
                            // In ASCII mode, CRLF line endings are converted to LF. The dropped CR
                            // was read from the source but is not counted in totalRead, so the
                            // length that caps the reads shrinks with it.
                            for (var i = 1; i < count; i++)
                            {
                                // Each CRLF is collapsed in place. For example, "a\r\nb" with
                                // count 4 becomes "a\nb" with count 3, and length drops by 1 so
                                // the reads stay capped correctly. A CR at index 0 that was
                                // carried over from the last block pairs with an LF at index 1.
                                if (buf[i] == (byte)'\n' && buf[i - 1] == (byte)'\r')
                                {
                                    Array.Copy(buf, i, buf, i - 1, count - i);
                                    count--;
                                    length--;
                                }
                            }
                            // A trailing CR is held back until the next read shows whether an LF
                            // follows it. If the whole block was that CR, nothing is sent and the
                            // loop reads again.
                            if (buf[count - 1] == (byte)'\r')
                            {
                                endedWithCr = true;
                                count--;
                                if (count == 0)
                                {
                                    continue;
                                }
                            }
                        }
                        // StartWrite sends the request without waiting for its reply, which lets
                        // several writes overlap.
                        var id = ftp.StartWrite(handle, remoteOffset, buf, 0, count);
                        writes.Enqueue(id);

                        // Once more than _uploadBlocks writes are pending, the oldest one is
                        // awaited. For example, with a limit of 4, the fifth send waits for the
                        // first.
                        if (writes.Count > _uploadBlocks)
                        {
                            id = (uint)writes.Dequeue();
                            ftp.EndWrite(id);
                        }
                        // Only the bytes actually sent are counted, so any CR that was dropped or
                        // held back is excluded.
                        totalRead += count;
                        remoteOffset += count;

                        OnProgress(
                            new FileSystemProgressEventArgs(state,
                                                            TransferState.Transferring,
                                                            totalRead,
                                                            count,
                                                            source,
                                                            sourceFilePath,
                                                            null,
                                                            this,
                                                            remotePath,
                                                            null,
                                                            sourceStream,
                                                            progressRemotePos,
                                                            localOffset,
                                                            length, null));
                    }
                }
                finally
                {
                    lock (_sync)
                    {
                        _transfers.Remove(abortSignal);
                    }
                    // Every pending write is awaited before the handle is closed, whether the loop
                    // ended normally or by exception.
                    while (writes.Count > 0)
                    {
                        var id = (uint)writes.Dequeue();
                        ftp.EndWrite(id);
                    }
                    ftp.Close(handle, true);

                    // Transferred is raised only after the input was fully read, and only when
                    // fireEvent allows it.
                    if (transferSuccessful)
                    {
                        if (fireEvent)
                        {
                            OnProgress(
                                new FileSystemProgressEventArgs(state,
                                                                TransferState.Transferred,
                                                                totalRead,
                                                                0,
                                                                source,
                                                                sourceFilePath,
                                                                null,
                                                                this,
                                                                remotePath,
                                                                null,
                                                                sourceStream,
                                                                progressRemotePos,
                                                                localOffset,
                                                                length, null));
                        }
                    }
                }
            }
            catch (SocketException ex)
            {
                // Socket and SSH errors are replaced by the exception that ProcessExceptionInt
                // returns.
                throw ProcessExceptionInt(ex);
            }
            catch (SshException ex)
            {
                throw ProcessExceptionInt(ex);
            }
            catch (Exception ex)
            {
                // Other errors are passed to ProcessException and then rethrown with their
                // original stack.
                ProcessException(ex);
                throw;
            }
            finally
            {
                // Making sure that we remove abort signal if something wrong happened
                lock (_sync)
                {
                    _transfers.Remove(abortSignal);
                }
            }
        }

        /// <summary>
        /// Uploads a local file. This overload raises Starting, and the handler can skip the file
        /// (the method then returns -1) or change either path. It opens and seeks the file, calls
        /// the stream overload with fireEvent false, and then raises Transferred.
        /// </summary>
        [UltimateEntity]
        internal long UploadFileInternal(
            RemoteFileOpenMode mode,
            object state,
            string remotePath,
            string localPath,
            long remoteOffset,
            long localOffset,
            long length)
        {
            FileSystemPath.ValidateLocalPath(localPath, "localPath");
            if (localOffset < 0)
            {
                throw new ArgumentOutOfRangeException(
                    "localOffset",
                    localOffset,
                    "Argument is out of range of valid values.");
            }

            long rc;

            // The stream argument is null here because the file is not opened until the handler
            // has had a chance to change the local path.
            var progressArgs = new FileSystemProgressEventArgs(state,
                                                               TransferState.Starting,
                                                               0,
                                                               0,
                                                               DiskFileSystem.Default,
                                                               localPath,
                                                               null,
                                                               this,
                                                               remotePath,
                                                               null,
                                                               null,
                                                               remoteOffset,
                                                               localOffset,
                                                               length,
                                                               null);
            OnProgress(progressArgs);

            if (progressArgs.Skip)
            {
                return -1;
            }

            remotePath = progressArgs.DestinationPath;
            // The handler may also substitute a different local file.
            localPath = progressArgs.SourcePath;

            FileStream fs = null;
            try
            {
                fs = File.OpenRead(localPath);
                if (localOffset > 0)
                {
                    // Seeking keeps the stream position in line with localOffset, which the inner
                    // overload relies on when it works out a length of -1.
                    fs.Seek(localOffset, SeekOrigin.Begin);
                }

                rc = UploadFileInternal(
                    mode,
                    state,
                    remotePath,
                    DiskFileSystem.Default,
                    localPath,
                    fs,
                    remoteOffset,
                    localOffset,
                    length,
                    false);
            }
            finally
            {
                // The file is closed even when the upload throws. In that case the exception
                // propagates and Transferred is not raised.
                fs?.Close();
            }

            // This event reports 0 for both byte counts and carries the starting offsets and
            // length as they were passed in.
            progressArgs = new FileSystemProgressEventArgs(state,
                                                           TransferState.Transferred,
                                                           0,
                                                           0,
                                                           DiskFileSystem.Default,
                                                           localPath,
                                                           null,
                                                           this,
                                                           remotePath,
                                                           null,
                                                           null,
                                                           remoteOffset,
                                                           localOffset,
                                                           length,
                                                           null);
            OnProgress(progressArgs);

            return rc;
        }

        /// <summary>
        /// Deletes a directory on the remote server.
        /// </summary>
        /// <param name="path">The path of the directory to delete.</param>
        public override void DeleteDirectory(string path)
        {
            FileSystemPath.ValidateRemotePath(path, "path");
            try
            {
                MainCommunicator ftp;
                lock (_sync)
                {
                    CheckAuthenticated();
                    ftp = _ftp;

                    path = GetAbsolutePath(path);
                }
                // The server round trip runs outside _sync, using the communicator captured under
                // the lock.
                ftp.RmDir(path);
            }
            catch (SocketException ex)
            {
                throw ProcessExceptionInt(ex);
            }
            catch (SshException ex)
            {
                throw ProcessExceptionInt(ex);
            }
            catch (Exception ex)
            {
                ProcessException(ex);
                throw;
            }
        }

        /// <summary>
        /// Renames a remote file or a folder.
        /// </summary>
        /// <param name="fromPath">The current file path or folder name.</param>
        /// <param name="toPath">The new path to rename the file, or a new name for the folder.</param>
        public override void Rename(string fromPath, string toPath)
        {
            FileSystemPath.ValidateRemotePath(fromPath, "fromPath");
            FileSystemPath.ValidateRemotePath(toPath, "toPath");
            try
            {
                MainCommunicator ftp;
                lock (_sync)
                {
                    CheckAuthenticated();
                    ftp = _ftp;

                    // Both paths are resolved against the same current directory within a single
                    // lock.
                    fromPath = GetAbsolutePath(fromPath);
                    toPath = GetAbsolutePath(toPath);
                }
                ftp.Rename(fromPath, toPath);
            }
            catch (SocketException ex)
            {
                throw ProcessExceptionInt(ex);
            }
            catch (SshException ex)
            {
                throw ProcessExceptionInt(ex);
            }
            catch (Exception ex)
            {
                ProcessException(ex);
                throw;
            }
        }

        /// <summary>
        /// Traces each packet sent and raises CommandResponse with the packet text as the command.
        /// Read and write requests are logged at Transfer level, which keeps data traffic apart
        /// from other commands.
        /// </summary>
        internal void ReportCommandSent(Packet packet)
        {
            var message = packet.ToString();
            var eventType = packet is PckFxpRead || packet is PckFxpWrite ? TraceEventType.Transfer : TraceEventType.Information;

            Trace(eventType, LogCategory.Command, message);

            OnCommandResponse(new CommandResponseEventArgs(message, null));
        }

        internal void ReportResponseRead(Type commandType, Packet reply)
        {
            TraceEventType eventType;
            if (commandType == typeof(PckFxpWrite))
            {
                // The reply to a write is expected to be a status packet. An Ok status is treated
                // as transfer traffic, and any other status is logged at Information level.
                var status = reply as FxpStatusPacket;
                eventType = status.Code == StatusCode.Ok ? TraceEventType.Transfer : TraceEventType.Information;
            }
            else if (commandType == typeof(PckFxpRead) && reply is PckFxpDataOffset)
            {
                eventType = TraceEventType.Verbose;
            }
            else
            {
                eventType = TraceEventType.Information;
            }
            var message = reply.ToString();
            Trace(eventType, LogCategory.Response, message);

            OnCommandResponse(new CommandResponseEventArgs(null, message));
        }

        /// <summary>
        /// Gets the real path represented by a symbolic link.
        /// </summary>
        /// <param name="remotePath">The symbolic link to read.</param>
        /// <returns>Path represented by the symbolic link.</returns>
        public string GetSymlinkPath(string remotePath)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            try
            {
                MainCommunicator ftp;
                lock (_sync)
                {
                    CheckAuthenticated();
                    ftp = _ftp;

                    remotePath = GetAbsolutePath(remotePath);
                }
                // A null result from ReadLink is reported as an SftpException with the
                // no-such-file code. That exception passes through the catch-all below.
                remotePath = ftp.ReadLink(remotePath);
                if (remotePath == null)
                {
                    // The SFTP no-such-file code is used when the link cannot be read.
                    throw new SftpException((int)SftpErrorCode.NoSuchFile, "No such directory.");
                }
                // Trailing slashes are trimmed, and the root is kept. For example, "/home/a/"
                // becomes "/home/a", and "/" trims to empty and becomes "/" again.
                remotePath = remotePath.TrimEnd('/');
                if (remotePath.Length == 0)
                {
                    remotePath = "/";
                }
                return remotePath;
            }
            catch (SocketException ex)
            {
                throw ProcessExceptionInt(ex);
            }
            catch (SshException ex)
            {
                throw ProcessExceptionInt(ex);
            }
            catch (Exception ex)
            {
                ProcessException(ex);
                throw;
            }
        }

        /// <summary>
        /// Sets the file attributes of a file or directory.
        /// </summary>
        /// <param name="remotePath">The path to set the file attributes of.</param>
        /// <param name="fileAttributes">The file attributes to set.</param>
        public void SetFileAttributes(string remotePath, SftpFileAttributes fileAttributes)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            try
            {
                MainCommunicator ftp;
                lock (_sync)
                {
                    CheckAuthenticated();
                    ftp = _ftp;

                    remotePath = GetAbsolutePath(remotePath);
                }
                // The caller's attributes are sent unchanged in a SETSTAT request.
                ftp.SetStat(remotePath, fileAttributes);
            }
            catch (SocketException ex)
            {
                throw ProcessExceptionInt(ex);
            }
            catch (SshException ex)
            {
                throw ProcessExceptionInt(ex);
            }
            catch (Exception ex)
            {
                ProcessException(ex);
                throw;
            }
        }

        /// <summary>
        /// Sets the last write date and time for a file or directory.
        /// </summary>
        /// <param name="remotePath">The path of the file or directory to set the date and time.</param>
        /// <param name="newDateTime">The new last write date and time value.</param>
        public override void SetLastWriteTime(string remotePath, DateTime newDateTime)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            // For this server brand the call is refused before any authentication check or server
            // request.
            if (_serverBrand == SftpServers.GlobalScape)
            {
                throw new NotSupportedException("The requested operation is not supported.");
            }
            try
            {
                MainCommunicator ftp;
                lock (_sync)
                {
                    CheckAuthenticated();
                    ftp = _ftp;

                    remotePath = GetAbsolutePath(remotePath);
                }
                // The new time travels as the LastWriteTime of a new attribute object sent with
                // SETSTAT.
                var fileAttributes = new SftpFileAttributes();
                fileAttributes.LastWriteTime = newDateTime;
                ftp.SetStat(remotePath, fileAttributes);
            }
            catch (SocketException ex)
            {
                throw ProcessExceptionInt(ex);
            }
            catch (SshException ex)
            {
                throw ProcessExceptionInt(ex);
            }
            catch (Exception ex)
            {
                ProcessException(ex);
                throw;
            }
        }

        /// <summary>
        /// StateChanged is raised only on a real transition and carries both the old state and the
        /// new one.
        /// </summary>
        private void SetState(RemoteFileSystemState newState)
        {
            if (_state == newState)
            {
                return;
            }
            var oldState = _state;
            _state = newState;
            OnStateChanged(new RemoteFileSystemStateChangedEventArgs(oldState, newState));
        }

        /// <summary>
        /// Tears down the connection. It calls base.Cancel, closes the channel and then the
        /// session, closes the socket and clears _connected. Unless the object is disposed, it also
        /// reinitializes the fields and moves to Closed.
        /// </summary>
        private void Shutdown()
        {
            base.Cancel();
            try
            {
                switch (_serverBrand)
                {
                    // For these brands the channel is not closed explicitly, and only the session
                    // close below runs.
                    case SftpServers.WeOnlyDo1:
                    case SftpServers.WeOnlyDo2:
                    case SftpServers.ShellFtp:
                        break;

                    default:
                        if (_channel != null)
                        {
                            _channel.Close();
                        }
                        break;
                }

                if (_session != null)
                {
                    _session.Close();
                }
            }
            catch (Exception ex)
            {
                // Errors from closing the channel or session are traced rather than thrown, so the
                // socket is still closed.
                Trace(TraceEventType.Error, LogCategory.General, "Error while closing the SSH session: {0}", ex);
            }
            if (_socket != null)
            {
                _socket.Close();
            }
            _connected = false;
            if (_state != RemoteFileSystemState.Disposed)
            {
                Initialize();
                SetState(RemoteFileSystemState.Closed);
            }
        }

        /// <summary>
        /// Opens a session channel, requests the sftp subsystem on it, and builds the communicator
        /// with the encoding, brand and timeout. The channel must exist before Connect.
        /// </summary>
        private void StartSession()
        {
            _channel = _session.OpenSession();
            _channel.SendSubsystemRequest("sftp");

            _ftp = new MainCommunicator(this, _encoding, _serverBrand);
            _ftp.Timeout = _timeout;
            RemoteServerOs serverType;
            // The server OS hint is Windows for the listed brands and Unknown for the rest.
            switch (_serverBrand)
            {
                case SftpServers.GlobalScape:
                case SftpServers.WeOnlyDo1:
                case SftpServers.WeOnlyDo2:
                case SftpServers.BitVise:
                case SftpServers.CoreFtp:
                {
                    serverType = RemoteServerOs.Windows;
                    break;
                }

                default:
                {
                    serverType = RemoteServerOs.Unknown;
                    break;
                }
            }
            serverType = _ftp.Connect(_channel, serverType);
            // Connect returns the detected OS type. It is stored only if _serverType is still
            // Unknown, so a type set earlier takes precedence.
            if (_serverType == RemoteServerOs.Unknown)
            {
                _serverType = serverType;
            }
            DetermineCurrentPath();
        }

        /// <summary>
        /// Gets a string that represents the current Quatezo.Net.Sftp object.
        /// </summary>
        /// <returns>A string that represents the current Quatezo.Net.Sftp object.</returns>
        public override string ToString()
        {
            return string.Format("{0}, Unique Id:{1}, Thread Id:{2}", Source, UniqueId, ThreadId);
        }

        /// <summary>
        /// Gets the version of <see cref="Sftp"/> component.
        /// </summary>
        public static Version Version
        {
            get
            {
                // Returns the version of the executing assembly.
                return Assembly.GetExecutingAssembly().GetName().Version;
            }
        }

        /// <summary>
        /// Gets the time difference between the client computer and the server.
        /// </summary>
        public TimeSpan GetServerTimeDifference()
        {
            // Estimates clock skew. It creates a local temp file, uploads it under the same file
            // name, reads the remote last write time and deletes the remote copy. It returns the
            // local time after the upload minus the remote time, so 10:00:05 local against
            // 10:00:02 remote gives 3 seconds, upload time included.
            CheckConnected();
            var tempName = Path.GetTempFileName();
            var tempFile = new StreamWriter(tempName, true);
            Trace(TraceEventType.Verbose, LogCategory.General,
                "This is a temp file was uploaded by " +
                "the UltimateSftp component\r\n" +
                "The file is used to compute the time difference between this server and a client PC and should be deleted within seconds.\r\n" +
                "The user who uploaded it was {0} at {1} (client time).",
                _userName, DateTime.Now.ToLongTimeString());
            tempFile.Close(); //set the temp file last write date to the current time

            try
            {
                var filename = Path.GetFileName(tempName);
                UploadFile(tempName, filename);
                try
                {
                    var timeAfter = DateTime.Now;
                    var remoteTimestamp = GetLastWriteTime(filename);
                    return timeAfter - remoteTimestamp;
                }
                finally
                {
                    DeleteFile(filename);
                }
            }
            catch
            {
                throw new SftpException("Operation is not supported", SftpExceptionStatus.Unsupported);
            }
            finally
            {
                // The local temp file is deleted whether the estimate succeeded or failed.
                File.Delete(tempName);
            }
        }

        /// <summary>
        /// Sends a keep-alive message to the SSH server.
        /// </summary>
        public void KeepAlive()
        {
            CheckConnected();
            _session.KeepAlive();
        }

        /// <summary>
        /// Sets an already connected SSH virtual shell to be used by the SFTP client.
        /// </summary>
        public void SshIntegrate(ISshIntegration sshShell)
        {
            // The integration socket is cast to INetworkSocket and bound as this client's
            // transport.
            var socket = (INetworkSocket)sshShell.StartIntegration();
            Bind(socket);
        }

        /// <summary>
        /// A per-upload cancellation token. The upload loop reads Aborting under _sync, and State
        /// holds the caller's state object.
        /// </summary>
        internal class AbortSignal
        {
            private bool _aborting;
            private readonly object _state;

            public int EventTime;
            public long BytesPerSecond;
            public long BytesTransferredSinceLastEvent;

            public AbortSignal(object state)
            {
                _state = state;
            }

            public bool Aborting
            {
                get
                {
                    return _aborting;
                }
                set
                {
                    _aborting = value;
                }
            }

            public object State
            {
                get
                {
                    return _state;
                }
            }
        }

        /// <summary>
        /// An immutable record of one read request: its request id, remote offset and byte count.
        /// </summary>
        private class ReadInfo
        {
            public readonly int Count;
            public readonly long RemoteOffset;
            public readonly uint RequestId;

            public ReadInfo(uint requestId, long remoteOffset, int count)
            {
                RequestId = requestId;
                RemoteOffset = remoteOffset;
                Count = count;
            }
        }
    }
}
