/*
 * Wraps a ProxySocket in a Component that opens TCP connections to a remote host through a proxy
 * server. Proxy settings and socket options are kept in fields until a connect call.
 * EnsuresClientProxySocket then builds the ProxySocket from those fields and gives it the option
 * table, so options set before connecting apply to each new socket. Every Connect and BeginConnect
 * overload calls Disconnect first, so the client holds one socket reference at a time. GetStream
 * wraps that socket in a NetworkStream that owns it, and asynchronous completion is raised as
 * ConnectCompleted, marshalled through SynchronizingObject when one is set.
 */
namespace Quatezo.Net
{
    using System;
    using System.Collections;
    using System.Net;
    using System.Net.Sockets;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Threading;
    using System.Security.Permissions;

    [DefaultEvent("ConnectCompleted"),
    Description("Provides client connections for TCP network services through HTTP, SOCKS v4, SOCKS v4A and SOCKS v5 proxy servers.")]
    public class ProxyClient : Component
    {
        /// <summary>
        /// Set to true only after a connect succeeds (Connect or EndConnect) and reset by
        /// Disconnect. Connect(string, int) uses it to refuse a second connection.
        /// </summary>
        bool _active = false;
        bool _cleanedUp = false;
        /// <summary>
        /// Holds socket options that outlive any one socket, keyed as "level_name" with the integer
        /// values of the two enums. For example, ReceiveTimeout at Socket level is stored as
        /// "65535_4102". The same table instance is handed to each new ProxySocket by OptionApply.
        /// </summary>
        readonly Hashtable _options = new Hashtable();
        /// <summary>
        /// Three states: -1 means never set and nothing is applied, 0 means false and 1 means true.
        /// The ExclusiveAddressUse setter writes it, and the static OptionApply reads it.
        /// </summary>
        int _exclusiveAddressUse = -1;

        ProxySocket _clientProxySocket;
        NetworkStream _dataStream;

        AddressFamily _family;
        ProxyType _proxyType;
        ProxyHttpConnectAuthMethod _authenticationMethod;
        string _proxyHost = null;
        int _proxyPort;

        string _userName = null;
        string _password = null;
        string _domain = null;

        ISynchronizeInvoke _synchronizingObject;
        #region Validate Method
        [UltimateEntity]
        static internal string ValidateMethods()
        {
            return MethodsValidator.Validate(typeof(InternalProxyBase));
        }
        #endregion

