using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Collections;
using Quatezo.Diagnostics;
using Quatezo.IO;
namespace Quatezo.Net
{
	/// <summary>
	/// A component to access files on SFTP servers.
	/// </summary>
	public partial class Sftp: FileSystem, IRemoteFileSystem, IDisposable
	{
		// Transfer speed optimizing
		private int _uploadBlocks			= 4;		// Number of blocks to pre-send to reply
		private int _uploadBlockSize			= 28 *1024;	// Number of bytes to send as block
		private int _downloadBlocks			= DefaultDownloadBlocks;
		private int _downloadBlockSize		= DefaultDownloadBuffer;
		// Parameters
		private bool _enableSftp4			= true;		// Use SFTP v4 when available
		private SshHostKeyAlgorithm _hostKey	= (SshHostKeyAlgorithm)255;
		private KeyExchangeAlgorithm _kex		= (KeyExchangeAlgorithm)255;
		private SshMacAlgorithm _mac		= (SshMacAlgorithm)255;
		private SshEncryption _cipher		= (SshEncryption)255;
		private Encoding _encoding			= Encoding.Default;		// Default encoding for filenames
		// Synchronization object
		private readonly object _sync		= new object();
		private int _timeout				= 60 *1000;
		private readonly ArrayList _transfers	= new ArrayList();
		/// <summary>
		/// The constructor for <see cref="Sftp"/> class.
		/// </summary>
		/// <exception cref="ArgumentNullException">
		/// The <c>container</c> is null.
		/// </exception>
		public Sftp(IContainer container)
		{
			if(container == null)
			{
				throw new ArgumentNullException("container");
			}
			ConstructorInit();
			container.Add(this);
		}
		private void ConstructorInit()
		{
			if(Environment.OSVersion.Platform == PlatformID.WinCE)
			{
				throw new NotSupportedException("This version of Ultimate SFTP does not support .NET Compact Framework. Please use the CF version.");
			}
			// Each instance takes the next id atomically, so ids stay unique across threads.
			UniqueId	= Interlocked.Increment(ref _nextId);			// Place reserved id
			Initialize();
		}
		/// <summary>
		/// The constructor for <see cref="Sftp"/> class.
		/// </summary>
		public Sftp()
		{
			ConstructorInit();
		}
		/// <summary>
		/// Cancels any asynchronous operation.
		/// </summary>
		public override void Cancel()
		{
			Cancel(null);
		}
		/// <summary>
		/// Cancels any asynchronous operation, limited to eventually given state.
		/// </summary>
		/// <param name="state">A state to limit cancellation, or null to cancel any operation.</param>
		public void Cancel(object state)
		{
			base.Cancel();
			Trace(TraceEventType.Verbose, LogCategory.Info, "Aborting...");
			lock(_sync)
			{
				// Only signals whose state matches are aborted; a null state aborts every
				// transfer.
				foreach(AbortSignal signal in _transfers)
				{
					if(state == null || signal.State == state)
					{
						signal.Aborting			= true;
					}
				}
			}
		}
		internal override void CancelTransfer()
		{
			lock(_sync)
			{
				foreach(AbortSignal signal in _transfers)
				{
					signal.Aborting	= true;
				}
			}
		}
		/// <summary>
		/// Returns value indicating whether there is any operation being cancelled.
		/// </summary>
		/// <returns>True if cancelling any operation, false otherwise.</returns>
		public override bool IsCancelling()
		{
			return IsCancelling(null);
		}
		/// <summary>
		/// Returns value indicating whether there is any operation being cancelled.
		/// </summary>
		/// <param name="state">A state to limit cancellation check, or null to check for any operation.</param>
		/// <returns>True if cancelling any operation, false otherwise.</returns>
		public bool IsCancelling(object state)
		{
			lock(_sync)
			{
				// A cancel pending on the base class reports true whatever state is asked for.
				if(base.IsCancelling())
				{
					return true;
				}
				foreach(AbortSignal signal in _transfers)
				{
					if(state == null || signal.State == state)
					{
						if(signal.Aborting)
						{
							return true;
						}
					}
				}
				return false;
			}
		}
		/// <summary>
		/// Binds this <see cref="Sftp"/> instance to the provided network socket.
		/// </summary>
		/// <param name="socket">Network socket to use for communication.</param>
		internal void Bind(INetworkSocket socket)
		{
			// Binding an already connected socket skips negotiation; the detected server OS is
			// used only when no server type was set.
			RemoteServerOs serverType;
			// Check existence of connection
			lock(_sync)
			{
				if(_state == RemoteFileSystemState.Disposed)
				{
					throw new ObjectDisposedException(Source);
				}
				if(_connected || _connecting)
				{
					throw new InvalidOperationException("Already connected to the server.");
				}
				// Initialize members and connect to the server
				try
				{
					_socket					= socket;
					_connected				= true;
					_ftp					= new MainCommunicator(this, _encoding, SftpServers.Unknown);
					_ftp.Timeout			= _timeout;
					serverType				= _ftp.Connect(_socket);
					if(_serverType == RemoteServerOs.Unknown)
					{
						_serverType = serverType;
					}
					DetermineCurrentPath();
				}
				catch(SocketException exc)
				{
					throw ProcessExceptionInt(exc);
				}
				catch(Exception exc)
				{
					ProcessException(exc);
					throw;
				}
			}
			SetState(RemoteFileSystemState.ConnectedAndAuthenticated);
		}
		/// <summary>
		/// Sets the current directory on remote SFTP server.
		/// </summary>
		/// <param name="remotePath">New current directory to set. The path can be relative or absolute.</param>
		/// <exception cref="SftpException">
		/// <paramref name="remotePath"/> is not an existing directory on the remote server.
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is not connected to the SFTP server.
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public override void SetCurrentDirectory(string remotePath)
		{
			FileSystemPath.ValidateRemotePathCanBeEmpty(remotePath, "remotePath");
			try
			{
				string realPath;
				lock(_sync)
				{
					CheckAuthenticated();
					// "." leaves the current directory unchanged without any round trip.
					if(remotePath != ".")
					{
						remotePath		= GetAbsolutePath(remotePath);
						// A trailing slash is added before RealPath is asked to resolve the path.
						if(!remotePath.EndsWith("/"))
						{
							remotePath	+= '/';
						}
						realPath		= _ftp.RealPath(remotePath);
						if(realPath != null)
						{
							remotePath	= realPath;
						}
						else if(_serverBrand != SftpServers.CoreFtp)
						{
							throw new SftpException((int)SftpErrorCode.NoSuchFile, "No such directory.");
						}
						else
						{
							remotePath	= GuessRealPath(remotePath);
						}
						// Stored paths never end in '/', except root, which is kept as "/".
						remotePath		= remotePath.TrimEnd('/');
						if(remotePath.Length == 0)
						{
							remotePath	= "/";
						}
						// RealPath may resolve a file path, so the target is checked to be a
						// directory before it becomes current.
						if(!_ftp.Stat(remotePath, true, true, true, _serverType).IsDirectory)
						{
							throw new SftpException((int)SftpErrorCode.NoSuchFile, "No such directory.");
						}
						_currentPath	= remotePath;
					}
				}
			}
			catch(SocketException exc)
			{
				throw ProcessExceptionInt(exc);
			}
			catch(SshException exc)
			{
				throw ProcessExceptionInt(exc);
			}
			catch(Exception exc)
			{
				ProcessException(exc);
				throw;
			}
		}
		private void CheckAuthenticated()
		{
			if(_state == RemoteFileSystemState.Disposed)
			{
				throw new ObjectDisposedException(Source);
			}
			if(_ftp == null)
			{
				throw new InvalidOperationException("Not authenticated to the server.");
			}
		}
		private void CheckConnected()
		{
			if(_state == RemoteFileSystemState.Disposed)
			{
				throw new ObjectDisposedException(Source);
			}
			if(!_connected)
			{
				throw new InvalidOperationException("Not connected to the server.");
			}
		}
		/// <summary>
		/// Connects to specific SFTP server.
		/// </summary>
		/// <param name="serverName">Name (IP address or domain name) of the server to connect to.</param>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="serverName"/> is null.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <paramref name="serverName"/> is empty or invalid.
		/// </exception>
		/// <exception cref="SocketException">
		/// <list>
		/// <item>Connection with the <paramref name="serverName"/> failed.</item>
		/// </list>
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is already connected to the SFTP server.
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public void Connect(string serverName)
		{
			Connect(serverName, DefaultPort, null);
		}
		/// <summary>
		/// Connects to specific SFTP server on specific port.
		/// </summary>
		/// <param name="serverName">Name (IP address or domain name) of the server to connect to.</param>
		/// <param name="serverPort">Server port to connect to.</param>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="serverName"/> is null.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <paramref name="serverName"/> is empty or invalid.
		/// </exception>
		/// <exception cref="ArgumentOutOfRangeException">
		/// <paramref name="serverPort"/> is out of range of valid values.
		/// </exception>
		/// <exception cref="ProxySocketException">
		/// <list>
		/// <item>SOCKS4/5 negotiation with the proxy server failed.</item>
		/// </list>
		/// </exception>
		/// <exception cref="SocketException">
		/// <list>
		/// <item>Connection with the <paramref name="serverName"/> failed.</item>
		/// </list>
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is already connected to the SFTP server.
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public void Connect(string serverName, int serverPort)
		{
			Connect(serverName, serverPort, null);
		}
		/// <summary>
		/// Connects to specific SFTP server on specific port.
		/// </summary>
		/// <param name="parameters">Zero-based collection containing two items: <c>serverName</c> (array index 0) and <c>serverPort</c> (array index 1). <c>serverName</c> is the name (IP address or domain name) of the server to connect to. <c>serverPort</c> is the server port to connect to.</param>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="parameters"/> is null.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <paramref name="parameters"/> is invalid.
		/// </exception>
		/// <exception cref="ArgumentNullException">
		/// <c>serverName</c> from <c>parameters</c> is null.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <c>serverName</c> from <c>parameters</c> is empty or invalid.
		/// </exception>
		/// <exception cref="ArgumentOutOfRangeException">
		/// <c>serverPort</c> from <c>parameters</c> is out of range of valid values.
		/// </exception>
		/// <exception cref="ProxySocketException">
		/// <list>
		/// <item>SOCKS4/5 negotiation with the <c>serverName</c> from <paramref name="parameters"/> failed.</item>
		/// </list>
		/// </exception>
		/// <exception cref="SocketException">
		/// <list>
		/// <item>Connection with the <c>serverName</c> from <paramref name="parameters"/> failed.</item>
		/// </list>
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is already connected to the SFTP server.
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public void Connect(object[] parameters)
		{
			string serverName;
			int serverPort;
			if(parameters == null)
			{
				throw new ArgumentNullException("parameters");
			}
			if(parameters.Length != 2)
			{
				throw new ArgumentException("First item must be server address and the second item must be port number", "parameters");
			}
			try
			{
				// A wrong element type makes the cast throw, and it is reported as a bad argument.
				serverName			= (string)parameters[0];
				serverPort			= (int)parameters[1];
			}
			catch
			{
				throw new ArgumentException("First item must be server address and the second item must be port number", "parameters");
			}
			Connect(serverName, serverPort);
		}
		internal void Connect(string serverName, int serverPort, SshSecuritySettings parameters)
		{
			if(serverName == null)
			{
				throw new ArgumentNullException("serverName", "Hostname cannot be null.");
			}
			// The host is trimmed before the empty check, so whitespace only counts as empty.
			serverName			= serverName.Trim();
			if(serverName.Length == 0)
			{
				throw new ArgumentException("Hostname cannot be empty.", "serverName");
			}
			if(!ProxySocket.IsValidHost(serverName))
			{
				throw new ArgumentException("Hostname is invalid.", "serverName");
			}
			// Valid ports are 1 to 65535.
			if(serverPort < 1 || serverPort > 0xFFFF)
			{
				throw new ArgumentOutOfRangeException("serverPort", serverPort, "Port is out of range of valid values.");
			}
			_connParams			= new object[] {serverName, serverPort};
			if(_enableCompression)
			{
				if(parameters == null)
				{
					parameters	= new SshSecuritySettings();
				}
				parameters.Compression	= true;
			}
			// 255 stands for "not set"; only configured algorithms are written to the security
			// settings, and settings are created only when something needs them.
			if(_hostKey != (SshHostKeyAlgorithm)255)
			{
				if(parameters == null)
				{
					parameters	= new SshSecuritySettings();
				}
				parameters.AllowedHostKeyAlgorithms	= _hostKey;
			}
			if(_kex != (KeyExchangeAlgorithm)255)
			{
				if(parameters == null)
				{
					parameters	= new SshSecuritySettings();
				}
				parameters.AllowedKeyExchangeAlgorithms	= _kex;
			}
			if(_mac != (SshMacAlgorithm)255)
			{
				if(parameters == null)
				{
					parameters	= new SshSecuritySettings();
				}
				parameters.AllowedMacAlgorithms	= _mac;
			}
			if(_cipher != (SshEncryption)255)
			{
				if(parameters == null)
				{
					parameters	= new SshSecuritySettings();
				}
				parameters.AllowedEncryptionAlgorithms	= _cipher;
			}
			// Check existence of connection and then set state to connecting
			lock(_sync)
			{
				if(_state == RemoteFileSystemState.Disposed)
				{
					throw new ObjectDisposedException(Source);
				}
				// The connecting flag is claimed under the lock so two Connect calls cannot
				// both proceed; the finally always releases it. A refused call is thrown before
				// the try, so it leaves the other call's connection and flag alone.
				if(_connecting)
				{
					throw new InvalidOperationException("Already connecting to the server.");
				}
				if(_connected)
				{
					throw new InvalidOperationException("Already connected to the server.");
				}
				_connecting			= true;
			}
			try
			{
				SetState(RemoteFileSystemState.Connecting);
				// Check whether using proxy and instantiate network object
				INetworkSocketFactory factory = _factory;
				WebProxyEx proxyFactory = factory as WebProxyEx;
				// Without a factory, or when the proxy bypasses this host, a plain WebProxyEx is
				// used for a direct connection.
				if(factory == null || (proxyFactory != null && proxyFactory.IsBypassed(serverName, serverPort)))
				{
					factory			= new WebProxyEx();
				}
				string proxy	= _factory != null ? _factory.ToString() : "NONE";
				Trace(TraceEventType.Information, LogCategory.Action, "Connecting to {0}:{1} through proxy {4} [{2} v{3} (Production Version)].", serverName, serverPort, "UltimateSftp", this.GetType().Assembly.GetName().Version, proxy);
				INetworkSocket clientSocket = factory.CreateSocket();
				clientSocket.Timeout		= _timeout;
				clientSocket.Connect(serverName, serverPort);
				_serverName		= serverName;
				_port			= serverPort;
				SshCom session	= new SshCom(clientSocket);
				session.Banner				+= OnBanner;
				session.HostKeyVerifying	+= OnHostKeyVerifying;
				session.PasswordChangeRequest += OnPasswordChangeRequest;
				session.Timeout				= _timeout;
				session.SecuritySettings	= parameters;
				// Set before the negotiation, so that a failed one is closed by Shutdown.
				_session						= session;
				session.Negotiate();
				_connected		= true;
				Trace(TraceEventType.Information, LogCategory.Info, "Server: {0}, Host key: {1} - {2}", session.ServerId, session.Fingerprint, session.Cipher);
				// Determine server brand
				string id	= session.ServerId;
				// The brand comes from the server id string and is checked in this order, so the
				// more specific "WeOnlyDo 1" must stay before plain "WeOnlyDo". An unmatched id
				// leaves the brand unchanged.
				if(id.IndexOf("sshlib: WinSSHD 4") >= 0)
				{
					_serverBrand	= SftpServers.BitVise;
				}
				else if(id.IndexOf("sshlib: WinSSHD 3") >= 0)
				{
					_serverBrand	= SftpServers.BitVise;
				}
				else if(id.IndexOf("sshlib: GlobalScape") >= 0)
				{
					_serverBrand	= SftpServers.GlobalScape;
				}
				else if(id.IndexOf("sshlib: GlobalSCAPE") >= 0)
				{
					_serverBrand	= SftpServers.GlobalScape;
				}
				else if(id.IndexOf("WeOnlyDo 1") >= 0)
				{
					_serverBrand	= SftpServers.WeOnlyDo1;
				}
				else if(id.IndexOf("WeOnlyDo") >= 0)
				{
					_serverBrand	= SftpServers.WeOnlyDo2;
				}
				else if(id.IndexOf("FTPshellSSH") >= 0)
				{
					_serverBrand	= SftpServers.ShellFtp;
				}
				else if(id.IndexOf("-OpenSSH") >= 0)
				{
					_serverBrand	= SftpServers.OpenSsh;
				}
				else if(id.IndexOf("WS_FTP") >= 0)
				{
					_serverBrand	= SftpServers.WsFtp;
				}
				else if(id.IndexOf("CoreFTP") >= 0)
				{
					_serverBrand	= SftpServers.CoreFtp;
				}
				else if(id.IndexOf("JSCAPE") >= 0)
				{
					_serverBrand	= SftpServers.JScape;
				}
				else if(id.IndexOf("mod-sftp") >= 0)
				{
					_serverBrand	= SftpServers.ModSftp;
				}
				SetState(RemoteFileSystemState.ConnectedButNotAuthenticated);
			}
			catch(ProxySocketException exc)
			{
				// Any failure during connect or negotiation shuts the connection down before the
				// exception propagates, so a later Connect can start from a clean state.
				Shutdown();
				throw ProcessExceptionInt(exc);
			}
			catch(SocketException exc)
			{
				Shutdown();
				throw ProcessExceptionInt(exc);
			}
			catch(SshException exc)
			{
				Shutdown();
				throw ProcessExceptionInt(exc);
			}
			catch(Exception exc)
			{
				Shutdown();
				ProcessException(exc);
				throw;
			}
			finally
			{
				lock(_sync)
				{
					_connecting			= false;
				}
			}
		}
		/// <summary>
		/// Creates a new directory inside specified directory on the SFTP server.
		/// </summary>
		/// <param name="remotePath">Directory to be created.</param>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="remotePath"/> is null.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <paramref name="remotePath"/> is empty string, invalid, or refers to root directory.
		/// </exception>
		/// <exception cref="SftpException">
		/// The directory already exists.
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is not connected to the SFTP server.
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public override void CreateDirectory(string remotePath)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			try
			{
				MainCommunicator ftp;
				lock(_sync)
				{
					CheckAuthenticated();
					ftp				= _ftp;
					// Get absolute path
					if(!remotePath.StartsWith("/"))
					{
						if(_currentPath.EndsWith("/"))
						{
							remotePath	= _currentPath +remotePath;
						}
						else
						{
							remotePath	= _currentPath +'/' +remotePath;
						}
					}
				}
				// If creation of directory stucture is enabled
				if(_checkDirectoryPathOnCreation)
				{
					string chkPath	= remotePath;
					SftpException exc	= null;
					for(;;)
					{
						try
						{
							// Create the full directory using the SFTP MKDIR command
							ftp.MkDir(chkPath);
							break;
						}
						catch(SftpException e)
						{
							// MKDIR failed, taken here as a missing parent: the last component is
							// dropped and the parent is tried, e.g. /a/b/c then /a/b then /a.
							int pos	= chkPath.LastIndexOf('/');
							// If more than /grandparent/parent/directory, cut away the last /directory component and retry the MKDIR operation
							if(pos > 0)
							{
								chkPath = chkPath.Substring(0, pos);
								continue;
							}
							// Else quit because the illegal root directory has been reached (shouldn't happen but this is a smart check anyways)
							chkPath = null;
							exc		= e;
							break;
						}
					}
					// If root directory exception has been caught, throw back the original exception
					if(chkPath == null)
					{
						throw exc;
					}
					// chkPath is now an existing directory, so if the directory structure is not complete, create the missing directories one by one
					if(chkPath.Length != remotePath.Length)
					{
						int pos;
						int idx;
						do
						{
							pos		= chkPath.Length;
							// Searching from pos+1 skips the slash that follows chkPath, so each
							// pass adds exactly one component.
							idx		= remotePath.IndexOf('/', pos +1);
							if(idx == -1)
							{
								chkPath	= remotePath;
							}
							else
							{
								chkPath = remotePath.Substring(0, idx);
							}
							ftp.MkDir(chkPath);
						} while(idx != -1);
					}
				}
				// Else if no directory structure creation is enabled, simply create the specific directory using the SFTP MKDIR command
				else
				{
					ftp.MkDir(remotePath);
				}
				// Resolve real name of the directory
				remotePath				= ftp.RealPath(remotePath);
				if(remotePath == null && _serverBrand != SftpServers.CoreFtp && _serverBrand != SftpServers.ModSftp)
				{
					throw new SftpException((int)SftpErrorCode.NoSuchFile, "No such directory.");
				}
			}
			catch(SocketException exc)
			{
				throw ProcessExceptionInt(exc);
			}
			catch(SshException exc)
			{
				throw ProcessExceptionInt(exc);
			}
			catch(Exception exc)
			{
				ProcessException(exc);
				throw;
			}
		}
		/// <summary>
		/// Deletes a file located at specified path on the SFTP server.
		/// </summary>
		/// <param name="remotePath">File to delete.</param>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="remotePath"/> is null.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <paramref name="remotePath"/> is empty or invalid.
		/// </exception>
		/// <exception cref="SftpException">
		/// The file does not exists, the directory is not empty or the specified path references a directory.
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is not connected to the SFTP server.
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public override void DeleteFile(string remotePath)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			try
			{
				MainCommunicator ftp;
				lock(_sync)
				{
					CheckAuthenticated();
					ftp				= _ftp;
					remotePath		= GetAbsolutePath(remotePath);
				}
				ftp.Remove(remotePath);
			}
			catch(SocketException exc)
			{
				throw ProcessExceptionInt(exc);
			}
			catch(SshException exc)
			{
				throw ProcessExceptionInt(exc);
			}
			catch(Exception exc)
			{
				ProcessException(exc);
				throw;
			}
		}
		private void DetermineCurrentPath()
		{
			// Root is the fallback when the server's home directory cannot be resolved.
			_currentPath		= "/";
			switch(_serverBrand)
			{
			// For the WeOnlyDo brands RealPath(".") is not asked and the current path stays root.
			case SftpServers.WeOnlyDo1:
				break;
			case SftpServers.WeOnlyDo2:
				break;
			default:
				string path	= _ftp.RealPath(".");
				if(path != null)
				{
					path	= path.TrimEnd('/');
					if(path.Length > 0)
					{
						_currentPath	= path;
					}
					Trace(TraceEventType.Information, LogCategory.Action, "Current directory: \"{0}\"", _currentPath);
				}
				else
				{
					Trace(TraceEventType.Warning, LogCategory.Info, "Cannot determine default directory. Home directory of this user may be incorrectly set on the SFTP server.");
				}
				break;
			}
		}
		/// <summary>
		/// Determines whether a specified directory exists on the server.
		/// </summary>
		/// <param name="remotePath">The directory to check.</param>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="remotePath"/> is null.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <paramref name="remotePath"/> is empty or invalid.
		/// </exception>
		/// <exception cref="SftpException">
		/// The specified path is not accessible.
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is not connected to the SFTP server.
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public override bool DirectoryExists(string remotePath)
		{
			SftpFileInfo info	= GetFileInfo(remotePath, false, true);
			if(info == null)
			{
				return false;
			}
			return info.IsDirectory;
		}
		/// <summary>
		/// Disconnects from the SFTP server.
		/// </summary>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public void Disconnect()
		{
			lock(_sync)
			{
				Shutdown();
			}
		}
		/// <summary>
		/// Releases the unmanaged resources used by this <see cref="Sftp"/> and optionally releases the managed resources.
		/// </summary>
		/// <param name="disposing"><b>true</b> to release both managed and unmanaged resources; <b>false</b> to release only unmanaged resources.</param>
		protected override void Dispose(bool disposing)
		{
			RemoteFileSystemState oldState;
			// Remember previous state
			lock(_sync)
			{
				oldState			= _state;
				// Only the first dispose raises the state change event.
				if(oldState != RemoteFileSystemState.Disposed)
				{
					_state			= RemoteFileSystemState.Disposed;
				}
			}
			// Raise change event
			if(oldState != RemoteFileSystemState.Disposed)
			{
				OnStateChanged(new RemoteFileSystemStateChangedEventArgs(oldState, RemoteFileSystemState.Disposed));
			}
			// Cleanup
			if(disposing)
			{
				Shutdown();
			}
			else
			{
				// On finalization the fields are reset instead of shutting down the managed
				// connection objects.
				Initialize();
			}
		}
		/// <summary>
		/// Determines whether a specified file exists on the server.
		/// </summary>
		/// <param name="remotePath">The file to check.</param>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="remotePath"/> is null.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <paramref name="remotePath"/> is empty or invalid.
		/// </exception>
		/// <exception cref="SftpException">
		/// The specified path is not accessible.
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is not connected to the SFTP server.
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public override bool FileExists(string remotePath)
		{
			SftpFileInfo info	= GetFileInfo(remotePath, false, true);
			if(info == null)
			{
				return false;
			}
			return info.IsFile;
		}
		/// <summary>
		/// Handles unmanaged resources clean-up on object being finalized.
		/// </summary>
		~Sftp()
		{
			Dispose(false);
		}
		/// <summary>
		/// Takes a path which is either absolute or relative to the current (home) directory and returns an absolute path from the root of this filesystem.
		/// </summary>
		/// <param name="path">The path which needs to be converted to an absolute path.</param>
		/// <returns>An absolute path from the root of this filesystem</returns>
		public string GetAbsolutePath(string path)
		{
			// Joining relies on _currentPath having no trailing slash except for root, e.g.
			// "/home/u" + "x" gives "/home/u/x" and "/" + "x" gives "/x".
			if(!path.StartsWith("/"))
			{
				if(_currentPath == "/")
				{
					path	= "/" +path;
				}
				else
				{
					path	= _currentPath +'/' +path;
				}
			}
			else if(path.Length		== 1)
			{
				return path;
			}
			// Trailing slashes are trimmed; "///" trims to empty and becomes root.
			path		= path.TrimEnd('/');
			if(path.Length == 0)
			{
				path		= "/";
			}
			return path;
		}
		/// <summary>
		/// Returns the socket error rather than throwing, or null when the connection looks alive.
		/// </summary>
		private SocketException GetConnectionStateInner()
		{
			if(_state == RemoteFileSystemState.Disposed)
			{
				throw new ObjectDisposedException(Source);
			}
			CheckConnected();
			SshCom ssh		= _session;
			INetworkSocket socket	= ssh != null ? ssh.Socket : _socket;
			ProxySocket proxy		= socket as ProxySocket;
			if(proxy == null)
			{
				if(socket.GetConnectionState() != SocketState.Connected)
				{	// Aborted
					// The connection-reset error code is reported when a non-proxy socket is no
					// longer connected.
					return new System.Net.Sockets.SocketException((int)SocketError.ConnectionReset);
				}
				return null;
			}
			Socket native	= proxy.Socket;
			bool block		= native.Blocking;
			try
			{
				// A zero-byte send in non-blocking mode probes the link without sending data;
				// WouldBlock still means the connection is alive.
				native.Blocking		= false;
				native.Send(new byte[1], 0, SocketFlags.None);
			}
			catch(SocketException exc)
			{
				if(exc.NativeErrorCode != (int)SocketError.WouldBlock)
				{
					Shutdown();
					return exc;
				}
			}
			// The blocking mode is restored only on the alive paths; after a real error the
			// connection has already been shut down.
			native.Blocking			= block;
			return null;
		}
		/// <summary>
		/// Gets the absolute path of the current directory on remote SFTP server.
		/// </summary>
		/// <exception cref="InvalidOperationException">
		/// The component is not connected to the SFTP server.
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public override string GetCurrentDirectory()
		{
			return _currentPath;
		}
		/// <summary>
		/// Returns a stream to read the file on remote SFTP server.
		/// </summary>
		/// <param name="remotePath">Absolute or relative path of the remote file.</param>
		/// <exception cref="SftpException">
		/// Unable to open the specified file for reading.
		/// </exception>
		/// <exception cref="ArgumentNullException">
		/// <list>
		/// <item><paramref name="remotePath"/> is null.</item>
		/// </list>
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is not connected to the SFTP server.
		/// </exception>
		/// <exception cref="FileOperationException">
		/// <list>
		/// <item>No connection to the remote server.</item>
		/// <item>Reply to the request was not present in time.</item>
		/// <item>Serious protocol failure.</item>
		/// <item>Operation canceled by user.</item>
		/// </list>
		/// </exception>
		/// <exception cref="FileNotFoundException">
		/// <paramref name="remotePath"/> points to inexisting file.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <paramref name="remotePath"/> is empty or invalid.
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		/// <returns>The returned stream can be used to read the file.</returns>
		/// <remarks><para>Serious protocol failure can happened if this method was called before another SFTP method had been fully completed. Compare for example the following code:</para>
		/// <example><code>byte[] buffer = new byte[0x10000];
		/// int size;
		/// using(Stream downloadStream = sftp.<myHighlight>GetDownloadStream</myHighlight>("/robots.txt"))
		/// using(Stream file = File.Create("robots.txt"))
		/// {
		///   while((size = downloadStream.Read(buffer, 0, buffer.Length)) != 0)
		///   {
		///     file.Write(buffer, 0, size);
		///   }
		/// }
		/// </code></example>
		/// <para>and the following code:</para>
		/// <example><code>byte[] buffer = new byte[0x10000];
		/// int size;
		/// using(Stream downloadStream = sftp.<myHighlight>GetDownloadStream</myHighlight>("/robots.txt"))
		/// using(Stream file = File.Create("robots.txt"))
		/// {
		///   while(sftp.GetFileInfo("/robots.txt").Length != file.Length)
		///   {
		///     size = downloadStream.Read(buffer, 0, buffer.Length);
		///     file.Write(buffer, 0, size);
		///   }
		/// }
		/// </code></example>
		/// <para>where the former example does not fail, while the latter might fail because <see cref="GetFileInfo(string)"/> method uses the same network object.</para>
		///	</remarks>
		public Stream GetDownloadStream(string remotePath)
		{
			return OpenStream(remotePath, RemoteFileOpenMode.Read);
		}
		/// <summary>
		/// Downloads a file from the remote SFTP server and writes it to the specified stream.
		/// </summary>
		/// <param name="remotePath">Absolute or relative path of the remote file.</param>
		/// <param name="outputStream">A destination stream to write the file data.</param>
		/// <returns>The number of transferred bytes.</returns>
		/// <exception cref="SftpException">
		/// <list>
		/// <item>Unable to open the specified file for reading.</item>
		/// <item>Cannot set position of the <paramref name="outputStream"/>.</item>
		/// </list>
		/// </exception>
		/// <exception cref="ArgumentNullException">
		/// <list>
		/// <item><paramref name="remotePath"/> is null.</item>
		/// <item><paramref name="outputStream"/> is null.</item>
		/// </list>
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is not connected to the SFTP server.
		/// </exception>
		/// <exception cref="FileOperationException">
		/// <list>
		/// <item>No connection to the remote server.</item>
		/// <item>Reply to the request was not present in time.</item>
		/// <item>Serious protocol failure.</item>
		/// <item>Operation canceled by user.</item>
		/// <item>An error occurs while seeking the <paramref name="outputStream"/>.</item>
		/// </list>
		/// </exception>
		/// <exception cref="FileNotFoundException">
		/// <paramref name="remotePath"/> points to inexisting file.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <paramref name="remotePath"/> is empty or invalid.
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public long DownloadFile(string remotePath, Stream outputStream)
		{
			return DownloadFileInternal(null, remotePath, -1, null, null, outputStream, 0, -1, true, false);
		}
		/// <summary>
		/// Downloads a file from the remote SFTP server.
		/// </summary>
		/// <param name="remotePath">Absolute or relative path of the remote file.</param>
		/// <param name="localPath">Absolute or relative path of the downloaded file on local computer.</param>
		/// <returns>The number of transferred bytes</returns>
		/// <exception cref="SftpException">
		/// <list>
		/// <item>Unable to open the specified file for reading.</item>
		/// </list>
		/// </exception>
		/// <exception cref="ArgumentNullException">
		/// <list>
		/// <item><paramref name="remotePath"/> is null.</item>
		/// <item><paramref name="localPath"/> is null.</item>
		/// </list>
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is not connected to the SFTP server.
		/// </exception>
		/// <exception cref="FileOperationException">
		/// <list>
		/// <item>No connection to the remote server.</item>
		/// <item>Reply to the request was not present in time.</item>
		/// <item>Serious protocol failure.</item>
		/// <item>Operation canceled by user.</item>
		/// <item>User has no rights to access existing file on local computer.</item>
		/// <item>User has no rights to create a new file on local computer.</item>
		/// </list>
		/// </exception>
		/// <exception cref="FileNotFoundException">
		/// <paramref name="remotePath"/> points to inexisting file.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <list>
		/// <item><paramref name="remotePath"/> is empty or invalid.</item>
		/// <item><paramref name="localPath"/> is empty or invalid.</item>
		/// </list>
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public long DownloadFile(string remotePath, string localPath)
		{
			return DownloadFileInternal(FileMode.Create, null, remotePath, -1, localPath, 0, 0, -1);
		}
		/// <summary>
		/// Downloads a file from the remote SFTP server and writes a part of it to the specified stream.
		/// </summary>
		/// <param name="remotePath">Absolute or relative path of the remote file.</param>
		/// <param name="outputStream">A destination stream to write the file data.</param>
		/// <param name="remoteOffset">Remote file data will be read from this offset.</param>
		/// <param name="length">Number of bytes to transfer, or -1 to transfer all bytes.</param>
		/// <returns>The number of transferred bytes.</returns>
		/// <exception cref="SftpException">
		/// <list>
		/// <item>Unable to open the specified file for reading.</item>
		/// <item>Cannot set position of the <paramref name="outputStream"/>.</item>
		/// </list>
		/// </exception>
		/// <exception cref="ArgumentNullException">
		/// <list>
		/// <item><paramref name="remotePath"/> is null.</item>
		/// <item><paramref name="outputStream"/> is null.</item>
		/// </list>
		/// </exception>
		/// <exception cref="ArgumentOutOfRangeException">
		/// <paramref name="remoteOffset"/> is out of valid range of values.
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is not connected to the SFTP server.
		/// </exception>
		/// <exception cref="FileOperationException">
		/// <list>
		/// <item>No connection to the remote server.</item>
		/// <item>Reply to the request was not present in time.</item>
		/// <item>Serious protocol failure.</item>
		/// <item>Operation canceled by user.</item>
		/// <item>An error occurs while seeking the <paramref name="outputStream"/>.</item>
		/// </list>
		/// </exception>
		/// <exception cref="FileNotFoundException">
		/// <paramref name="remotePath"/> points to inexisting file.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <paramref name="remotePath"/> is empty or invalid.
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public long DownloadFile(string remotePath, Stream outputStream, long remoteOffset, long length)
		{
			return DownloadFileInternal(null, remotePath, -1, null, null, outputStream, remoteOffset, length, true, false);
		}
		/// <summary>
		/// Downloads a file from the remote SFTP server and writes a part of it to a local file.
		/// </summary>
		/// <param name="remotePath">Absolute or relative path of the remote file.</param>
		/// <param name="localPath">Absolute or relative path of the downloaded file on local computer.</param>
		/// <param name="remoteOffset">Remote file data will be read from this offset.</param>
		/// <param name="localOffset">Local file data will be written to this offset.</param>
		/// <param name="length">Number of bytes to transfer, or -1 to transfer all bytes.</param>
		/// <returns>The number of transferred bytes.</returns>
		/// <exception cref="SftpException">
		/// <list>
		/// <item>Unable to open the specified file for reading.</item>
		/// </list>
		/// </exception>
		/// <exception cref="ArgumentNullException">
		/// <list>
		/// <item><paramref name="remotePath"/> is null.</item>
		/// <item><paramref name="localPath"/> is null.</item>
		/// </list>
		/// </exception>
		/// <exception cref="ArgumentOutOfRangeException">
		/// <list>
		/// <item><paramref name="remoteOffset"/> is out of valid range of values.</item>
		/// <item><paramref name="localOffset"/> is out of valid range of values.</item>
		/// </list>
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is not connected to the SFTP server.
		/// </exception>
		/// <exception cref="FileOperationException">
		/// <list>
		/// <item>No connection to the remote server.</item>
		/// <item>Reply to the request was not present in time.</item>
		/// <item>Serious protocol failure.</item>
		/// <item>Operation canceled by user.</item>
		/// <item>User has no rights to access existing file on local computer.</item>
		/// <item>User has no rights to create a new file on local computer.</item>
		/// </list>
		/// </exception>
		/// <exception cref="FileNotFoundException">
		/// <paramref name="remotePath"/> points to inexisting file.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <list>
		/// <item><paramref name="remotePath"/> is empty or invalid.</item>
		/// <item><paramref name="localPath"/> is empty or invalid.</item>
		/// </list>
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public long DownloadFile(string remotePath, string localPath, long remoteOffset, long localOffset, long length)
		{
			return DownloadFileInternal(FileMode.OpenOrCreate, null, remotePath, -1, localPath, remoteOffset, localOffset, length);
		}
		/// <summary>
		/// Retrieves the date and time, in coordinated universal time (UTC), that a file located on the remote SFTP server was last written to. 
		/// </summary>
		/// <param name="remotePath">The file for which to obtain write date and time information.</param>
		/// <returns>A structure set to the date and time that the specified file was last written to. This value is expressed in UTC time.</returns>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="remotePath"/>is null.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <paramref name="remotePath"/> is empty or invalid.
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is not connected to the SFTP server.
		/// </exception>
		/// <exception cref="SftpException">
		/// <list>
		/// <item>The file does not exists.</item>
		/// <item>The specified path references a directory.</item>
		/// <item>Unable to get information about the specified file or directory.</item>
		/// </list>
		/// </exception>
		/// <exception cref="FileOperationException">
		/// <list>
		/// <item>No connection to the remote server.</item>
		/// <item>Reply to the request was not present in time.</item>
		/// <item>Serious protocol failure.</item>
		/// <item>Operation canceled by user.</item>
		/// </list>
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public override System.DateTime GetLastWriteTime(string remotePath)
		{
			return GetFileInfo(remotePath, true, true).LastWriteTime;
		}
		[UltimateEntity]
		internal long DownloadFileInternal(object state, string remotePath, long fileSize, FileSystem dest, string destFilePath, Stream destStream, long remoteOffset, long length, bool fireEvent, bool forComparison)
		{
			// An explicit length overrides the file size used for progress. Otherwise the size is
			// fetched only when progress is needed and was not given, and reduced by the start
			// offset only if the offset lies inside the file.
			if(length != -1)
			{
				fileSize			= length;
			}
			else
			{
				if(NeedProgression && fileSize == -1)
				{
					fileSize			= GetFileLength(remotePath);
				}
				if(fileSize > remoteOffset)
				{
					fileSize			-= remoteOffset;
				}
			}
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			if(destStream == null)
			{
				throw new ArgumentNullException("destStream", "Stream cannot be null.");
			}
			if(remoteOffset < 0)
			{
				throw new ArgumentOutOfRangeException("remoteOffset", remoteOffset, "Argument is out of range of valid values.");
			}
			// Progress reports the stream offset as equal to the remote offset.
			long localOffset	= remoteOffset;
			if(fireEvent)
			{
				FileSystemProgressEventArgs e	= new FileSystemProgressEventArgs(state, TransferState.Prepare, 0, 0, this, remotePath, null, dest, destFilePath, null, null, localOffset, 0, fileSize, destStream);
				OnProgress(e);
				// A handler may skip the transfer, which yields -1 rather than a byte count; it
				// may also redirect the source path.
				if(e.Skip)
				{
					return -1;
				}
				remotePath			= e.SourcePath;
			}
			AbortSignal signal		= new AbortSignal(state);
			int transferred			= 0;
			try
			{
				MainCommunicator ftp;
				lock(_sync)
				{
					CheckAuthenticated();
					ftp				= _ftp;
					// The signal is registered under the lock so Cancel and CancelTransfer can see
					// it and set Aborting while this loop runs.
					_transfers.Add(signal);
					remotePath		= GetAbsolutePath(remotePath);
				}
				int blocks			= _downloadBlocks;
				Queue que				= new Queue();
				SftpHandle handle			= ftp.Open(remotePath, RemoteFileOpenMode.Read, true);
				bool succ				= false;
				long totalRead			= 0;
				OnProgress(new FileSystemProgressEventArgs(state, forComparison ? TransferState.Comparing : TransferState.Download, 0, 0, this, remotePath, null, dest, destFilePath, null, null, localOffset, 0, fileSize, destStream));
				try
				{
					int prev			= -1;
					for(;;)
					{
						// Check whether user wants to cancel the operation
						lock(_sync)
						{
							// Cancellation is polled once per block, so an abort takes effect at
							// the next block boundary and then goes through the drain in the
							// finally.
							if(signal.Aborting)
							{
								throw new FileOperationException("The operation was cancelled.", FileOperationExceptionStatus.Cancelled);
							}
						}
						// Determine the size of the block
						int size;
						// With a fixed length the last request is trimmed to the remaining bytes;
						// with length -1 full blocks are requested until a zero-size or short
						// reply.
						if(length >= 0)
						{
							long rest	= length -totalRead;
							size		= (int)Math.Min(rest, _downloadBlockSize);
							if(size == 0)
							{
								break;
							}
						}
						else
						{
							size		= _downloadBlockSize;
						}
						// Start reading the block
						if(size > 0)
						{
							uint req	= ftp.StartRead(handle, remoteOffset, size);
							que.Enqueue(new ReadInfo(req, remoteOffset, size));
							// When one block covers the whole requested length, the read is
							// awaited at once instead of sending more requests. The offset is not
							// advanced, because the loop ends on the next pass when the remainder
							// is zero or on a zero-size reply.
							if(size == length)
							{
								blocks	= que.Count;		// With small files always wait for everything
							}
							else
							{
								remoteOffset	+= size;
							}
						}
						// Read rest of the transfered data
						if(que.Count >= blocks)
						{
							ReadInfo read		= (ReadInfo)que.Dequeue();
							byte[] data;
							int indx;
							// Replies are consumed in request order; a reply is awaited only once
							// the queue holds 'blocks' outstanding reads, so up to that many
							// requests stay in flight ahead of the data being written.
							ftp.EndRead(read.RequestId, out data, out indx, out size);
							transferred++;
							// Every 'blocks' completed reads the communicator is re-primed; the
							// counter runs across the main loop and both drain loops, so all of
							// them must increment it.
							if(transferred %blocks == 0)
							{
								ftp.DownloadInitialize();
							}
							if(size == 0)
							{
								break;
							}
							totalRead		+= size;
							// Process ASCII mode
							if(_transferMode == SftpTransferMode.Ascii && _serverType == RemoteServerOs.Windows)
							{
								int start		= 0;
								for(int i = 0; i < size; i++)
								{
									// Text mode toward a Windows server type turns a lone LF into
									// CRLF. 'prev' lives outside the block loop so a CR ending one
									// block still counts for an LF at the start of the next, and
									// an existing CRLF is never doubled.
									if(data[i +indx] == '\n' && prev != '\r')
									{
										// Bytes before the LF are flushed first, then CRLF
										// replaces the LF, e.g. "a\nb" is written as "a", "\r\n",
										// and finally "b" after the loop.
										destStream.Write(data, start +indx, i -start);
										destStream.WriteByte((byte)'\r');
										destStream.WriteByte((byte)'\n');
										start	= i +1;
									}
									prev	= data[i +indx];
								}
								// Writes the tail after the last converted LF, or the whole block
								// when it held none.
								destStream.Write(data, start +indx, size -start);
							}
							// In binary mode just write the data as-is
							else
							{
								destStream.Write(data, indx, size);
							}
							OnProgress(new FileSystemProgressEventArgs(state, forComparison ? TransferState.Comparing : TransferState.Download, totalRead, size, this, remotePath, null, dest, destFilePath, null, null, localOffset, 0, fileSize, destStream));
							if(read.Count != size)
							{
								// Disable further sending of read blocks because EOF has been reached
								blocks			= 1;
								// Next request resumes right after the bytes actually received,
								// e.g. a 28672-byte request at offset 57344 that returns 1000
								// bytes makes the next offset 58344.
								remoteOffset	= read.RemoteOffset +size;
								// Sync queue
								while(que.Count > 0)
								{
									read		= (ReadInfo)que.Dequeue();
									byte[] tmp;
									int off;
									ftp.EndRead(read.RequestId, out tmp, out off, out size);
									transferred++;
									if(transferred %blocks == 0)
									{
										ftp.DownloadInitialize();
									}
								}
							}
						}
					}
					OnProgress(new FileSystemProgressEventArgs(state, forComparison ? TransferState.Comparing : TransferState.Download, totalRead, 0, this, remotePath, null, dest, destFilePath, null, null, localOffset, 0, fileSize, destStream));
					succ			= true;
				}
				finally
				{
					lock(_sync)
					{
						// The signal is removed here and again in the outer finally; the outer
						// removal covers failures from Open before this try is entered.
						_transfers.Remove(signal);
					}
					// On EOF sync queue
					while(que.Count > 0)
					{
						ReadInfo read		= (ReadInfo)que.Dequeue();
						byte[] data;
						int indx;
						int count;
						ftp.EndRead(read.RequestId, out data, out indx, out count);
						transferred++;
						if(transferred %blocks == 0)
						{
							ftp.DownloadInitialize();
						}
					}
					ftp.Close(handle, true);
					if(succ)
					{
						if(fireEvent)
						{
							OnProgress(new FileSystemProgressEventArgs(state, TransferState.Finish, totalRead, 0, this, remotePath, null, dest, destFilePath, null, null, localOffset, 0, fileSize, destStream));
						}
					}
				}
				return totalRead;
			}
			catch(SocketException exc)
			{
				throw ProcessExceptionInt(exc);
			}
			catch(SshException exc)
			{
				throw ProcessExceptionInt(exc);
			}
			catch(Exception exc)
			{
				ProcessException(exc);
				throw;
			}
			finally
			{
				lock(_sync)
				{
					_transfers.Remove(signal);
				}
			}
		}
		[UltimateEntity]
		internal long DownloadFileInternal(FileMode mode, object state, string remotePath, long fileSize, string localPath, long remoteOffset, long localOffset, long length)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
			FileSystemPath.ValidateLocalPath(localPath, "localPath");
			if(remoteOffset < 0)
			{
				throw new System.ArgumentOutOfRangeException("remoteOffset", remoteOffset, "Argument is out of range of valid values.");
			}
			if(localOffset < 0)
			{
				throw new System.ArgumentOutOfRangeException("localOffset", localOffset, "Argument is out of range of valid values.");
			}
			lock(_sync)
			{
				CheckAuthenticated();
			}
			FileStream local		= null;
			FileSystemProgressEventArgs progress	= new FileSystemProgressEventArgs(state, TransferState.Prepare, 0, 0, this, remotePath, null, DiskFileSystem.Default, localPath, null, null, remoteOffset, localOffset, length, null);
			OnProgress(progress);
			if(progress.Skip)
			{
				return -1;
			}
			remotePath			= progress.SourcePath;
			localPath			= progress.DestinationPath;
			// The size is looked up after the Prepare handler runs so it reflects any redirected
			// remote path.
			if(NeedProgression && fileSize == -1)
			{
				fileSize			= GetFileLength(remotePath);
			}
			long count;
			try
			{
				// Only a positive local offset opens with the caller's mode and seeks; offset zero
				// always truncates through File.Create, whatever mode was passed.
				if(localOffset > 0)
				{
					local			= File.Open(localPath, mode, FileAccess.Write, FileShare.Read);
					local.Seek(localOffset, SeekOrigin.Current);
				}
				else
				{
					local			= File.Create(localPath);
				}
				// Progress events are not fired in the inner call because this method reports
				// Prepare and Finish itself with the local path.
				count				= DownloadFileInternal(state, remotePath, fileSize, DiskFileSystem.Default, localPath, local, remoteOffset, length, false, false);
			}
			finally
			{
				if(local != null)
				{
					local.Close();
				}
			}
			progress			= new FileSystemProgressEventArgs(state, TransferState.Finish, 0, 0, this, remotePath, null, DiskFileSystem.Default, localPath, null, null, remoteOffset, localOffset, length, null);
			OnProgress(progress);
			return count;
		}
		/// <summary>
		/// Gets the length, in bytes, of a specified file located on the remote SFTP server. 
		/// </summary>
		/// <param name="remotePath">The file for which to retrieve length information.</param>
		/// <returns>Length of the <paramref name="remotePath"/> file.</returns>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="remotePath"/>is null.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <paramref name="remotePath"/> is empty or invalid.
		/// </exception>
		/// <exception cref="SftpException">
		/// <list>
		/// <item>The file does not exists.</item>
		/// <item>The specified path references a directory.</item>
		/// <item>Unable to open the specified file for reading.</item>
		/// </list>
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is not connected to the SFTP server.
		/// </exception>
		/// <exception cref="FileOperationException">
		/// <list>
		/// <item>No connection to the remote server.</item>
		/// <item>Reply to the request was not present in time.</item>
		/// <item>Serious protocol failure.</item>
		/// <item>Operation canceled by user.</item>
		/// </list>
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public override long GetFileLength(string remotePath)
		{
			return GetFileInfo(remotePath, true, true).Length;
		}
		/// <summary>
		/// Returns information about specified file located on the remote SFTP server as the <see cref="IFileInfo"/> interface.
		/// </summary>
		/// <param name="remotePath">The absolute or relative path to the file.</param>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="remotePath"/>is null.
		/// </exception>
		/// <exception cref="ArgumentException">
		/// <paramref name="remotePath"/> is empty or invalid.
		/// </exception>
		/// <exception cref="SftpException">
		/// <list>
		/// <item>The file does not exists.</item>
		/// <item>The specified path references a directory.</item>
		/// <item>Unable to open the specified file for reading.</item>
		/// </list>
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The component is not connected to the SFTP server.
		/// </exception>
		/// <exception cref="FileOperationException">
		/// <list>
		/// <item>No connection to the remote server.</item>
		/// <item>Reply to the request was not present in time.</item>
		/// <item>Serious protocol failure.</item>
		/// <item>Operation canceled by user.</item>
		/// </list>
		/// </exception>
		/// <exception cref="ObjectDisposedException">
		/// The component has been disconnected and eventually disposed of.
		/// </exception>
		public override IFileInfo GetFileInfo(string remotePath)
		{
			return GetFileInfo(remotePath, false, true);
		}
	}
}
