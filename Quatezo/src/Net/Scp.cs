using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using Quatezo.IO;

namespace Quatezo.Net
{
    ///<summary>Scp provides secure file copy capability over an SSH channel.</summary>
    [Description("Scp provides secure file copy capability over an SSH channel.")]
    [ToolboxItem(true)]    
    public partial class Scp : FileSystem, IRemoteFileSystem
    {
        #region Nested Types

        internal class AbortSignal
        {
            private bool _aborting;
            private readonly object _state;

            public AbortSignal(object state)
            {
                _state = state;
            }

            public bool Aborting
            {
                get { return _aborting; }
                set { _aborting = value; }
            }

            public object State
            {
                get { return _state; }
            }
        }

        #endregion

        #region Constants

        public const int DefaultPort = 22;
        internal const string Name = "Scp";

        #endregion

        #region Private Fields

        private string _serverName;
        private int _port;
        private string _userName;
        private int _uploadBlockSize = 32768;
        private int _downloadBufferSize = 32768;
        private Encoding _encoding = Encoding.Default;
        private bool _bitvise;
        private bool _authenticated;
        private bool _connecting;
        private readonly object _sync = new object();
        private INetworkSocketFactory _factory;
        private int _timeout = 60000;
        private int _id;
        private static int _nextId;
        private SshCom _session;
        private RemoteFileSystemState _state;

        #endregion

        #region Private Static Fields

        private static readonly byte[] DefaultDirectoryMode = Encoding.ASCII.GetBytes("0755");
        private readonly ArrayList _transfers = new ArrayList();
        private static readonly byte[] DefaultFileMode = Encoding.ASCII.GetBytes("0644");

        #endregion

        #region Constructor

        /// <summary>Initializes a new instance of the <see cref="Scp"/> class.</summary>
        public Scp(IContainer container)
        {
            if (container == null)
                throw new ArgumentNullException("container");            
            ConstructorInit();
            container.Add(this);
        }
        /// <summary>Initializes a new instance of the <see cref="Scp"/> class.</summary>
        public Scp()
        {
            ConstructorInit();
        }

