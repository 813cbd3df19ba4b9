using System;
using System.Diagnostics;
using System.Net.Sockets;
using Quatezo.IO;
using NorraTix.Net;
using Quatezo.Net;

/// <summary>
///        Provides the data connection of a download as a readable stream.
///      </summary>
internal class FtpDownloadStream : FtpDataStream {
    
    // True if EOF was detected
    private bool m_eof;
    
    // True once disposed
    private bool m_disposed;
    
    // Tick count of the last check of the control connection
    private int m_tickalive;
    
    // Current block remaining count
    private int m_blockremaining;
    
    /// <summary>
    ///        Initializes a new instance of the FtpDownloadStream class specifying the
    ///        transfer parameters.
    ///      </summary>
    ///      <param name="client">The FTP client object.</param>
    ///      <param name="dataStream">The related data stream.</param>
    public FtpDownloadStream(Ftp client, FtpDataStream dataStream, string command, long rest, long size) : 
            base(client, dataStream, command, rest, size, null) {
    }

    /// <summary>
    ///        Close must be called when the last byte is read from the file.
    ///      </summary>
    public override void Close() {
        // Closing twice is a no-op; every path below sets m_disposed, including the early return
        // for a finished block-mode transfer.
        if (!this.m_disposed) {
            try {
                // A transfer is still running only while the server's last reply is preliminary
                // (1xx) and no end of data was seen, so closing now has to abort it on the control
                // connection instead of ending it normally.
                if (((this.m_eof == false) 
                            && ((this.response != null) 
                            && (this.response.codeGroup == 1)))) {
                    // transferredBytes is handed over so the abort can account for the bytes
                    // already received on this stream.
                    this.ftp.AbortTransfer(this, this.transferredBytes);
                    // Once aborted, the rest of the close must not treat the connection as
                    // carrying block-mode framing.
                    this.transferMode = FtpTransferMode.Stream;
                    if ((this.socket != null)) {
                        this.ftp.TraceEvent(TraceEventType.Verbose, FtpTraceCategory.Info, "Closing download stream...");
                        // The data socket is closed after ABOR is sent, so the server sees the
                        // data connection drop while the abort is pending.
                        this.socket.Close();
                        this.socket = null;
                        // An abortState of 1 means the server's reply to ABOR is still
                        // outstanding; it is read here so that it cannot be taken as the reply to
                        // the next command.
                        if ((this.ftp.abortState == 1)) {
                            this.ftp.TraceEvent(TraceEventType.Verbose, FtpTraceCategory.Info, "Waiting for ABOR successful response.");
                            this.ftp.State = RemoteFileSystemState.Aborting;
                            this.ftp.WaitForAbort(2);
                            // The client is ready for the next command only after the abort reply
                            // was waited for.
                            this.ftp.State = RemoteFileSystemState.Ready;
                        }
                    }
                    this.m_disposed = true;
                }
                else {
                    try {
                        // In block mode an end-of-file block leaves the data connection open, so a
                        // finished block transfer returns without closing the socket or ending the
                        // transfer.
                        if ((this.transferMode == FtpTransferMode.Block)) {
                            if (this.m_eof) {
                                this.m_disposed = true;
                                return;
                            }
                            this.transferMode = FtpTransferMode.Stream;
                        }
                        try {
                            if (((this.secureStream == null) 
                                        && (this.socket != null))) {
                                // Shutdown is tried only on a plain socket; a secured stream is
                                // closed through its own Close below. A failed shutdown is only
                                // traced so the socket still gets closed.
                                this.socket.Shutdown(SocketShutdown.Both);
                            }
                        }
                        catch (Exception e) {
                            this.ftp.TraceEvent(TraceEventType.Transfer, FtpTraceCategory.Info, "Failed to close the data connection: {0}", e);
                        }

                        if ((this.secureStream != null)) {
                            this.secureStream.Close();
                            this.secureStream = null;
                            // The secured stream sits on top of the socket, so after closing it
                            // the socket reference is dropped rather than closed a second time.
                            this.socket = null;
                            this.closed = true;
                        }
                        else {
                            if ((this.socket != null)) {
                                this.socket.Close();
                                this.socket = null;
                                this.closed = true;
                            }
                        }
                    }
                    finally {
                        // This is in finally so the stream counts as disposed and the transfer is
                        // ended on the control connection even when closing the socket throws.
                        this.m_disposed = true;
                        this.ftp.FinishTransfer(this, this.response, this.command, 0L, this.remotePath, false);
                    }
                    this.ftp.TraceEvent(TraceEventType.Verbose, FtpTraceCategory.Info, "Data connection closed.");
                }
            }
            catch (Exception e) {
                this.ftp.TraceEvent(TraceEventType.Error, FtpTraceCategory.Info, "Failed to close the data connection: {0}", e.Message);
                // The error is rethrown after tracing so the caller still sees why the close
                // failed.
                throw;
            }
        }
    }
    
