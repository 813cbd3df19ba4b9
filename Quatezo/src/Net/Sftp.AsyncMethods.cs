namespace Quatezo.Net
{
    #region Using Directives
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.ComponentModel;
    using System.IO;
    using System.Runtime.CompilerServices;
    using System.Net.Sockets;

    using Quatezo.IO;
    #endregion

    /// <summary>
    /// Sftp provides secure file system access over an SSH channel.
    /// </summary>
    public partial class Sftp : FileSystem, IRemoteFileSystem
    {
        #region Events

        /// <summary>
        /// Occurs after a BeginConnect call has been completed.
        /// </summary>
        [Description("Occurs after a BeginConnect call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> ConnectCompleted
        {
            // MethodImplOptions.Synchronized locks on this instance for each add or remove.
            // Concurrent subscriptions from different threads therefore cannot lose a handler in
            // the read-modify-write of the delegate combine.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _connectCompleted += value;
            }
            // Uses the same instance lock as add, so add and remove are serialized with each
            // other.
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _connectCompleted -= value;
            }
        }

        /// <summary>
        /// Raises the ConnectCompleted event.
        /// </summary>
        /// <param name="asyncResult">The result of the asynchronous operation.</param>
        protected virtual void OnConnectCompleted(IAsyncResult asyncResult)
        {
            // This event is raised only when one of the overloads without a callback argument was
            // used, because those pass OnConnectCompleted as the callback. A caller supplying its
            // own AsyncCallback gets that callback and no ConnectCompleted event. The same pattern
            // holds for every other event in this class.
            if (null != _connectCompleted)
            {
                if (null != SynchronizingObject)
                {
                    // When SynchronizingObject is set, handlers are queued with BeginInvoke onto
                    // that object's thread. Raising the event then never blocks the completing
                    // thread, and handlers may run after this method returns. Without it, handlers
                    // run synchronously on whatever thread completed the operation. An exception
                    // from a handler then surfaces in that thread.
                    SynchronizingObject.BeginInvoke(_connectCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                }
                else
                {
                    _connectCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }

        /// <summary>
        /// Occurs after a BeginDisconnect call has been completed.
        /// </summary>
        [Description("Occurs after a BeginDisconnect call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> DisconnectCompleted
        {
            // Locked on the instance like the other event accessors, so subscription changes are
            // atomic.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _disconnectCompleted += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _disconnectCompleted -= value;
            }
        }

        /// <summary>
        /// Raises the DisconnectCompleted event.
        /// </summary>
        /// <param name="asyncResult">The result of the asynchronous operation.</param>
        protected virtual void OnDisconnectCompleted(IAsyncResult asyncResult)
        {
            // Raised only through the callback-less BeginDisconnect overloads. Dispatch follows
            // SynchronizingObject in the same way as OnConnectCompleted.
            if (null != _disconnectCompleted)
            {
                if (null != SynchronizingObject)
                {
                    SynchronizingObject.BeginInvoke(_disconnectCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                }
                else
                {
                    _disconnectCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }

        /// <summary>
        /// Occurs after a BeginDownloadFile call has been completed.
        /// </summary>
        [Description("Occurs after a BeginDownloadFile call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> DownloadFileCompleted
        {
            // Locked on the instance so concurrent subscribe and unsubscribe calls do not race.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _downloadFileCompleted += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _downloadFileCompleted -= value;
            }
        }

        /// <summary>
        /// Raises the DownloadFileCompleted event.
        /// </summary>
        /// <param name="asyncResult">The result of the asynchronous operation.</param>
        protected virtual void OnDownloadFileCompleted(IAsyncResult asyncResult)
        {
            // Every download overload without a callback argument routes here, whether it targets
            // a stream or a local path. A single event therefore covers both kinds of download.
            if (null != _downloadFileCompleted)
            {
                if (null != SynchronizingObject)
                {
                    SynchronizingObject.BeginInvoke(_downloadFileCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                }
                else
                {
                    _downloadFileCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }

        /// <summary>
        /// Occurs after a BeginAuthenticate call has been completed.
        /// </summary>
        [Description("Occurs after a BeginAuthenticate call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> AuthenticateCompleted
        {
            // Locked on the instance like the other accessors.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _authenticateCompleted += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _authenticateCompleted -= value;
            }
        }

        /// <summary>
        /// Raises the AuthenticateCompleted event.
        /// </summary>
        /// <param name="asyncResult">The result of the asynchronous operation.</param>
        protected virtual void OnAuthenticateCompleted(IAsyncResult asyncResult)
        {
            // Both BeginAuthenticate and BeginAuthenticateGssApi use this as their default
            // callback. AuthenticateCompleted therefore fires for either sign-in method, and the
            // handler cannot tell them apart from the event alone.
            if (null != _authenticateCompleted)
            {
                if (null != SynchronizingObject)
                {
                    SynchronizingObject.BeginInvoke(_authenticateCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                }
                else
                {
                    _authenticateCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }

        /// <summary>
        /// Occurs after a BeginUploadFile call has been completed.
        /// </summary>
        [Description("Occurs after a BeginUploadFile call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> UploadFileCompleted
        {
            // Locked on the instance like the other accessors.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _uploadFileCompleted += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _uploadFileCompleted -= value;
            }
        }

        /// <summary>
        /// Raises the UploadFileCompleted event.
        /// </summary>
        /// <param name="asyncResult">The result of the asynchronous operation.</param>
        protected virtual void OnUploadFileCompleted(IAsyncResult asyncResult)
        {
            // Fires for both stream and local-path uploads started without an explicit callback.
            if (null != _uploadFileCompleted)
            {
                if (null != SynchronizingObject)
                {
                    SynchronizingObject.BeginInvoke(_uploadFileCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                }
                else
                {
                    _uploadFileCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }

        /// <summary>
        /// Occurs after a BeginGetSymlinkPath call has been completed.
        /// </summary>
        [Description("Occurs after a BeginGetSymlinkPath call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> GetSymlinkPathCompleted
        {
            // Locked on the instance like the other accessors.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _getSymlinkPathCompleted += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _getSymlinkPathCompleted -= value;
            }
        }

        /// <summary>
        /// Raises the GetSymlinkPathCompleted event.
        /// </summary>
        /// <param name="asyncResult">The result of the asynchronous operation.</param>
        protected virtual void OnGetSymlinkPathCompleted(IAsyncResult asyncResult)
        {
            // Fires only for the callback-less BeginGetSymlinkPath overloads. The link target is
            // obtained by passing the IAsyncResult from the event args to EndGetSymlinkPath.
            if (null != _getSymlinkPathCompleted)
            {
                if (null != SynchronizingObject)
                {
                    SynchronizingObject.BeginInvoke(_getSymlinkPathCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                }
                else
                {
                    _getSymlinkPathCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }

        /// <summary>
        /// Occurs after a BeginGetServerTimeDifference call has been completed.
        /// </summary>
        [Description("Occurs after a BeginGetServerTimeDifference call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> GetServerTimeDifferenceCompleted
        {
            // Locked on the instance like the other accessors.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _getServerTimeDifferenceCompleted += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _getServerTimeDifferenceCompleted -= value;
            }
        }

        /// <summary>
        /// Raises the GetServerTimeDifferenceCompleted event.
        /// </summary>
        /// <param name="asyncResult">The result of the asynchronous operation.</param>
        protected virtual void OnGetServerTimeDifferenceCompleted(IAsyncResult asyncResult)
        {
            // The measured TimeSpan is not in the event args. Handlers must call
            // EndGetServerTimeDifference with the carried IAsyncResult to read it.
            if (null != _getServerTimeDifferenceCompleted)
            {
                if (null != SynchronizingObject)
                {
                    SynchronizingObject.BeginInvoke(_getServerTimeDifferenceCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                }
                else
                {
                    _getServerTimeDifferenceCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }

        /// <summary>
        /// Occurs after a BeginSetFileAttributes call has been completed.
        /// </summary>
        [Description("Occurs after a BeginSetFileAttributes call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> SetFileAttributesCompleted
        {
            // Locked on the instance like the other accessors.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _setFileAttributesCompleted += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _setFileAttributesCompleted -= value;
            }
        }

        /// <summary>
        /// Raises the SetFileAttributesCompleted event.
        /// </summary>
        /// <param name="asyncResult">The result of the asynchronous operation.</param>
        protected virtual void OnSetFileAttributesCompleted(IAsyncResult asyncResult)
        {
            // Fires only when BeginSetFileAttributes was called without its own callback.
            if (null != _setFileAttributesCompleted)
            {
                if (null != SynchronizingObject)
                {
                    SynchronizingObject.BeginInvoke(_setFileAttributesCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                }
                else
                {
                    _setFileAttributesCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }
        #endregion

        #region Methods

        #region BeginConnect/EndConnect

        /// <summary>
        /// Initializes an asynchronous request to connect to designated server.
        /// </summary>
        /// <param name="serverName">The ip address of the server or hostname to connect to.</param>
        /// <param name="serverPort">Port number of the service.</param>
        /// <param name="callback">The method to invoke when the connect operation completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        ///<exception cref="System.ArgumentNullException"/>
        ///<exception cref="System.ArgumentException"/>
        ///<exception cref="System.ArgumentOutOfRangeException" />
        public IAsyncResult BeginConnect(string serverName, int serverPort, AsyncCallback callback, object state)
        {
            // Null is checked before Trim so the whitespace test below cannot throw
            // NullReferenceException. A null host surfaces as ArgumentNullException rather than
            // ArgumentException.
            if (serverName == null)
            {
                throw new ArgumentNullException("serverName", "Hostname cannot be null.");
            }
            // Trimming rejects whitespace-only names such as three spaces as well as the empty
            // string. The untrimmed name is what is passed on to BeginAsync.
            if (serverName.Trim().Length == 0)
            {
                throw new ArgumentException("Hostname cannot be empty.", "serverName");
            }
            // Valid TCP ports are 1 through 65535 inclusive. Port 0 and anything above 65535 throw
            // before any connection attempt.
            if (serverPort < 1 || serverPort > 65535)
            {
                throw new ArgumentOutOfRangeException("serverPort", serverPort, "Port is out of range of valid values.");
            }

            // All validation has finished by this point, so a bad argument throws synchronously
            // from BeginConnect instead of being reported later through EndConnect.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.ConnectServerPort,
                serverName,
                serverPort);
        }

        /// <summary>
        /// Initializes an asynchronous request to connect to designated server.
        /// </summary>
        /// <param name="serverName">The ip address of the server or hostname to connect to.</param>
        /// <param name="serverPort">Port number of the service.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        public IAsyncResult BeginConnect(string serverName, int serverPort, object state)
        {
            return this.BeginConnect(serverName, serverPort, OnConnectCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to connect to designated server.
        /// </summary>
        /// <param name="serverName">The ip address of the server or hostname to connect to.</param>
        /// <param name="serverPort">Port number of the service.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        public IAsyncResult BeginConnect(string serverName, int serverPort)
        {
            return this.BeginConnect(serverName, serverPort, OnConnectCompleted, null);
        }

        /// <summary>
        /// Initializes an asynchronous request to connect to designated server.
        /// </summary>
        /// <param name="serverName">The ip address of the server or hostname to connect to.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        ///<exception cref="System.ArgumentNullException"/>
        ///<exception cref="System.ArgumentException"/>
        public IAsyncResult BeginConnect(string serverName, object state)
        {
            // DefaultPort still goes through the range check in the full overload.
            return this.BeginConnect(serverName, DefaultPort, OnConnectCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to connect to designated server.
        /// </summary>
        /// <param name="serverName">The ip address of the server or hostname to connect to.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        ///<exception cref="System.ArgumentNullException"/>
        ///<exception cref="System.ArgumentException"/>
        public IAsyncResult BeginConnect(string serverName)
        {
            return this.BeginConnect(serverName, DefaultPort, OnConnectCompleted, null);
        }

        /// <summary>
        /// Gets the result of an asynchronous BeginConnect call.
        /// </summary>
        /// <param name="asyncResult">An IAsyncResult instance that represents the status of the asynchronous call.</param>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        /// <exception cref="SshException"/>
        public void EndConnect(IAsyncResult asyncResult)
        {
            // EndConnect must receive the IAsyncResult from a BeginConnect call. The method id is
            // passed so EndAsync can match the result to the operation that started it.
            EndAsync(asyncResult, SftpClientMethodList.ConnectServerPort);
        }

        #endregion

        #region BeginDisconnect/EndDisconnect

        /// <summary>
        /// Initializes an asynchronous request to disconnect from a connected server.
        /// </summary>
        /// <param name="callback">The method to invoke when the disconnect operation completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        public IAsyncResult BeginDisconnect(AsyncCallback callback, object state)
        {
            // There are no arguments to validate, so disconnect always reaches BeginAsync.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.Disconnect);
        }

        /// <summary>
        /// Initializes an asynchronous request to disconnect from a connected server.
        /// </summary>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        public IAsyncResult BeginDisconnect(object state)
        {
            return this.BeginDisconnect(OnDisconnectCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to disconnect from a connected server.
        /// </summary>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        public IAsyncResult BeginDisconnect()
        {
            return this.BeginDisconnect(OnDisconnectCompleted, null);
        }

        /// <summary>
        /// Gets the result of an asynchronous BeginDisconnect call.
        /// </summary>
        /// <param name="asyncResult">An IAsyncResult instance that represents the status of the asynchronous call.</param>
        public void EndDisconnect(IAsyncResult asyncResult)
        {
            // The matching method id for results produced by BeginDisconnect.
            EndAsync(asyncResult, SftpClientMethodList.Disconnect);
        }

        #endregion

        #region BeginDownloadFile/EndDownloadFile

        /// <summary>
        /// Initializes an asynchronous request to download file content.
        /// </summary>
        /// <param name="remotePath">The path on the server to download the file from.</param>
        /// <param name="outputStream">The stream to write downloaded data to.</param>
        /// <param name="callback">The method to invoke when the download data operation completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        ///<exception cref="System.ArgumentNullException"/>
        ///<exception cref="System.ArgumentException"/>
        public IAsyncResult BeginDownloadFile(string remotePath, Stream outputStream, AsyncCallback callback, object state)
        {
            // Path validation runs before the stream null check, so a bad path is reported first
            // when both arguments are wrong.
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

            if (outputStream == null)
            {
                throw new ArgumentNullException("outputStream", "Stream cannot be null.");
            }

            // The request state is passed twice: once as the IAsyncResult state and once as an
            // operation argument. The -1 length together with remote offset 0 requests the whole
            // file. The argument order must match what the DownloadFileInternalStream method id
            // expects, because BeginAsync receives these values positionally with no names to
            // check them.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.DownloadFileInternalStream,
                state,
                remotePath,
                -1,
                null,
                null,
                outputStream,
                0,
                -1,
                true,
                false);
        }

        /// <summary>
        /// Initializes an asynchronous request to download file content.
        /// </summary>
        /// <param name="remotePath">The path on the server to download the file from.</param>
        /// <param name="outputStream">The stream to write downloaded data to.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        public IAsyncResult BeginDownloadFile(string remotePath, Stream outputStream, object state)
        {
            return this.BeginDownloadFile(remotePath, outputStream, OnDownloadFileCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to download file content.
        /// </summary>
        /// <param name="remotePath">The path on the server to download the file from.</param>
        /// <param name="outputStream">The stream to write downloaded data to.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        public IAsyncResult BeginDownloadFile(string remotePath, Stream outputStream)
        {
            return this.BeginDownloadFile(remotePath, outputStream, OnDownloadFileCompleted, null);
        }

        /// <summary>
        /// Initializes an asynchronous request to download file content to a local file.
        /// </summary>
        /// <param name="remotePath">The path on the server to download the file from.</param>
        /// <param name="localPath">The path to the file where the data will be written to.</param>
        /// <param name="callback">The method to invoke when the download data operation completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentException" />
        public IAsyncResult BeginDownloadFile(string remotePath, string localPath, AsyncCallback callback, object state)
        {
            // Both paths are validated up front, so neither bad value starts a request.
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            FileSystemPath.ValidateLocalPath(localPath, "localPath");

            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.DownloadFileInternalPath,
                FileMode.Create,
                state,
                remotePath,
                -1,
                localPath,
                0,
                0,
                -1);
        }

        /// <summary>
        /// Initializes an asynchronous request to download file content to a local file.
        /// </summary>
        /// <param name="remotePath">The path on the server to download the file from.</param>
        /// <param name="localPath">The path to the file where the data will be written to.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        public IAsyncResult BeginDownloadFile(string remotePath, string localPath, object state)
        {
            return this.BeginDownloadFile(remotePath, localPath, OnDownloadFileCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to download file content to a local file.
        /// </summary>
        /// <param name="remotePath">The path on the server to download the file from.</param>
        /// <param name="localPath">The path to the file where the data will be written to.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        public IAsyncResult BeginDownloadFile(string remotePath, string localPath)
        {
            return this.BeginDownloadFile(remotePath, localPath, OnDownloadFileCompleted, null);
        }

        /// <summary>
        /// Initializes an asynchronous request to download file content.
        /// </summary>
        /// <param name="remotePath">The path on the server to download the file from.</param>
        /// <param name="outputStream">The stream to write downloaded data to.</param>
        /// <param name="remoteOffset">The offset in the file on the server to download from.</param>
        /// <param name="length">The number of bytes to download.</param>
        /// <param name="callback">The method to invoke when the download data operation completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentOutOfRangeException" />
        public IAsyncResult BeginDownloadFile(string remotePath, Stream outputStream, long remoteOffset, long length, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

            if (outputStream == null)
            {
                throw new ArgumentNullException("outputStream", "Stream cannot be null.");
            }

            // Offset 0 is allowed and means the start of the remote file. Only negative offsets
            // throw.
            if (remoteOffset < 0)
            {
                throw new ArgumentOutOfRangeException("remoteOffset", remoteOffset, "Argument is out of range of valid values.");
            }

            // Only remoteOffset is range-checked before this call. Length goes through unchecked,
            // unlike the upload overloads, which reject values below -1. Any length rule for
            // downloads is applied further down, if at all.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.DownloadFileInternalStream,
                state,
                remotePath,
                -1,
                null,
                null,
                outputStream,
                remoteOffset,
                length,
                true,
                false);
        }

        /// <summary>
        /// Initializes an asynchronous request to download file content.
        /// </summary>
        /// <param name="remotePath">The path on the server to download the file from.</param>
        /// <param name="outputStream">The stream to write downloaded data to.</param>
        /// <param name="remoteOffset">The offset in the file on the server to download from.</param>
        /// <param name="length">The number of bytes to download.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentOutOfRangeException" />
        public IAsyncResult BeginDownloadFile(string remotePath, Stream outputStream, long remoteOffset, long length, object state)
        {
            return this.BeginDownloadFile(remotePath, outputStream, remoteOffset, length, OnDownloadFileCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to download file content.
        /// </summary>
        /// <param name="remotePath">The path on the server to download the file from.</param>
        /// <param name="outputStream">The stream to write downloaded data to.</param>
        /// <param name="remoteOffset">The offset in the file on the server to download from.</param>
        /// <param name="length">The number of bytes to download.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentOutOfRangeException" />
        public IAsyncResult BeginDownloadFile(string remotePath, Stream outputStream, long remoteOffset, long length)
        {
            return this.BeginDownloadFile(remotePath, outputStream, remoteOffset, length, OnDownloadFileCompleted, null);
        }

        /// <summary>
        /// Initializes an asynchronous request to download file content to a local file.
        /// </summary>
        /// <param name="remotePath">The path on the server to download the file from.</param>
        /// <param name="localPath">The path to the file where the data will be written to.</param>
        /// <param name="remoteOffset">The offset in the file on the server to download from.</param>
        /// <param name="localOffset">The offset in the file on the client to write to.</param>
        /// <param name="length">The number of bytes to download.</param>
        /// <param name="callback">The method to invoke when the download data operation completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentOutOfRangeException" />
        public IAsyncResult BeginDownloadFile(string remotePath, string localPath, long remoteOffset, long localOffset, long length, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            FileSystemPath.ValidateLocalPath(localPath, "localPath");

            if (remoteOffset < 0)
            {
                throw new ArgumentOutOfRangeException("remoteOffset", remoteOffset, "Argument is out of range of valid values.");
            }

            // Offset 0 writes from the start of the local file. Any larger value writes into an
            // existing file without removing its other contents, because the file is opened with
            // OpenOrCreate.
            if (localOffset < 0)
            {
                throw new ArgumentOutOfRangeException("localOffset", localOffset, "Argument is out of range of valid values.");
            }

            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.DownloadFileInternalPath,
                FileMode.OpenOrCreate,
                state,
                remotePath,
                -1,
                localPath,
                remoteOffset,
                localOffset,
                length);
        }

        /// <summary>
        /// Initializes an asynchronous request to download file content to a local file.
        /// </summary>
        /// <param name="remotePath">The path on the server to download the file from.</param>
        /// <param name="localPath">The path to the file where the data will be written to.</param>
        /// <param name="remoteOffset">The offset in the file on the server to download from.</param>
        /// <param name="localOffset">The offset in the file on the client to write to.</param>
        /// <param name="length">The number of bytes to download.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentOutOfRangeException" />
        public IAsyncResult BeginDownloadFile(string remotePath, string localPath, long remoteOffset, long localOffset, long length, object state)
        {
            return this.BeginDownloadFile(remotePath, localPath, remoteOffset, localOffset, length, OnDownloadFileCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to download file content to a local file.
        /// </summary>
        /// <param name="remotePath">The path on the server to download the file from.</param>
        /// <param name="localPath">The path to the file where the data will be written to.</param>
        /// <param name="remoteOffset">The offset in the file on the server to download from.</param>
        /// <param name="localOffset">The offset in the file on the client to write to.</param>
        /// <param name="length">The number of bytes to download.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentOutOfRangeException" />
        public IAsyncResult BeginDownloadFile(string remotePath, string localPath, long remoteOffset, long localOffset, long length)
        {
            return this.BeginDownloadFile(remotePath, localPath, remoteOffset, localOffset, length, OnDownloadFileCompleted, null);
        }

        /// <summary>
        /// Gets the result of an asynchronous BeginDownloadFile call.
        /// </summary>
        /// <param name="asyncResult">An IAsyncResult instance that represents the status of the asynchronous call.</param>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        /// <exception cref="System.ArgumentOutOfRangeException"/>
        /// <exception cref="SftpException"/>
        public long EndDownloadFile(IAsyncResult asyncResult)
        {
            // The result is unboxed to long, so the operation's result object must be a boxed
            // Int64. A boxed int or a null would throw at this cast.
            return (long)EndAsync(asyncResult, SftpClientMethodList.DownloadFileInternalStream);
        }
        #endregion

        #region BeginAuthenticate/EndAuthenticate

        /// <summary>
        /// Initializes an asynchronous request to authenticate the client using public key authentication method.
        /// </summary>
        /// <param name="userName">The username to authenticated.</param>
        /// <param name="password">The password to authenticate with.</param>
        /// <param name="privateKey">The encryption key to authenticate with.</param>
        /// <param name="privateKeyPasspharse">The encryption key's passphrase.</param>
        /// <param name="callback">The method to invoke when the authenticate operation completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        /// <exception cref="SshException"/>
        public IAsyncResult BeginAuthenticate(string userName, string password, string privateKey, string privateKeyPasspharse, AsyncCallback callback, object state)
        {
            // Null is checked before Length so the length test cannot dereference null.
            if (userName == null)
            {
                throw new ArgumentNullException("userName");
            }

            if (userName.Length == 0)
            {
                throw new ArgumentException("String cannot have zero length.", "userName");
            }

            // At least one credential is required. Both may be given, and passing both is not an
            // error here. The key passphrase is never checked and may be null.
            if (password == null && privateKey == null)
            {
                throw new ArgumentException("Either private key or password must be specified.");
            }

            // The four credentials go to BeginAsync positionally, in the order user, password,
            // key, passphrase. The password overload fills the last two with null to share this
            // same method id.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.Authenticate,
                userName,
                password,
                privateKey,
                privateKeyPasspharse
                );
        }

        /// <summary>
        /// Initializes an asynchronous request to authenticate the client using public key authentication method.
        /// </summary>
        /// <param name="userName">The username to authenticated.</param>
        /// <param name="password">The password to authenticate with.</param>
        /// <param name="privateKey">The encryption key to authenticate with.</param>
        /// <param name="privateKeyPasspharse">The encryption key's passphrase.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        /// <exception cref="SshException"/>
        public IAsyncResult BeginAuthenticate(string userName, string password, string privateKey, string privateKeyPasspharse, object state)
        {
            return this.BeginAuthenticate(userName, password, privateKey, privateKeyPasspharse, OnAuthenticateCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to authenticate the client using public key authentication method.
        /// </summary>
        /// <param name="userName">The username to authenticated.</param>
        /// <param name="password">The password to authenticate with.</param>
        /// <param name="privateKey">The encryption key to authenticate with.</param>
        /// <param name="privateKeyPasspharse">The encryption key's passphrase.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        /// <exception cref="SshException"/>
        public IAsyncResult BeginAuthenticate(string userName, string password, string privateKey, string privateKeyPasspharse)
        {
            return this.BeginAuthenticate(userName, password, privateKey, privateKeyPasspharse, OnAuthenticateCompleted, null);
        }

        /// <summary>
        /// Initializes an asynchronous request to authenticate the client using password authentication method.
        /// </summary>
        /// <param name="userName">The username to authenticated.</param>
        /// <param name="password">The password to password with.</param>
        /// <param name="callback">The method to invoke when the authenticate operation completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        /// <exception cref="SshException"/>
        public IAsyncResult BeginAuthenticate(string userName, string password, AsyncCallback callback, object state)
        {
            if (userName == null)
            {
                throw new ArgumentNullException("userName");
            }

            // In this overload the password is mandatory, unlike the key overload, where a null
            // password is allowed when a key is given. The null password is checked before the
            // empty user name, which fixes which exception wins when both are bad.
            if (password == null)
            {
                throw new ArgumentNullException("password");
            }

            if (userName.Length == 0)
            {
                throw new ArgumentException("String cannot have zero length.", "userName");
            }

            // Sent as the Authenticate operation with no key, so EndAuthenticate serves both the
            // password and the key form.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.Authenticate,
                userName,
                password,
                null,
                null
                );
        }

        /// <summary>
        /// Initializes an asynchronous request to authenticate the client using password authentication method.
        /// </summary>
        /// <param name="userName">The username to authenticated.</param>
        /// <param name="password">The password to password with.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        /// <exception cref="SshException"/>
        public IAsyncResult BeginAuthenticate(string userName, string password, object state)
        {
            return this.BeginAuthenticate(userName, password, OnAuthenticateCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to authenticate the client using password authentication method.
        /// </summary>
        /// <param name="userName">The username to authenticated.</param>
        /// <param name="password">The password to password with.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        /// <exception cref="SshException"/>
        public IAsyncResult BeginAuthenticate(string userName, string password)
        {
            return this.BeginAuthenticate(userName, password, OnAuthenticateCompleted, null);
        }

        /// <summary>
        /// Initializes an asynchronous request to authenticate the client using gssapi-with-mic authentication method.
        /// </summary>
        /// <param name="userName">The username to authenticated.</param>
        /// <param name="password">The password to password with.</param>
        /// <param name="domain">The domain.</param>
        /// <param name="callback">The method to invoke when the authenticate operation completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        /// <exception cref="SshException"/>
        public IAsyncResult BeginAuthenticateGssApi(string userName, string password, string domain, AsyncCallback callback, object state)
        {
            // This call is matched by EndAuthenticateGssApi, not EndAuthenticate, because it uses
            // its own method id.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.AuthenticateGssApi,
                userName,
                password,
                domain
                );
        }

        /// <summary>
        /// Initializes an asynchronous request to authenticate the client using gssapi-with-mic authentication method.
        /// </summary>
        /// <param name="userName">The username to authenticated.</param>
        /// <param name="password">The password to password with.</param>
        /// <param name="domain">The domain.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        /// <exception cref="SshException"/>
        public IAsyncResult BeginAuthenticateGssApi(string userName, string password, string domain, object state)
        {
            return this.BeginAuthenticateGssApi(userName, password, domain, OnAuthenticateCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to authenticate the client using gssapi-with-mic authentication method.
        /// </summary>
        /// <param name="userName">The username to authenticated.</param>
        /// <param name="password">The password to password with.</param>
        /// <param name="domain">The domain.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        /// <exception cref="SshException"/>
        public IAsyncResult BeginAuthenticateGssApi(string userName, string password, string domain)
        {
            return this.BeginAuthenticateGssApi(userName, password, domain, OnAuthenticateCompleted, null);
        }


        /// <summary>
        /// Gets the result of an asynchronous BeginAuthenticateGssApi call.
        /// </summary>
        /// <param name="asyncResult">An IAsyncResult instance that represents the status of the asynchronous call.</param>
        public void EndAuthenticateGssApi(IAsyncResult asyncResult)
        {
            // It must receive a result from BeginAuthenticateGssApi, since the method id differs
            // from that of plain Authenticate.
            EndAsync(asyncResult, SftpClientMethodList.AuthenticateGssApi);
        }

        /// <summary>
        /// Gets the result of an asynchronous BeginAuthenticate call.
        /// </summary>
        /// <param name="asyncResult">An IAsyncResult instance that represents the status of the asynchronous call.</param>
        public void EndAuthenticate(IAsyncResult asyncResult)
        {
            // For results from either BeginAuthenticate form, password-only or with a private key.
            EndAsync(asyncResult, SftpClientMethodList.Authenticate);
        }
        #endregion

        #region BeginUploadFile/EndUploadFile

        /// <summary>
        /// Initializes an asynchronous request to upload file content.
        /// If the remote file does not exists client will try to create one if user has sufficient rights.
        /// If the file exists it will be overwritten from the start.
        /// </summary>
        /// <param name="sourceStream">The stream to read data from.</param>
        /// <param name="remotePath">The path on the server to upload the file to.</param>
        /// <param name="callback">The method to invoke when the upload operation completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        public IAsyncResult BeginUploadFile(Stream sourceStream, string remotePath, AsyncCallback callback, object state)
        {
            // The stream is checked before the path here, the reverse of the download overloads,
            // which decides which argument the first exception names.
            if (sourceStream == null)
            {
                throw new ArgumentNullException("sourceStream", "Stream cannot be null.");
            }
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

            // Truncate is passed so an existing remote file is overwritten from the start, as the
            // summary says. The zeros and -1 ask for the whole stream from offset 0.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.UploadFileInternalStream,
                RemoteFileOpenMode.Truncate,
                state,
                remotePath,
                null,
                null,
                sourceStream,
                0,
                0,
                -1,
                true);
        }

        /// <summary>
        /// Initializes an asynchronous request to upload file content.
        /// If the remote file does not exists client will try to create one if user has sufficient rights.
        /// If the file exists it will be overwritten from the start.
        /// </summary>
        /// <param name="sourceStream">The stream to read data from.</param>
        /// <param name="remotePath">The path on the server to upload the file to.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        public IAsyncResult BeginUploadFile(Stream sourceStream, string remotePath, object state)
        {
            return this.BeginUploadFile(
                sourceStream,
                remotePath,
                OnUploadFileCompleted,
                state);
        }

        /// <summary>
        /// Initializes an asynchronous request to upload file content.
        /// If the remote file does not exists client will try to create one if user has sufficient rights.
        /// If the file exists it will be overwritten from the start.
        /// </summary>
        /// <param name="sourceStream">The stream to read data from.</param>
        /// <param name="remotePath">The path on the server to upload the file to.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        public IAsyncResult BeginUploadFile(Stream sourceStream, string remotePath)
        {
            return this.BeginUploadFile(sourceStream, remotePath, OnUploadFileCompleted, null);
        }

        /// <summary>
        /// Initializes an asynchronous request to upload a file to the remote server.
        /// If the remote file does not exists client will try to create one if user has sufficient rights.
        /// If the file exists it will be overwritten from the start.
        /// </summary>
        /// <param name="localPath">The local path to the file to upload.</param>
        /// <param name="remotePath">The remote path where the file will be uploaded to.</param>
        /// <param name="callback">The asynchronous upload request callback method.</param>
        /// <param name="state">The state of the request or null if state is not needed.</param>
        /// <returns>An IAsyncResult that represents the status of the upload request.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        public IAsyncResult BeginUploadFile(string localPath, string remotePath, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateLocalPath(localPath, "localPath");
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

            // Truncate plus offsets 0, 0 and length -1 upload the entire local file over the
            // remote one.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.UploadFileInternalPath,
                RemoteFileOpenMode.Truncate,
                state,
                remotePath,
                localPath,
                0,
                0,
                -1);
        }

        /// <summary>
        /// Initializes an asynchronous request to upload a file to the remote server.
        /// If the remote file does not exists client will try to create one if user has sufficient rights.
        /// If the file exists it will be overwritten from the start.
        /// </summary>
        /// <param name="localPath">The local path to the file to upload.</param>
        /// <param name="remotePath">The remote path where the file will be uploaded to.</param>
        /// <param name="state">The state of the request or null if state is not needed.</param>
        /// <returns>An IAsyncResult that represents the status of the upload request.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        public IAsyncResult BeginUploadFile(string localPath, string remotePath, object state)
        {
            return this.BeginUploadFile(localPath, remotePath, OnUploadFileCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to upload a file to the remote server.
        /// If the remote file does not exists client will try to create one if user has sufficient rights.
        /// If the file exists it will be overwritten from the start.
        /// </summary>
        /// <param name="localPath">The local path to the file to upload.</param>
        /// <param name="remotePath">The remote path where the file will be uploaded to.</param>
        /// <returns>An IAsyncResult that represents the status of the upload request.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        public IAsyncResult BeginUploadFile(string localPath, string remotePath)
        {
            return this.BeginUploadFile(localPath, remotePath, OnUploadFileCompleted, null);
        }

        /// <summary>
        /// Initializes an asynchronous request to upload file content to a remote server.
        /// </summary>
        /// <param name="sourceStream">The stream to read data from.</param>
        /// <param name="remotePath">The path on the server to upload the file to.</param>
        /// <param name="remoteOffset">The offset in the remote file.</param>
        /// <param name="length">The number of bytes to upload.</param>
        /// <param name="callback">The method to invoke when the upload operation completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns></returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentOutOfRangeException" />
        public IAsyncResult BeginUploadFile(Stream sourceStream, string remotePath, long remoteOffset, long length, AsyncCallback callback, object state)
        {
            if (sourceStream == null)
            {
                throw new ArgumentNullException("sourceStream", "Stream cannot be null.");
            }
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

            // Remote offset 0 writes from the start. Because the file is not truncated, writing at
            // 0 still keeps any remote bytes beyond the uploaded length.
            if (remoteOffset < 0)
            {
                throw new ArgumentOutOfRangeException("remoteOffset", remoteOffset, "Argument is out of range of valid values.");
            }

            // -1 is the only negative length allowed. It asks for everything from the offset to
            // the end of the source. For example, length 100 uploads 100 bytes, -1 uploads all
            // remaining bytes, and -2 throws here before any request starts.
            if (length < -1)
            {
                throw new ArgumentOutOfRangeException("length", length, "Argument is out of range of valid values.");
            }

            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.UploadFileInternalStream,
                RemoteFileOpenMode.None,
                state,
                remotePath,
                null,
                null,
                sourceStream,
                remoteOffset,
                0L,
                length,
                true);
        }

        /// <summary>
        /// Initializes an asynchronous request to upload file content to a remote server.
        /// </summary>
        /// <param name="sourceStream">The stream to read data from.</param>
        /// <param name="remotePath">The path on the server to upload the file to.</param>
        /// <param name="remoteOffset">The offset in the remote file.</param>
        /// <param name="length">The number of bytes to upload.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns></returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentOutOfRangeException" />
        public IAsyncResult BeginUploadFile(Stream sourceStream, string remotePath, long remoteOffset, long length, object state)
        {
            return this.BeginUploadFile(sourceStream, remotePath, remoteOffset, length, OnUploadFileCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to upload file content to a remote server.
        /// </summary>
        /// <param name="sourceStream">The stream to read data from.</param>
        /// <param name="remotePath">The path on the server to upload the file to.</param>
        /// <param name="remoteOffset">The offset in the remote file.</param>
        /// <param name="length">The number of bytes to upload.</param>
        /// <returns></returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentOutOfRangeException" />
        public IAsyncResult BeginUploadFile(Stream sourceStream, string remotePath, long remoteOffset, long length)
        {
            return this.BeginUploadFile(sourceStream, remotePath, remoteOffset, length, OnUploadFileCompleted, null);
        }

        /// <summary>
        /// Initializes an asynchronous request to upload a file to the remote server.
        /// </summary>
        /// <param name="localPath">The local path to the file to upload.</param>
        /// <param name="remotePath">The remote path where the file will be uploaded to.</param>
        /// <param name="remoteOffset">The offset in the remote file.</param>
        /// <param name="localOffset">The offset in the local file.</param>
        /// <param name="length">The number of bytes to upload.</param>
        /// <param name="callback">The asynchronous upload request callback method.</param>
        /// <param name="state">The state of the request or null if state is not needed.</param>
        /// <returns>An IAsyncResult that represents the status of the upload request.</returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentOutOfRangeException" />
        public IAsyncResult BeginUploadFile(string localPath, string remotePath, long localOffset, long remoteOffset, long length, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateLocalPath(localPath, "localPath");
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

            // Local offset 0 reads the local file from its beginning.
            if (localOffset < 0)
            {
                throw new ArgumentOutOfRangeException("localOffset", localOffset, "Argument is out of range of valid values.");
            }

            if (remoteOffset < 0)
            {
                throw new ArgumentOutOfRangeException("remoteOffset", remoteOffset, "Argument is out of range of valid values.");
            }

            // As in the stream overload, -1 means "to the end" and anything below it is rejected.
            if (length < -1)
            {
                throw new ArgumentOutOfRangeException("length", length, "Argument is out of range of valid values.");
            }

            // This overload takes localOffset before remoteOffset, but BeginAsync receives
            // remoteOffset first and localOffset second. The download overloads take them in the
            // same order BeginAsync does. Keep this swap if either signature or the argument list
            // is reordered, or the two offsets will be exchanged without any compile error.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.UploadFileInternalPath,
                RemoteFileOpenMode.None,
                state,
                remotePath,
                localPath,
                remoteOffset,
                localOffset,
                length);
        }

        /// <summary>
        /// Initializes an asynchronous request to upload a file to the remote server.
        /// </summary>
        /// <param name="localPath">The local path to the file to upload.</param>
        /// <param name="remotePath">The remote path where the file will be uploaded to.</param>
        /// <param name="remoteOffset">The offset in the remote file.</param>
        /// <param name="localOffset">The offset in the local file.</param>
        /// <param name="length">The number of bytes to upload.</param>
        /// <param name="state">The state of the request or null if state is not needed.</param>
        /// <returns>An IAsyncResult that represents the status of the upload request.</returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentOutOfRangeException" />
        public IAsyncResult BeginUploadFile(string localPath, string remotePath, long localOffset, long remoteOffset, long length, object state)
        {
            return this.BeginUploadFile(localPath, remotePath, localOffset, remoteOffset, length, OnUploadFileCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to upload a file to the remote server.
        /// </summary>
        /// <param name="localPath">The local path to the file to upload.</param>
        /// <param name="remotePath">The remote path where the file will be uploaded to.</param>
        /// <param name="remoteOffset">The offset in the remote file.</param>
        /// <param name="localOffset">The offset in the local file.</param>
        /// <param name="length">The number of bytes to upload.</param>
        /// <returns>An IAsyncResult that represents the status of the upload request.</returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentOutOfRangeException" />
        public IAsyncResult BeginUploadFile(string localPath, string remotePath, long localOffset, long remoteOffset, long length)
        {
            return this.BeginUploadFile(localPath, remotePath, localOffset, remoteOffset, length, OnUploadFileCompleted, null);
        }

        /// <summary>
        /// Gets the result of an asynchronous BeginUploadFile call.
        /// </summary>
        /// <param name="asyncResult">An IAsyncResult instance that represents the status of the asynchronous call.</param>
        /// <returns>The number of bytes uploaded.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        /// <exception cref="System.ArgumentOutOfRangeException"/>
        /// <exception cref="SftpException"/>
        /// <exception cref="SftpPermissionDeniedException"/>
        public long EndUploadFile(IAsyncResult asyncResult)
        {
            // The result is unboxed as long, the byte count uploaded, so the operation must
            // produce a boxed Int64.
            return (long)EndAsync(asyncResult, SftpClientMethodList.UploadFileInternalStream);
        }

        #endregion

        #region BeginGetSymlinkPath/EndGetSymlinkPath
        
        /// <summary>
        /// Initializes an asynchronous request to get the target file path for the symbolic link.
        /// </summary>
        /// <param name="remotePath">Remote symbolic link path.</param>
        /// <param name="callback">The method to invoke when the get symlink path operation completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentException" />
        public IAsyncResult BeginGetSymlinkPath(string remotePath, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

            // Only the path is validated. Whether it actually names a symbolic link is discovered
            // on the server, and the failure is reported through EndGetSymlinkPath.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.GetSymlinkPath,
                remotePath);
        }

        /// <summary>
        /// Initializes an asynchronous request to get the target file path for the symbolic link.
        /// </summary>
        /// <param name="remotePath">Remote symbolic link path.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentException" />
        public IAsyncResult BeginGetSymlinkPath(string remotePath, object state)
        {
            return this.BeginGetSymlinkPath(remotePath, OnGetSymlinkPathCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to get the target file path for the symbolic link.
        /// </summary>
        /// <param name="remotePath">Remote symbolic link path.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        /// <exception cref="System.ArgumentNullException" />
        /// <exception cref="System.ArgumentException" />
        public IAsyncResult BeginGetSymlinkPath(string remotePath)
        {
            return this.BeginGetSymlinkPath(remotePath, OnGetSymlinkPathCompleted, null);
        }

        /// <summary>
        /// Gets the result of an asynchronous BeginGetSymlinkPath call.
        /// </summary>
        /// <param name="asyncResult">An IAsyncResult instance that represents the status of the asynchronous call.</param>
        /// <returns>Remote file path that symbolic link points to.</returns>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        /// <exception cref="SftpException"/>
        /// <exception cref="SftpPathNotFoundException"/>
        /// <exception cref="SftpFileNotFoundException"/>
        public string EndGetSymlinkPath(IAsyncResult asyncResult)
        {
            // A null result passes through this reference cast unchanged. Only a non-string result
            // would throw InvalidCastException.
            return (string)EndAsync(asyncResult, SftpClientMethodList.GetSymlinkPath);
        }

        #endregion

        #region BeginGetServerTimeDifference/EndGetServerTimeDifference

        /// <summary>
        /// Initializes an asynchronous request to calculate difference between client and server time.
        /// </summary>
        /// <param name="callback">The method to invoke when the get server time difference operation completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        public IAsyncResult BeginGetServerTimeDifference(AsyncCallback callback, object state)
        {
            // There are no arguments, so this always starts a request.
            return this.BeginAsync(
                callback,
                state,
                SftpClientMethodList.GetServerTimeDifference);
        }

        /// <summary>
        /// Initializes an asynchronous request to calculate difference between client and server time.
        /// </summary>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        public IAsyncResult BeginGetServerTimeDifference(object state)
        {
            return this.BeginGetServerTimeDifference(OnGetServerTimeDifferenceCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to calculate difference between client and server time.
        /// </summary>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        public IAsyncResult BeginGetServerTimeDifference()
        {
            return this.BeginGetServerTimeDifference(OnGetServerTimeDifferenceCompleted, null);
        }

        /// <summary>
        /// Gets the result of an asynchronous BeginGetServerTimeDifference call.
        /// </summary>
        /// <param name="asyncResult">An IAsyncResult instance that represents the status of the asynchronous call.</param>
        /// <returns>Timespan reprsenting difference between client and server time.</returns>
        public TimeSpan EndGetServerTimeDifference(IAsyncResult asyncResult)
        {
            // The result is unboxed to TimeSpan. A null or differently typed result throws at this
            // cast rather than returning zero.
            return (TimeSpan)EndAsync(asyncResult, SftpClientMethodList.GetServerTimeDifference);
        }

        #endregion

        #region BeginSetFileAttributes/EndSetFileAttributes

        /// <summary>
        /// Initializes an asynchronous request to be performed on the remote file system.
        /// </summary>
        /// <param name="remotePath">The path to the file on the remote file system.</param>
        /// <param name="fileAttributes">SftpFileAttributes object specifying attributes of the file.</param>
        /// <param name="callback">The method to invoke when the fsetstat operation completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        public IAsyncResult BeginSetFileAttributes(string remotePath, SftpFileAttributes fileAttributes, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

            // A null attributes object is rejected here, so no request is sent without something
            // to apply.
            if (fileAttributes == null)
            {
                throw new ArgumentNullException("fileAttributes");
            }

            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.SetFileAttributes,
                remotePath,
                fileAttributes);
        }

        /// <summary>
        /// Initializes an asynchronous request to be performed on the remote file system.
        /// </summary>
        /// <param name="remotePath">The path to the file on the remote file system.</param>
        /// <param name="fileAttributes">SftpFileAttributes object specifying attributes of the file.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        public IAsyncResult BeginSetFileAttributes(string remotePath, SftpFileAttributes fileAttributes, object state)
        {
            return this.BeginSetFileAttributes(remotePath, fileAttributes, OnSetFileAttributesCompleted, state);
        }

        /// <summary>
        /// Initializes an asynchronous request to be performed on the remote file system.
        /// </summary>
        /// <param name="remotePath">The path to the file on the remote file system.</param>
        /// <param name="fileAttributes">SftpFileAttributes object specifying attributes of the file.</param>
        /// <returns>An IAsyncResult instance that represents the status of the asynchronous operation.</returns>
        public IAsyncResult BeginSetFileAttributes(string remotePath, SftpFileAttributes fileAttributes)
        {
            return this.BeginSetFileAttributes(remotePath, fileAttributes, OnSetFileAttributesCompleted, null);
        }

        /// <summary>
        /// Gets the result of an asynchronous BeginSetFileAttributes call.
        /// </summary>
        /// <param name="asyncResult">An IAsyncResult instance that represents the status of the asynchronous call.</param>
        /// <exception cref="System.ArgumentNullException"/>
        /// <exception cref="System.ArgumentException"/>
        /// <exception cref="SftpException"/>
        /// <exception cref="SftpPathNotFoundException"/>
        /// <exception cref="SftpFileNotFoundException"/>
        /// <exception cref="SftpPermissionDeniedException"/>
        [SuppressMessage("Microsoft.Design", "CA1715")]
        public void EndSetFileAttributes(IAsyncResult asyncResult)
        {
            // It must receive a result from BeginSetFileAttributes, matched by method id.
            EndAsync(asyncResult, SftpClientMethodList.SetFileAttributes);
        }

        #endregion

        #endregion
    }
}