        private void ConstructorInit()
        {
            _id = Interlocked.Increment(ref _nextId);
            Initialize();
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets or sets the character encoding to use when communicating with the server.
        /// </summary>    
        /// <value>The character encoding to use when communicating with the server.</value>
        /// <exception cref="ArgumentNullException"><paramref name="value"/> is <see langword="null"/>.</exception>    
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public System.Text.Encoding Encoding
        {
            get { return _encoding; }
            set
            {
                if (value == null)
                    throw new ArgumentNullException("value");
                _encoding = value;
            }
        }

        #endregion

        #region Public Properties

        /// <summary>Gets a value indicating whether the object is currently busy.</summary>
        /// <value>
        /// <see langword="true"/> if the Scp is currently noted as being busy; otherwise, <see langword="false"/>.
        /// </value>        
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool IsBusy
        {
            get { return _state != RemoteFileSystemState.Authenticated && _state != RemoteFileSystemState.Disconnected && _state != RemoteFileSystemState.Disposed; }
        }

        /// <summary>Gets a value indicating whether Scp is connected to a remote host.</summary>
        /// <value>
        /// <see langword="true"/> if Scp is connected to a remote host; otherwise, <see langword="false"/>.
        /// </value>        
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool IsConnected
        {
            get { return _state != RemoteFileSystemState.Disposed && _state != RemoteFileSystemState.Connecting && _state != RemoteFileSystemState.Disconnected; }
        }

        /// <summary>Gets the endpoint that represents the local Scp.</summary>
        /// <value>An <see cref="EndPoint"/> that represents the local Ftp.</value>
        /// <exception cref="InvalidOperationException">Not connected to the server.</exception>        
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public System.Net.EndPoint LocalEndPoint
        {
            get
            {
                lock (_sync)
                {
                    if (_session == null)
                        throw new InvalidOperationException("Not connected to the server.");
                    return _session.Socket.LocalEndPoint;
                }
            }
        }

        /// <summary>Gets or sets the proxy to be used when connecting to a remote server.</summary>
        /// <value>The proxy to be used when connecting to a remote server.</value>
        /// <exception cref="ArgumentNullException"><paramref name="value"/> is <see langword="null"/>.</exception>        
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public WebProxyEx Proxy
        {
            get
            {
                lock (_sync)
                {
                    if (_factory == null)
                    {
                        _factory = new WebProxyEx();
                    }
                    return _factory as WebProxyEx;
                }
            }
            set
            {
                if (value == null)
                    throw new ArgumentNullException("value");
                lock (_sync)
                {
                    _factory = value;
                }
            }
        }

        /// <summary>Gets the endpoint that represents the remote server.</summary>
        /// <value>An <see cref="EndPoint"/> that represents the remote server.</value>
        /// <exception cref="InvalidOperationException">Not connected to the server.</exception>        
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public System.Net.EndPoint RemoteEndPoint
        {
            get
            {
                lock (_sync)
                {
                    if (_session == null)
                        throw new InvalidOperationException("Not connected to the server.");
                    return _session.Socket.RemoteEndPoint;
                }
            }
        }

        /// <summary>Gets the current status of Scp object.</summary>
        /// <value>The current RemoteFileSystemState status of Scp.</value>        
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public RemoteFileSystemState State
        {
            get { return _state; }
        }

        /// <summary>Gets or sets the amount of time a Scp will wait to receive a token.</summary>        
        /// <value>A <see cref="Int32"/> that specifies the amount of time (expressed in milliseconds) a Scp will wait for receiving a token.</value>        
        [Category("Behavior")]
        [DefaultValue(60000)]
        [Description("Specifies the length of time before the operation times out.")]
        public int Timeout
        {
            get { if (_timeout == Int32.MaxValue) return -1; return _timeout; }
            set
            {
                if (value < -1)
                    throw new ArgumentOutOfRangeException("value", value, "Timeout is out of range of valid values.");
                if (value < 1)
                    value = Int32.MaxValue;
                else if (value < 1000)
                    value = 1000;
                lock (_sync)
                {
                    _timeout = value;
                    if (_session != null)
                        _session.Timeout = value;
                }
            }
        }

        /// <summary>Gets or sets the size of the block when uploading a file to Scp server.</summary>        
        /// <value>The size, in bytes of the upload block to use to send the file. The default value is 32768 bytes.</value>
        /// <exception cref="ArgumentOutOfRangeException"><paramref name="value"/> is not greater than 0.</exception>        
        [Category("Behavior")]
        [DefaultValue(32768)]
        [Description("Specifies the upload block size.")]
        public int UploadBlockSize
        {
            get { return _uploadBlockSize; }
            set
            {
                if (value <= 0 || value >= Int32.MaxValue - 1)
                    throw new ArgumentOutOfRangeException("value", value, "block size is out of range of valid values.");
                lock (_sync)
                {
                    _uploadBlockSize = value;
                }
            }
        }

        /// <summary>Gets or sets the size of the block when downloading a file from Scp server.</summary>        
        /// <value>The size, in bytes of the download block to use to retrieve the file. The default value is 32768 bytes.</value>
        /// <exception cref="ArgumentOutOfRangeException"><paramref name="value"/> is not greater than 0.</exception>
        [Category("Behavior")]
        [DefaultValue(32768)]
        [Description("Specifies the download block size.")]
        public int DownloadBlockSize
        {
            get { return _downloadBufferSize; }
            set
            {
                if (value <= 0 || value >= Int32.MaxValue - 1)
                    throw new ArgumentOutOfRangeException("value", value, "block size is out of range of valid values.");
                lock (_sync)
                {
                    _downloadBufferSize = value;
                }
            }
        }

        /// <summary>Gets the remote server where this Scp object is currently connected to.</summary>
        /// <value>The remote server where this Scp object is currently connected to.</value>        
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string Server
        {
            get { return _serverName; }
        }

        /// <summary>Gets the port on remote server where this Scp object is currently connected to.</summary>
        /// <value>The port on remote server where this Scp object is currently connected to.</value>        
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int Port
        {
            get { return _port; }
        }

        /// <summary>Gets the remote user where this Scp object is currently logged in as.</summary>
        /// <value>The remote user where this Scp object is currently logged in as.</value>        
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string UserName
        {
            get { return _userName; }
        }
        #endregion

        #region Public Methods

        private void CheckConnected()
        {
            if (_state == RemoteFileSystemState.Disposed)
                throw new ObjectDisposedException(Name);
            if (_session == null)
                throw new InvalidOperationException("Not connected to the server.");
        }

        /// <summary>Connects to the specified server using the specified port.</summary>
        /// <param name="parameters">[0] - The name (as string) or IP address (as IPAddress) of the remote server to connect to.<br/>[1] - The port (as integer) on the remote server to connect to.</param>
        /// <exception cref="ArgumentNullException"><paramref name="parameters"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>        
        public void Connect(object[] parameters)
        {
            if (parameters == null)
                throw new ArgumentNullException("parameters");
            if (parameters.Length != 2)
                throw new ArgumentException("First item must be server address and the second item must be port number", "parameters");
            string serverName;
            int serverPort;
            try
            {
                serverName = (string) parameters[0];                
                serverPort = (int) parameters[1];
            }
            catch
            {
                throw new ArgumentException("First item must be server address and the second item must be port number", "parameters");
            }
            Connect(serverName, serverPort);
        }
        /// <summary>Connects to the specified port on the specified host.</summary>
        /// <param name="serverName">The DNS name of the remote host to which you intend to connect.</param>
        /// <exception cref="ArgumentNullException"><paramref name="serverName"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>        
        public void Connect(string serverName)
        {
            ConnectInternal(serverName, DefaultPort, null);
        }
        /// <summary>Connects to the specified port on the specified host.</summary>
        /// <param name="serverName">The DNS name of the remote host to which you intend to connect.</param>
        /// <param name="serverPort">The port number of the remote host to which you intend to connect.</param>
        /// <exception cref="ArgumentNullException"><paramref name="serverName"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentOutOfRangeException"><paramref name="serverPort"/> is not between 1 and 65535.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        public void Connect(string serverName, int serverPort)
        {
            ConnectInternal(serverName, serverPort, null);
        }
        private void ConnectInternal(string serverName, int serverPort, SshSecuritySettings parameters)
        {
            if (serverName == null)
                throw new ArgumentNullException("serverName", "Hostname cannot be null.");            
            serverName = serverName.Trim();
            if (serverName.Length == 0)
                throw new ArgumentException("Hostname cannot be empty.", "serverName");
            if (!ProxySocket.IsValidHost(serverName))
                throw new ArgumentException("Hostname is invalid.", "serverName");
            if (serverPort < 1 || serverPort > 65535)
                throw new ArgumentOutOfRangeException("serverPort", serverPort, "Port is out of range of valid values.");

            lock (_sync)
            {
                if (_connecting)
                {
                    throw new InvalidOperationException("Already connecting to the server.");
                }
                if (_session != null)
                    throw new InvalidOperationException("Already connected to the server.");
                _connecting = true;
            }
            _connParams = new object[]{serverName, serverPort};
            try
            {
                SetState(RemoteFileSystemState.Connecting);
                INetworkSocketFactory factory = _factory;
                WebProxyEx proxyFactory = factory as WebProxyEx;
                if (factory == null || proxyFactory != null && proxyFactory.IsBypassed(serverName, serverPort))
                {
                    factory = new WebProxyEx();
                }
                Log(TraceEventType.Information, LogCategory.Info, "Connecting to {0}:{1} [{2} v{3} (Production Version)].", serverName, serverPort, "UltimateSftp", this.GetType().Assembly.GetName().Version);
                if (_factory != null)
                    Log(TraceEventType.Information, LogCategory.Info, "Proxy: {0}.", _factory);
                INetworkSocket socket = factory.CreateSocket();
                socket.Timeout = _timeout;
                socket.Connect(serverName, serverPort);
                _serverName = serverName;
                _port = serverPort;
                _session = new SshCom(socket);
                _session.Banner += OnBanner;
                _session.HostKeyVerifying += OnHostKeyVerifying;
                _session.PasswordChangeRequest += OnPasswordChangeRequest;
                _session.Timeout = _timeout;
                _session.SecuritySettings = parameters;
                _session.Negotiate();
                Log(TraceEventType.Information, LogCategory.Info, "Server: {0}", _session.ServerId);
                Log(TraceEventType.Information, LogCategory.Info, "Fingerprint: {0}", _session.Fingerprint);
                Log(TraceEventType.Information, LogCategory.Info, "Cipher info: {0}", _session.Cipher);
                SetState(RemoteFileSystemState.Connected);
            }
            catch (ProxySocketException x)
            {
                Shutdown();
                ScpExceptionStatus status;
                switch (x.Status)
                {
                    case ProxySocketExceptionStatus.ConnectionFailed:
                        status = ScpExceptionStatus.ConnectionFailed;
                        break;
                    case ProxySocketExceptionStatus.ConnectionClosed:
                        status = ScpExceptionStatus.ConnectionClosed;
                        break;
                    case ProxySocketExceptionStatus.UnknownHost:
                        status = ScpExceptionStatus.UnknownHost;
                        break;
                    default:
                        status = ScpExceptionStatus.SocketError;
                        break;
                }
                throw new ScpException(x.Message, x, status);
            }
            catch (SocketException x)
            {
                throw ProcessExceptionInt(x);
            }
            catch (SshException x)
            {
                throw ProcessExceptionInt(x);
            }
            catch (Exception x)
            {
                Shutdown();
                ProcessException(x);
                throw;
            }
            finally
            {
                lock (_sync)
                {
                    _connecting = false;
                }
            }
        }
        /// <summary>Creates a directory in the specified path.</summary> 
        /// <param name="remotePath">The directory in the current directory to create.</param>
        /// <exception cref="ArgumentNullException"><paramref name="remotePath"/> is <see langword="null"/>.</exception>
        /// <exception cref="NotSupportedException">The <paramref name="remotePath"/> path contains an invalid character.</exception>        
        public override void CreateDirectory(string remotePath)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            if (!remotePath.StartsWith("/"))
                remotePath = "./" + remotePath;
            int pos = remotePath.LastIndexOf('/');
            string path = remotePath.Substring(0, pos);
            remotePath = remotePath.Substring(pos + 1);
            if (path.Length == 0)
                path = "/";    
            if (remotePath.Length == 0)
                throw new ArgumentException("Illegal characters in path.", "remotePath");
            SecureChannel channel = null;
            try
            {
                lock (_sync)
                {
                    channel = InitializeChannel(ScpTransferMode.Sink, path, true);
                }
                if (ReceiveCommandToken(channel).Command != ScpCommand.SetSuccess)
                    throw new ScpException("Unclassifiable SCP error.", ScpExceptionStatus.ProtocolError);
                SendCommandToken(channel, new ScpCommandToken(ScpCommand.CreateDirectory, DefaultDirectoryMode, 0, remotePath));
                if (ReceiveCommandToken(channel).Command != ScpCommand.SetSuccess)
                    throw new ScpException("Unclassifiable SCP error.", ScpExceptionStatus.ProtocolError);
                SendCommandToken(channel, new ScpCommandToken(ScpCommand.FinishDirectory));
                if (ReceiveCommandToken(channel).Command != ScpCommand.SetSuccess)
                    throw new ScpException("Unclassifiable SCP error.", ScpExceptionStatus.ProtocolError);
            }
            catch (SocketException x)
            {
                throw ProcessExceptionInt(x);
            }
            catch (SshException x)
            {
                throw ProcessExceptionInt(x);
            }
            catch (Exception x)
            {
                ProcessException(x);
                throw;
            }
            finally
            {   
                // BitviseSSHServer does not like this:
                 if (!_bitvise && channel != null)
                     channel.Close();
            }
        }