    /// <summary>
    /// Reads a pending control reply without stopping the download; a null result leaves the state
    /// as it was.
    /// </summary>
    private void ReadDataResponse() {
        FtpResponse response = this.ftp.TryReadResponse(true);
        if ((response != null)) {
            // This checks the reply stored before, not the one just read: if the transfer was
            // already no longer preliminary, any further reply counts as a failure.
            if ((this.response.codeGroup != 1)) {
                this.response = response;
                this.CloseDataConnection();
                throw new FtpException(this.response);
            }
            this.response = response;
            // Only 1xx and 2xx replies let the download go on; anything else closes the data
            // connection and raises the reply as an error.
            if (((this.response.codeGroup != 1) 
                        && (this.response.codeGroup != 2))) {
                this.CloseDataConnection();
                throw new FtpException(this.response);
            }
        }
    }
    
    /// <summary>
    ///      Returns true, if data can be read from the stream.
    ///      </summary>
    public override bool CanRead {
        get {
            return true;
        }
    }
    
    /// <summary>
    ///      Reads the specified amount of data from the stream into the byte array.
    ///      </summary>
    ///      <remarks>
    ///         <para>
    ///         The total amount of bytes read into the buffer might be less than the
    ///         amount requested if that many bytes are not currently available, and
    ///         will be zero if the end-of-stream is reached.</para>
    ///      </remarks>
    ///      <param name="buffer">An array of bytes to hold the result of the read operation.</param>
    ///      <param name="offset">The byte offset in the buffer array at which the read data will be placed.
    ///         </param>
    ///      <param name="count">The maximum number of bytes to read.</param>
    public override int Read(byte[] buffer, int offset, int count) {
        if ((buffer == null)) {
            throw new System.ArgumentNullException("buffer", "Buffer cannot be null.");
        }
        if ((offset < 0)) {
            throw new System.ArgumentOutOfRangeException("offset", offset, "Argument is out of range of valid values.");
        }
        if ((count < 0)) {
            throw new System.ArgumentOutOfRangeException("count", count, "Argument is out of range of valid values.");
        }
        if (((buffer.Length - offset) 
                    < count)) {
            throw new System.ArgumentException("Invalid offset.");
        }
        // A zero-length read returns at once, so it never blocks in the poll loop or counts as end
        // of file.
        if ((count == 0)) {
            return 0;
        }
        try {
            return this.ReadBlocks(buffer, offset, count);
        }
        catch (Exception e) {
            this.ftp.TraceEvent(TraceEventType.Error, FtpTraceCategory.Info, "Failed to read data: {0}", e.Message);
            throw;
        }
    }
    
