/*
 * Uploads data over an FTP data connection, either as raw bytes or, in block mode, with a
 * three-byte header before each chunk. Write splits input into chunks of at most 16384 bytes and
 * passes each to SendData. Between chunks it polls the control connection through
 * CheckServerResponse, so an early server reply aborts the upload. The completed flag makes the
 * transfer end only once: Close sets it, and SendData sets it too when the peer drops the
 * connection. Whichever path sets it reports the byte total to the owning Ftp through
 * FinishTransfer.
 */
using System;
using System.Net.Sockets;
using System.Threading;

/// <summary>
/// Represents a network data stream used to transfer files
/// across an FTP data connection.
/// </summary>
internal class FileTransferStream : FtpDataStream
    {
	/// <summary>
	/// Set once the transfer has been reported to FinishTransfer, by Close or by SendData after a
	/// dropped connection; after that, Close does nothing.
	/// </summary>
	bool completed;
        /// <summary>
        /// Starts at zero, so unless the machine has been up less than five seconds, the first
        /// chunk written triggers a control-channel check at once.
        /// </summary>
        int lastCheckTick;

	public FileTransferStream(NorraTix.Net.Ftp ftp, FtpDataStream previous, string command, long offset, long length, string path)
            : base(ftp, previous, command, offset, length, path)
        {
            
        }
        
	/// <summary>
        /// Close the <see cref="FileTransferStream"/> and release any resources held by it.
        /// </summary>
        public override void Close()
        {
            if (!completed) {
                try {
                    try {
                        // In block mode the upload ends with a zero-length block header whose
                        // descriptor byte is 0x40. The return still runs the finally below, so
                        // FinishTransfer is reported, but the socket is not closed and closed is
                        // not set.
                        if (transferMode == NorraTix.Net.FtpTransferMode.Block) {
                            buffer[0] = 0x40;
                            buffer[1] = 0;
                            buffer[2] = 0;
                            SendData(buffer, 0, 3);
                            lastUsedTick = Environment.TickCount;
                            completed = true;
                            return;
                        }
                        try {
                            if (secureStream == null) {
                                // Only for a plain socket: when resume is supported, each Close
                                // waits 500 ms before shutting down the send side.
                                if (resumeSupported) {
                                    Thread.Sleep(500);
                                }
                                if (socket != null) {
                                    socket.Shutdown(SocketShutdown.Send);
                                }
                            }
                        } catch (Exception e) {
                            // Shutdown errors are only traced, so the socket is still closed
                            // below.
                            ftp.TraceEvent(System.Diagnostics.TraceEventType.Transfer, FtpTraceCategory.Info, "Error while closing data connection: {0}", e);
                        }
                        if (secureStream != null) {
                            secureStream.Close();
                            secureStream = null;
                            socket = null;
                        } else if (socket != null) {
                            socket.Close();
                            socket = null;
                        }
                        closed = true;
                    } finally {
                        // Runs even when closing throws, so FinishTransfer is called once and a
                        // repeated Close does nothing. The reported size adds restartOffset to the
                        // bytes sent, e.g. 1000 resumed plus 500 sent reports 1500.
                        completed = true;
                        ftp.FinishTransfer(this, response, command, transferredBytes + restartOffset, remotePath, false);
                    }
                    ftp.TraceEvent(System.Diagnostics.TraceEventType.Verbose, FtpTraceCategory.Info, "Data connection closed.");
                } catch (Exception e) {
                    ftp.TraceEvent(System.Diagnostics.TraceEventType.Error, FtpTraceCategory.Info, "Error while closing data connection: {0}", e.Message);
                    // completed is already true here, so rethrowing leaves nothing for a later
                    // Close to retry.
                    throw;
                }
            }
        }

        private void CheckServerResponse()
        {
            int now = Environment.TickCount;
            int elapsed = now - lastCheckTick;
            // elapsed < 0 covers TickCount wrapping to negative values; otherwise the control
            // channel is read at most once every 5000 ms. Any reply that arrives mid-upload is
            // treated as a failure: the data connection is closed and the reply is thrown as an
            // FtpException.
            if (elapsed < 0 || elapsed > 5000) {
                lastCheckTick = now;
                NorraTix.Net.FtpResponse serverResponse = ftp.TryReadResponse(true);
                if (serverResponse != null) {
                    CloseDataConnection();
                    throw new NorraTix.Net.FtpException(serverResponse);
                }
            }
        }

        private void SendData(byte[] data, int offset, int count)
        {
            // socket is null once Close or a dropped connection has released it.
            if (socket == null) {
                throw new ObjectDisposedException("FileTransferStream");
            }
            try {
                if (secureStream != null) {
                    secureStream.Send(data, offset, count, SocketFlags.None);
                    // After each TLS send, readable data waiting on the socket is treated as an
                    // upload error.
                    if (socket.Poll(1, SelectMode.SelectRead) && secureStream.Available > 0) {
                        throw new NorraTix.Net.FtpException("Incoming data detected during upload.", NorraTix.Net.FtpExceptionStatus.SocketError);
                    }
                } else if (!ftp.optionFlags.IsAsync()) {
                    socket.Send(data, offset, count, SocketFlags.None);
                } else {
                    // In async mode the send is started, waited on through WaitWithPolling, then
                    // completed with EndSend.
                    IAsyncResult asyncResult = socket.BeginSend(data, offset, count, SocketFlags.None, null, null);
                    WaitWithPolling(asyncResult, 0);
                    socket.EndSend(asyncResult);
                }
                transferredBytes += count;
                ftp.ResetLastTickCount();
            } catch (SocketException ex) {
                // Any other socket error closes the socket and propagates. The two listed codes
                // are treated as the connection ending: the socket is closed and the transfer is
                // reported finished with the error flag true. No exception escapes, so the next
                // SendData call hits the null-socket check and throws ObjectDisposedException.
                if (ex.ErrorCode != 10054 && ex.ErrorCode != 10053) {
                    socket.Close();
                    socket = null;
                    throw;
                }
                ftp.TraceEvent(System.Diagnostics.TraceEventType.Verbose, FtpTraceCategory.Info, "Data connection closed with error: {0}", ex);

                socket.Close();
                socket = null;
                completed = true;
                ftp.FinishTransfer(this, response, command, transferredBytes + restartOffset, remotePath, true);
            }
        }

        
	/// <summary>
        /// Writes a sequence of bytes to the current stream and advances
        /// the current position within this stream by the number
        /// of bytes written.
        /// </summary>
        /// <param name="buffer">An array of bytes. This method copies <i>count</i>
        /// bytes from <i>buffer</i> to this stream.</param>
        /// <param name="offset">The zero-based byte offset in <i>buffer</i> at which
        /// to begin copying bytes to the current stream.</param>
        /// <param name="count">The number of bytes to be written to the current
        /// stream.</param>
        public override void Write(byte[] data, int offset, int count)
        {
            if (data == null) {
                throw new ArgumentNullException("buffer", "Buffer cannot be null.");
            }
            if (offset < 0) {
                throw new ArgumentOutOfRangeException("offset", offset, "Argument is out of range of valid values.");
            }
            if (count < 0) {
                throw new ArgumentOutOfRangeException("count", count, "Argument is out of range of valid values.");
            }
            // Written as a subtraction so offset + count cannot overflow; e.g. length 10, offset
            // 8, count 3 fails because 2 < 3.
            if (data.Length - offset < count) {
                throw new ArgumentException("Invalid offset.", "offset");
            }
            try {
                while (count > 0) {
                    // For example, 40000 bytes go out as chunks of 16384, 16384 and 7232.
                    int chunk = Math.Min(count, 16384);
                    if (transferMode == NorraTix.Net.FtpTransferMode.Block) {
                        // The header is a zero descriptor byte followed by the chunk length, high
                        // byte first; 7232 (0x1C40) gives 0, 0x1C, 0x40. The shared buffer must
                        // hold at least chunk + 3 bytes, up to 16387.
                        buffer[0] = 0;
                        buffer[1] = (byte)((chunk >> 8) & 0xff);
                        buffer[2] = (byte)(chunk & 0xff);
                        Array.Copy(data, offset, buffer, 3, chunk);
                        SendData(buffer, 0, chunk + 3);
                    } else {
                        SendData(data, offset, chunk);
                    }
                    count -= chunk;
                    offset += chunk;
                    // This runs after every chunk, but CheckServerResponse itself reads the
                    // control channel at most once per five seconds.
                    CheckServerResponse();
                }
            } catch (Exception e) {
                ftp.TraceEvent(System.Diagnostics.TraceEventType.Error, FtpTraceCategory.Info, "Error while writing data: {0}", e.Message);
                throw;
            }
        }
	/// <summary>
        ///  This propertyalways returns true.
        /// </summary>
        public override bool CanWrite {
            get {
                return true;
            }
        }
    }