        /// <summary>Closes the client-connection.</summary>        
        public void Disconnect()
        {
            lock (_sync)
            {
                Shutdown();
            }
        }

        /// <summary>Disposes the object.</summary>
        /// <param name="disposing">
        /// <see langword="false"/> when called from destructor, otherwise, <see langword="true"/>.
        /// </param>
        protected override void Dispose(bool disposing)
        {
            lock (_sync)
            {
                if (_state != RemoteFileSystemState.Disposed)
                {
                    _state = RemoteFileSystemState.Disposed;
                }
            }
            if (disposing)
                Shutdown();
            else
                Initialize();
            base.Dispose(disposing);
        }
        /// <summary>Downloads a file from the specified remote path to the specified stream.</summary>
        /// <param name="remotePath">The path of the file to download.</param>
        /// <param name="outputStream">The stream to save the retrieved file to.</param>
        /// <returns>The number of bytes that have been transferred.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="remotePath"/> is <see langword="null"/>.<br/>-or-<br/><paramref name="outputStream"/> is <see langword="null"/>.</exception>        
        /// <remarks>This method must be called in IDLE state.</remarks>
        public long DownloadFile(string remotePath, Stream outputStream)
        {
            return DownloadFileInternal(null, remotePath, -1, null, null, outputStream, 0, true);
        }
        /// <summary>Downloads a file from the specified remote path to the specified local path on local machine.</summary>        
        /// <param name="remotePath">The path of the file to download.</param>
        /// <param name="localPath">The local file to save the downloaded file to.</param>
        /// <returns>The number of bytes that have been transfered.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="remotePath"/> is <see langword="null"/>.<br/>-or-<br/><paramref name="localPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="NotSupportedException"><paramref name="remotePath"/> is specified using invalid characters.</exception>        
        /// <remarks>This method must be called in IDLE state.</remarks>
        public long DownloadFile(string remotePath, string localPath)
        {
            return DownloadFileInternal(FileMode.Create, null, remotePath, -1, localPath, 0);
        }

        internal long DownloadFileInternal(object state, string remotePath, long fileSize, FileSystem dest, string destFilePath, Stream outputStream, long localOffset, bool fireEvent)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            if (outputStream == null)
                throw new ArgumentNullException("outputStream", "Stream cannot be null.");
            
            AbortSignal signal = new AbortSignal(state);
            SecureChannel channel;            
            try
            {
                lock (_sync)
                {
                    channel = InitializeChannel(ScpTransferMode.Source, remotePath, false);
                    _transfers.Add(signal);
                }
                if (fireEvent)
                {
                    FileSystemProgressEventArgs args = new FileSystemProgressEventArgs(state, TransferState.StartDownloadingFile, 0, 0, this, remotePath, null, dest, destFilePath, null, null, 0, localOffset, -1, outputStream);
                    OnProgress(args);
                    if (args.Skip)
                    {
                        channel.Close();
                        return -1;
                    }
                    remotePath = args.SourcePath;
                }
                try
                {
                    long received = 0;
                    SendCommandToken(channel, new ScpCommandToken(ScpCommand.SetSuccess));                    
                    ScpCommandToken reply;
                    do
                    {
                        reply = ReceiveCommandToken(channel);
                        SendCommandToken(channel, new ScpCommandToken(ScpCommand.SetSuccess));                        
                    }
                    while (reply.Command == ScpCommand.SetTime);
                    if (reply.Command != ScpCommand.CreateFile)
                        throw new ScpException("Unclassifiable SCP error.", ScpExceptionStatus.ProtocolError);
                    byte[] buffer = new byte[_downloadBufferSize];
                    while (received < reply.Filelength)
                    {
                        lock (_sync)
                        {
                            if (signal.Aborting)
                                throw new FileOperationException("The operation was cancelled.", FileOperationExceptionStatus.OperationAborted);
                        }
                        int downloaded = (int)Math.Min(reply.Filelength - received, buffer.Length);
                        if (downloaded > 0)
                            downloaded = channel.Receive(buffer, 0, downloaded);
                        if (downloaded == 0)
                            break;
                        Log(TraceEventType.Transfer, LogCategory.ReceivedData, "({0} bytes)", downloaded);
                        received += downloaded;
                        outputStream.Write(buffer, 0, downloaded);
                        FileSystemProgressEventArgs transferArgs = new FileSystemProgressEventArgs(state, TransferState.Downloading, received, downloaded, this, remotePath, null, dest, destFilePath, null, null, 0, localOffset, reply.Filelength, outputStream);
                        OnProgress(transferArgs);
                    }
                    if (ReceiveCommandToken(channel).Command != ScpCommand.SetSuccess)
                        throw new ScpException("Unclassifiable SCP error.", ScpExceptionStatus.ProtocolError);
                    SendCommandToken(channel, new ScpCommandToken(ScpCommand.SetSuccess)); 
                    if (fireEvent)
                    {
                        FileSystemProgressEventArgs args = new FileSystemProgressEventArgs(state, TransferState.FileDownloaded, received, 0, this, remotePath, null, dest, destFilePath, null, null, 0, localOffset, reply.Filelength, outputStream);
                        OnProgress(args);
                    }
                    return received;
                }
                finally
                {
                    if (channel != null)
                        channel.Close();
                }
            }
            catch (SocketException x)
            {
                throw ProcessExceptionInt(x);
            }
            catch (SshException x)
            {
                throw ProcessExceptionInt(x);
            }
            catch (Exception x)
            {
                ProcessException(x);
                throw;
            }
            finally
            {
                lock (_sync)
                {
                    _transfers.Remove(signal);
                }
            }
        }
        internal long DownloadFileInternal(FileMode mode, object state, string remotePath, long fileSize, string localPath, long localOffset)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            FileSystemPath.ValidateLocalPath(localPath, "localPath");
            if (localOffset < 0)
                throw new ArgumentOutOfRangeException("localOffset", localOffset, "Argument is out of range of valid values.");