    /// <summary>
    /// Reads from the data connection, strips block-mode headers and keeps watching the control
    /// connection. Any failure closes the data socket before the exception is rethrown.
    /// </summary>
    internal int ReadBlocks(byte[] buffer, int offset, int count) {
        int received;
        try {
            if ((this.socket == null)) {
                throw new System.ObjectDisposedException("FileTransferStream");
            }
            if (this.m_eof) {
                return 0;
            }
            // Pick the secured data channel, if any
            INetworkSocket dataSocket = this.socket;
            if ((this.secureStream != null)) {
                dataSocket = this.secureStream;
            }
            int tick = this.ftp.ResetLastTickCount();
            // Tick counts wrap around, so a negative difference also forces a check. The control
            // connection is read at most every 5000 ms while data keeps arriving.
            int diff = (tick - this.m_tickalive);
            if (((diff < 0) 
                        || (diff > 5000))) {
                this.m_tickalive = tick;
                this.ReadDataResponse();
            }
            // Waits in steps of 1,000,000 microseconds (one second) for data. Between steps it
            // reads control replies and checks timeouts, so a server error or a stall ends the
            // wait instead of blocking forever.
            while (!(dataSocket.Poll(1000000, SelectMode.SelectRead))) {
                this.ReadDataResponse();
                this.ftp.CheckTimeouts();
            }
            
            if ((this.transferMode == FtpTransferMode.Block)) {
                // A new 3-byte block header is read only after the previous block's data has been
                // fully consumed.
                if ((this.m_blockremaining == 0)) {
                    byte[] blockheader = new byte[3];
                    int recvcount = blockheader.Length;
                    // The loop repeats until all 3 header bytes are read, because a receive can
                    // return fewer bytes than asked for.
                    do {
                        int recv = ((this.secureStream != null) 
                                    ? this.secureStream.Receive(blockheader, (blockheader.Length - recvcount), recvcount, SocketFlags.None) : this.socket.Receive(blockheader, (blockheader.Length - recvcount), recvcount, SocketFlags.None));
                        if ((recv == 0)) {
                            // A connection that closes in the middle of a header is reported as an
                            // invalid block, not as end of file.
                            throw new FtpException("Unsupported block descriptor.", FtpExceptionStatus.InvalidResponse);
                        }
                        recvcount = (recvcount - recv);
                    }
                    while ((recvcount > 0));
                    
                    byte descriptor = blockheader[0];
                    // The block length is big-endian. For example, header bytes 00 01 F4 give 1 *
                    // 256 + 244 = 500 data bytes.
                    this.m_blockremaining = ((blockheader[1] * 256) 
                                + blockheader[2]);
                    switch (descriptor) {
                        // Descriptor 0 is a plain data block. Descriptor 64 marks end of file and
                        // ends the stream without reading any more. Any other descriptor, such as
                        // a restart marker, is rejected.
                        case 0:
                            break;
                        case 64:
                            this.m_eof = true;
                            this.lastUsedTick = Environment.TickCount;
                            return 0;
                        default:
                            throw new FtpException("Unsupported block descriptor.", FtpExceptionStatus.InvalidResponse);
                    }
                }
                
                // A read never goes past the current block, so the next block's header is never
                // taken as file data.
                count = System.Math.Min(this.m_blockremaining, count);
            }
            
            count = ((this.secureStream != null) 
                        ? this.secureStream.Receive(buffer, offset, count, SocketFlags.None) : this.socket.Receive(buffer, offset, count, SocketFlags.None));
            if ((count == 0)) {
                this.ftp.TraceEvent(TraceEventType.Verbose, FtpTraceCategory.Info, "Data transfer completed.");
            }
            
            if ((this.transferMode == FtpTransferMode.Block)) {
                this.m_blockremaining = (this.m_blockremaining - count);
            }
            
            // transferredBytes holds the total number of bytes received and is passed to
            // AbortTransfer when the stream is closed early.
            this.transferredBytes = (this.transferredBytes + count);
            // In stream mode end of file is signalled only by the server closing the data
            // connection, so a zero-byte receive marks EOF.
            if ((count == 0)) {
                if (((this.transferMode == FtpTransferMode.Block) 
                            && (this.m_blockremaining > 0))) {
                    throw new FtpException("Data connection closed before the block was complete.", FtpExceptionStatus.InvalidResponse);
                }
                this.m_eof = true;
            }
            
            received = count;
        }
        catch {
            if ((this.socket != null)) {
                this.socket.Close();
            }
            throw;
        }
        return received;
    }
}