        [Description("Occurs after a BeginConnect call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> ConnectCompleted;
        /// <summary>
        /// When a SynchronizingObject is present the event is queued with BeginInvoke and runs on
        /// that object's thread without blocking the caller. Otherwise handlers run on the thread
        /// that completed the connect. This method does not call EndConnect, so _active stays false
        /// until some code calls EndConnect with the result carried in the event args.
        /// </summary>
        protected virtual void OnConnectCompleted(IAsyncResult asyncResult)
        {
            if (this.ConnectCompleted != null)
            {
                if (_synchronizingObject != null)
                    _synchronizingObject.BeginInvoke(this.ConnectCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                else
                    this.ConnectCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
            }
        }

        /// <summary>
        /// Chains to the InterNetwork constructor, so defaults are no proxy, Basic authentication
        /// and port 80. Then it adds itself to the container, so disposing the container disposes
        /// this component.
        /// </summary>
        public ProxyClient(IContainer container) : this(AddressFamily.InterNetwork)
        {
            if (container == null)
                throw new ArgumentNullException("container");
            container.Add(this);
        }

        public ProxyClient() : this(AddressFamily.InterNetwork) { }

        /// <summary>
        /// Copies the proxy settings from the WebProxyEx. No domain is passed, and the family is
        /// InterNetwork through the chained constructor.
        /// </summary>
        internal ProxyClient(WebProxyEx proxy) : this(proxy.ProxyType, proxy.HttpConnectAuthMethod, proxy.Server, proxy.Port, proxy.UserName, proxy.Password, null)
        {
        }

        public ProxyClient(AddressFamily family)
        {
            // Only IPv4 and IPv6 are accepted. Any other family is rejected before a field is set,
            // so a half-initialised instance cannot escape.
            switch (family)
            {
                case AddressFamily.InterNetwork:
                case AddressFamily.InterNetworkV6:
                    _family = family;
                    _proxyType = Net.ProxyType.None;
                    _authenticationMethod = ProxyHttpConnectAuthMethod.Basic;
                    // The proxy port defaults to 80 while the proxy type is None. It matters only
                    // once ProxyType is changed and no port is given.
                    _proxyPort = 80;
                    break;

                default:
                    throw new ArgumentException("Invalid TCP Address Family.", "family");
            }
        }

        public ProxyClient(ProxyType proxyType, ProxyHttpConnectAuthMethod authenticationMethod, string proxyHost, int proxyPort, string userName, string password, string domain)
            : this(AddressFamily.InterNetwork, proxyType, authenticationMethod, proxyHost, proxyPort, userName, password, domain)
        { }
        public ProxyClient(AddressFamily family, ProxyType proxyType, ProxyHttpConnectAuthMethod authenticationMethod, string proxyHost, int proxyPort, string userName, string password, string domain)
        {
            switch (family)
            {
                case AddressFamily.InterNetwork:
                case AddressFamily.InterNetworkV6:
                    _family = family;
                    _proxyType = proxyType;
                    _authenticationMethod = authenticationMethod;
                    _proxyHost = proxyHost;
                    _proxyPort = proxyPort;
                    _userName = userName;
                    _password = password;
                    _domain = domain;
                    break;

                default:
                    throw new ArgumentException("Invalid TCP Address Family.", "family");
            }
        }
        /// <summary>
        /// Unlike the other constructors, this one connects immediately. The fields are assigned
        /// before the argument checks, because Connect reads them through EnsuresClientProxySocket
        /// when it builds the socket.
        /// </summary>
        public ProxyClient(string hostname, int port, ProxyType proxyType, ProxyHttpConnectAuthMethod authenticationMethod, string proxyHost, int proxyPort, string userName, string password, string domain)
        {
            _family = AddressFamily.InterNetwork;
            _proxyType = proxyType;
            _authenticationMethod = authenticationMethod;
            _proxyHost = proxyHost;
            _proxyPort = proxyPort;
            _userName = userName;
            _password = password;
            _domain = domain;

            if (hostname == null)
                throw new ArgumentNullException("hostname");

            // Accepts 0 to 65535 inclusive. For example, 65536 is rejected here before any socket
            // is created.
            if (port < 0 || port > 65535)
                throw new ArgumentOutOfRangeException("port");

            try
            {
                Connect(hostname, port);
            }
            catch (Exception exception)
            {
                // Critical runtime failures are rethrown without cleanup. For any other failure
                // the socket that Connect may have created is closed and cleared, and the original
                // exception is rethrown, so the constructor never leaves an open socket behind.
                if (exception is ThreadAbortException == true
                    || exception is StackOverflowException == true
                    || exception is OutOfMemoryException == true)
                {
                    throw;
                }
                if (_clientProxySocket != null)
                {
                    _clientProxySocket.Close();
                    _clientProxySocket = null;
                }
                throw;
            }
        }
        [HostProtection(SecurityAction.LinkDemand, ExternalThreading = true)]
        public IAsyncResult BeginConnect(IPAddress address, int port, AsyncCallback requestCallback, object state)
        {
            // Closes any previous connection and clears the socket, so EnsuresClientProxySocket
            // creates a fresh ProxySocket with the current proxy settings and stored options.
            Disconnect();

            EnsuresClientProxySocket();

            return _clientProxySocket.BeginConnect(address, port, requestCallback, state);
        }
        [HostProtection(SecurityAction.LinkDemand, ExternalThreading = true)]
        public IAsyncResult BeginConnect(IPAddress address, int port, object state)
        {
            // Routes completion to OnConnectCompleted, so callers of this overload learn of
            // completion only through the ConnectCompleted event.
            return BeginConnect(address, port, new AsyncCallback(this.OnConnectCompleted), state);
        }

        [HostProtection(SecurityAction.LinkDemand, ExternalThreading = true)]
        public IAsyncResult BeginConnect(IPAddress address, int port)
        {
            return BeginConnect(address, port, new AsyncCallback(this.OnConnectCompleted), null);
        }

        [HostProtection(SecurityAction.LinkDemand, ExternalThreading = true)]
        public IAsyncResult BeginConnect(string host, int port, AsyncCallback requestCallback, object state)
        {
            // Same sequence as the IPAddress overload: drop the old connection, create a new
            // socket, and let the ProxySocket resolve and reach the host through the proxy.
            Disconnect();

            EnsuresClientProxySocket();

            return _clientProxySocket.BeginConnect(host, port, requestCallback, state);
        }
        [HostProtection(SecurityAction.LinkDemand, ExternalThreading = true)]
        public IAsyncResult BeginConnect(string host, int port, object state)
        {
            return BeginConnect(host, port, new AsyncCallback(this.OnConnectCompleted), state);
        }

        [HostProtection(SecurityAction.LinkDemand, ExternalThreading = true)]
        public IAsyncResult BeginConnect(string host, int port)
        {
            return BeginConnect(host, port, new AsyncCallback(this.OnConnectCompleted), null);
        }

        [HostProtection(SecurityAction.LinkDemand, ExternalThreading = true)]
        public IAsyncResult BeginConnect(IPEndPoint remoteEndPoint, AsyncCallback requestCallback, object state)
        {
            // Same sequence again for an endpoint. None of the BeginConnect overloads checks the
            // arguments itself; that is left to ProxySocket.BeginConnect.
            Disconnect();

            EnsuresClientProxySocket();

            return _clientProxySocket.BeginConnect(remoteEndPoint, requestCallback, state);
        }
        [HostProtection(SecurityAction.LinkDemand, ExternalThreading = true)]
        public IAsyncResult BeginConnect(IPEndPoint remoteEndPoint, object state)
        {
            return BeginConnect(remoteEndPoint, new AsyncCallback(this.OnConnectCompleted), state);
        }

        [HostProtection(SecurityAction.LinkDemand, ExternalThreading = true)]
        public IAsyncResult BeginConnect(IPEndPoint remoteEndPoint)
        {
            return BeginConnect(remoteEndPoint, new AsyncCallback(this.OnConnectCompleted), null);
        }

        /// <summary>
        /// Must be called with the IAsyncResult from BeginConnect to finish the connect. Any
        /// connect failure surfaces from ProxySocket.EndConnect here, before _active is set.
        /// </summary>
        public void EndConnect(IAsyncResult asyncResult)
        {
            _clientProxySocket.EndConnect(asyncResult);
            _active = true;
        }

        public void Close()
        {
            // Goes through Component.Dispose(bool), which calls Disconnect and so closes the
            // stream or socket.
            this.Dispose(true);
        }

        public void Connect(IPEndPoint remoteEndPoint)
        {
            if (_cleanedUp)
                throw new ObjectDisposedException(this.GetType().FullName);

            if (remoteEndPoint == null)
                throw new ArgumentNullException("remoteEndPoint");

            // This overload has no _active check. An existing connection is closed and replaced
            // instead of raising IsConnected.
            Disconnect();

            EnsuresClientProxySocket();
            _clientProxySocket.Connect(remoteEndPoint);
            _active = true;
        }

        public void Connect(IPAddress address, int port)
        {
            if (_cleanedUp)
                throw new ObjectDisposedException(this.GetType().FullName);

            if (address == null)
                throw new ArgumentNullException("address");

            if (port < 0 || port > 65535)
                throw new ArgumentOutOfRangeException("port");

            // Argument checks are done here; the IPEndPoint overload then repeats the disposed and
            // null checks and does the work.
            Connect(new IPEndPoint(address, port));
        }

        public void Connect(string hostname, int port)
        {
            if (_cleanedUp)
                throw new ObjectDisposedException(this.GetType().FullName);

            if (hostname == null)
                throw new ArgumentNullException("hostname");

            if (port < 0 || port > 65535)
                throw new ArgumentOutOfRangeException("port");

            // Refuses a second connect while one is active, matching the SocketError.IsConnected
            // code. The caller must call Disconnect first.
            if (_active == true)
                throw new SocketException((int)SocketError.IsConnected);

            ProxySocket proxySocket = null;
            Exception exception = null;
            try
            {
                Disconnect();

                EnsuresClientProxySocket();

                _clientProxySocket.Connect(hostname, port);
                _active = true;
            }
            catch (Exception caught)
            {
                if (caught is ThreadAbortException == true
                    || caught is StackOverflowException == true
                    || caught is OutOfMemoryException == true)
                {
                    throw;
                }
                // The exception is kept rather than rethrown here, so that the finally block,
                // which runs whenever _active is still false, can throw it.
                exception = caught;
            }
            finally
            {
                // When the connect did not complete, this throws the caught exception if there is
                // one, or NotConnected otherwise. A successful connect leaves _active true and
                // skips the whole block.
                if (_active == false)
                {
                    if (proxySocket != null)
                        proxySocket.Close();
                    if (exception != null)
                        throw exception;
                    throw new SocketException((int)SocketError.NotConnected);
                }
            }
        }

        public void Disconnect()
        {
            // Only one of the two is closed: when a data stream exists it owns the socket and
            // closing it releases the socket too. The socket reference is cleared in both cases,
            // so EnsuresClientProxySocket creates a new socket on the next connect.
            if (_dataStream != null)
            {
                _dataStream.Close();
                _dataStream = null;
                _clientProxySocket = null;
            }
            else if (_clientProxySocket != null)
            {
                _clientProxySocket.Close();
                _clientProxySocket = null;
            }
            _active = false;
        }

        protected override void Dispose(bool disposing)
        {
            // Only an explicit dispose closes the connection. When called from the finalizer
            // (disposing false), the stream and socket are left to their own finalizers.
            if (disposing)
                this.Disconnect();
            base.Dispose(disposing);
        }

        /// <summary>
        /// Passes false, so the finalizer never calls Disconnect or touches the socket objects.
        /// </summary>
        ~ProxyClient()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Needs a live, connected socket. The stream is created once per connection and reused on
        /// later calls until Disconnect clears it.
        /// </summary>
        public NetworkStream GetStream()
        {
            if (_cleanedUp)
                throw new ObjectDisposedException(this.GetType().FullName);

            if (_clientProxySocket == null)
                throw new InvalidOperationException("ProxyClient is is not connected to a remote host.");

            if (_clientProxySocket.Connected == false)
                throw new InvalidOperationException("ProxyClient is is not connected to a remote host.");

            // Passing true makes the stream own the socket, which is why Disconnect closes only
            // the stream when one exists.
            if (_dataStream == null)
                _dataStream = new NetworkStream(_clientProxySocket.Socket, true);
            // it is our stream, okay to close during Disconnect()

            return _dataStream;
        }

        /// <summary>
        /// Creates a socket only when none exists, using the proxy fields as they are now. The
        /// stored options are applied right after, so an option set before connecting takes effect
        /// before the proxy handshake.
        /// </summary>
        void EnsuresClientProxySocket()
        {
            if (_clientProxySocket == null)
            {
                _clientProxySocket = new ProxySocket(_proxyType, _authenticationMethod, _proxyHost, _proxyPort, _userName, _password, _domain);

                this.OptionApply();
            }
        }

        #region Properties
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        protected bool Active
        {
            get { return _active; }
            set { _active = value; }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int Available
        {
            get
            {
                if (_clientProxySocket == null)
                    return (0);
                return (_clientProxySocket.Available);
            }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Socket ClientSocket
        {
            get
            {
                if (_clientProxySocket == null)
                    return null;
                return _clientProxySocket.Socket;
            }
        }

        /// <summary>
        /// Replaces the reference directly; the previous socket is not closed and the stored
        /// options are not re-applied by this setter.
        /// </summary>
        internal ProxySocket ClientProxySocket
        {
            get { return _clientProxySocket; }
            set { _clientProxySocket = value; }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool Connected
        {
            get
            {
                if (_clientProxySocket == null)
                    return (false);
                return _clientProxySocket.Connected;
            }
        }

        #region Socket options
        /// <summary>
        /// Before a socket exists, this answers from the option table and returns 0 for an option
        /// never set. Once connected, it reads the live value from the socket instead. Values in
        /// the table are always written as ints by the numeric property setters, so the cast holds.
        /// </summary>
        int NumericOption(SocketOptionLevel optionLevel, SocketOptionName optionName)
        {
            if (_clientProxySocket == null)
            {
                string key = (int)optionLevel + "_" + (int)optionName;
                if (_options.ContainsKey(key))
                    return (int)_options[key];
                return 0;
            }
            return (int)_clientProxySocket.GetSocketOption(optionLevel, optionName);
        }
        /// <summary>
        /// Without a socket, a key never set yields null from the Hashtable indexer. For example,
        /// LingerState returns null before connecting unless it was assigned.
        /// </summary>
        object GetSocketOption(SocketOptionLevel optionLevel, SocketOptionName optionName)
        {
            if (_clientProxySocket != null)
                return _clientProxySocket.GetSocketOption(optionLevel, optionName);
            else
            {
                string key = (int)optionLevel + "_" + (int)optionName;
                return _options[key];
            }
        }
        /// <summary>
        /// The value is always stored, even when a socket exists. This lets it be re-applied to the
        /// next socket after a reconnect; with a live socket it is also set immediately.
        /// </summary>
        void SetSocketOption(SocketOptionLevel optionLevel, SocketOptionName optionName, object value)
        {
            string key = (int)optionLevel + "_" + (int)optionName;
            _options[key] = value;
            if (_clientProxySocket != null)
                _clientProxySocket.SetSocketOption(optionLevel, optionName, value);
        }

        /// <summary>
        /// Assigns the same Hashtable instance, not a copy, so later SetSocketOption calls and the
        /// socket see one shared table.
        /// </summary>
        void OptionApply()
        {
            _clientProxySocket._options = _options;
            _clientProxySocket._exclusiveAddressUse = _exclusiveAddressUse;
            _clientProxySocket.OnApplyOptions();
        }

        /// <summary>
        /// Rebuilds level and name from each "level_name" key, then calls the SetSocketOption
        /// overload that matches the value's runtime type. Object values such as LingerOption use
        /// the object overload. Entries whose value is null are skipped.
        /// </summary>
        static internal void OptionApply(Hashtable options, int exclusiveAddressUse, Socket socket)
        {
            foreach (DictionaryEntry entry in options)
            {
                if (entry.Value != null)
                {
                    string[] keyParts = ((string)entry.Key).Split('_');
                    SocketOptionLevel optionLevel = (SocketOptionLevel)int.Parse(keyParts[0]);
                    SocketOptionName optionName = (SocketOptionName)int.Parse(keyParts[1]);
                    try
                    {
                        if (entry.Value is int)
                        {
                            socket.SetSocketOption(optionLevel, optionName, (int)entry.Value);
                        }
                        else if (entry.Value is bool)
                        {
                            socket.SetSocketOption(optionLevel, optionName, (bool)entry.Value);
                        }
                        else if (entry.Value is byte[])
                        {
                            socket.SetSocketOption(optionLevel, optionName, (byte[])entry.Value);
                        }
                        else
                        {
                            socket.SetSocketOption(optionLevel, optionName, entry.Value);
                        }
                    }
                    catch (Exception exception)
                    {
                        // Any failure while setting one option stops the loop and is wrapped with
                        // the offending value, level and name. Options later in the table are then
                        // not applied.
                        throw new ProxySocketException(string.Format(null, "The specified value '{0}' is invalid for option level '{1}' and option name '{2}'.", entry.Value, optionLevel, optionName), ProxySocketExceptionStatus.SocketError, exception);
                    }
                }
            }
            // The flag is applied after the table options and only when it has been set. It must
            // precede binding, so a socket that is already bound is refused.
            if (exclusiveAddressUse != -1)
            {
                if (socket.IsBound)
                    throw new InvalidOperationException("Socket could not be bound.");
                socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ExclusiveAddressUse, exclusiveAddressUse);
            }
        }
        #endregion

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool ExclusiveAddressUse
        {
            // Before a socket exists, this returns true only for the stored state 1; both unset
            // (-1) and 0 read as false.
            get
            {
                if (_clientProxySocket == null)
                    return _exclusiveAddressUse == 1;
                return _clientProxySocket.ExclusiveAddressUse;
            }
            set
            {
                // The flag is stored as 1 or 0 even when a live socket exists, so a socket created
                // later gets the same setting through OptionApply.
                if (_clientProxySocket != null)
                    _clientProxySocket.ExclusiveAddressUse = value;
                _exclusiveAddressUse = value ? 1 : 0;
            }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public LingerOption LingerState
        {
            get { return (LingerOption)GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Linger); }
            set { SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Linger, value); }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool NoDelay
        {
            // Reads the stored or live numeric value and maps 0 to false and any other value to
            // true. The setter stores true as 1 and false as 0.
            get
            {
                if (0 == NumericOption(SocketOptionLevel.Tcp, SocketOptionName.Debug))
                    return false;
                return true;
            }
            set { SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.Debug, (value ? 1 : 0)); }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int ReceiveBufferSize
        {
            get { return NumericOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer); }
            set { SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, value); }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int ReceiveTimeout
        {
            get { return NumericOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout); }
            set { SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, value); }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int SendBufferSize
        {
            get { return NumericOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer); }
            set { SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, value); }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int SendTimeout
        {
            get { return NumericOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout); }
            set { SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, value); }
        }

