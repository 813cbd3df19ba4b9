using System;
using System.Net.Sockets;

namespace Quatezo.Net
{
    // Only what Sftp and Scp need to build and to connect without a proxy: the proxy socket
    // itself (SOCKS and HTTP CONNECT) is the proxy work's, which fills these classes in.

    /// <summary>
    /// A connection made through a proxy server.
    /// </summary>
    public class ProxySocket
    {
        private Socket _socket;

        /// <summary>
        /// The connection to the proxy server.
        /// </summary>
        public Socket Socket
        {
            get { return _socket; }
        }

        /// <summary>
        /// True for an IP address or a well-formed DNS host name.
        /// </summary>
        public static bool IsValidHost(string host)
        {
            return Uri.CheckHostName(host) != UriHostNameType.Unknown;
        }
    }

    /// <summary>
    /// A failure to connect through a proxy server, or to reach the host at all.
    /// </summary>
    public class ProxySocketException : Exception
    {
        private readonly ProxySocketExceptionStatus _status;

        public ProxySocketException(string message, ProxySocketExceptionStatus status, Exception innerException)
            : base(message, innerException)
        {
            _status = status;
        }

        public ProxySocketExceptionStatus Status
        {
            get { return _status; }
        }

        /// <summary>
        /// The text of a socket error with its error code, for example "Connection refused (10061)".
        /// </summary>
        public static string GetSocketExceptionMessage(SocketException exception)
        {
            return string.Format("{0} ({1})", exception.Message.TrimEnd('.'), exception.NativeErrorCode);
        }
    }

    /// <summary>
    /// The kind of a ProxySocketException. Sftp names two of them otherwise: ConnectFailure and
    /// NameResolutionFailure.
    /// </summary>
    public enum ProxySocketExceptionStatus
    {
        UnknownError,
        ConnectionFailed,
        ConnectionClosed,
        UnknownHost,
        ProtocolError,
        ConnectFailure = ConnectionFailed,
        NameResolutionFailure = UnknownHost
    }
}
