/*
 * Wraps an SFTP session as a remote file system: it looks up file details, lists directories in
 * three forms (file info, bare names, long-format lines), opens remote streams, authenticates by
 * password, private key or GSSAPI, and sends raw commands. Most public calls take _sync only
 * briefly, to check the session state and copy _ftp and the resolved path, then release it before
 * talking to the server. Listings register an AbortSignal in _transfers for their whole run so
 * another thread can cancel them. SocketException and SshException go through ProcessExceptionInt,
 * which shuts the session down and wraps the error as SftpException; other exceptions are traced
 * and rethrown unchanged.
 */
using System;
using System.Diagnostics;
using System.Collections;
using System.IO;
using System.Net.Sockets;
using Quatezo.Diagnostics;
using Quatezo.IO;

namespace Quatezo.Net
{
	partial class Sftp: FileSystem, IRemoteFileSystem
	{
		/// <summary>
		/// Returns the Stat result for one remote path, or null when the server reports it missing
		/// and failIfNotFound is false. For the WeOnlyDo and CoreFtp brands the result is passed
		/// through FixWeOnlyDo before it is returned.
		/// </summary>
		internal SftpFileInfo GetFileInfo(string remotePath, bool failIfNotFound, bool followSymlinks)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

			try
			{
				MainCommunicator ftp;
				SftpFileInfo fi;

				// Takes a snapshot of _ftp and the absolute path under the lock, so the network
				// call below runs without holding _sync.
				lock(_sync)
				{
					CheckAuthenticated();
					ftp=_ftp;
					remotePath=GetAbsolutePath(remotePath);
				}
				// The fourth argument is false only when failIfNotFound is false and the server
				// brand is WeOnlyDo1.
				fi=ftp.Stat(remotePath, followSymlinks, failIfNotFound, (failIfNotFound || _serverBrand!=SftpServers.WeOnlyDo1), _serverType);
				if(fi!=null)
					if(_serverBrand==SftpServers.WeOnlyDo1 || _serverBrand==SftpServers.WeOnlyDo2 || _serverBrand==SftpServers.CoreFtp)
						fi.FixWeOnlyDo(_serverBrand);
				return fi;
			}
			catch(SocketException x)
			{
				throw ProcessExceptionInt(x);
			}
			catch(SshException x)
			{
				throw ProcessExceptionInt(x);
			}
			catch(Exception x)
			{
				ProcessException(x);
				// Reached only if ProcessException returns; on a disposed object it throws its own
				// SftpException instead.
				throw;
			}
		}

		/// <summary>
		/// Every public overload passes null for state, so the AbortSignal built in the core
		/// overload gets a null state.
		/// </summary>
		public override IFileInfoCollection ListDirectory()
		{
			return ListDirectory((string)null, null, null, false);
		}

		public override IFileInfoCollection ListDirectory(SearchCondition searchCondition)
		{
			return ListDirectory((string)null, null, searchCondition, false);
		}

		public override IFileInfoCollection ListDirectory(string path)
		{
			return ListDirectory(path, null, null, false);
		}

		public override IFileInfoCollection ListDirectory(string path, SearchCondition searchCondition)
		{
			return ListDirectory(path, null, searchCondition, false);
		}

		public override IFileInfoCollection ListDirectory(SearchCondition searchCondition, bool alwaysIncludeDirectories)
		{
			return ListDirectory((string)null, null, searchCondition, alwaysIncludeDirectories);
		}

		public override IFileInfoCollection ListDirectory(string path, SearchCondition searchCondition, bool alwaysIncludeDirectories)
		{
			return ListDirectory(path, null, searchCondition, alwaysIncludeDirectories);
		}