        [Category("Proxy"), DefaultValue(AddressFamily.InterNetwork), Description("Specifies the addressing scheme that an instance of the ProxySocket class can use.")]
        public AddressFamily Family
        {
            // Stored only. It is not forwarded to an existing ProxySocket and is not passed when
            // EnsuresClientProxySocket creates one.
            get { return _family; }
            set { _family = value; }
        }

        [Category("Proxy"), DefaultValue(Net.ProxyType.None), Description("Specifies the proxy type.")]
        public ProxyType ProxyType
        {
            get { return _proxyType; }
            // Unlike the other proxy settings, a type change is not forwarded. If a socket exists
            // it is disconnected and rebuilt with the new type, so an open connection or stream is
            // closed. A new connect call is then needed.
            set
            {
                _proxyType = value;
                if (_clientProxySocket != null)
                {
                    Disconnect();
                    EnsuresClientProxySocket();
                }
            }
        }

        [Category("Proxy"), DefaultValue(ProxyHttpConnectAuthMethod.Basic), Description("Specifies the authentication method.")]
        public ProxyHttpConnectAuthMethod AuthenticationMethod
        {
            get { return _authenticationMethod; }
            // Forwarded to a live socket without reconnecting, and kept in the field for sockets
            // created later. The host, port, user name, password and domain setters below work the
            // same way.
            set
            {
                _authenticationMethod = value;

                if (_clientProxySocket != null)
                    _clientProxySocket.AuthenticationMethod = value;
            }
        }

