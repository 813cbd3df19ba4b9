using System;
using System.Net;
using System.Net.Sockets;

/// <summary>
/// One connection of the FTP client, the control connection or a data connection: a TCP socket
/// (HostNameValidator), or a connection over one.
/// </summary>
internal abstract class ControlSocket
{
    public abstract void Connect(EndPoint remoteEndPoint, int timeout);

    public abstract void Connect(string hostName, int port, int timeout);

    /// <summary>
    /// Starts listening for one incoming connection on the local address of controlSocket and
    /// returns the end point to tell the server.
    /// </summary>
    public abstract EndPoint Listen(ControlSocket controlSocket);

    public abstract IAsyncResult BeginAccept(AsyncCallback callback, object state);

    /// <summary>
    /// Takes the incoming connection and stops listening.
    /// </summary>
    public abstract ControlSocket EndAccept(IAsyncResult asyncResult);

    public abstract int Send(byte[] buffer, int offset, int count, SocketFlags socketFlags);

    public abstract IAsyncResult BeginSend(byte[] buffer, int offset, int count, SocketFlags socketFlags, AsyncCallback callback, object state);

    public abstract int EndSend(IAsyncResult asyncResult);

    public abstract int Receive(byte[] buffer, int offset, int count, SocketFlags socketFlags);

    public abstract bool Poll(int microSeconds, SelectMode mode);

    public abstract int GetAvailable();

    public abstract ConnectionState GetState();

    public abstract EndPoint GetLocalEndPoint();

    public abstract EndPoint GetRemoteEndPoint();

    public abstract void Shutdown(SocketShutdown how);

    public abstract void Close();
}

internal enum ConnectionState
{
    Closed,
    Connected
}

/// <summary>
/// A plain TCP connection, and the checks of host names and addresses that the FTP code makes.
/// The local ports it listens on are taken from its DefaultSettings.
/// </summary>
internal class HostNameValidator : ControlSocket
{
    private readonly DefaultSettings settings;
    private Socket socket;
    private Socket listener;

    public HostNameValidator(DefaultSettings settings)
    {
        this.settings = settings ?? DefaultSettings.Default;
    }

    private HostNameValidator(DefaultSettings settings, Socket connected) : this(settings)
    {
        socket = connected;
    }

    /// <summary>
    /// True for a host name that DNS could resolve or an IPv4 or IPv6 address.
    /// </summary>
    public static bool IsValid(string hostName)
    {
        return Uri.CheckHostName(hostName) != UriHostNameType.Unknown;
    }

    /// <summary>
    /// The address bytes, with an IPv4 address mapped into IPv6 given as its four IPv4 bytes.
    /// </summary>
    public static byte[] GetAddressBytes(IPAddress address)
    {
        if (address.AddressFamily == AddressFamily.InterNetworkV6 && address.IsIPv4MappedToIPv6)
            address = address.MapToIPv4();
        return address.GetAddressBytes();
    }

    /// <summary>
    /// The end point of an address written as text, or null when hostName is a name.
    /// </summary>
    public static IPEndPoint CreateEndPoint(string hostName, int port)
    {
        IPAddress address;
        if (hostName == null || !IPAddress.TryParse(hostName.Trim('[', ']'), out address))
            return null;
        return new IPEndPoint(address, port);
    }

    public Socket GetSocket()
    {
        return socket;
    }

    public override void Connect(EndPoint remoteEndPoint, int timeout)
    {
        Socket connecting = new Socket(remoteEndPoint.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
        try
        {
            IAsyncResult result = connecting.BeginConnect(remoteEndPoint, null, null);
            if (!result.AsyncWaitHandle.WaitOne(timeout))
                throw new SocketException((int)SocketError.TimedOut);
            connecting.EndConnect(result);
        }
        catch
        {
            connecting.Close();
            throw;
        }
        connecting.NoDelay = true;
        socket = connecting;
    }

    public override void Connect(string hostName, int port, int timeout)
    {
        IPEndPoint endPoint = CreateEndPoint(hostName, port);
        if (endPoint == null)
            endPoint = new IPEndPoint(Dns.GetHostAddresses(hostName)[0], port);
        Connect(endPoint, timeout);
    }

    public override EndPoint Listen(ControlSocket controlSocket)
    {
        IPAddress address = ((IPEndPoint)controlSocket.GetLocalEndPoint()).Address;
        listener = new Socket(address.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
        try
        {
            settings.Bind(listener, address);
            listener.Listen(1);
        }
        catch
        {
            listener.Close();
            listener = null;
            throw;
        }
        return listener.LocalEndPoint;
    }

    public override IAsyncResult BeginAccept(AsyncCallback callback, object state)
    {
        return listener.BeginAccept(callback, state);
    }

    public override ControlSocket EndAccept(IAsyncResult asyncResult)
    {
        try
        {
            return new HostNameValidator(settings, listener.EndAccept(asyncResult));
        }
        finally
        {
            listener.Close();
            listener = null;
        }
    }

    /// <summary>
    /// Sends the whole buffer.
    /// </summary>
    public override int Send(byte[] buffer, int offset, int count, SocketFlags socketFlags)
    {
        int sent = 0;
        while (sent < count)
            sent += socket.Send(buffer, offset + sent, count - sent, socketFlags);
        return sent;
    }

    public override IAsyncResult BeginSend(byte[] buffer, int offset, int count, SocketFlags socketFlags, AsyncCallback callback, object state)
    {
        return socket.BeginSend(buffer, offset, count, socketFlags, callback, state);
    }

    public override int EndSend(IAsyncResult asyncResult)
    {
        return socket.EndSend(asyncResult);
    }

    public override int Receive(byte[] buffer, int offset, int count, SocketFlags socketFlags)
    {
        return socket.Receive(buffer, offset, count, socketFlags);
    }

    public override bool Poll(int microSeconds, SelectMode mode)
    {
        return socket.Poll(microSeconds, mode);
    }

    public override int GetAvailable()
    {
        return socket == null ? 0 : socket.Available;
    }

    /// <summary>
    /// A socket that polls readable with nothing to read has been closed by the peer.
    /// </summary>
    public override ConnectionState GetState()
    {
        try
        {
            if (socket == null || !socket.Connected || (socket.Poll(0, SelectMode.SelectRead) && socket.Available == 0))
                return ConnectionState.Closed;
        }
        catch (SocketException)
        {
            return ConnectionState.Closed;
        }
        catch (ObjectDisposedException)
        {
            return ConnectionState.Closed;
        }
        return ConnectionState.Connected;
    }

    public override EndPoint GetLocalEndPoint()
    {
        return socket == null ? null : socket.LocalEndPoint;
    }

    public override EndPoint GetRemoteEndPoint()
    {
        return socket == null ? null : socket.RemoteEndPoint;
    }

    public override void Shutdown(SocketShutdown how)
    {
        if (socket != null)
            socket.Shutdown(how);
    }

    public override void Close()
    {
        if (socket != null)
            socket.Close();
        if (listener != null)
            listener.Close();
    }
}