		/// <summary>
		/// Core listing routine that the public ListDirectory overloads call. It opens the
		/// directory, reads it in batches until ReadDir returns null or the Listing handler
		/// cancels, and collects entries that pass searchCondition and are not skipped by the
		/// handler.
		/// </summary>
		[UltimateEntity]
		internal SftpFileInfoCollection ListDirectory(string path, object state, SearchCondition searchCondition, bool alwaysIncludeDirectories)
		{
			AbortSignal aborting=new AbortSignal(state);

			try
			{
				MainCommunicator ftp;
				SftpHandle handle;
				var items=new SftpFileInfoCollection();

				lock(_sync)
				{
					CheckAuthenticated();
					ftp=_ftp;
					// Registering the signal lets another thread mark it as aborting;
					// ProcessGetListItem checks that flag before each entry.
					_transfers.Add(aborting);

					// A null path means the current directory, which is used as stored and not
					// passed through GetAbsolutePath.
					if(path==null)
						path=_currentPath;
					else
						path=GetAbsolutePath(path);
				}

				SftpFileInfo fi=OpenDir(ftp, path, searchCondition, out handle);
				// OpenDir returns a null handle only when the path is a regular file and a search
				// condition was given, so the result then holds at most that one file.
				if(handle==null)
				{
					if(fi!=null)
					{
						bool ignore;
						// A null signal skips the abort check, and a null condition means the file
						// is not filtered here, though the Listing handler can still mark it to
						// skip.
						ProcessGetListItem(out ignore, fi, fi.LongName, null, null, alwaysIncludeDirectories);
						if(!ignore)
							items.Add(fi);
					}
					return items;
				}

				try
				{
					bool more=true;
					int unfilteredCount=0;

					while(more)
					{
						SftpFileInfo[] list=ftp.ReadDir(handle, path);
						if(list==null)
							break;

						for(int i=0; i<list.Length; i++)
						{
							fi=list[i];
							// The "." and ".." entries are dropped before any filtering and are
							// not counted in unfilteredCount.
							if(fi.Name!="." && fi.Name!="..")
							{
								if(_serverBrand==SftpServers.WeOnlyDo1 || _serverBrand==SftpServers.WeOnlyDo2 || _serverBrand==SftpServers.CoreFtp)
									fi.FixWeOnlyDo(_serverBrand);
								bool ignore;
								more=ProcessGetListItem(out ignore, fi, fi.LongName, aborting, searchCondition, alwaysIncludeDirectories);
								if(!ignore)
									items.Add(fi);
								// Counts every real entry, matched or not. For example, 10 entries
								// of which 3 match give 3 items and an _unfilteredCount of 10.
								unfilteredCount++;
								// A cancel from the Listing handler ends only this batch; the
								// outer loop then stops because more is false.
								if(!more)
									break;
							}
						}
						items._unfilteredCount=unfilteredCount;
					}
					return items;
				}
				finally
				{
					lock(_sync)
					{
						_transfers.Remove(aborting);
					}
					// The directory handle is closed even when the listing throws or is cancelled.
					ftp.Close(handle, true);
				}
			}
			catch(SocketException x)
			{
				throw ProcessExceptionInt(x);
			}
			catch(SshException x)
			{
				throw ProcessExceptionInt(x);
			}
			catch(Exception x)
			{
				ProcessException(x);
				throw;
			}
			finally
			{
				// The signal is removed again here so that it is also unregistered when OpenDir
				// throws or the single-file branch returns early.
				lock(_sync)
				{
					_transfers.Remove(aborting);
				}
			}
		}

		public override string[] ListName()
		{
			return ListName(null, null, null);
		}

		public override string[] ListName(string path)
		{
			return ListName(path, null, null);
		}

