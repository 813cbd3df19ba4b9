using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using NorraTix.Net;
using Quatezo.IO;
using Quatezo.Net;

/// <summary>
/// The data connection of one transfer command: opened passively (Connect) or actively
/// (AcceptConnection, BeginAccept, FinishOperation), and read or written by the subclasses for
/// downloads (FtpDownloadStream) and uploads (FileTransferStream). In block mode the connection of
/// the previous transfer is used again.
/// </summary>
internal class FtpDataStream : Stream
{
    protected readonly Ftp ftp;
    protected INetworkSocket socket;
    protected INetworkSocket secureStream;
    // Room for one block-mode block: a 3-byte header and up to 16384 bytes of data.
    protected readonly byte[] buffer = new byte[16384 + 3];
    protected FtpTransferMode transferMode = FtpTransferMode.Stream;
    protected FtpResponse response;
    // The transfer command, such as "RETR /pub/a.txt".
    protected readonly string command;
    protected readonly string remotePath;
    protected long transferredBytes;
    protected readonly long restartOffset;
    protected bool resumeSupported;
    protected int lastUsedTick;
    protected bool closed;
    private FtpDataStream previous;
    private INetworkSocket listener;

    public FtpDataStream(Ftp ftp, FtpDataStream previous, string command, long offset, long length, string path)
    {
        this.ftp = ftp;
        this.previous = previous;
        this.command = command;
        restartOffset = offset;
        remotePath = path;
    }

    /// <summary>
    /// Takes over the open block-mode connection of the previous transfer and returns true, or
    /// returns false when a new data connection has to be opened (by the Ftp object's socket
    /// factory, which listens on the local ports of settings).
    /// </summary>
    internal bool PrepareConnection(FtpTransferMode mode, DefaultSettings settings, ConnectionPhase protection)
    {
        transferMode = mode;
        FtpDataStream last = previous;
        previous = null;
        if (mode != FtpTransferMode.Block || last == null || last.closed || last.socket == null)
            return false;
        socket = last.socket;
        secureStream = last.secureStream;
        return true;
    }

    /// <summary>
    /// Passive mode: connects to the end point that the server named.
    /// </summary>
    internal void Connect(EndPoint endPoint)
    {
        socket = ftp.CreateSocket();
        socket.Timeout = ftp.Timeout;
        socket.Connect(endPoint);
    }

    /// <summary>
    /// Active mode: listens on the address of the control connection and returns the end point
    /// to name in PORT or EPRT.
    /// </summary>
    internal EndPoint AcceptConnection(INetworkSocket controlSocket)
    {
        listener = ftp.CreateSocket();
        listener.Timeout = ftp.Timeout;
        return listener.Listen(controlSocket);
    }

    internal IAsyncResult BeginAccept()
    {
        return listener.BeginAccept(null, null);
    }

    /// <summary>
    /// Takes the server's connection, or with abort set gives up waiting for it.
    /// </summary>
    internal void FinishOperation(IAsyncResult asyncResult, bool abort)
    {
        INetworkSocket waiting = listener;
        listener = null;
        if (abort)
            waiting.Close();
        else
            socket = waiting.EndAccept(asyncResult);
    }

    /// <summary>
    /// Secures the data connection (PROT P) with the TLS settings of the control connection, less
    /// the flags that CCC sets there; the transfer then reads and writes secureStream.
    /// </summary>
    internal void SecureDataConnection(SslOptions options, string lastResponse, FeatureFlags flags, TransferState state)
    {
        options = options.Clone();
        options.SetFlags(0);
        SslSocket secure = new SslSocket(socket, options);
        secure.Authenticate();
        secureStream = secure;
    }

    /// <summary>
    /// The server's reply to the transfer command.
    /// </summary>
    internal void SetResponse(FtpResponse response)
    {
        this.response = response;
    }

    internal FtpResponse GetResponse()
    {
        return response;
    }

    internal string GetServerResponse()
    {
        return response == null ? null : response.RawResponse;
    }

    internal void CloseDataConnection()
    {
        if (listener != null)
        {
            listener.Close();
            listener = null;
        }
        if (secureStream != null)
        {
            secureStream.Close();
            secureStream = null;
        }
        if (socket != null)
        {
            socket.Close();
            socket = null;
        }
        closed = true;
    }

    /// <summary>
    /// Waits for an asynchronous socket call, checking the Ftp object's timeout every interval
    /// milliseconds (at least one).
    /// </summary>
    protected void WaitWithPolling(IAsyncResult asyncResult, int interval)
    {
        while (!asyncResult.IsCompleted)
        {
            ftp.CheckTimeouts();
            Thread.Sleep(Math.Max(interval, 1));
        }
    }

    public override bool CanRead
    {
        get { return false; }
    }

    public override bool CanSeek
    {
        get { return false; }
    }

    public override bool CanWrite
    {
        get { return false; }
    }

    public override long Length
    {
        get { throw new NotSupportedException(); }
    }

    public override long Position
    {
        get { throw new NotSupportedException(); }
        set { throw new NotSupportedException(); }
    }

    public override void Flush()
    {
    }

    public override int Read(byte[] buffer, int offset, int count)
    {
        throw new NotSupportedException();
    }

    public override void Write(byte[] buffer, int offset, int count)
    {
        throw new NotSupportedException();
    }

    public override long Seek(long offset, SeekOrigin origin)
    {
        throw new NotSupportedException();
    }

    public override void SetLength(long value)
    {
        throw new NotSupportedException();
    }
}
