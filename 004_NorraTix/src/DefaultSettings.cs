using System;
using System.Net;
using System.Net.Sockets;

/// <summary>
/// The range of local ports that the FTP client listens on for active-mode data connections.
/// The default range lets the system choose any free port.
/// </summary>
internal class DefaultSettings
{
    public static readonly DefaultSettings Default = new DefaultSettings(0, 0);

    private readonly int minPort;
    private readonly int maxPort;

    public DefaultSettings(int minPort, int maxPort)
    {
        if (minPort < 0 || minPort > 65535)
            throw new ArgumentOutOfRangeException("min", minPort, "Argument is out of range of valid values.");
        if (maxPort < minPort || maxPort > 65535)
            throw new ArgumentOutOfRangeException("max", maxPort, "Argument is out of range of valid values.");
        this.minPort = minPort;
        this.maxPort = maxPort;
    }

    /// <summary>
    /// Binds the socket to the address and the first free port of the range.
    /// </summary>
    public void Bind(Socket socket, IPAddress address)
    {
        for (int port = minPort; ; port++)
        {
            try
            {
                socket.Bind(new IPEndPoint(address, port));
                return;
            }
            catch (SocketException e)
            {
                if (port >= maxPort || e.SocketErrorCode != SocketError.AddressAlreadyInUse)
                    throw;
            }
        }
    }
}