            FileSystemProgressEventArgs args = new FileSystemProgressEventArgs(null, TransferState.StartDownloadingFile, 0, 0, this, remotePath, null, DiskFileSystem.Default, localPath, null, null, 0, localOffset, fileSize, null);
            OnProgress(args);
            if (args.Skip)
                return -1;
            localPath = args.DestinationPath;
            remotePath = args.SourcePath;
            FileStream outputStream = null;
            long result;
            try
            {
                if (localOffset > 0)
                {
                    outputStream = File.Open(localPath, mode, FileAccess.Write, FileShare.Read);
                    outputStream.Seek(localOffset, SeekOrigin.Current);
                }
                else
                    outputStream = File.Create(localPath);
                result = DownloadFileInternal(state, remotePath, fileSize, DiskFileSystem.Default, localPath, outputStream, localOffset, false);
            }
            finally
            {
                if (outputStream != null)
                    outputStream.Close();
            }
            args = new FileSystemProgressEventArgs(null, TransferState.FileDownloaded, 0, 0, this, remotePath, null, DiskFileSystem.Default, localPath, null, null, 0, localOffset, fileSize, null);
            OnProgress(args);
            return result;
        }
        private void Initialize()
        {
            lock (_sync)
            {
                _session = null;                
                _connecting = false;
                _authenticated = false;
            }
        }

        private SecureChannel InitializeChannel(ScpTransferMode transferMode, string remotePath, bool recursive)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            if (_state == RemoteFileSystemState.Disposed)
                throw new ObjectDisposedException(Name);

            string command = "scp";
            SecureChannel channel;
            switch (transferMode)
            {
                case ScpTransferMode.Sink:
                    command += " -t";
                    break;
                case ScpTransferMode.Source:
                    command += " -f";
                    break;
                default:
                    throw new NotSupportedException();
            }
            if (recursive)
                command += " -r";
            command = command + " " + QuoteRemotePath(remotePath);
            channel = _session.OpenSession();
            ReportCommandSent(command);
            channel.ExecuteCommand(command);
            return channel;
        }

        private static string QuoteRemotePath(string path)
        {
            StringBuilder quoted = new StringBuilder(path.Length + 2);
            quoted.Append('"');
            foreach (char c in path)
            {
                if (c == '"' || c == '\\' || c == '$' || c == '`')
                    quoted.Append('\\');
                quoted.Append(c);
            }
            quoted.Append('"');
            return quoted.ToString();
        }

        internal void Log(TraceEventType level, LogCategory category, string message)
        {
            Diagnostics.XTrace.WriteLine(null, this, level, UniqueId, message, category.ToString());
        }
        internal void Log(TraceEventType level, LogCategory category, string format, params object[] args)
        {
            Diagnostics.XTrace.WriteLine(null, this, level, category.ToString(), UniqueId, format, args);
        }
        internal void Log(TraceEventType level, LogCategory category, string message, byte[] buffer, int offset, int count)
        {
            Diagnostics.XTrace.WriteLine(null, this, level, UniqueId, message, category.ToString(), buffer, offset, count);
        }
        /// <summary>Authenticates this connection using specified credentials.</summary>
        /// <param name="parameters">[0] - The username (as a string).<br/>[1] - The password used to authenticate the connection.<br/>[2] - The domain (as a string). [Optional]<br/>[2] or  [3] - The path to the private key file to use to authenticate the connection (as a string). [Optional]<br/>[3] or [4] - The path to the SSH public key file (as a string). [Optional]</param>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="parameters"/> is <see langword="null"/>.</exception>        
        public void Authenticate(object[] parameters)
        {
            if (parameters == null)
                throw new ArgumentNullException("parameters");
            if (parameters.Length < 2 || parameters.Length > 5)
                throw new ArgumentException("Parameter list must contain at least two parameters and not more than five parameters", "parameters");
            string userName, password;
            try
            {
                userName = (string)parameters[0];
                password = (string)parameters[1];
            }
            catch
            {
                throw new ArgumentException("The first item must be user name and the second item must be password", "parameters");
            }
            if (parameters.Length == 2)
            {
                Authenticate(userName, password);
            }
            else if (parameters.Length == 3)
            {
                string domain;
                try
                {
                    domain = (string)parameters[2];
                }
                catch
                {
                    throw new ArgumentException("The third item must be domain name. If you wish to use a public key authentication, provide the passphrase as the fourth parameter.", "parameters");
                }
                AuthenticateGssApi(userName, password, domain);
            }
            else if (parameters.Length == 4)
            {
                string privateKeyFileName, privateKeyPasspharse;
                try
                {
                    privateKeyFileName = (string)parameters[2];
                    privateKeyPasspharse = (string)parameters[3];
                }
                catch
                {
                    throw new ArgumentException("The third item must be the path to the private key file and the fourth parameter must be the passphrase.", "parameters");
                }
                Authenticate(userName, password, privateKeyFileName, privateKeyPasspharse);
            }
            else if (parameters.Length == 5)
            {
                string privateKeyFileName;
                Stream privateKeyStream;
                string privateKeyPasspharse;
                try
                {
                    privateKeyFileName = parameters[2] as string;
                    privateKeyStream = parameters[3] as Stream;
                    privateKeyPasspharse = (string)parameters[4];
                }
                catch
                {
                    throw new ArgumentException("The third item must be the path to the private key file and the fourth parameter must be the passphrase.", "parameters");
                }
                Authenticate(userName, password, privateKeyFileName, privateKeyStream, privateKeyPasspharse);
            }
        }
        /// <summary>Authenticates this connection using specified credentials via GSSAPI.</summary>
        /// <param name="userName">The username (as a string) used to log on to the target host. If it is unable to authenticate using the specified settings an exception is thrown, it is possible to call this method again with new settings.</param>
        /// <param name="password">The password used to authenticate the connection.</param>
        /// <param name="domain">The domain (as a string or <see langword="null"/> to ignore it) used to derived the target name from.</param>
        /// <exception cref="ArgumentNullException"><paramref name="userName"/> is <see langword="null"/>.</string></exception>
        /// <exception cref="ArgumentOutOfRangeException">length of <paramref name="userName"/> is zero.</exception>
        /// <remarks>
        /// <para>For the domain backslash in <paramref name="userName"/> is considered as a delimiter (e.g. "<b>domain\userName</b>").</para>
        /// </remarks>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        public void AuthenticateGssApi(string userName, string password, string domain)
        {
            _authParams = new object[] { userName, password, domain };
            GssApiCredentials credentials = new GssApiCredentials(userName, password, domain);
            lock (_sync)
            {
                try
                {
                    if (_connecting)
                        throw new InvalidOperationException("Not connected to the server.");
                    if (_authenticated)
                        throw new InvalidOperationException("Already authenticated to the server.");
                    credentials = credentials.Clone();
                    if (credentials.TargetName == null)
                    {
                        if (_serverName == null)
                            throw new InvalidOperationException("Target host name needs to be specified for GSSAPI authentication.");
                        credentials.TargetName = _serverName;
                    }
                    _session.Authenticate(credentials);
                }
                catch (SocketException x)
                {
                    throw ProcessExceptionInt(x);
                }
                catch (SshException x)
                {
                    throw ProcessExceptionInt(x);
                }
                catch (Exception x)
                {
                    Shutdown();
                    ProcessException(x);
                    throw;
                }
            }
            SetState(RemoteFileSystemState.Authenticated);
        }
        /// <summary>Authenticates this connection using a password.</summary>
        /// <param name="userName">The username (as a string) used to log on to the target host. If it is unable to authenticate using the specified settings an exception is thrown, it is possible to call this method again with new settings.</param>
        /// <param name="password">The password used to authenticate the connection.</param>
        /// <exception cref="ArgumentNullException"><paramref name="userName"/> is <see langword="null"/>.<br/>-or-<br/> <paramref name="password"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentOutOfRangeException">length of <paramref name="userName"/> and/or <paramref name="password"/> is zero.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        public void Authenticate(string userName, string password)
        {
            if (password == null)
                throw new ArgumentNullException("password");            
            Authenticate(userName, password, null, null, null);
        }

        /// <summary>Authenticates this connection using the specified public key(s).</summary>
        /// <param name="userName">The username (as a string) used to log on to the target host. If it is unable to authenticate using the specified settings an exception is thrown, it is possible to call this method again with new settings.</param>        
        /// <param name="privateKeyStream">The stream (as a <see cref="Stream"/> object) containing the private key used to authenticate the connection.</param>      
        /// <param name="privateKeyPasspharse">The passphrase (as a string) used to decrypt the private key assuming that there is any passphrase on it.</param>
        /// <exception cref="ArgumentNullException">userName is null.</exception>
        /// <exception cref="ArgumentOutOfRangeException">length of userName is zero.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        public void Authenticate(string userName, Stream privateKeyStream, string privateKeyPasspharse)
        {
            Authenticate(userName, null, null, privateKeyStream, privateKeyPasspharse);
        }

        /// <summary>Authenticates this connection using the specified credentials and public key(s).</summary>
        /// <param name="userName">The username (as a string) used to log on to the target host. If it is unable to authenticate using the specified settings an exception is thrown, it is possible to call this method again with new settings.</param>
        /// <param name="password">The password (as a string) used to authenticate the connection.</param>        
        /// <param name="privateKeyStream">The stream (as a <see cref="Stream"/> object) containing the private key used to authenticate the connection.</param>
        /// <param name="privateKeyPasspharse">The passphrase (as a string) used to decrypt the private key assuming that there is any passphrase on it.</param>
        /// <exception cref="ArgumentNullException"><paramref name="userName"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentOutOfRangeException">length of <paramref name="userName"/> is zero.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        public void Authenticate(string userName, string password, Stream privateKeyStream, string privateKeyPasspharse)
        {
            Authenticate(userName, password, null, privateKeyStream, privateKeyPasspharse);
        }

        /// <summary>Authenticates this connection using the specified public key(s).</summary>
        /// <param name="userName">The username (as a string) used to log on to the target host. If it is unable to authenticate using the specified settings an exception is thrown, it is possible to call this method again with new settings.</param>        
        /// <param name="privateKey">The file name (as a string) to the private key used to authenticate the connection.</param>
        /// <param name="privateKeyPasspharse">The passphrase (as a string) used to decrypt the private key assuming that there is any passphrase on it.</param>
        /// <exception cref="ArgumentNullException"><paramref name="userName"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentOutOfRangeException"><paramref name="userName"/> is zero.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        public void Authenticate(string userName, string privateKey, string privateKeyPasspharse)
        {
            Authenticate(userName, null, privateKey, null, privateKeyPasspharse);
        }

        /// <summary>Authenticates this connection using the specified credentials and public key(s).</summary>
        /// <param name="userName">The username (as a string) used to log on to the target host. If it is unable to authenticate using the specified settings an exception is thrown, it is possible to call this method again with new settings.</param>
        /// <param name="password">The password (as a string) used to authenticate the connection.</param>        
        /// <param name="privateKey">The file name (as a string) to the private key used to authenticate the connection.</param>
        /// <param name="privateKeyPasspharse">The passphrase (as a string) used to decrypt the private key assuming that there is any passphrase on it.</param>
        /// <exception cref="ArgumentNullException"><paramref name="userName"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentOutOfRangeException"><paramref name="userName"/> is zero.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        public void Authenticate(string userName, string password, string privateKey, string privateKeyPasspharse)
        {
            Authenticate(userName, password, privateKey, null, privateKeyPasspharse);
        }

        private void Authenticate(string userName, string password, string privateKey, Stream pkeyStream, string privateKeyPasspharse)
        {
            if (userName == null)
                throw new ArgumentNullException("userName");
            if (userName.Length == 0)
                throw new ArgumentException("String cannot have zero length.", "userName");
            if (password == null && privateKey == null && pkeyStream == null)
                throw new ArgumentException("Either private key or password must be specified.");
            _authParams = new object[] { userName, password, privateKey, pkeyStream, privateKeyPasspharse };
            lock (_sync)
            {
                // A key that cannot be read, or a call in the wrong state, leaves the connection as
                // it is, so that the call can be made again with other settings.
                SshClientPrivateKey pkey;
                if (privateKey != null)
                    pkey = new SshClientPrivateKey(privateKey, privateKeyPasspharse);
                else if (pkeyStream != null)
                    pkey = new SshClientPrivateKey(pkeyStream, privateKeyPasspharse);
                else
                    pkey = null;
                CheckConnected();
                if (_connecting)
                    throw new InvalidOperationException("Not connected to the server.");
                if (_authenticated)
                    throw new InvalidOperationException("Already authenticated to the server.");
                try
                {
                    _session.Authenticate(userName, password, pkey);
                    _authenticated = true;
                    _userName = userName;
                }
                catch (SocketException x)
                {
                    throw ProcessExceptionInt(x);
                }
                catch (SshException x)
                {
                    // So does a login that the server refused while keeping the session.
                    if (x.Reason == DisconnectReason.NoMoreAuthenticationMethodsAvailable && !x.Remote)
                    {
                        ProcessException(x);
                        throw new ScpException(x);
                    }
                    throw ProcessExceptionInt(x);
                }
                catch (Exception x)
                {
                    Shutdown();
                    ProcessException(x);
                    throw;
                }
            }
            SetState(RemoteFileSystemState.Authenticated);
            _bitvise = _session.ServerId.IndexOf("WinSSHD") >= 0;
        }
        private Exception ProcessExceptionInt(SshException x)
        {
            ProcessException(x);
            Shutdown();
            return new ScpException(x);
        }
        private Exception ProcessExceptionInt(SocketException x)
        {
            ProcessException(x);
            Shutdown();
            return new ScpException(ProxySocketException.GetSocketExceptionMessage(x), x, ScpExceptionStatus.SocketError);
        }
        /// <summary>Processes the specified exception.</summary>
        /// <param name="x">An exception.</param>
        /// <returns>Either the specified exception or another one (or nothing).</returns>
        protected override Exception ProcessException(Exception x)
        {
            Log(TraceEventType.Error, LogCategory.Info, x.Message);
            if (_state == RemoteFileSystemState.Disposed && !(x is ObjectDisposedException))
            {
                throw new ScpException("Scp object was disposed while an operation was in progress.", x, ScpExceptionStatus.OperationFailed);
            }
            return x;
        }
        /// <summary>Sends the data stream as a file to the specified path.</summary>
        /// <param name="sourceStream">The data stream to be uploaded.</param>
        /// <param name="remotePath">The remote path of the file.</param>
        /// <exception cref="ArgumentNullException"><paramref name="sourceStream"/> is <see langword="null"/>.<br/>-or-<br/> <paramref name="remotePath"/> is <see langword="null"/>.</exception>        
        /// <exception cref="ArgumentException"><paramref name="remotePath"/> is specified using invalid characters.</exception>
        /// <exception cref="InvalidOperationException">The Scp object does not have a connection open.</exception>
        /// <remarks>This method must be called in IDLE state.</remarks>
        public long UploadFile(Stream sourceStream, string remotePath)
        {
            long length;
            try
            {
                try
                {
                    length = sourceStream.Length;
                }
                catch (Exception x)
                {
                    throw new ScpException("Unable to determine input stream length.", x, ScpExceptionStatus.UnknownError);
                }
            }
            catch (Exception x)
            {
                ProcessException(x);
                throw;
            }
            return UploadFileInternal(null, remotePath, null, null, sourceStream, length, 0, true);
        }
        /// <summary>Uploads a file from the specified local path to the specified path on remote host.</summary>        
        /// <param name="localPath">The file which will be uploaded.</param>
        /// <param name="remotePath">The remote path of the file.</param>
        /// <returns>The number of bytes that have been transfered.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="localPath"/> is <see langword="null"/>.<br/>-or-<br/>
        /// <paramref name="remotePath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="localPath"/> or <paramref name="remotePath"/> is specified using invalid characters.</exception>
        /// <exception cref="InvalidOperationException">The Scp object does not have a connection open.</exception>
        /// <remarks>This method must be called in IDLE state.</remarks>
        public long UploadFile(string localPath, string remotePath)
        {
            return UploadFileInternal(null, remotePath, localPath, 0);
        }
        internal long UploadFileInternal(object state, string remotePath, FileSystem source, string sourceFilePath, Stream sourceStream, long length, long localOffset, bool fireEvent)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            if (sourceStream == null)
                throw new ArgumentNullException("sourceStream", "Stream cannot be null.");
            if (length < 0)
                length = sourceStream.Length;
            
            string fileName;
            int pos = remotePath.LastIndexOf('/');
            if (pos >= 0)
            {
                fileName = remotePath.Substring(pos + 1);
                remotePath = remotePath.Substring(0, pos);
            }
            else
            {
                fileName = remotePath;
                remotePath = ".";
            }
            if (fileName.Length == 0)
                throw new ArgumentException("Illegal characters in path.", "remotePath");

            AbortSignal signal = new AbortSignal(state);
            SecureChannel channel;
            try
            {
                if (_bitvise)
                    remotePath = remotePath + '/' + fileName;
                lock (_sync)
                {
                    channel = InitializeChannel(ScpTransferMode.Sink, remotePath, false);
                    _transfers.Add(signal);
                }
                try
                {
                    if (ReceiveCommandToken(channel).Command != ScpCommand.SetSuccess)
                        throw new ScpException("Unclassifiable SCP error.", ScpExceptionStatus.ProtocolError);
                    if (fireEvent)
                    {
                        FileSystemProgressEventArgs args = new FileSystemProgressEventArgs(state, TransferState.StartUploadingFile, 0, 0, source, sourceFilePath, null, this, remotePath, null, sourceStream, localOffset, 0, length, null);
                        OnProgress(args);
                        if (args.Skip)
                            return -1;
                        remotePath = args.DestinationPath;
                    }
                    long sent = 0;                    
                    byte[] buffer = new byte[_uploadBlockSize];
                    SendCommandToken(channel, new ScpCommandToken(ScpCommand.CreateFile, DefaultFileMode, length, fileName));                    
                    if (ReceiveCommandToken(channel).Command != ScpCommand.SetSuccess)
                        throw new ScpException("Unclassifiable SCP error.", ScpExceptionStatus.ProtocolError);

                    while (true)
                    {
                        lock (_sync)
                        {
                            if (signal.Aborting)
                                throw new FileOperationException("The operation was cancelled.", FileOperationExceptionStatus.OperationAborted);
                        }
                        int uploaded = buffer.Length;
                        if (length >= 0)
                            uploaded = (int)Math.Min(length - sent, uploaded);
                        if (uploaded > 0)
                            uploaded = sourceStream.Read(buffer, 0, uploaded);
                        if (uploaded == 0)
                        {
                            SendCommandToken(channel, new ScpCommandToken(ScpCommand.SetSuccess));
                            if (ReceiveCommandToken(channel).Command != ScpCommand.SetSuccess)
                                throw new ScpException("Unclassifiable SCP error.", ScpExceptionStatus.ProtocolError);
                            if (!_bitvise)
                            {
                                SendCommandToken(channel, new ScpCommandToken(ScpCommand.FinishDirectory));
                                if (ReceiveCommandToken(channel).Command != ScpCommand.SetSuccess)
                                    throw new ScpException("Unclassifiable SCP error.", ScpExceptionStatus.ProtocolError);
                            }
                            if (fireEvent)
                            {
                                FileSystemProgressEventArgs args = new FileSystemProgressEventArgs(state, TransferState.FileUploaded, sent, 0, source, sourceFilePath, null, this, remotePath, null, sourceStream, localOffset, 0, length, null);
                                OnProgress(args);
                            }
                            return sent;
                        }
                        channel.Send(buffer, 0, uploaded);
                        Log(TraceEventType.Transfer, LogCategory.SentData, "({0} bytes)", uploaded);
                        sent += uploaded;
                        FileSystemProgressEventArgs eventArgs = new FileSystemProgressEventArgs(state, TransferState.Uploading, sent, uploaded, source, sourceFilePath, null, this, remotePath, null, sourceStream, localOffset, 0, length, null);
                        OnProgress(eventArgs);
                    }
                }
                finally
                {
                    lock (_sync)
                    {
                        _transfers.Remove(signal);
                    }
                    if (channel != null)
                        channel.Close();
                }
            }
            catch (SocketException x)
            {
                throw ProcessExceptionInt(x);
            }
            catch (SshException x)
            {
                throw ProcessExceptionInt(x);
            }
            catch (Exception x)
            {
                ProcessException(x);
                throw;
            }
        }        
        internal long UploadFileInternal(object state, string remotePath, string localPath, long localOffset)
        {
            FileSystemPath.ValidateLocalPath(localPath, "localPath");
            if (localOffset < 0)
                throw new ArgumentOutOfRangeException("localOffset", localOffset, "Argument is out of range of valid values.");

            FileSystemProgressEventArgs args = new FileSystemProgressEventArgs(null, TransferState.StartUploadingFile, 0, 0, DiskFileSystem.Default, localPath, null, this, remotePath, null, null, localOffset, 0, -1, null);
            OnProgress(args);
            if (args.Skip)
                return -1;            
            localPath = args.SourcePath;
            remotePath = args.DestinationPath;
            FileStream sourceStream = null;
            long result;
            try
            {
                sourceStream = File.OpenRead(localPath);
                if (localOffset > 0)
                    sourceStream.Seek(localOffset, SeekOrigin.Begin);
                result = UploadFileInternal(state, remotePath, DiskFileSystem.Default, localPath, sourceStream, sourceStream.Length - sourceStream.Position, localOffset, false);                
            }
            finally
            {
                if (sourceStream != null)
                    sourceStream.Close();
            }
            args = new FileSystemProgressEventArgs(null, TransferState.FileUploaded, 0, 0, DiskFileSystem.Default, localPath, null, this, remotePath, null, null, localOffset, 0, -1, null);
            OnProgress(args);
            return result;
        }

        private int Receive(SecureChannel channel, byte[] buffer, int offset, int count)
        {
            if (_state == RemoteFileSystemState.Disposed)
                throw new ObjectDisposedException(Name);
            int received = channel.Receive(buffer, offset, count);
            if (received == 0)
            {
                Log(TraceEventType.Verbose, LogCategory.Info, "Connection closed.");
                throw new ScpException("The server has closed the connection.", ScpExceptionStatus.ConnectionClosed);
            }
            return received;
        }
        private ScpCommandToken ReceiveCommandToken(SecureChannel channel)
        {            
            byte[] buf = new byte[1];
            Receive(channel, buf, 0, 1);
            ScpCommand command = (ScpCommand)buf[0];
            switch (command)
            {
                case ScpCommand.SetSuccess:
                case ScpCommand.FinishDirectory:
                    ReportResponseRead(ScpCommandToken.CommandToString(command));
                    return new ScpCommandToken(command);                
                case ScpCommand.SetWarning:
                case ScpCommand.SetFatalError:
                    StringBuilder message = new StringBuilder();
                    while (true)
                    {
                        Receive(channel, buf, 0, 1);
                        if (buf[0] == 0xA)
                        {
                            Log(TraceEventType.Information, LogCategory.Response, ScpCommandToken.CommandToString(command) + message);
                            throw new ScpException(message.ToString(), ScpExceptionStatus.ProtocolError);
                        }
                        message.Append(_encoding.GetString(buf, 0, buf.Length));
                    }
                case ScpCommand.CreateFile:
                case ScpCommand.CreateDirectory:
                    byte[] mode = new byte[4];
                    int count = 0, ret;
                    while (count < 4)
                    {
                        ret = Receive(channel, mode, count, 4 - count);
                        count += ret;
                    }
                    Receive(channel, buf, 0, 1);
                    if (buf[0] != 0x20)
                        throw new ScpException("Unclassifiable SCP error.");
                    long filelength = 0;
                    while (true)
                    {
                        Receive(channel, buf, 0, 1);
                        if (buf[0] != 0x20)
                        {
                            filelength = filelength*10 + (buf[0] - 0x30);
                        }
                        else
                            break;
                    }
                    StringBuilder filename = new StringBuilder();
                    while (true)
                    {
                        Receive(channel, buf, 0, 1);
                        if (buf[0] != 0xA)
                        {
                            filename.Append(_encoding.GetString(buf, 0, 1));
                            continue;
                        }
                        var token = new ScpCommandToken(command, mode, filelength, filename.ToString());
                        ReportResponseRead(token.ToString());
                        return token;
                    }
                case ScpCommand.SetTime:
                    ReportResponseRead(ScpCommandToken.CommandToString(command));
                    throw new InvalidOperationException("Set time command not supported yet.");
                default:
                    ReportResponseRead(ScpCommandToken.CommandToString(command));
                    throw new InvalidOperationException("Invalid command.");
            }            
        }

        internal void ReportCommandSent(string command)
        {
            Log(TraceEventType.Information, LogCategory.Command, command);
            OnCommandResponse(new CommandResponseEventArgs(command, null));
        }
        internal void ReportResponseRead(string reply)
        {
            Log(TraceEventType.Information, LogCategory.Response, reply);
            OnCommandResponse(new CommandResponseEventArgs(null, reply));
        }
        private void SendCommandToken(SecureChannel channel, ScpCommandToken token)
        {
            if (_state == RemoteFileSystemState.Disposed)
                throw new ObjectDisposedException(Name);
            switch (token.Command)
            {
                case ScpCommand.SetSuccess:
                case ScpCommand.SetWarning:
                case ScpCommand.SetFatalError:
                    channel.Send(new[] { (byte)token.Command }, 0, 1);
                    ReportCommandSent(ScpCommandToken.CommandToString(token.Command));
                    break;
                case ScpCommand.CreateFile:
                case ScpCommand.CreateDirectory:
                case ScpCommand.FinishDirectory:
                case ScpCommand.SetTime:
                    byte[] data = token.ToArray(_encoding);
                    channel.Send(data, 0, data.Length);
                    ReportCommandSent(token.ToString());
                    break;
                default:
                    throw new InvalidOperationException("Invalid command.");
            }            
        }
        private void SetState(RemoteFileSystemState newState)
        {
            if (_state == newState)
                return;
            RemoteFileSystemState oldState = _state;
            _state = newState;
            OnStateChanged(new RemoteFileSystemStateChangedEventArgs(oldState, newState));
        }

        private void Shutdown()
        {
            try
            {
                SshCom session = _session;
                if (session != null)
                    session.Close();
                if (_state != RemoteFileSystemState.Disposed)
                {
                    SetState(RemoteFileSystemState.Disconnected);
                }
            }
            catch (Exception x)
            {
                Log(TraceEventType.Error, LogCategory.Info, "Error while shutting down the SSH session: {0}", x.Message);
            }
            if (_state != RemoteFileSystemState.Disposed)
            {
                SetState(RemoteFileSystemState.Disconnected);
                Initialize();
            }
        }

        /// <summary>Returns a string that describes this Scp.</summary>
        public override string ToString()
        {            
            return string.Format("{0}:{1}", Name, _id);
        }

        /// <summary>Cancels any file transfer operation that is in progress.</summary>
        public override void Cancel()
        {            
            Cancel(null);
        }

        /// <summary>Cancels any operation called with the specified state.</summary>
        public void Cancel(object state)
        {
            Log(TraceEventType.Verbose, LogCategory.Info, "Aborting...");
            base.Cancel();
            lock (_sync)
            {
                foreach (AbortSignal signal in _transfers)
                    if (state == null || signal.State == state)
                        signal.Aborting = true;
            }
        }

        internal override void CancelTransfer()
        {
            lock (_sync)
            {
                foreach (AbortSignal signal in _transfers)
                    signal.Aborting = true;
            }
        }

        /// <summary>Determines whether this instance has a file transfer operation that is being canceled.</summary>
        /// <returns><see langword="true"/> if this instance has a file transfer operation that is being canceled; otherwise, <see langword="false"/>.</returns>
        public override bool IsCancelling()
        {            
            return IsCancelling(null);
        }

        /// <summary>Determines whether this instance has a file transfer operation that is being canceled which is called with the specified state.</summary>
        /// <returns><see langword="true"/> if this instance has a file transfer operation that is being canceled; otherwise, <see langword="false"/>.</returns>
        public bool IsCancelling(object state)
        {
            lock (_sync)
            {
                if (base.IsCancelling())
                {
                    return true;
                }
                foreach (AbortSignal signal in _transfers)
                    if (state == null || signal.State == state)
                        if (signal.Aborting)
                            return true;                
            }
            return false;
        }

        /// <summary>The KeepAlive method is intended to prevent disconnections caused by either human inactivity or network inactivity.</summary>        
        public void KeepAlive()
        {
            CheckConnected();
            _session.KeepAlive();
        }

        /// <summary>Transfers the specified files from the source file system to the remote directory.</summary>
        public void UploadFiles(FileSystem sourceFileSystem, string sourceDirectoryPath, IFileInfo[] sourceFilesToTransfer, string remoteDirectoryPath, TransferOptions options)
        {
            FileSystem.TransferFiles(sourceFileSystem, sourceDirectoryPath, sourceFilesToTransfer, this, remoteDirectoryPath, options, 0, false);
        }

        /// <summary>Transfers the specified files from the source file system to the remote directory.</summary>
        public void UploadFiles(FileSystem sourceFileSystem, string sourceDirectoryPath, string[] sourceFilesToTransfer, string remoteDirectoryPath, TransferOptions options)
        {
            FileSystem.TransferFiles(sourceFileSystem, sourceDirectoryPath, sourceFilesToTransfer, this, remoteDirectoryPath, options, 0, false);
        }

        /// <summary>Transfers the specified files from the source file system to the remote directory using the specified number of threads.</summary>
        public SourceDestinationFileSystemsPair[] UploadFiles(FileSystem sourceFileSystem, string sourceDirectoryPath, IFileInfo[] sourceFilesToTransfer, string remoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
        {
            return FileSystem.TransferFiles(sourceFileSystem, sourceDirectoryPath, sourceFilesToTransfer, this, remoteDirectoryPath, options, threads, waitForThreads);
        }

        /// <summary>Transfers the specified files from the source file system to the remote directory using the specified number of threads.</summary>
        public SourceDestinationFileSystemsPair[] UploadFiles(FileSystem sourceFileSystem, string sourceDirectoryPath, string[] sourceFilesToTransfer, string remoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
        {
            return FileSystem.TransferFiles(sourceFileSystem, sourceDirectoryPath, sourceFilesToTransfer, this, remoteDirectoryPath, options, threads, waitForThreads);
        }

        /// <summary>Uploads the specified local files to the remote directory.</summary>
        public void UploadFiles(string localDirectoryPath, IFileInfo[] localFilesToTransfer, string remoteDirectoryPath, TransferOptions options)
        {
            FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, localFilesToTransfer, this, remoteDirectoryPath, options, 0, false);
        }

        /// <summary>Uploads the specified local files to the remote directory.</summary>
        public void UploadFiles(string localDirectoryPath, string[] localFilesToTransfer, string remoteDirectoryPath, TransferOptions options)
        {
            FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, localFilesToTransfer, this, remoteDirectoryPath, options, 0, false);
        }

        /// <summary>Uploads the specified local files to the remote directory using the specified number of threads.</summary>
        public SourceDestinationFileSystemsPair[] UploadFiles(string localDirectoryPath, IFileInfo[] localFilesToTransfer, string remoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
        {
            return FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, localFilesToTransfer, this, remoteDirectoryPath, options, threads, waitForThreads);
        }

        /// <summary>Uploads the specified local files to the remote directory using the specified number of threads.</summary>
        public SourceDestinationFileSystemsPair[] UploadFiles(string localDirectoryPath, string[] localFilesToTransfer, string remoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
        {
            return FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, localFilesToTransfer, this, remoteDirectoryPath, options, threads, waitForThreads);
        }

        /// <summary>Uploads the files of a local directory to the remote directory.</summary>
        public void UploadFiles(string localDirectoryPath, string remoteDirectoryPath, TransferOptions options)
        {
            FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, 0, false);
        }

        /// <summary>Uploads the files of a local directory to the remote directory using the specified number of threads.</summary>
        public SourceDestinationFileSystemsPair[] UploadFiles(string localDirectoryPath, string remoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
        {
            return FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, threads, waitForThreads);
        }

        /// <summary>Uploads the files of a local directory that match the search pattern to the remote directory.</summary>
        public void UploadFiles(string localDirectoryPath, string remoteDirectoryPath, string searchPattern)
        {
            TransferOptions options = new TransferOptions(searchPattern, FileExistsResolveAction.Overwrite, false);
            FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, 0, false);
        }

        /// <summary>Uploads the files of a local directory to the remote directory with the specified resolve actions.</summary>
        public void UploadFiles(string localDirectoryPath, string remoteDirectoryPath, bool recursive, FileExistsResolveAction fileExistsResolveAction, SymlinksResolveAction symlinksResolveAction)
        {
            TransferOptions options = new TransferOptions(true, recursive, true, null, fileExistsResolveAction, symlinksResolveAction, false);
            FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, 0, false);
        }

        /// <summary>Uploads the files of a local directory to the remote directory.</summary>
        public void UploadFiles(string localDirectoryPath, string remoteDirectoryPath)
        {
            TransferOptions options = new TransferOptions((SearchCondition)null, FileExistsResolveAction.Overwrite, false);
            FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, 0, false);
        }

        /// <summary>Uploads the files of a local directory to the remote directory using the specified number of threads.</summary>
        public SourceDestinationFileSystemsPair[] UploadFiles(string localDirectoryPath, string remoteDirectoryPath, int threads, bool waitForThreads)
        {
            TransferOptions options = new TransferOptions((SearchCondition)null, FileExistsResolveAction.Overwrite, false);
            return FileSystem.TransferFiles(DiskFileSystem.Default, localDirectoryPath, (IFileInfo[])null, this, remoteDirectoryPath, options, threads, waitForThreads);
        }

        /// <summary>Uploads a local directory to the current remote directory.</summary>
        public void UploadDirectory(string localDirectoryPath)
        {
            UploadDirectory(DiskFileSystem.Default, localDirectoryPath, GetCurrentDirectory(), true);
        }

        /// <summary>Uploads a local directory to the current remote directory.</summary>
        public void UploadDirectory(string localDirectoryPath, bool recursive)
        {
            UploadDirectory(DiskFileSystem.Default, localDirectoryPath, GetCurrentDirectory(), recursive);
        }

        /// <summary>Uploads a local directory to the specified remote directory.</summary>
        public void UploadDirectory(string localDirectoryPath, string remoteDirectoryPath)
        {
            UploadDirectory(DiskFileSystem.Default, localDirectoryPath, remoteDirectoryPath, true);
        }

        /// <summary>Uploads a local directory to the specified remote directory.</summary>
        public void UploadDirectory(string localDirectoryPath, string remoteDirectoryPath, bool recursive)
        {
            UploadDirectory(DiskFileSystem.Default, localDirectoryPath, remoteDirectoryPath, recursive);
        }

        /// <summary>Uploads a local directory to the specified remote directory.</summary>
        public void UploadDirectory(string localDirectoryPath, string remoteDirectoryPath, TransferOptions options)
        {
            UploadDirectory(DiskFileSystem.Default, localDirectoryPath, remoteDirectoryPath, options);
        }

        /// <summary>Uploads a directory of the source file system to the current remote directory.</summary>
        public void UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath)
        {
            UploadDirectory(sourceFileSystem, sourceDirectoryPath, GetCurrentDirectory(), true);
        }

        /// <summary>Uploads a directory of the source file system to the current remote directory.</summary>
        public void UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath, bool recursive)
        {
            UploadDirectory(sourceFileSystem, sourceDirectoryPath, GetCurrentDirectory(), recursive);
        }

        /// <summary>Uploads a directory of the source file system to the specified remote directory.</summary>
        public void UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath, string remoteDirectoryPath)
        {
            UploadDirectory(sourceFileSystem, sourceDirectoryPath, remoteDirectoryPath, true);
        }

        /// <summary>Uploads a directory of the source file system to the specified remote directory.</summary>
        public void UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath, string remoteDirectoryPath, bool recursive)
        {
            TransferOptions options = new TransferOptions(true, recursive, true, null, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Skip, false);
            UploadDirectory(sourceFileSystem, sourceDirectoryPath, remoteDirectoryPath, options);
        }

        /// <summary>Uploads a directory of the source file system to the specified remote directory.</summary>
        public void UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath, string remoteDirectoryPath, TransferOptions options)
        {
            UploadDirectory(sourceFileSystem, sourceDirectoryPath, remoteDirectoryPath, options, 0, false);
        }

        /// <summary>Uploads a local directory to the current remote directory using the specified number of threads.</summary>
        public SourceDestinationFileSystemsPair[] UploadDirectory(string localDirectoryPath, bool recursive, int threads, bool waitForThreads)
        {
            return UploadDirectory(DiskFileSystem.Default, localDirectoryPath, GetCurrentDirectory(), recursive, threads, waitForThreads);
        }

        /// <summary>Uploads a local directory to the specified remote directory using the specified number of threads.</summary>
        public SourceDestinationFileSystemsPair[] UploadDirectory(string localDirectoryPath, string remoteDirectoryPath, bool recursive, int threads, bool waitForThreads)
        {
            return UploadDirectory(DiskFileSystem.Default, localDirectoryPath, remoteDirectoryPath, recursive, threads, waitForThreads);
        }

        /// <summary>Uploads a local directory to the specified remote directory using the specified number of threads.</summary>
        public SourceDestinationFileSystemsPair[] UploadDirectory(string localDirectoryPath, string remoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
        {
            return UploadDirectory(DiskFileSystem.Default, localDirectoryPath, remoteDirectoryPath, options, threads, waitForThreads);
        }

        /// <summary>Uploads a directory of the source file system to the current remote directory using the specified number of threads.</summary>
        public SourceDestinationFileSystemsPair[] UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath, bool recursive, int threads, bool waitForThreads)
        {
            return UploadDirectory(sourceFileSystem, sourceDirectoryPath, GetCurrentDirectory(), recursive, threads, waitForThreads);
        }

        /// <summary>Uploads a directory of the source file system to the specified remote directory using the specified number of threads.</summary>
        public SourceDestinationFileSystemsPair[] UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath, string remoteDirectoryPath, bool recursive, int threads, bool waitForThreads)
        {
            TransferOptions options = new TransferOptions(true, recursive, true, null, FileExistsResolveAction.Overwrite, SymlinksResolveAction.Skip, false);
            return UploadDirectory(sourceFileSystem, sourceDirectoryPath, remoteDirectoryPath, options, threads, waitForThreads);
        }

        /// <summary>Uploads a directory of the source file system to the specified remote directory using the specified number of threads.</summary>
        public SourceDestinationFileSystemsPair[] UploadDirectory(FileSystem sourceFileSystem, string sourceDirectoryPath, string remoteDirectoryPath, TransferOptions options, int threads, bool waitForThreads)
        {
            string parentPath, directoryName;
            FileSystemPath.SplitPath(sourceDirectoryPath, out parentPath, out directoryName);
            return FileSystem.TransferFiles(sourceFileSystem, parentPath, new string[] { directoryName }, this, remoteDirectoryPath, options, threads, waitForThreads);
        }
        
        #endregion
    }
}