        [Category("Proxy"), DefaultValue(null), Description("Specifies the hostname of the proxy server.")]
        public string ProxyHost
        {
            get { return _proxyHost; }
            set
            {
                _proxyHost = value;

                if (_clientProxySocket != null)
                    _clientProxySocket.ProxyHost = value;
            }
        }

        [Category("Proxy"), DefaultValue(80), Description("Specifies the port of the proxy server.")]
        public int ProxyPort
        {
            get { return _proxyPort; }
            set
            {
                _proxyPort = value;

                if (_clientProxySocket != null)
                    _clientProxySocket.ProxyPort = value;
            }
        }

        [Category("Proxy"), DefaultValue(null), Description("Specifies the user name to submit to the proxy server for authentication.")]
        public string UserName
        {
            get { return _userName; }
            set
            {
                _userName = value;

                if (_clientProxySocket != null)
                    _clientProxySocket.UserName = value;
            }
        }

        [Category("Proxy"), DefaultValue(null), Description("Specifies the password to submit to the proxy server for authentication.")]
        public string Password
        {
            get { return _password; }
            set
            {
                _password = value;

                if (_clientProxySocket != null)
                    _clientProxySocket.Password = value;
            }
        }

        [Category("Proxy"), DefaultValue(null), Description("Specifies the domain to submit to the proxy server for authentication.")]
        public string Domain
        {
            get { return _domain; }
            set
            {
                _domain = value;

                if (_clientProxySocket != null)
                    _clientProxySocket.Domain = value;
            }
        }

        [Category("Behavior"), DefaultValue(null), Description("Specifies the object used to marshal event-handler calls when they are rised.")]
        public ISynchronizeInvoke SynchronizingObject
        {
            get
            {
                // Only in design mode and only while nothing is set: asks the designer host for
                // its root component. If that component implements ISynchronizeInvoke, it is
                // cached as the marshalling target, so later reads reuse it without querying the
                // host again.
                if (_synchronizingObject == null && DesignMode == true)
                {
                    IDesignerHost host = (IDesignerHost)this.GetService(typeof(IDesignerHost));
                    if (host != null)
                    {
                        object baseComponent = host.RootComponent;
                        if (baseComponent != null && baseComponent is ISynchronizeInvoke)
                            _synchronizingObject = (ISynchronizeInvoke)baseComponent;
                    }
                }
                return _synchronizingObject;
            }
            set { _synchronizingObject = value; }
        }
        #endregion
    }
}