		/// <summary>
		/// Same flow as ListDirectory, but it collects only entry names and passes no SftpFileInfo
		/// to ProcessGetListItem. That works because, with alwaysIncludeDirectories false,
		/// ProcessGetListItem never reads item.IsDirectory.
		/// </summary>
		[UltimateEntity]
		internal string[] ListName(string path, SearchCondition searchCondition, object state)
		{
			AbortSignal aborting=new AbortSignal(state);

			try
			{
				MainCommunicator ftp;
				SftpHandle handle;
				lock(_sync)
				{
					CheckAuthenticated();
					ftp=_ftp;
					_transfers.Add(aborting);
					if(path==null)
						path=_currentPath;
					else
						path=GetAbsolutePath(path);
				}

				SftpFileInfo fi=OpenDir(ftp, path, searchCondition, out handle);
				if(handle==null)
				{
					if(fi!=null)
					{
						bool ignore;
						ProcessGetListItem(out ignore, null, fi.Name, null, null, false);
						if(!ignore)
							return new string[]{fi.Name};
					}
					// Returns an empty array, not null, when the single file is skipped.
					return new string[]{};
				}

				try
				{
					var names=new ArrayList();
					bool more=true;

					while(more)
					{
						SftpFileInfo[] list=ftp.ReadDir(handle, path);
						if(list==null)
							break;

						for(int i=0; i<list.Length; i++)
						{
							fi=list[i];
							if(fi.Name!="." && fi.Name!="..")
							{
								bool ignore;
								more=ProcessGetListItem(out ignore, null, fi.Name, aborting, searchCondition, false);
								if(!ignore)
									names.Add(fi.Name);
								if(!more)
									break;
							}
						}
					}
					return (string[])names.ToArray(typeof(string));
				}
				finally
				{
					lock(_sync)
					{
						_transfers.Remove(aborting);
					}
					ftp.Close(handle, true);
				}
			}
			catch(SocketException x)
			{
				throw ProcessExceptionInt(x);
			}
			catch(SshException x)
			{
				throw ProcessExceptionInt(x);
			}
			catch(Exception x)
			{
				ProcessException(x);
				throw;
			}
			finally
			{
				lock(_sync)
				{
					_transfers.Remove(aborting);
				}
			}
		}

		public override string[] ListRawName()
		{
			return ListRawName(null, null, null);
		}

		public override string[] ListRawName(string path)
		{
			return ListRawName(path, null, null);
		}

		/// <summary>
		/// Returns each entry as a long-format line built by GetLongName. Unlike the other
		/// listings, it has no single-file case.
		/// </summary>
		[UltimateEntity]
		internal string[] ListRawName(string path, SearchCondition condition, object state)
		{
			AbortSignal aborting=new AbortSignal(state);

			try
			{
				MainCommunicator ftp;
				SftpHandle handle;
				lock(_sync)
				{
					CheckAuthenticated();
					ftp=_ftp;
					_transfers.Add(aborting);
					if(path==null)
						path=_currentPath;
					else
						path=GetAbsolutePath(path);
				}

				OpenDir(ftp, path, condition, out handle);
				// When OpenDir reports a plain file, this method throws Unsupported rather than
				// building a one-line result.
				if(handle==null)
					throw new SftpException("Server doesn't support retrieving ListRawName for single file, use GetFileInfo method instead.", SftpExceptionStatus.Unsupported);

				try
				{
					var names=new ArrayList();
					bool more=true;
					// One timestamp is taken for the whole listing, so every line is formatted
					// against the same current time.
					DateTime now=DateTime.Now;

					while(more)
					{
						SftpFileInfo[] items=ftp.ReadDir(handle, path);
						if(items==null)
							break;

						for(int i=0; i<items.Length; i++)
						{
							SftpFileInfo fi=items[i];
							if(fi.Name!="." && fi.Name!="..")
							{
								string fullname=fi.GetLongName(now);
								bool ignore;
								more=ProcessGetListItem(out ignore, null, fullname, aborting, condition, false);
								if(!ignore)
									names.Add(fullname);
								if(!more)
									break;
							}
						}
					}
					return (string[])names.ToArray(typeof(string));
				}
				finally
				{
					lock(_sync)
					{
						_transfers.Remove(aborting);
					}
					ftp.Close(handle, true);
				}
			}
			catch(SocketException x)
			{
				throw ProcessExceptionInt(x);
			}
			catch(SshException x)
			{
				throw ProcessExceptionInt(x);
			}
			catch(Exception x)
			{
				ProcessException(x);
				throw;
			}
			finally
			{
				lock(_sync)
				{
					_transfers.Remove(aborting);
				}
			}
		}

		public Stream GetUploadStream(string remotePath)
		{
			// Opens the remote file to write, creating it if needed and truncating any existing
			// content.
			return OpenStream(remotePath, RemoteFileOpenMode.Create|RemoteFileOpenMode.Truncate|RemoteFileOpenMode.Write);
		}

