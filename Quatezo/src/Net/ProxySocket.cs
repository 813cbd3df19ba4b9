using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace Quatezo.Net
{
    /// <summary>
    /// A TCP connection made directly or through a SOCKS4, SOCKS4A, SOCKS5 or HTTP CONNECT proxy
    /// server. Connect connects to the proxy server and has it open the connection to the host;
    /// after that the data flows through Socket as on a direct connection. A failure to reach the
    /// proxy server or the host is a ProxySocketException.
    /// </summary>
    internal class ProxySocket : NetworkSocket
    {
        /// <summary>
        /// The socket options that ProxyClient set, keyed "level_name"; shared with it and applied
        /// to each socket that Connect makes.
        /// </summary>
        internal Hashtable _options = new Hashtable();
        internal int _exclusiveAddressUse = -1;

        private readonly ProxyType _proxyType;
        private ProxyHttpConnectAuthMethod _authenticationMethod;
        private string _proxyHost;
        private int _proxyPort;
        private string _userName;
        private string _password;
        private string _domain;

        /// <summary>
        /// The host that Connect connected to, for the BIND requests of Listen.
        /// </summary>
        private string _targetHost;
        private IPAddress _targetAddress;
        private int _targetPort;

        /// <summary>
        /// Listen has made a BIND request whose connection is not accepted yet.
        /// </summary>
        private bool _binding;

        public ProxySocket(ProxyType proxyType, ProxyHttpConnectAuthMethod authenticationMethod, string proxyHost, int proxyPort, string userName, string password, string domain)
        {
            _proxyType = proxyType;
            _authenticationMethod = authenticationMethod;
            _proxyHost = proxyHost;
            _proxyPort = proxyPort;
            _userName = userName;
            _password = password;
            _domain = domain;
        }

        /// <summary>
        /// True for an IP address or a well-formed DNS host name.
        /// </summary>
        public static bool IsValidHost(string host)
        {
            return Uri.CheckHostName(host) != UriHostNameType.Unknown;
        }

        public override INetworkSocketFactory Factory
        {
            get { return new WebProxyEx(_proxyType, _authenticationMethod, _proxyHost, _proxyPort, _userName, _password, _domain); }
        }

        public ProxyHttpConnectAuthMethod AuthenticationMethod
        {
            get { return _authenticationMethod; }
            set { _authenticationMethod = value; }
        }

        public string ProxyHost
        {
            get { return _proxyHost; }
            set { _proxyHost = value; }
        }

        public int ProxyPort
        {
            get { return _proxyPort; }
            set { _proxyPort = value; }
        }

        public string UserName
        {
            get { return _userName; }
            set { _userName = value; }
        }

        public string Password
        {
            get { return _password; }
            set { _password = value; }
        }

        public string Domain
        {
            get { return _domain; }
            set { _domain = value; }
        }

        public bool ExclusiveAddressUse
        {
            get { return Socket != null ? Socket.ExclusiveAddressUse : _exclusiveAddressUse == 1; }
            set
            {
                if (Socket != null)
                    Socket.ExclusiveAddressUse = value;
                _exclusiveAddressUse = value ? 1 : 0;
            }
        }

        public object GetSocketOption(SocketOptionLevel optionLevel, SocketOptionName optionName)
        {
            if (Socket != null)
                return Socket.GetSocketOption(optionLevel, optionName);
            return _options[(int)optionLevel + "_" + (int)optionName];
        }

        public void SetSocketOption(SocketOptionLevel optionLevel, SocketOptionName optionName, object value)
        {
            var option = new Hashtable();
            option[(int)optionLevel + "_" + (int)optionName] = value;
            _options[(int)optionLevel + "_" + (int)optionName] = value;
            if (Socket != null)
                ProxyClient.OptionApply(option, -1, Socket);
        }

        /// <summary>
        /// Applies the options again once the connection stands (Connect sets its own timeouts);
        /// before that, each new socket gets them as it is made.
        /// </summary>
        internal void OnApplyOptions()
        {
            if (Socket != null)
                ProxyClient.OptionApply(_options, -1, Socket);
        }

        protected override Socket NewSocket(AddressFamily family)
        {
            Socket socket = base.NewSocket(family);
            ProxyClient.OptionApply(_options, _exclusiveAddressUse, socket);
            return socket;
        }

        public override void Connect(EndPoint remoteEP)
        {
            if (remoteEP == null)
                throw new ArgumentNullException("remoteEP");
            IPEndPoint target = (IPEndPoint)remoteEP;
            Connect(target.Address.ToString(), target.Address, target.Port);
        }

        public override void Connect(string serverName, int serverPort)
        {
            if (serverName == null)
                throw new ArgumentNullException("serverName");
            IPAddress address;
            IPAddress.TryParse(serverName, out address);
            Connect(serverName, address, serverPort);
        }

        public IAsyncResult BeginConnect(IPAddress address, int port, AsyncCallback callback, object state)
        {
            return BeginConnect(new IPEndPoint(address, port), callback, state);
        }

        public override IAsyncResult BeginConnect(EndPoint remoteEP, AsyncCallback callback, object state)
        {
            var result = new AsyncResultEx(this, InternalProxyBase.ConnectEndPoint, callback, state, new object[] { remoteEP });
            result.Start();
            return result;
        }

        public override IAsyncResult BeginConnect(string serverName, int serverPort, AsyncCallback callback, object state)
        {
            var result = new AsyncResultEx(this, InternalProxyBase.ConnectHostPort, callback, state, new object[] { serverName, serverPort });
            result.Start();
            return result;
        }

        public override void EndConnect(IAsyncResult asyncResult)
        {
            var result = asyncResult as AsyncResultEx;
            if (result == null)
                throw new ArgumentException("The IAsyncResult object was not returned from BeginConnect.", "asyncResult");
            var error = result.Finish(this, InternalProxyBase.ConnectEndPoint) as Exception;
            if (error != null)
                throw error;
        }

        /// <summary>
        /// Connects to the host, given by name and, when the name is an address, by address.
        /// </summary>
        private void Connect(string host, IPAddress address, int port)
        {
            Request(1, host, address, port);
            _targetHost = host;
            _targetAddress = address;
            _targetPort = port;
        }

        /// <summary>
        /// Through a SOCKS proxy server: BIND. The proxy server listens for the connection that the
        /// host of controlSocket makes, and its address is the one to give that host; Accept
        /// waits for the connection, which then runs on this socket.
        /// </summary>
        public override EndPoint Listen(INetworkSocket controlSocket)
        {
            if (_proxyType == ProxyType.None || _proxyType == ProxyType.HttpConnect)
                return base.Listen(controlSocket);
            var control = controlSocket as ProxySocket;
            IPEndPoint bound = control != null
                ? Request(2, control._targetHost, control._targetAddress, control._targetPort)
                : Request(2, null, ((IPEndPoint)controlSocket.RemoteEndPoint).Address, ((IPEndPoint)controlSocket.RemoteEndPoint).Port);
            _binding = true;
            // A proxy server that listens on all its addresses answers 0.0.0.0.
            return bound.Address.Equals(IPAddress.Any) ? new IPEndPoint(((IPEndPoint)RemoteEndPoint).Address, bound.Port) : bound;
        }

        public override IAsyncResult BeginAccept(AsyncCallback callback, object state)
        {
            if (!_binding)
                return base.BeginAccept(callback, state);
            var result = new AsyncResultEx(this, InternalProxyBase.AcceptBound, callback, state, null);
            result.Start();
            return result;
        }

        public override INetworkSocket EndAccept(IAsyncResult asyncResult)
        {
            var result = asyncResult as AsyncResultEx;
            if (result == null)
                return base.EndAccept(asyncResult);
            object accepted = result.Finish(this, InternalProxyBase.AcceptBound);
            if (accepted is Exception)
                throw (Exception)accepted;
            return (INetworkSocket)accepted;
        }

        /// <summary>
        /// The proxy server's second BIND reply, sent when the host has connected.
        /// </summary>
        public INetworkSocket AcceptBound()
        {
            _binding = false;
            try
            {
                if (_proxyType == ProxyType.Socks5)
                    Socks5Reply();
                else
                    Socks4Reply();
                OnApplyOptions();
                return this;
            }
            catch (Exception x)
            {
                throw Failed(x);
            }
        }

        /// <summary>
        /// Opens the connection to the proxy server, or to the host without one, and makes the
        /// request: CONNECT (1) or, through SOCKS, BIND (2). Returns the address that a SOCKS proxy
        /// server gives in its reply. A SOCKS4 proxy server takes an address only, so the name is
        /// resolved here; the other proxy servers resolve it themselves.
        /// </summary>
        private IPEndPoint Request(byte command, string host, IPAddress address, int port)
        {
            if (_proxyType == ProxyType.Socks4 && address == null || _proxyType == ProxyType.None)
                address = address ?? Resolve(host);
            EndPoint first = _proxyType == ProxyType.None ? new IPEndPoint(address, port) : new IPEndPoint(Resolve(_proxyHost), _proxyPort);
            try
            {
                ConnectDirect(first);
            }
            catch (SocketException x)
            {
                throw new ProxySocketException(string.Format("Unable to connect to {0}: {1}", first, ProxySocketException.GetSocketExceptionMessage(x)), ProxySocketExceptionStatus.ConnectionFailed, x);
            }
            try
            {
                IPEndPoint bound = null;
                switch (_proxyType)
                {
                    case ProxyType.Socks4:
                    case ProxyType.Socks4A:
                        SendSocks4(command, host, address, port);
                        bound = Socks4Reply();
                        break;
                    case ProxyType.Socks5:
                        SendSocks5(command, host, address, port);
                        bound = Socks5Reply();
                        break;
                    case ProxyType.HttpConnect:
                        ConnectHttp(host, address, port);
                        break;
                }
                OnApplyOptions();
                return bound;
            }
            catch (Exception x)
            {
                throw Failed(x);
            }
        }

        /// <summary>
        /// Closes the connection after a failed request; a socket error becomes a
        /// ProxySocketException.
        /// </summary>
        private Exception Failed(Exception x)
        {
            Close();
            if (x is SocketException)
                return new ProxySocketException(ProxySocketException.GetSocketExceptionMessage((SocketException)x), ProxySocketExceptionStatus.SocketError, x);
            return x;
        }

        /// <summary>
        /// The address of a host name, IPv4 first.
        /// </summary>
        private static IPAddress Resolve(string host)
        {
            IPAddress address;
            if (IPAddress.TryParse(host, out address))
                return address;
            try
            {
                IPAddress[] addresses = Dns.GetHostAddresses(host);
                return Array.Find(addresses, a => a.AddressFamily == AddressFamily.InterNetwork) ?? addresses[0];
            }
            catch (Exception x)
            {
                throw new ProxySocketException(string.Format("The host name '{0}' could not be resolved.", host), ProxySocketExceptionStatus.UnknownHost, x);
            }
        }

        /// <summary>
        /// A SOCKS4 request with the address of the host; SOCKS4A sends the name instead when there
        /// is no address (the address 0.0.0.1 says so).
        /// </summary>
        private void SendSocks4(byte command, string host, IPAddress address, int port)
        {
            if (address != null && address.AddressFamily != AddressFamily.InterNetwork)
                throw new ProxySocketException("A SOCKS4 proxy server connects to IPv4 addresses only.", ProxySocketExceptionStatus.ProtocolError, null);
            var request = new MemoryStream();
            request.WriteByte(4);
            request.WriteByte(command);
            request.WriteByte((byte)(port >> 8));
            request.WriteByte((byte)port);
            Write(request, address != null ? address.GetAddressBytes() : new byte[] { 0, 0, 0, 1 });
            Write(request, Encoding.ASCII.GetBytes((_userName ?? "") + "\0"));
            if (address == null)
                Write(request, Encoding.ASCII.GetBytes(host + "\0"));
            SendAll(request);
        }

        private IPEndPoint Socks4Reply()
        {
            byte[] reply = ReceiveAll(8);
            switch (reply[1])
            {
                case 90:
                    return new IPEndPoint(new IPAddress(new[] { reply[4], reply[5], reply[6], reply[7] }), reply[2] << 8 | reply[3]);
                case 91:
                    throw new ProxySocketException("The proxy server rejected the request or could not reach the host.", ProxySocketExceptionStatus.ConnectionFailed, null);
                case 92:
                case 93:
                    throw new ProxySocketException("The proxy server could not confirm the user ID.", ProxySocketExceptionStatus.AuthenticationFailed, null);
                default:
                    throw new ProxySocketException("The proxy server sent an invalid SOCKS4 reply.", ProxySocketExceptionStatus.ProtocolError, null);
            }
        }

        private static readonly string[] Socks5Errors =
        {
            null, "general SOCKS server failure", "connection not allowed by ruleset", "network unreachable", "host unreachable",
            "connection refused", "TTL expired", "command not supported", "address type not supported"
        };

        /// <summary>
        /// A SOCKS5 (RFC 1928) request, logged in with a user name and password (RFC 1929) when one
        /// is set.
        /// </summary>
        private void SendSocks5(byte command, string host, IPAddress address, int port)
        {
            bool login = !string.IsNullOrEmpty(_userName);
            SendAll(new MemoryStream(login ? new byte[] { 5, 2, 0, 2 } : new byte[] { 5, 1, 0 }));
            byte[] reply = ReceiveAll(2);
            if (reply[0] != 5)
                throw new ProxySocketException("The proxy server is not a SOCKS5 server.", ProxySocketExceptionStatus.ProtocolError, null);
            if (reply[1] == 2 && login)
            {
                byte[] user = Encoding.UTF8.GetBytes(_userName);
                byte[] password = Encoding.UTF8.GetBytes(_password ?? "");
                var authentication = new MemoryStream();
                authentication.WriteByte(1);
                authentication.WriteByte((byte)user.Length);
                Write(authentication, user);
                authentication.WriteByte((byte)password.Length);
                Write(authentication, password);
                SendAll(authentication);
                if (ReceiveAll(2)[1] != 0)
                    throw new ProxySocketException("The proxy server refused the user name or password.", ProxySocketExceptionStatus.AuthenticationFailed, null);
            }
            else if (reply[1] != 0)
            {
                throw new ProxySocketException("The proxy server accepts none of the offered authentication methods.", ProxySocketExceptionStatus.AuthenticationFailed, null);
            }
            var request = new MemoryStream();
            Write(request, new byte[] { 5, command, 0 });
            if (address != null)
            {
                request.WriteByte((byte)(address.AddressFamily == AddressFamily.InterNetwork ? 1 : 4));
                Write(request, address.GetAddressBytes());
            }
            else
            {
                byte[] name = Encoding.ASCII.GetBytes(host);
                request.WriteByte(3);
                request.WriteByte((byte)name.Length);
                Write(request, name);
            }
            request.WriteByte((byte)(port >> 8));
            request.WriteByte((byte)port);
            SendAll(request);
        }

        private IPEndPoint Socks5Reply()
        {
            byte[] reply = ReceiveAll(4);
            if (reply[1] != 0)
            {
                string error = reply[1] < Socks5Errors.Length ? Socks5Errors[reply[1]] : "error " + reply[1];
                throw new ProxySocketException("The proxy server could not connect to the host: " + error + ".", reply[1] >= 7 ? ProxySocketExceptionStatus.ProtocolError : ProxySocketExceptionStatus.ConnectionFailed, null);
            }
            // The address and port that the proxy server connected from or listens on; a name
            // stands for no address.
            byte[] bound = ReceiveAll(reply[3] == 1 ? 6 : reply[3] == 4 ? 18 : ReceiveAll(1)[0] + 2);
            int port = bound[bound.Length - 2] << 8 | bound[bound.Length - 1];
            if (reply[3] == 3)
                return new IPEndPoint(IPAddress.Any, port);
            var address = new byte[bound.Length - 2];
            Array.Copy(bound, address, address.Length);
            return new IPEndPoint(new IPAddress(address), port);
        }

        /// <summary>
        /// HTTP CONNECT, logged in with Basic authentication, or with NTLM over two requests on one
        /// connection, when a user name is set.
        /// </summary>
        private void ConnectHttp(string host, IPAddress address, int port)
        {
            string target = (address != null && address.AddressFamily == AddressFamily.InterNetworkV6 ? "[" + host + "]" : host) + ":" + port;
            string authorization = null;
            if (!string.IsNullOrEmpty(_userName))
            {
                if (_authenticationMethod == ProxyHttpConnectAuthMethod.Ntlm)
                    authorization = "NTLM " + Convert.ToBase64String(NtlmAuthentication.Negotiate());
                else
                    authorization = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(_userName + ":" + _password));
            }
            string[] response = SendConnect(target, authorization);
            if (authorization != null && authorization.StartsWith("NTLM ") && response[0] == "407")
            {
                string challenge = Array.Find(response, line => line.StartsWith("Proxy-Authenticate: NTLM ", StringComparison.OrdinalIgnoreCase));
                if (challenge == null)
                    throw new ProxySocketException("The proxy server does not offer NTLM authentication.", ProxySocketExceptionStatus.AuthenticationFailed, null);
                byte[] message = NtlmAuthentication.Authenticate(Convert.FromBase64String(challenge.Substring(25).Trim()), _userName, _password, _domain);
                response = SendConnect(target, "NTLM " + Convert.ToBase64String(message));
            }
            if (response[0] == "200")
                return;
            // tinyproxy refuses with 401 rather than 407.
            if (response[0] == "407" || response[0] == "401")
                throw new ProxySocketException("The proxy server requires authentication or refused the credentials: " + response[1], ProxySocketExceptionStatus.AuthenticationFailed, null);
            throw new ProxySocketException("The proxy server could not connect to the host: " + response[1], ProxySocketExceptionStatus.ConnectionFailed, null);
        }

        /// <summary>
        /// Sends one CONNECT request and reads the reply's head, and the body of a refusal so that
        /// the connection can carry the next request. Returns the status code, the status line and
        /// the header lines.
        /// </summary>
        private string[] SendConnect(string target, string authorization)
        {
            var request = new StringBuilder();
            request.Append("CONNECT ").Append(target).Append(" HTTP/1.1\r\nHost: ").Append(target).Append("\r\n");
            if (authorization != null)
                request.Append("Proxy-Authorization: ").Append(authorization).Append("\r\n");
            request.Append("Proxy-Connection: Keep-Alive\r\n\r\n");
            SendAll(new MemoryStream(Encoding.ASCII.GetBytes(request.ToString())));
            var lines = new ArrayList();
            string status = ReadLine();
            string[] parts = status.Split(' ');
            if (!status.StartsWith("HTTP/") || parts.Length < 2)
                throw new ProxySocketException("The proxy server sent an invalid HTTP reply: " + status, ProxySocketExceptionStatus.ProtocolError, null);
            lines.Add(parts[1]);
            lines.Add(status);
            int length = 0;
            for (string line = ReadLine(); line.Length > 0; line = ReadLine())
            {
                lines.Add(line);
                if (line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase))
                    int.TryParse(line.Substring(15).Trim(), out length);
            }
            if (parts[1] != "200" && length > 0)
                ReceiveAll(length);
            return (string[])lines.ToArray(typeof(string));
        }

        private string ReadLine()
        {
            var line = new StringBuilder();
            for (char c = (char)ReceiveAll(1)[0]; c != '\n'; c = (char)ReceiveAll(1)[0])
            {
                if (c != '\r')
                    line.Append(c);
            }
            return line.ToString();
        }

        private static void Write(MemoryStream stream, byte[] data)
        {
            stream.Write(data, 0, data.Length);
        }

        private void SendAll(MemoryStream data)
        {
            byte[] bytes = data.ToArray();
            Send(bytes, 0, bytes.Length, SocketFlags.None);
        }

        private byte[] ReceiveAll(int count)
        {
            var data = new byte[count];
            for (int read = 0; read < count; )
            {
                int n = Receive(data, read, count - read, SocketFlags.None);
                if (n == 0)
                    throw new ProxySocketException("The proxy server closed the connection.", ProxySocketExceptionStatus.ConnectionClosed, null);
                read += n;
            }
            return data;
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
        SocketError,

        /// <summary>
        /// The proxy server refused the user name or password, or wants some.
        /// </summary>
        AuthenticationFailed,
        ConnectFailure = ConnectionFailed,
        NameResolutionFailure = UnknownHost
    }
}