		/// <summary>
		/// Turns a local path into a slash-separated path that starts at the root. For example,
		/// C:\temp\a.txt gives volSep 1, then 2 after the increment, then \temp\a.txt, which
		/// becomes /temp/a.txt.
		/// </summary>
		private static string GuessRealPath(string path)
		{
			string fullName=System.IO.Path.GetFullPath(path);

			int volSep=fullName.IndexOf(System.IO.Path.VolumeSeparatorChar);
			// With no volume separator the original argument is returned, not the GetFullPath
			// result.
			if(volSep<0)
				return path;

			volSep++;
			fullName=fullName.Substring(volSep, fullName.Length-volSep).Replace(@"\", "/");
			if(!fullName.StartsWith("/"))
				fullName="/"+fullName;

			return fullName;
		}

		/// <summary>
		/// Puts every connection field back to the state of a fresh object that is not connected,
		/// holding _sync so no other call sees a half-cleared state.
		/// </summary>
		private void Initialize()
		{
			lock(_sync)
			{
				_session=null;
				_socket=null;
				_connected=false;
				_channel=null;
				_ftp=null;
				_connecting=false;
				_currentPath=null;
				_serverBrand=SftpServers.Unknown;
				_serverName=null;
				_serverType=RemoteServerOs.Unknown;
			}
		}

		/// <summary>
		/// This overload passes UniqueId before the format, while the params overload passes the
		/// category first; each order is kept as written.
		/// </summary>
		internal void Trace(TraceEventType level, LogCategory category, string format)
		{
			XTrace.WriteLine(null, this, level, UniqueId, format, category.ToString());
		}

		internal void Trace(TraceEventType level, LogCategory category, string format, params object[] args)
		{
			XTrace.WriteLine(null, this, level, category.ToString(), UniqueId, format, args);
		}

		internal void Trace(TraceEventType level, LogCategory category, string message, byte[] buffer, int offset, int count)
		{
			XTrace.WriteLine(null, this, level, UniqueId, message, category.ToString(), buffer, offset, count);
		}

		/// <summary>
		/// Runs GSSAPI authentication on a connected session that is not yet authenticated, then
		/// starts the SFTP session. The state becomes Authenticated only if all of this succeeds.
		/// </summary>
		public void AuthenticateGssApi(string userName, string password, string domain)
		{
			_authParams=new object[]{userName, password, domain};
			GssApiCredentials credentials=new GssApiCredentials(userName, password, domain);

			lock(_sync)
			{
				try
				{
					if(_connecting)
						throw new InvalidOperationException("Not connected to the server.");
					if(_channel!=null || _socket!=null)
						throw new InvalidOperationException("Already authenticated to the server.");

					credentials=credentials.Clone();
					// When no target name was given, the host name stored in _serverName is used.
					// If that is also null, authentication cannot go ahead.
					if(credentials.TargetName==null)
					{
						if(_serverName==null)
							throw new InvalidOperationException("GSSAPI authentication requires target host name.");
						else
							credentials.TargetName=_serverName;
					}

					_session.Authenticate(credentials);
					StartSession();
				}
				catch(SocketException x)
				{
					throw ProcessExceptionInt(x);
				}
				catch(SshException x)
				{
					throw ProcessExceptionInt(x);
				}
				catch(Exception x)
				{
					// Any other failure tears down the connection before it is rethrown. Socket
					// and SSH errors are torn down inside ProcessExceptionInt.
					Shutdown();
					ProcessException(x);
					throw;
				}
			}
			// Set outside the lock and only after success, because every failure path above
			// throws.
			SetState(RemoteFileSystemState.Authenticated);
		}

		public void Authenticate(string userName, string password)
		{
			if(password==null)
				throw new ArgumentNullException("password");
			Authenticate(userName, password, null, null, null);
		}

		public void Authenticate(string userName, Stream privateKeyStream, string privateKeyPasspharse)
		{
			Authenticate(userName, null, null, privateKeyStream, privateKeyPasspharse);
		}

		public void Authenticate(string userName, string password, Stream privateKeyStream, string privateKeyPasspharse)
		{
			Authenticate(userName, password, null, privateKeyStream, privateKeyPasspharse);
		}

		public void Authenticate(string userName, string privateKey, string privateKeyPasspharse)
		{
			Authenticate(userName, null, privateKey, null, privateKeyPasspharse);
		}

		public void Authenticate(string userName, string password, string privateKey, string privateKeyPasspharse)
		{
			Authenticate(userName, password, privateKey, null, privateKeyPasspharse);
		}

		/// <summary>
		/// Shared worker for password and key logins. It checks the user name, requires at least
		/// one credential, records the arguments in _authParams, and builds a client key from a key
		/// string, or else from a stream.
		/// </summary>
		private void Authenticate(string userName, string password, string privateKey, Stream pkeyStream, string privateKeyPasspharse)
		{
			if(userName==null)
				throw new ArgumentNullException("userName");
			else if(userName.Length==0)
				throw new ArgumentException("String cannot have zero length.", "userName");

			if(password==null && privateKey==null && pkeyStream==null)
				throw new ArgumentException("Either private key or password must be specified.");

			_authParams=new object[]{userName, password, privateKey, pkeyStream, privateKeyPasspharse};

			lock(_sync)
			{
				_userName=userName;

				try
				{
					// The key is built inside the try, so an error while reading the key also
					// calls Shutdown.
					SshClientPrivateKey pkey= privateKey!=null? new SshClientPrivateKey(privateKey, privateKeyPasspharse): (pkeyStream!=null? new SshClientPrivateKey(pkeyStream, privateKeyPasspharse): null);
					if(_connecting)
						throw new InvalidOperationException("Not connected to the server.");
					if(_channel!=null || _socket!=null)
						throw new InvalidOperationException("Already authenticated to the server.");

					_session.Authenticate(userName, password, pkey);
					StartSession();
				}
				catch(SocketException x)
				{
					Shutdown();
					throw ProcessExceptionInt(x);
				}
				catch(SshException x)
				{
					Shutdown();
					throw ProcessExceptionInt(x);
				}
				catch(Exception x)
				{
					Shutdown();
					ProcessException(x);
					throw;
				}
			}
			SetState(RemoteFileSystemState.Authenticated);
		}

		/// <summary>
		/// Chooses the login by the number of items: 2 is user and password, 3 adds a GSSAPI
		/// domain, 4 adds a key string and passphrase, and 5 adds a key string, key stream and
		/// passphrase.
		/// </summary>
		public void Authenticate(object[] parameters)
		{
			if(parameters==null)
				throw new ArgumentNullException("parameters");
			if(parameters.Length<2 || parameters.Length>5)
				throw new ArgumentException("Parameter list must contain at least two parameters and not more than five parameters", "parameters");

			string userName;
			string password;

			try
			{
				userName=(string)parameters[0];
				// A cast failure, such as an int in slot 1, is rethrown as an ArgumentException; a
				// null item casts without error.
				password=(string)parameters[1];
			}
			catch
			{
				throw new ArgumentException("The first item must be user name and the second item must be password", "parameters");
			}

			if(parameters.Length==2)
			{
				Authenticate(userName, password);
				return;
			}
			else if(parameters.Length==3)
			{
				string domain;
				try
				{
					domain=(string)parameters[2];
				}
				catch
				{
					throw new ArgumentException("The third item must be domain name. If you wish to use a public key authentication, provide the passphrase as the fourth parameter.", "parameters");
				}
				AuthenticateGssApi(userName, password, domain);
				return;
			}
			else if(parameters.Length==4)
			{
				string privateKey, privateKeyPasspharse;

				try
				{
					privateKey=(string)parameters[2];
					privateKeyPasspharse=(string)parameters[3];
				}
				catch
				{
					throw new ArgumentException("The third item must be the path to the private key file and the fourth parameter must be the passphrase.", "parameters");
				}
				Authenticate(userName, password, privateKey, null, privateKeyPasspharse);
				return;
			}
			else if(parameters.Length==5)
			{
				string privateKey, privateKeyPasspharse;
				Stream privateKeyStream;

				try
				{
					privateKey=(string)parameters[2];
					// The "as" cast never throws, so a non-Stream value in slot 3 turns into a
					// null stream instead of an error.
					privateKeyStream=parameters[3] as Stream;
					privateKeyPasspharse=(string)parameters[4];
				}
				catch
				{
					throw new ArgumentException("The third item must be the path to the private key file and the fifth parameter must be the passphrase.", "parameters");
				}
				Authenticate(userName, password, privateKey, privateKeyStream, privateKeyPasspharse);
				return;
			}
		}

		/// <summary>
		/// Holds _sync for the whole call. Unlike the listing methods, it does not release the lock
		/// before it talks to _ftp.
		/// </summary>
		internal int GetNextRequestId()
		{
			lock(_sync)
			{
				try
				{
					CheckConnected();
					if(_connecting)
						throw new InvalidOperationException("Not connected to the server.");

					return (int)_ftp.GetNextRequestId();
				}
				catch(SocketException x)
				{
					throw ProcessExceptionInt(x);
				}
				catch(SshException x)
				{
					throw ProcessExceptionInt(x);
				}
				catch(Exception x)
				{
					Shutdown();
					ProcessException(x);
					throw;
				}
			}
		}

		internal Packet ExecuteCommand(Packet input, int requestId)
		{
			lock(_sync)
			{
				try
				{
					CheckConnected();
					if(_connecting)
						throw new InvalidOperationException("Not connected to the server.");

					// The signed id is cast back to uint, the type the communicator uses, and the
					// whole request and reply run while the lock is held.
					return _ftp.Execute(input, (uint)requestId, null);
				}
				catch(SocketException x)
				{
					throw ProcessExceptionInt(x);
				}
				catch(SshException x)
				{
					throw ProcessExceptionInt(x);
				}
				catch(Exception x)
				{
					Shutdown();
					ProcessException(x);
					throw;
				}
			}
		}

		/// <summary>
		/// Opens a directory handle for path. If that fails and a search condition is set, the path
		/// is checked with Stat and its info is returned with a null handle if it is a file. In
		/// every other failure the open status is thrown as SftpException.
		/// </summary>
		private SftpFileInfo OpenDir(MainCommunicator ftp, string path, SearchCondition searchCondition, out SftpHandle handle)
		{
			// For WsFtp the path is first resolved with RealPath, and a null result counts as a
			// missing directory.
			if(_serverBrand==SftpServers.WsFtp)
			{
				path=ftp.RealPath(path);
				if(path==null)
					throw new SftpException((int)SftpErrorCode.NoSuchFile, "No such directory.");
			}

			FxpStatusPacket status;
			handle=ftp.OpenDir(path, false, out status);
			if(handle!=null)
				return null;

			if(searchCondition!=null)
			{
				SftpFileInfo fi=ftp.Stat(path, true, false, false, _serverType);
				if(fi!=null && fi.IsFile)
					return fi;
			}

			throw new SftpException(status);
		}

		/// <summary>
		/// Opens a remote file with the given mode and wraps the handle in a FileTransferStream
		/// that shares this session's communicator.
		/// </summary>
		internal Stream OpenStream(string remotePath, RemoteFileOpenMode mode)
		{
			FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

			try
			{
				MainCommunicator ftp;
				SftpHandle handle;

				lock(_sync)
				{
					CheckAuthenticated();
					ftp=_ftp;
					remotePath=GetAbsolutePath(remotePath);
				}
				handle=ftp.Open(remotePath, mode, true);
				return new FileTransferStream(ftp, handle, mode);
			}
			catch(SocketException x)
			{
				throw ProcessExceptionInt(x);
			}
			catch(SshException x)
			{
				throw ProcessExceptionInt(x);
			}
			catch(Exception x)
			{
				ProcessException(x);
				throw;
			}
		}

		/// <summary>
		/// Maps the proxy socket status to an SftpExceptionStatus; for example,
		/// NameResolutionFailure becomes UnknownHost and any status not listed becomes SocketError.
		/// Unlike the other two overloads, it does not call Shutdown.
		/// </summary>
		private Exception ProcessExceptionInt(ProxySocketException x)
		{
			ProcessException(x);
			SftpExceptionStatus status;
			switch(x.Status)
			{
				case ProxySocketExceptionStatus.ConnectFailure:
					status=SftpExceptionStatus.ConnectionFailed;
					break;
				case ProxySocketExceptionStatus.ConnectionClosed:
					status=SftpExceptionStatus.ConnectionClosed;
					break;
				case ProxySocketExceptionStatus.NameResolutionFailure:
					status=SftpExceptionStatus.UnknownHost;
					break;
				default:
					status=SftpExceptionStatus.SocketError;
					break;
			}
			return new SftpException(x.Message, x, status);
		}

		private Exception ProcessExceptionInt(SshException x)
		{
			ProcessException(x);
			Shutdown();
			return new SftpException(x);
		}

		private Exception ProcessExceptionInt(SocketException x)
		{
			ProcessException(x);
			Shutdown();
			// The message comes from ProxySocketException.GetSocketExceptionMessage, and the
			// original exception is kept as the inner exception.
			return new SftpException(ProxySocketException.GetSocketExceptionMessage(x), x, SftpExceptionStatus.SocketError);
		}

		/// <summary>
		/// Traces the error. If the object has been disposed, any exception other than
		/// ObjectDisposedException is replaced by a Disposed SftpException, which is thrown from
		/// here, so the caller's rethrow is not reached.
		/// </summary>
		protected override Exception ProcessException(Exception x)
		{
			Trace(TraceEventType.Error, LogCategory.Info, x.Message);
			if(_state==RemoteFileSystemState.Disposed && !(x is ObjectDisposedException))
				throw new SftpException("Sftp object was disposed while an operation was in progress.", x, SftpExceptionStatus.Disposed);
			return x;
		}

		/// <summary>
		/// Returns false when the Listing handler sets Cancel, which stops the caller's loop. It
		/// sets ignore when the entry fails the search condition or the handler sets Skip. A
		/// filtered-out entry still returns true and raises no event.
		/// </summary>
		private bool ProcessGetListItem(out bool ignore, SftpFileInfo item, string rawLine, AbortSignal aborting, SearchCondition searchCondition, bool alwaysIncludeDirectories)
		{
			if(aborting!=null)
			{
				lock(_sync)
				{
					// The flag is read under _sync, the same lock used to add and remove signals
					// in _transfers.
					if(aborting.Aborting)
						throw new FileOperationException("The operation was cancelled.", FileOperationExceptionStatus.Aborted);
				}
			}

			// With alwaysIncludeDirectories set, directories skip the condition test and always
			// reach the Listing event.
			if(!alwaysIncludeDirectories || !item.IsDirectory)
			{
				if(searchCondition!=null && !searchCondition.Matches(item))
				{
					ignore=true;
					return true;
				}
			}
			SftpListingEventArgs e=new SftpListingEventArgs(rawLine, item);
			OnListing(e);
			ignore=e.Skip;
			return !e.Cancel;
		}

		public long UploadFile(Stream sourceStream, string remotePath)
		{
			// The whole-stream and whole-file overloads pass Truncate with length -1, while the
			// offset overloads pass None and the given offsets and length.
			return UploadFileInternal(RemoteFileOpenMode.Truncate, null, remotePath, null, null, sourceStream, 0, 0, -1, true);
		}

		public long UploadFile(string localPath, string remotePath)
		{
			return UploadFileInternal(RemoteFileOpenMode.Truncate, null, remotePath, localPath, 0, 0, -1);
		}

		public long UploadFile(Stream sourceStream, string remotePath, long remoteOffset, long length)
		{
			return UploadFileInternal(RemoteFileOpenMode.None, null, remotePath, null, null, sourceStream, remoteOffset, 0, length, true);
		}

		public long UploadFile(string localPath, string remotePath, long localOffset, long remoteOffset, long length)
		{
			return UploadFileInternal(RemoteFileOpenMode.None, null, remotePath, localPath, remoteOffset, localOffset, length);
		}
	}
}
