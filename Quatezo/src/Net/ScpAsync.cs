using System;
using System.ComponentModel;
using System.IO;
using Quatezo.IO;

namespace Quatezo.Net
{
    partial class Scp
    {
        #region AsyncMethodList

        [UltimateEntity]
        internal static string ValidateMethods()
        {
            return MethodsValidator.Validate(typeof(ScpMethodList));
        }

        #endregion

        #region Private Fields

        private object[] _connParams;
        private object[] _authParams;

        #endregion

        #region events

        #region ConnectCompleted

        /// <summary>Occurs after a BeginConnect call has been completed.</summary>
        [Description("Occurs after a BeginConnect call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> ConnectCompleted;

        /// <summary>
        /// Raises the ConnectCompleted event.
        /// </summary>
        protected virtual void OnConnectCompleted(IAsyncResult asyncResult)
        {
            EventHandler<AsyncMethodCompletedEventArgs> ev = ConnectCompleted;
            if (ev != null)
            {
                if (SynchronizingObject != null)
                    SynchronizingObject.BeginInvoke(ev, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                else
                    ev(this, new AsyncMethodCompletedEventArgs(asyncResult));
            }
        }
        #endregion

        #region DisconnectCompleted

        /// <summary>Occurs after a BeginDisconnect call has been completed.</summary>
        [Description("Occurs after a BeginDisconnect call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> DisconnectCompleted;

        /// <summary>
        /// Raises the DisconnectCompleted event.
        /// </summary>
        protected virtual void OnDisconnectCompleted(IAsyncResult asyncResult)
        {
            EventHandler<AsyncMethodCompletedEventArgs> ev = DisconnectCompleted;
            if (ev != null)
            {
                if (SynchronizingObject != null)
                    SynchronizingObject.BeginInvoke(ev, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                else
                    ev(this, new AsyncMethodCompletedEventArgs(asyncResult));
            }
        }
        #endregion

        #region DownloadFileCompleted

        /// <summary>Occurs after a BeginDownloadFile call has been completed.</summary>
        [Description("Occurs after a BeginDownloadFile call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> DownloadFileCompleted;

        /// <summary>
        /// Raises the DownloadFileCompleted event.
        /// </summary>
        protected virtual void OnDownloadFileCompleted(IAsyncResult asyncResult)
        {
            EventHandler<AsyncMethodCompletedEventArgs> ev = DownloadFileCompleted;
            if (ev != null)
            {
                if (SynchronizingObject != null)
                    SynchronizingObject.BeginInvoke(ev, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                else
                    ev(this, new AsyncMethodCompletedEventArgs(asyncResult));
            }
        }
        #endregion

        #region AuthenticateCompleted

        /// <summary>Occurs after a BeginAuthenticate call has been completed.</summary>
        [Description("Occurs after a BeginAuthenticate call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> AuthenticateCompleted;

        /// <summary>
        /// Raises the AuthenticateCompleted event.
        /// </summary>
        protected virtual void OnAuthenticateCompleted(IAsyncResult asyncResult)
        {
            EventHandler<AsyncMethodCompletedEventArgs> ev = AuthenticateCompleted;
            if (ev != null)
            {
                if (SynchronizingObject != null)
                    SynchronizingObject.BeginInvoke(ev, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                else
                    ev(this, new AsyncMethodCompletedEventArgs(asyncResult));
            }
        }
        #endregion

        #region UploadFileCompleted

        /// <summary>Occurs after a BeginUploadFile call has been completed.</summary>
        [Description("Occurs after a BeginUploadFile call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> UploadFileCompleted;

        /// <summary>
        /// Raises the UploadFileCompleted event.
        /// </summary>
        protected virtual void OnUploadFileCompleted(IAsyncResult asyncResult)
        {
            EventHandler<AsyncMethodCompletedEventArgs> ev = UploadFileCompleted;
            if (ev != null)
            {
                if (SynchronizingObject != null)
                    SynchronizingObject.BeginInvoke(ev, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                else
                    ev(this, new AsyncMethodCompletedEventArgs(asyncResult));
            }
        }
        #endregion

        #region UploadFilesCompleted

        /// <summary>Occurs after a BeginUploadFiles call has been completed.</summary>
        [Description("Occurs after a BeginUploadFiles call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> UploadFilesCompleted;

        /// <summary>
        /// Raises the UploadFilesCompleted event.
        /// </summary>
        protected virtual void OnUploadFilesCompleted(IAsyncResult asyncResult)
        {
            EventHandler<AsyncMethodCompletedEventArgs> ev = UploadFilesCompleted;
            if (ev != null)
            {
                if (SynchronizingObject != null)
                    SynchronizingObject.BeginInvoke(ev, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                else
                    ev(this, new AsyncMethodCompletedEventArgs(asyncResult));
            }
        }
        #endregion

        #endregion

        #region methods

        #region Connect

        /// <summary>Initiates an asynchronous request to connect.</summary>
        /// <param name="serverName">The DNS name or IP address of the remote host.</param>
        /// <param name="serverPort">The port number of the remote host.</param>
        /// <param name="callback">An optional asynchronous callback, to be called when the connect is complete.</param>
        /// <param name="state">A user-defined state object that is passed to the callback delegate. Other code should use this object to uniquely identify the asynchronous request.</param>
        /// <returns>An IAsyncResult that references the asynchronous connect.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="serverName"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        /// <remarks>You can create a delegate representing the <see cref="EndConnect"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the remote host has been added to the client's list of connections, <see cref="EndConnect"/> didn't complete and is ready to be called. If remote host already exists in the list of connections, the callback delegate will be executed immediately and no event will be raised. Call <see cref="EndConnect"/> to retrieve the results.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.ConnectCompleted" />.</remarks>
        public IAsyncResult BeginConnect(string serverName, int serverPort, AsyncCallback callback, object state)
        {
            return BeginAsync(callback, state, ScpMethodList.ConnectServerPort, serverName, serverPort);
        }

        /// <summary>Initiates an asynchronous request to connect.</summary>
        /// <param name="serverName">The DNS name or IP address of the remote host.</param>
        /// <param name="serverPort">The port number of the remote host.</param>
        /// <param name="state">A user-defined state object that is passed to the callback delegate. Other code should use this object to uniquely identify the asynchronous request.</param>
        /// <returns>An IAsyncResult that references the asynchronous connect.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="serverName"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        /// <remarks>You can create a delegate representing the <see cref="EndConnect"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the remote host has been added to the client's list of connections, <see cref="EndConnect"/> didn't complete and is ready to be called. If remote host already exists in the list of connections, the callback delegate will be executed immediately and no event will be raised. Call <see cref="EndConnect"/> to retrieve the results.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.ConnectCompleted" />.</remarks>
        public IAsyncResult BeginConnect(string serverName, int serverPort, object state)
        {
            return BeginConnect(serverName, serverPort, OnConnectCompleted, state);
        }

        /// <summary>Initiates an asynchronous request to connect.</summary>
        /// <param name="serverName">The DNS name or IP address of the remote host.</param>
        /// <param name="serverPort">The port number of the remote host.</param>
        /// <returns>An IAsyncResult that references the asynchronous connect.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="serverName"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        /// <remarks>You can create a delegate representing the <see cref="EndConnect"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the remote host has been added to the client's list of connections, <see cref="EndConnect"/> didn't complete and is ready to be called. If remote host already exists in the list of connections, the callback delegate will be executed immediately and no event will be raised. Call <see cref="EndConnect"/> to retrieve the results.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.ConnectCompleted" />.</remarks>
        public IAsyncResult BeginConnect(string serverName, int serverPort)
        {
            return BeginConnect(serverName, serverPort, OnConnectCompleted, null);
        }

        /// <summary>Processes an asynchronous connect request.</summary>
        /// <param name="asyncResult">An asynchronous result returned when the call to the BeginConnect method was made.</param>
        /// <exception cref="ArgumentException"><paramref name="asyncResult"/> was not returned by a call to the <see cref="BeginConnect"/> method.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="asyncResult"/> is <see langword="null"/>.</exception>
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.ConnectAsync"/> method.</remarks>
        public void EndConnect(IAsyncResult asyncResult)
        {
            EndAsync(asyncResult, ScpMethodList.ConnectServerPort);
        }

        #endregion

        #region Disconnect

        /// <summary>Disconnects asynchronously from remote server.</summary>        
        /// <param name="callback">An optional asynchronous callback, to be called when the disconnect is complete.</param>
        /// <param name="state">A user-defined state object that is passed to the callback delegate. Other code should use this object to uniquely identify the asynchronous request.</param>
        /// <returns>An IAsyncResult that references the asynchronous Disconnect call.</returns>
        /// <exception cref="ObjectDisposedException">Scp is closed.</exception>
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.DisconnectCompleted" />.</remarks>
        public IAsyncResult BeginDisconnect(AsyncCallback callback, object state)
        {
            return BeginAsync(callback, state, ScpMethodList.Disconnect);
        }

        /// <summary>Disconnects asynchronously from remote server.</summary>        
        /// <param name="state">A user-defined state object that is passed to the callback delegate. Other code should use this object to uniquely identify the asynchronous request.</param>
        /// <returns>An IAsyncResult that references the asynchronous Disconnect call.</returns>
        /// <exception cref="ObjectDisposedException">Scp is closed.</exception>
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.DisconnectCompleted" />.</remarks>
        public IAsyncResult BeginDisconnect(object state)
        {
            return BeginDisconnect(OnDisconnectCompleted, state);
        }

        /// <summary>Disconnects asynchronously from remote server.</summary>        
        /// <returns>An IAsyncResult that references the asynchronous Disconnect call.</returns>
        /// <exception cref="ObjectDisposedException">Scp is closed.</exception>
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.DisconnectCompleted" />.</remarks>
        public IAsyncResult BeginDisconnect()
        {
            return BeginDisconnect(OnDisconnectCompleted, null);
        }

        /// <summary>Processes an asynchronous disconnect request.</summary>
        /// <param name="asyncResult">An asynchronous result returned when the call to the BeginDisconnect method was made.</param>
        /// <exception cref="ArgumentNullException"><paramref name="asyncResult"/> is <see langword="null"/>.</exception>
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.DisconnectAsync"/> method.</remarks>
        public void EndDisconnect(IAsyncResult asyncResult)
        {
            EndAsync(asyncResult, ScpMethodList.Disconnect);
        }

        #endregion

        #region DownloadFile

        /// <summary>Begins an asynchronous operation to download a file from remote host to local machine.</summary>        
        /// <param name="remotePath">The file which will be uploaded.</param>
        /// <param name="outputStream">The object to store downloaded file within.</param>
        /// <param name="callback">The method to call when the asynchronous operation is complete.</param>
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="remotePath"/> is <see langword="null"/>.<br/>-or-<br/>
        /// <paramref name="outputStream"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="remotePath"/> is specified using invalid characters.</exception>
        /// <exception cref="InvalidOperationException">The Scp object does not have a connection open.</exception>
        /// <remarks>
        /// You can create a delegate representing the <see cref="EndDownloadFile"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous file upload is finished.<br/>If this method is successful, the <see cref="DownloadFileCompleted"/> event will be raised and <see cref="EndDownloadFile"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="DownloadFileCompleted"/> event will not be raised.
        /// </remarks>    
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.DownloadFileCompleted" />.</remarks>
        public IAsyncResult BeginDownloadFile(string remotePath, Stream outputStream, AsyncCallback callback, object state)
        {
            return BeginAsync(callback, state, ScpMethodList.DownloadFileToStream, remotePath, outputStream);
        }

        /// <summary>Begins an asynchronous operation to download a file from remote host to local machine.</summary>        
        /// <param name="remotePath">The file which will be uploaded.</param>
        /// <param name="outputStream">The object to store downloaded file within.</param>
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="remotePath"/> is <see langword="null"/>.<br/>-or-<br/>
        /// <paramref name="outputStream"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="remotePath"/> is specified using invalid characters.</exception>
        /// <exception cref="InvalidOperationException">The Scp object does not have a connection open.</exception>
        /// <remarks>
        /// You can create a delegate representing the <see cref="EndDownloadFile"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous file upload is finished.<br/>If this method is successful, the <see cref="DownloadFileCompleted"/> event will be raised and <see cref="EndDownloadFile"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="DownloadFileCompleted"/> event will not be raised.
        /// </remarks>    
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.DownloadFileCompleted" />.</remarks>
        public IAsyncResult BeginDownloadFile(string remotePath, Stream outputStream, object state)
        {
            return BeginDownloadFile(remotePath, outputStream, OnDownloadFileCompleted, state);
        }

        /// <summary>Begins an asynchronous operation to download a file from remote host to local machine.</summary>        
        /// <param name="remotePath">The file which will be uploaded.</param>
        /// <param name="outputStream">The object to store downloaded file within.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="remotePath"/> is <see langword="null"/>.<br/>-or-<br/>
        /// <paramref name="outputStream"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="remotePath"/> is specified using invalid characters.</exception>
        /// <exception cref="InvalidOperationException">The Scp object does not have a connection open.</exception>
        /// <remarks>
        /// You can create a delegate representing the <see cref="EndDownloadFile"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous file upload is finished.<br/>If this method is successful, the <see cref="DownloadFileCompleted"/> event will be raised and <see cref="EndDownloadFile"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="DownloadFileCompleted"/> event will not be raised.
        /// </remarks>    
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.DownloadFileCompleted" />.</remarks>
        public IAsyncResult BeginDownloadFile(string remotePath, Stream outputStream)
        {
            return BeginDownloadFile(remotePath, outputStream, OnDownloadFileCompleted, null);
        }

        /// <summary>Begins an asynchronous operation to download a file from remote host to local machine.</summary>        
        /// <param name="remotePath">The file which will be uploaded.</param>
        /// <param name="localPath">The file to store downloaded file within.</param>
        /// <param name="callback">The method to call when the asynchronous operation is complete.</param>
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="remotePath"/> is <see langword="null"/>.<br/>-or-<br/>
        /// <paramref name="localPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="remotePath"/> or <paramref name="localPath"/> is specified using invalid characters.</exception>
        /// <exception cref="InvalidOperationException">The Scp object does not have a connection open.</exception>
        /// <remarks>
        /// You can create a delegate representing the <see cref="EndDownloadFile"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous file upload is finished.<br/>If this method is successful, the <see cref="DownloadFileCompleted"/> event will be raised and <see cref="EndDownloadFile"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="DownloadFileCompleted"/> event will not be raised.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.DownloadFileCompleted" />.</remarks>
        public IAsyncResult BeginDownloadFile(string remotePath, string localPath, AsyncCallback callback, object state)
        {
            return BeginAsync(callback, state, ScpMethodList.DownloadFile, remotePath, localPath);
        }

        /// <summary>Begins an asynchronous operation to download a file from remote host to local machine.</summary>        
        /// <param name="remotePath">The file which will be uploaded.</param>
        /// <param name="localPath">The file to store downloaded file within.</param>
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="remotePath"/> is <see langword="null"/>.<br/>-or-<br/>
        /// <paramref name="localPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="remotePath"/> or <paramref name="localPath"/> is specified using invalid characters.</exception>
        /// <exception cref="InvalidOperationException">The Scp object does not have a connection open.</exception>
        /// <remarks>
        /// You can create a delegate representing the <see cref="EndDownloadFile"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous file upload is finished.<br/>If this method is successful, the <see cref="DownloadFileCompleted"/> event will be raised and <see cref="EndDownloadFile"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="DownloadFileCompleted"/> event will not be raised.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.DownloadFileCompleted" />.</remarks>
        public IAsyncResult BeginDownloadFile(string remotePath, string localPath, object state)
        {
            return BeginDownloadFile(remotePath, localPath, OnDownloadFileCompleted, state);
        }

        /// <summary>Begins an asynchronous operation to download a file from remote host to local machine.</summary>        
        /// <param name="remotePath">The file which will be uploaded.</param>
        /// <param name="localPath">The file to store downloaded file within.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="remotePath"/> is <see langword="null"/>.<br/>-or-<br/>
        /// <paramref name="localPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="remotePath"/> or <paramref name="localPath"/> is specified using invalid characters.</exception>
        /// <exception cref="InvalidOperationException">The Scp object does not have a connection open.</exception>
        /// <remarks>
        /// You can create a delegate representing the <see cref="EndDownloadFile"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous file upload is finished.<br/>If this method is successful, the <see cref="DownloadFileCompleted"/> event will be raised and <see cref="EndDownloadFile"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="DownloadFileCompleted"/> event will not be raised.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.DownloadFileCompleted" />.</remarks>
        public IAsyncResult BeginDownloadFile(string remotePath, string localPath)
        {
            return BeginDownloadFile(remotePath, localPath, OnDownloadFileCompleted, null);
        }

        /// <summary>Processes an asynchronous download file request.</summary>
        /// <param name="asyncResult">An asynchronous result returned when the call to the BeginDownloadFile method was made.</param>
        /// <returns>The number of bytes that have been transfered.</returns>
        /// <exception cref="Win32Exception">An error occurred while downloading the file.</exception>
        /// <exception cref="ArgumentException"><paramref name="asyncResult"/> was not returned by a call to the <see cref="BeginDownloadFile"/> method.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="asyncResult"/> is <see langword="null"/>.</exception>
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.DownloadFileAsync"/> method.</remarks>
        public long EndDownloadFile(IAsyncResult asyncResult)
        {
            return (long) EndAsync(asyncResult, ScpMethodList.DownloadFile);
        }

        #endregion

        #region Authenticate

        /// <summary>Initiates an asynchronous request to authenticate this connection.</summary>        
        /// <param name="userName">The username (as a string) used to log on to the target host. If it is unable to authenticate using the specified settings an exception is thrown, it is possible to call this method again with new settings.</param>
        /// <param name="password">The password (as a string) used to authenticate the connection.</param>        
        /// <param name="callback">An optional asynchronous callback, to be called when the authentication is complete.</param>
        /// <param name="state">A user-defined state object that is passed to the callback delegate. Other code should use this object to uniquely identify the asynchronous request.</param>
        /// <returns>An IAsyncResult that references the asynchronous Authenticate call.</returns>
        /// <exception cref="ObjectDisposedException">Scp is closed.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="userName"/> is <see langword="null"/>.<br/>-or-<br/> <paramref name="password"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentOutOfRangeException">length of <paramref name="userName"/> and/or <paramref name="password"/> is zero.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        /// <remarks>You can create a delegate representing the <see cref="EndAuthenticate"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the authentication has been completed. <br/>If this method is successful, the <see cref="AuthenticateCompleted"/> event will be raised and <see cref="EndAuthenticate"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="AuthenticateCompleted"/> event will not be raised.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.AuthenticateCompleted" />.</remarks>
        public IAsyncResult BeginAuthenticate(string userName, string password, AsyncCallback callback, object state)
        {
            return BeginAuthenticate(userName, password, null, null, callback, state);
        }

        /// <summary>Begins an asynchronous request to authenticate this connection.</summary>        
        /// <param name="userName">The username (as a string) used to log on to the target host. If it is unable to authenticate using the specified settings an exception is thrown, it is possible to call this method again with new settings.</param>
        /// <param name="password">The password (as a string) used to authenticate the connection.</param>        
        /// <param name="state">A user-defined state object that is passed to the callback delegate. Other code should use this object to uniquely identify the asynchronous request.</param>
        /// <returns>An IAsyncResult that references the asynchronous Authenticate call.</returns>
        /// <exception cref="ObjectDisposedException">Scp is closed.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="userName"/> is <see langword="null"/>.<br/>-or-<br/> <paramref name="password"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentOutOfRangeException">length of <paramref name="userName"/> and/or <paramref name="password"/> is zero.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        /// <remarks>You can create a delegate representing the <see cref="EndAuthenticate"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the authentication has been completed. <br/>If this method is successful, the <see cref="AuthenticateCompleted"/> event will be raised and <see cref="EndAuthenticate"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="AuthenticateCompleted"/> event will not be raised.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.AuthenticateCompleted" />.</remarks>
        public IAsyncResult BeginAuthenticate(string userName, string password, object state)
        {
            return BeginAuthenticate(userName, password, OnAuthenticateCompleted, state);
        }

        /// <summary>Begins an asynchronous request to authenticate this connection.</summary>        
        /// <param name="userName">The username (as a string) used to log on to the target host. If it is unable to authenticate using the specified settings an exception is thrown, it is possible to call this method again with new settings.</param>
        /// <param name="password">The password (as a string) used to authenticate the connection.</param>        
        /// <returns>An IAsyncResult that references the asynchronous Authenticate call.</returns>
        /// <exception cref="ObjectDisposedException">Scp is closed.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="userName"/> is <see langword="null"/>.<br/>-or-<br/> <paramref name="password"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentOutOfRangeException">length of <paramref name="userName"/> and/or <paramref name="password"/> is zero.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        /// <remarks>You can create a delegate representing the <see cref="EndAuthenticate"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the authentication has been completed. <br/>If this method is successful, the <see cref="AuthenticateCompleted"/> event will be raised and <see cref="EndAuthenticate"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="AuthenticateCompleted"/> event will not be raised.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.AuthenticateCompleted" />.</remarks>
        public IAsyncResult BeginAuthenticate(string userName, string password)
        {
            return BeginAuthenticate(userName, password, OnAuthenticateCompleted, null);
        }

        /// <summary>Begins an asynchronous request to authenticate this connection.</summary>        
        /// <param name="userName">The username (as a string) used to log on to the target host. If it is unable to authenticate using the specified settings an exception is thrown, it is possible to call this method again with new settings.</param>
        /// <param name="password">The password (as a string) used to authenticate the connection.</param>        
        /// <param name="privateKey">The file name (as a string) to the private key used to authenticate the connection.</param>
        /// <param name="privateKeyPasspharse">The passphrase (as a string) used to decrypt the private key assuming that there is any passphrase on it.</param>
        /// <param name="callback">An optional asynchronous callback, to be called when the authentication is complete.</param>
        /// <param name="state">A user-defined state object that is passed to the callback delegate. Other code should use this object to uniquely identify the asynchronous request.</param>
        /// <returns>An IAsyncResult that references the asynchronous Authenticate call.</returns>
        /// <exception cref="ObjectDisposedException">Scp is closed.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="userName"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentOutOfRangeException">length of <paramref name="userName"/> is zero.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        /// <remarks>You can create a delegate representing the <see cref="EndAuthenticate"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the authentication has been completed. <br/>If this method is successful, the <see cref="AuthenticateCompleted"/> event will be raised and <see cref="EndAuthenticate"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="AuthenticateCompleted"/> event will not be raised.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.AuthenticateCompleted" />.</remarks>
        public IAsyncResult BeginAuthenticate(string userName, string password, string privateKey, string privateKeyPasspharse, AsyncCallback callback, object state)
        {
            return BeginAsync(callback, state, ScpMethodList.Authenticate, userName, password, privateKey, privateKeyPasspharse);
        }

        /// <summary>Begins an asynchronous request to authenticate this connection.</summary>        
        /// <param name="userName">The username (as a string) used to log on to the target host. If it is unable to authenticate using the specified settings an exception is thrown, it is possible to call this method again with new settings.</param>
        /// <param name="password">The password (as a string) used to authenticate the connection.</param>        
        /// <param name="privateKey">The file name (as a string) to the private key used to authenticate the connection.</param>
        /// <param name="privateKeyPasspharse">The passphrase (as a string) used to decrypt the private key assuming that there is any passphrase on it.</param>
        /// <param name="state">A user-defined state object that is passed to the callback delegate. Other code should use this object to uniquely identify the asynchronous request.</param>
        /// <returns>An IAsyncResult that references the asynchronous Authenticate call.</returns>
        /// <exception cref="ObjectDisposedException">Scp is closed.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="userName"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentOutOfRangeException">length of <paramref name="userName"/> is zero.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        /// <remarks>You can create a delegate representing the <see cref="EndAuthenticate"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the authentication has been completed. <br/>If this method is successful, the <see cref="AuthenticateCompleted"/> event will be raised and <see cref="EndAuthenticate"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="AuthenticateCompleted"/> event will not be raised.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.AuthenticateCompleted" />.</remarks>
        public IAsyncResult BeginAuthenticate(string userName, string password, string privateKey, string privateKeyPasspharse, object state)
        {
            return BeginAuthenticate(userName, password, privateKey, privateKeyPasspharse, OnAuthenticateCompleted, state);
        }

        /// <summary>Begins an asynchronous request to authenticate this connection.</summary>        
        /// <param name="userName">The username (as a string) used to log on to the target host. If it is unable to authenticate using the specified settings an exception is thrown, it is possible to call this method again with new settings.</param>
        /// <param name="password">The password (as a string) used to authenticate the connection.</param>        
        /// <param name="privateKey">The file name (as a string) to the private key used to authenticate the connection.</param>
        /// <param name="privateKeyPasspharse">The passphrase (as a string) used to decrypt the private key assuming that there is any passphrase on it.</param>
        /// <returns>An IAsyncResult that references the asynchronous Authenticate call.</returns>
        /// <exception cref="ObjectDisposedException">Scp is closed.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="userName"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentOutOfRangeException">length of <paramref name="userName"/> is zero.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        /// <remarks>You can create a delegate representing the <see cref="EndAuthenticate"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the authentication has been completed. <br/>If this method is successful, the <see cref="AuthenticateCompleted"/> event will be raised and <see cref="EndAuthenticate"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="AuthenticateCompleted"/> event will not be raised.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.AuthenticateCompleted" />.</remarks>
        public IAsyncResult BeginAuthenticate(string userName, string password, string privateKey, string privateKeyPasspharse)
        {
            return BeginAuthenticate(userName, password, privateKey, privateKeyPasspharse, OnAuthenticateCompleted, null);
        }

        /// <summary>Begins an asynchronous request to authenticate this connection via GSSAPI.</summary>
        /// <param name="userName">The username (as a string) used to log on to the target host. If it is unable to authenticate using the specified settings an exception is thrown, it is possible to call this method again with new settings.</param>
        /// <param name="password">The password used to authenticate the connection.</param>
        /// <param name="domain">The domain (as a string or <see langword="null"/> to ignore it) used to derived the target name from.</param>
        /// <param name="callback">An optional asynchronous callback, to be called when the authentication is complete.</param>
        /// <param name="state">A user-defined state object that is passed to the callback delegate. Other code should use this object to uniquely identify the asynchronous request.</param>
        /// <returns>An IAsyncResult that references the asynchronous Authenticate call.</returns>
        /// <exception cref="ObjectDisposedException">Scp is closed.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="userName"/> is <see langword="null"/>.</string></exception>
        /// <exception cref="ArgumentOutOfRangeException">length of <paramref name="userName"/> is zero.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        /// <remarks>You can create a delegate representing the <see cref="EndAuthenticate"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the authentication has been completed. <br/>If this method is successful, the <see cref="AuthenticateCompleted"/> event will be raised and <see cref="EndAuthenticate"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="AuthenticateCompleted"/> event will not be raised.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.AuthenticateCompleted" />.</remarks>
        public IAsyncResult BeginAuthenticateGssApi(string userName, string password, string domain, AsyncCallback callback, object state)
        {
            return BeginAsync(callback, state, ScpMethodList.AuthenticateGssApi, userName, password, domain);
        }

        /// <summary>Begins an asynchronous request to authenticate this connection via GSSAPI.</summary>
        /// <param name="userName">The username (as a string) used to log on to the target host. If it is unable to authenticate using the specified settings an exception is thrown, it is possible to call this method again with new settings.</param>
        /// <param name="password">The password used to authenticate the connection.</param>
        /// <param name="domain">The domain (as a string or <see langword="null"/> to ignore it) used to derived the target name from.</param>
        /// <param name="state">A user-defined state object that is passed to the callback delegate. Other code should use this object to uniquely identify the asynchronous request.</param>
        /// <returns>An IAsyncResult that references the asynchronous Authenticate call.</returns>
        /// <exception cref="ObjectDisposedException">Scp is closed.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="userName"/> is <see langword="null"/>.</string></exception>
        /// <exception cref="ArgumentOutOfRangeException">length of <paramref name="userName"/> is zero.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        /// <remarks>You can create a delegate representing the <see cref="EndAuthenticate"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the authentication has been completed. <br/>If this method is successful, the <see cref="AuthenticateCompleted"/> event will be raised and <see cref="EndAuthenticate"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="AuthenticateCompleted"/> event will not be raised.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.AuthenticateCompleted" />.</remarks>
        public IAsyncResult BeginAuthenticateGssApi(string userName, string password, string domain, object state)
        {
            return BeginAuthenticateGssApi(userName, password, domain, OnAuthenticateCompleted, state);
        }

        /// <summary>Begins an asynchronous request to authenticate this connection via GSSAPI.</summary>
        /// <param name="userName">The username (as a string) used to log on to the target host. If it is unable to authenticate using the specified settings an exception is thrown, it is possible to call this method again with new settings.</param>
        /// <param name="password">The password used to authenticate the connection.</param>
        /// <param name="domain">The domain (as a string or <see langword="null"/> to ignore it) used to derived the target name from.</param>
        /// <returns>An IAsyncResult that references the asynchronous Authenticate call.</returns>
        /// <exception cref="ObjectDisposedException">Scp is closed.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="userName"/> is <see langword="null"/>.</string></exception>
        /// <exception cref="ArgumentOutOfRangeException">length of <paramref name="userName"/> is zero.</exception>
        /// <exception cref="ArgumentException">Invalid arguments.</exception>
        /// <remarks>You can create a delegate representing the <see cref="EndAuthenticate"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the authentication has been completed. <br/>If this method is successful, the <see cref="AuthenticateCompleted"/> event will be raised and <see cref="EndAuthenticate"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="AuthenticateCompleted"/> event will not be raised.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.AuthenticateCompleted" />.</remarks>
        public IAsyncResult BeginAuthenticateGssApi(string userName, string password, string domain)
        {
            return BeginAuthenticateGssApi(userName, password, domain, OnAuthenticateCompleted, null);
        }

        /// <summary>Processes an asynchronous authenticate request.</summary>
        /// <param name="asyncResult">An asynchronous result returned when the call to the BeginAuthenticate method was made.</param>        
        /// <exception cref="ArgumentException"><paramref name="asyncResult"/> was not returned by a call to the <see cref="BeginAuthenticate"/> method.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="asyncResult"/> is <see langword="null"/>.</exception>
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.AuthenticateAsync"/> method.</remarks>
        public void EndAuthenticateGssApi(IAsyncResult asyncResult)
        {
            EndAsync(asyncResult, ScpMethodList.AuthenticateGssApi);
        }

        /// <summary>Processes an asynchronous authenticate request.</summary>
        /// <param name="asyncResult">An asynchronous result returned when the call to the BeginAuthenticate method was made.</param>        
        /// <exception cref="ArgumentException"><paramref name="asyncResult"/> was not returned by a call to the <see cref="BeginAuthenticate"/> method.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="asyncResult"/> is <see langword="null"/>.</exception>
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.AuthenticateAsync"/> method.</remarks>
        public void EndAuthenticate(IAsyncResult asyncResult)
        {
            EndAsync(asyncResult, ScpMethodList.Authenticate);
        }

        #endregion

        #region UploadFile

        /// <summary>Begins an asynchronous operation to upload a file to remote host.</summary>
        /// <param name="sourceStream">The data stream to be uploaded.</param>
        /// <param name="remotePath">The remote path of the file.</param>
        /// <param name="callback">The method to call when the asynchronous operation is complete.</param>
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="sourceStream"/> is <see langword="null"/>.<br/>-or-<br/> <paramref name="remotePath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="remotePath"/> is specified using invalid characters.</exception>
        /// <exception cref="InvalidOperationException">The Scp object does not have a connection open.</exception>
        /// <remarks>
        /// You can create a delegate representing the <see cref="EndUploadFile"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous file upload is finished.<br/>If this method is successful, the <see cref="UploadFileCompleted"/> event will be raised and <see cref="EndUploadFile"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="UploadFileCompleted"/> event will not be raised.
        /// </remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.UploadFileCompleted" />.</remarks>
        public IAsyncResult BeginUploadFile(Stream sourceStream, string remotePath, AsyncCallback callback, object state)
        {
            return BeginAsync(callback, state, ScpMethodList.UploadFileFromStream, sourceStream, remotePath);
        }

        /// <summary>Begins an asynchronous operation to upload a file to remote host.</summary>
        /// <param name="sourceStream">The data stream to be uploaded.</param>
        /// <param name="remotePath">The remote path of the file.</param>
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="sourceStream"/> is <see langword="null"/>.<br/>-or-<br/> <paramref name="remotePath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="remotePath"/> is specified using invalid characters.</exception>
        /// <exception cref="InvalidOperationException">The Scp object does not have a connection open.</exception>
        /// <remarks>
        /// You can create a delegate representing the <see cref="EndUploadFile"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous file upload is finished.<br/>If this method is successful, the <see cref="UploadFileCompleted"/> event will be raised and <see cref="EndUploadFile"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="UploadFileCompleted"/> event will not be raised.
        /// </remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.UploadFileCompleted" />.</remarks>
        public IAsyncResult BeginUploadFile(Stream sourceStream, string remotePath, object state)
        {
            return BeginUploadFile(sourceStream, remotePath, OnUploadFileCompleted, state);
        }

        /// <summary>Begins an asynchronous operation to upload a file to remote host.</summary>
        /// <param name="sourceStream">The data stream to be uploaded.</param>
        /// <param name="remotePath">The remote path of the file.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="sourceStream"/> is <see langword="null"/>.<br/>-or-<br/> <paramref name="remotePath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="remotePath"/> is specified using invalid characters.</exception>
        /// <exception cref="InvalidOperationException">The Scp object does not have a connection open.</exception>
        /// <remarks>
        /// You can create a delegate representing the <see cref="EndUploadFile"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous file upload is finished.<br/>If this method is successful, the <see cref="UploadFileCompleted"/> event will be raised and <see cref="EndUploadFile"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="UploadFileCompleted"/> event will not be raised.
        /// </remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.UploadFileCompleted" />.</remarks>
        public IAsyncResult BeginUploadFile(Stream sourceStream, string remotePath)
        {
            return BeginUploadFile(sourceStream, remotePath, OnUploadFileCompleted, null);
        }

        /// <summary>Begins an asynchronous operation to upload a file to remote host.</summary>
        /// <param name="localPath">The file which will be uploaded.</param>
        /// <param name="remotePath">The remote path of the file.</param>
        /// <param name="callback">The method to call when the asynchronous operation is complete.</param>
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="localPath"/> is <see langword="null"/>.<br/>-or-<br/>
        /// <paramref name="remotePath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="localPath"/> or <paramref name="remotePath"/> is specified using invalid characters.</exception>
        /// <exception cref="InvalidOperationException">The Scp object does not have a connection open.</exception>
        /// <remarks>       
        /// You can create a delegate representing the <see cref="EndUploadFile"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous file upload is finished.<br/>If this method is successful, the <see cref="UploadFileCompleted"/> event will be raised and <see cref="EndUploadFile"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="UploadFileCompleted"/> event will not be raised.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.UploadFileCompleted" />.</remarks>
        public IAsyncResult BeginUploadFile(string localPath, string remotePath, AsyncCallback callback, object state)
        {
            return BeginAsync(callback, state, ScpMethodList.UploadFileFromFile, localPath, remotePath);
        }

        /// <summary>Begins an asynchronous operation to upload a file to remote host.</summary>
        /// <param name="localPath">The file which will be uploaded.</param>
        /// <param name="remotePath">The remote path of the file.</param>
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="localPath"/> is <see langword="null"/>.<br/>-or-<br/>
        /// <paramref name="remotePath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="localPath"/> or <paramref name="remotePath"/> is specified using invalid characters.</exception>
        /// <exception cref="InvalidOperationException">The Scp object does not have a connection open.</exception>
        /// <remarks>       
        /// You can create a delegate representing the <see cref="EndUploadFile"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous file upload is finished.<br/>If this method is successful, the <see cref="UploadFileCompleted"/> event will be raised and <see cref="EndUploadFile"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="UploadFileCompleted"/> event will not be raised.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.UploadFileCompleted" />.</remarks>
        public IAsyncResult BeginUploadFile(string localPath, string remotePath, object state)
        {
            return BeginUploadFile(localPath, remotePath, OnUploadFileCompleted, state);
        }

        /// <summary>Begins an asynchronous operation to upload a file to remote host.</summary>        
        /// <param name="localPath">The file which will be uploaded.</param>
        /// <param name="remotePath">The remote path of the file.</param>        
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="localPath"/> is <see langword="null"/>.<br/>-or-<br/>
        /// <paramref name="remotePath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="localPath"/> or <paramref name="remotePath"/> is specified using invalid characters.</exception>
        /// <exception cref="InvalidOperationException">The Scp object does not have a connection open.</exception>
        /// <remarks>       
        /// You can create a delegate representing the <see cref="EndUploadFile"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous file upload is finished.<br/>If this method is successful, the <see cref="UploadFileCompleted"/> event will be raised and <see cref="EndUploadFile"/> can not fail with an Exception. If this method fails an Exception will be raised and <see cref="UploadFileCompleted"/> event will not be raised.</remarks>        
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.UploadFileCompleted" />.</remarks>
        public IAsyncResult BeginUploadFile(string localPath, string remotePath)
        {
            return BeginUploadFile(localPath, remotePath, OnUploadFileCompleted, null);
        }

        /// <summary>Processes an asynchronous upload file request.</summary>
        /// <param name="asyncResult">An asynchronous result returned when the call to the BeginUploadFile method was made.</param>
        /// <returns>The number of bytes that have been transfered.</returns>
        /// <exception cref="Win32Exception">An error occurred while uploading the file.</exception>
        /// <exception cref="ArgumentException"><paramref name="asyncResult"/> was not returned by a call to the <see cref="BeginUploadFile"/> method.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="asyncResult"/> is <see langword="null"/>.</exception>
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.UploadFileAsync"/> method.</remarks>
        public long EndUploadFile(IAsyncResult asyncResult)
        {
            return (long) EndAsync(asyncResult, ScpMethodList.UploadFileFromStream);
        }

        #endregion

        #region UploadFiles

        /// <summary>Begins asynchronously transferring of the files from one file system to another.</summary>
        /// <param name="localPath">The directory where <paramref name="localFiles"/> are stored.</param>        
        /// <param name="remoteDirectoryPath">The path to the directory where the <paramref name="localFiles"/> will be transferred to.</param>
        /// <param name="transferOptions">The additional file transfer options.<br/>The value can be <see langword="null"/> to make default transfers of files.</param>
        /// <param name="callback">The method to call when the asynchronous operation is complete.</param>
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="localPath"/> is <see langword="null"/>.<br/>-or-<br/>
        /// <paramref name="remoteDirectoryPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="localPath"/> or <paramref name="remoteDirectoryPath"/> is specified using invalid characters.</exception>
        /// /// <exception cref="ObjectDisposedException">Scp is disposed.</exception>
        /// <exception cref="NotSupportedException"><paramref name="localPath"/> or <paramref name="remoteDirectoryPath"/> is not supported on this target <see cref="FileSystem"/>.</exception>
        /// <exception cref="InvalidOperationException">Scp object is not connected to a remote server.</exception>
        /// <exception cref="FileOperationException">
        /// An I/O error occured (<see cref="FileOperationException.Status"/> is the same as <see cref="IOException.Source"/>).<br/>
        /// <see cref="FileOperationException.Path"/> property returns the file path on source <see cref="FileSystem"/>.<br/>
        /// <see cref="FileOperationException.DestinationPath"/> property returns the file path on destination <see cref="FileSystem"/>.
        /// </exception>
        /// <remarks>You can create a delegate representing the <see cref="EndUploadFiles"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous operation of file transfers is finished.</remarks>
        public IAsyncResult BeginUploadFiles(string localPath, string remoteDirectoryPath, TransferOptions transferOptions, AsyncCallback callback, object state)
        {
            return BeginAsync(callback, state, ScpMethodList.UploadFiles, localPath, remoteDirectoryPath, transferOptions);
        }

        /// <summary>Begins asynchronously transferring of the files from one file system to another.</summary>
        /// <param name="localPath">The directory where <paramref name="localFiles"/> are stored.</param>        
        /// <param name="remoteDirectoryPath">The path to the directory where the <paramref name="localFiles"/> will be transferred to.</param>
        /// <param name="transferOptions">The additional file transfer options.<br/>The value can be <see langword="null"/> to make default transfers of files.</param>
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="localPath"/> is <see langword="null"/>.<br/>-or-<br/>
        /// <paramref name="remoteDirectoryPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="localPath"/> or <paramref name="remoteDirectoryPath"/> is specified using invalid characters.</exception>
        /// /// <exception cref="ObjectDisposedException">Scp is disposed.</exception>
        /// <exception cref="NotSupportedException"><paramref name="localPath"/> or <paramref name="remoteDirectoryPath"/> is not supported on this target <see cref="FileSystem"/>.</exception>
        /// <exception cref="InvalidOperationException">Scp object is not connected to a remote server.</exception>
        /// <exception cref="FileOperationException">
        /// An I/O error occured (<see cref="FileOperationException.Status"/> is the same as <see cref="IOException.Source"/>).<br/>
        /// <see cref="FileOperationException.Path"/> property returns the file path on source <see cref="FileSystem"/>.<br/>
        /// <see cref="FileOperationException.DestinationPath"/> property returns the file path on destination <see cref="FileSystem"/>.
        /// </exception>
        /// <remarks>You can create a delegate representing the <see cref="EndUploadFiles"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous operation of file transfers is finished.</remarks>
        public IAsyncResult BeginUploadFiles(string localPath, string remoteDirectoryPath, TransferOptions transferOptions, object state)
        {
            return BeginUploadFiles(localPath, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, state);
        }

        /// <summary>Begins asynchronously transferring of the files from one file system to another.</summary>
        /// <param name="localPath">The directory where <paramref name="localFiles"/> are stored.</param>        
        /// <param name="remoteDirectoryPath">The path to the directory where the <paramref name="localFiles"/> will be transferred to.</param>
        /// <param name="transferOptions">The additional file transfer options.<br/>The value can be <see langword="null"/> to make default transfers of files.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="localPath"/> is <see langword="null"/>.<br/>-or-<br/>
        /// <paramref name="remoteDirectoryPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="localPath"/> or <paramref name="remoteDirectoryPath"/> is specified using invalid characters.</exception>
        /// /// <exception cref="ObjectDisposedException">Scp is disposed.</exception>
        /// <exception cref="NotSupportedException"><paramref name="localPath"/> or <paramref name="remoteDirectoryPath"/> is not supported on this target <see cref="FileSystem"/>.</exception>
        /// <exception cref="InvalidOperationException">Scp object is not connected to a remote server.</exception>
        /// <exception cref="FileOperationException">
        /// An I/O error occured (<see cref="FileOperationException.Status"/> is the same as <see cref="IOException.Source"/>).<br/>
        /// <see cref="FileOperationException.Path"/> property returns the file path on source <see cref="FileSystem"/>.<br/>
        /// <see cref="FileOperationException.DestinationPath"/> property returns the file path on destination <see cref="FileSystem"/>.
        /// </exception>
        /// <remarks>You can create a delegate representing the <see cref="EndUploadFiles"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous operation of file transfers is finished.</remarks>
        public IAsyncResult BeginUploadFiles(string localPath, string remoteDirectoryPath, TransferOptions transferOptions)
        {
            return BeginUploadFiles(localPath, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, null);
        }

        /// <summary>Begins asynchronously transferring of the files from one file system to another.</summary>
        /// <param name="localDirectoryPath">The directory where <paramref name="localFiles"/> are stored.</param> 
        /// <param name="localFiles">The files to be transferred.</param>
        /// <param name="remoteDirectoryPath">The path to the directory where the <paramref name="localFiles"/> will be transferred to.</param>
        /// <param name="transferOptions">The additional file transfer options.<br/>The value can be <see langword="null"/> to make default transfers of files.</param>
        /// <param name="callback">The method to call when the asynchronous operation is complete.</param>
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="localDirectoryPath"/> is <see langword="null"/>.<br/>-and-/or-<br/>
        /// <paramref name="localFiles"/> is <see langword="null"/>.<br/>-and/or-<br/>
        /// <paramref name="remoteDirectoryPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="localDirectoryPath"/> or one of the files in <paramref name="localFiles"/> or <paramref name="remoteDirectoryPath"/> is specified using invalid characters.</exception>
        /// /// <exception cref="ObjectDisposedException">Scp is disposed.</exception>
        /// <exception cref="NotSupportedException"><paramref name="localDirectoryPath"/> or one of the files in <paramref name="localFiles"/> or <paramref name="remoteDirectoryPath"/> is not supported on this target <see cref="FileSystem"/>.</exception>
        /// <exception cref="InvalidOperationException">Scp object is not connected to a remote server.</exception>
        /// <exception cref="FileOperationException">
        /// An I/O error occured (<see cref="FileOperationException.Status"/> is the same as <see cref="IOException.Source"/>).<br/>
        /// <see cref="FileOperationException.Path"/> property returns the file path on source <see cref="FileSystem"/>.<br/>
        /// <see cref="FileOperationException.DestinationPath"/> property returns the file path on destination <see cref="FileSystem"/>.
        /// </exception>
        /// <remarks>You can create a delegate representing the <see cref="EndUploadFiles"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous operation of file transfers is finished.</remarks>
        public IAsyncResult BeginUploadFiles(string localDirectoryPath, IFileInfo[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions, AsyncCallback callback, object state)
        {
            return BeginAsync(callback, state, ScpMethodList.UploadFilesWithFileList, localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions);
        }

        /// <summary>Begins asynchronously transferring of the files from one file system to another.</summary>
        /// <param name="localDirectoryPath">The directory where <paramref name="localFiles"/> are stored.</param> 
        /// <param name="localFiles">The files to be transferred.</param>
        /// <param name="remoteDirectoryPath">The path to the directory where the <paramref name="localFiles"/> will be transferred to.</param>
        /// <param name="transferOptions">The additional file transfer options.<br/>The value can be <see langword="null"/> to make default transfers of files.</param>
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="localDirectoryPath"/> is <see langword="null"/>.<br/>-and-/or-<br/>
        /// <paramref name="localFiles"/> is <see langword="null"/>.<br/>-and/or-<br/>
        /// <paramref name="remoteDirectoryPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="localDirectoryPath"/> or one of the files in <paramref name="localFiles"/> or <paramref name="remoteDirectoryPath"/> is specified using invalid characters.</exception>
        /// /// <exception cref="ObjectDisposedException">Scp is disposed.</exception>
        /// <exception cref="NotSupportedException"><paramref name="localDirectoryPath"/> or one of the files in <paramref name="localFiles"/> or <paramref name="remoteDirectoryPath"/> is not supported on this target <see cref="FileSystem"/>.</exception>
        /// <exception cref="InvalidOperationException">Scp object is not connected to a remote server.</exception>
        /// <exception cref="FileOperationException">
        /// An I/O error occured (<see cref="FileOperationException.Status"/> is the same as <see cref="IOException.Source"/>).<br/>
        /// <see cref="FileOperationException.Path"/> property returns the file path on source <see cref="FileSystem"/>.<br/>
        /// <see cref="FileOperationException.DestinationPath"/> property returns the file path on destination <see cref="FileSystem"/>.
        /// </exception>
        /// <remarks>You can create a delegate representing the <see cref="EndUploadFiles"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous operation of file transfers is finished.</remarks>
        public IAsyncResult BeginUploadFiles(string localDirectoryPath, IFileInfo[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions, object state)
        {
            return BeginUploadFiles(localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, state);
        }

        /// <summary>Begins asynchronously transferring of the files from one file system to another.</summary>
        /// <param name="localDirectoryPath">The directory where <paramref name="localFiles"/> are stored.</param> 
        /// <param name="localFiles">The files to be transferred.</param>
        /// <param name="remoteDirectoryPath">The path to the directory where the <paramref name="localFiles"/> will be transferred to.</param>
        /// <param name="transferOptions">The additional file transfer options.<br/>The value can be <see langword="null"/> to make default transfers of files.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="localDirectoryPath"/> is <see langword="null"/>.<br/>-and-/or-<br/>
        /// <paramref name="localFiles"/> is <see langword="null"/>.<br/>-and/or-<br/>
        /// <paramref name="remoteDirectoryPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="localDirectoryPath"/> or one of the files in <paramref name="localFiles"/> or <paramref name="remoteDirectoryPath"/> is specified using invalid characters.</exception>
        /// /// <exception cref="ObjectDisposedException">Scp is disposed.</exception>
        /// <exception cref="NotSupportedException"><paramref name="localDirectoryPath"/> or one of the files in <paramref name="localFiles"/> or <paramref name="remoteDirectoryPath"/> is not supported on this target <see cref="FileSystem"/>.</exception>
        /// <exception cref="InvalidOperationException">Scp object is not connected to a remote server.</exception>
        /// <exception cref="FileOperationException">
        /// An I/O error occured (<see cref="FileOperationException.Status"/> is the same as <see cref="IOException.Source"/>).<br/>
        /// <see cref="FileOperationException.Path"/> property returns the file path on source <see cref="FileSystem"/>.<br/>
        /// <see cref="FileOperationException.DestinationPath"/> property returns the file path on destination <see cref="FileSystem"/>.
        /// </exception>
        /// <remarks>You can create a delegate representing the <see cref="EndUploadFiles"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous operation of file transfers is finished.</remarks>
        public IAsyncResult BeginUploadFiles(string localDirectoryPath, IFileInfo[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions)
        {
            return BeginUploadFiles(localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, null);
        }

        /// <summary>Begins asynchronously transferring of the files from one file system to another.</summary>
        /// <param name="localDirectoryPath">The directory where <paramref name="localFiles"/> are stored.</param> 
        /// <param name="localFiles">The files to be transferred.</param>
        /// <param name="remoteDirectoryPath">The path to the directory where the <paramref name="localFiles"/> will be transferred to.</param>
        /// <param name="transferOptions">The additional file transfer options.<br/>The value can be <see langword="null"/> to make default transfers of files.</param>
        /// <param name="callback">The method to call when the asynchronous operation is complete.</param>
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="localDirectoryPath"/> is <see langword="null"/>.<br/>-and-/or-<br/>
        /// <paramref name="localFiles"/> is <see langword="null"/>.<br/>-and/or-<br/>
        /// <paramref name="remoteDirectoryPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="localDirectoryPath"/> or one of the files in <paramref name="localFiles"/> or <paramref name="remoteDirectoryPath"/> is specified using invalid characters.</exception>
        /// /// <exception cref="ObjectDisposedException">Scp is disposed.</exception>
        /// <exception cref="NotSupportedException"><paramref name="localDirectoryPath"/> or one of the files in <paramref name="localFiles"/> or <paramref name="remoteDirectoryPath"/> is not supported on this target <see cref="FileSystem"/>.</exception>
        /// <exception cref="InvalidOperationException">Scp object is not connected to a remote server.</exception>
        /// <exception cref="FileOperationException">
        /// An I/O error occured (<see cref="FileOperationException.Status"/> is the same as <see cref="IOException.Source"/>).<br/>
        /// <see cref="FileOperationException.Path"/> property returns the file path on source <see cref="FileSystem"/>.<br/>
        /// <see cref="FileOperationException.DestinationPath"/> property returns the file path on destination <see cref="FileSystem"/>.
        /// </exception>
        /// <remarks>You can create a delegate representing the <see cref="EndUploadFiles"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous operation of file transfers is finished.</remarks>
        public IAsyncResult BeginUploadFiles(string localDirectoryPath, string[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions, AsyncCallback callback, object state)
        {
            return BeginAsync(callback, state, ScpMethodList.UploadFilesWithStringList, localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions);
        }

        /// <summary>Begins asynchronously transferring of the files from one file system to another.</summary>
        /// <param name="localDirectoryPath">The directory where <paramref name="localFiles"/> are stored.</param> 
        /// <param name="localFiles">The files to be transferred.</param>
        /// <param name="remoteDirectoryPath">The path to the directory where the <paramref name="localFiles"/> will be transferred to.</param>
        /// <param name="transferOptions">The additional file transfer options.<br/>The value can be <see langword="null"/> to make default transfers of files.</param>
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="localDirectoryPath"/> is <see langword="null"/>.<br/>-and-/or-<br/>
        /// <paramref name="localFiles"/> is <see langword="null"/>.<br/>-and/or-<br/>
        /// <paramref name="remoteDirectoryPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="localDirectoryPath"/> or one of the files in <paramref name="localFiles"/> or <paramref name="remoteDirectoryPath"/> is specified using invalid characters.</exception>
        /// /// <exception cref="ObjectDisposedException">Scp is disposed.</exception>
        /// <exception cref="NotSupportedException"><paramref name="localDirectoryPath"/> or one of the files in <paramref name="localFiles"/> or <paramref name="remoteDirectoryPath"/> is not supported on this target <see cref="FileSystem"/>.</exception>
        /// <exception cref="InvalidOperationException">Scp object is not connected to a remote server.</exception>
        /// <exception cref="FileOperationException">
        /// An I/O error occured (<see cref="FileOperationException.Status"/> is the same as <see cref="IOException.Source"/>).<br/>
        /// <see cref="FileOperationException.Path"/> property returns the file path on source <see cref="FileSystem"/>.<br/>
        /// <see cref="FileOperationException.DestinationPath"/> property returns the file path on destination <see cref="FileSystem"/>.
        /// </exception>
        /// <remarks>You can create a delegate representing the <see cref="EndUploadFiles"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous operation of file transfers is finished.</remarks>
        public IAsyncResult BeginUploadFiles(string localDirectoryPath, string[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions, object state)
        {
            return BeginUploadFiles(localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, state);
        }

        /// <summary>Begins asynchronously transferring of the files from one file system to another.</summary>
        /// <param name="localDirectoryPath">The directory where <paramref name="localFiles"/> are stored.</param> 
        /// <param name="localFiles">The files to be transferred.</param>
        /// <param name="remoteDirectoryPath">The path to the directory where the <paramref name="localFiles"/> will be transferred to.</param>
        /// <param name="transferOptions">The additional file transfer options.<br/>The value can be <see langword="null"/> to make default transfers of files.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="localDirectoryPath"/> is <see langword="null"/>.<br/>-and-/or-<br/>
        /// <paramref name="localFiles"/> is <see langword="null"/>.<br/>-and/or-<br/>
        /// <paramref name="remoteDirectoryPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="localDirectoryPath"/> or one of the files in <paramref name="localFiles"/> or <paramref name="remoteDirectoryPath"/> is specified using invalid characters.</exception>
        /// /// <exception cref="ObjectDisposedException">Scp is disposed.</exception>
        /// <exception cref="NotSupportedException"><paramref name="localDirectoryPath"/> or one of the files in <paramref name="localFiles"/> or <paramref name="remoteDirectoryPath"/> is not supported on this target <see cref="FileSystem"/>.</exception>
        /// <exception cref="InvalidOperationException">Scp object is not connected to a remote server.</exception>
        /// <exception cref="FileOperationException">
        /// An I/O error occured (<see cref="FileOperationException.Status"/> is the same as <see cref="IOException.Source"/>).<br/>
        /// <see cref="FileOperationException.Path"/> property returns the file path on source <see cref="FileSystem"/>.<br/>
        /// <see cref="FileOperationException.DestinationPath"/> property returns the file path on destination <see cref="FileSystem"/>.
        /// </exception>
        /// <remarks>You can create a delegate representing the <see cref="EndUploadFiles"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous operation of file transfers is finished.</remarks>
        public IAsyncResult BeginUploadFiles(string localDirectoryPath, string[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions)
        {
            return BeginUploadFiles(localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, null);
        }

        /// <summary>Begins asynchronously transferring of the files in a directory to the remote server using the specified local path, destination path, and search pattern.</summary>
        /// <param name="localDirectoryPath">The directory where <paramref name="localFiles"/> are stored.</param>
        /// <param name="remoteDirectoryPath">The path to the directory where the <paramref name="localFiles"/> will be transferred to.</param>
        /// <param name="searchPattern">A search pattern used for search the files on local directory.<br/>The value can be <see langword="null"/>.</param>        
        /// <param name="callback">The method to call when the asynchronous operation is complete.</param>
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="remoteDirectoryPath"/> is <see langword="null"/>.<br/>-and-/or-<br/>
        /// <paramref name="localDirectoryPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="remoteDirectoryPath"/> or <paramref name="localDirectoryPath"/> is specified using invalid characters.</exception>
        /// /// <exception cref="ObjectDisposedException">Scp is disposed.</exception>
        /// <exception cref="NotSupportedException"><paramref name="remoteDirectoryPath"/> or <paramref name="localDirectoryPath"/> is not supported on this target <see cref="FileSystem"/>.</exception>
        /// <exception cref="InvalidOperationException">Scp object is not connected to a remote server.</exception>
        /// <remarks>You can create a delegate representing the <see cref="EndUploadFiles"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous operation of file transfers is finished.</remarks>        
        public IAsyncResult BeginUploadFiles(string localDirectoryPath, string remoteDirectoryPath, string searchPattern, AsyncCallback callback, object state)
        {
            return BeginAsync(callback, state, ScpMethodList.UploadFilesWithSearchPattern, localDirectoryPath, remoteDirectoryPath, searchPattern);
        }

        /// <summary>Begins asynchronously transferring of the files in a directory to the remote server using the specified local path, destination path, and search pattern.</summary>
        /// <param name="localDirectoryPath">The directory where <paramref name="localFiles"/> are stored.</param>
        /// <param name="remoteDirectoryPath">The path to the directory where the <paramref name="localFiles"/> will be transferred to.</param>
        /// <param name="searchPattern">A search pattern used for search the files on local directory.<br/>The value can be <see langword="null"/>.</param>        
        /// <param name="state">A user-provided object that distinguishes this particular asynchronous request from other requests.</param>
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="remoteDirectoryPath"/> is <see langword="null"/>.<br/>-and-/or-<br/>
        /// <paramref name="localDirectoryPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="remoteDirectoryPath"/> or <paramref name="localDirectoryPath"/> is specified using invalid characters.</exception>
        /// /// <exception cref="ObjectDisposedException">Scp is disposed.</exception>
        /// <exception cref="NotSupportedException"><paramref name="remoteDirectoryPath"/> or <paramref name="localDirectoryPath"/> is not supported on this target <see cref="FileSystem"/>.</exception>
        /// <exception cref="InvalidOperationException">Scp object is not connected to a remote server.</exception>
        /// <remarks>You can create a delegate representing the <see cref="EndUploadFiles"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous operation of file transfers is finished.</remarks>        
        public IAsyncResult BeginUploadFiles(string localDirectoryPath, string remoteDirectoryPath, string searchPattern, object state)
        {
            return BeginUploadFiles(localDirectoryPath, remoteDirectoryPath, searchPattern, OnUploadFilesCompleted, state);
        }

        /// <summary>Begins asynchronously transferring of the files in a directory to the remote server using the specified local path, destination path, and search pattern.</summary>
        /// <param name="localDirectoryPath">The directory where <paramref name="localFiles"/> are stored.</param>
        /// <param name="remoteDirectoryPath">The path to the directory where the <paramref name="localFiles"/> will be transferred to.</param>
        /// <param name="searchPattern">A search pattern used for search the files on local directory.<br/>The value can be <see langword="null"/>.</param>        
        /// <returns>An IAsyncResult that represents the asynchronous results.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="remoteDirectoryPath"/> is <see langword="null"/>.<br/>-and-/or-<br/>
        /// <paramref name="localDirectoryPath"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="remoteDirectoryPath"/> or <paramref name="localDirectoryPath"/> is specified using invalid characters.</exception>
        /// /// <exception cref="ObjectDisposedException">Scp is disposed.</exception>
        /// <exception cref="NotSupportedException"><paramref name="remoteDirectoryPath"/> or <paramref name="localDirectoryPath"/> is not supported on this target <see cref="FileSystem"/>.</exception>
        /// <exception cref="InvalidOperationException">Scp object is not connected to a remote server.</exception>
        /// <remarks>You can create a delegate representing the <see cref="EndUploadFiles"/> method and pass it, along with the IAsyncResult returned by this method, to the <see cref="BeginInvoke"/> method. The callback delegate executes when the asynchronous operation of file transfers is finished.</remarks>                     
        public IAsyncResult BeginUploadFiles(string localDirectoryPath, string remoteDirectoryPath, string searchPattern)
        {
            return BeginUploadFiles(localDirectoryPath, remoteDirectoryPath, searchPattern, OnUploadFilesCompleted, null);
        }

        /// <summary>Processes an asynchronous file transfer request.</summary>
        /// <param name="asyncResult">An asynchronous result returned when the call to the <see cref="BeginUploadFiles(string,string,TransferOptions,AsyncCallback,object)"/> method was made.</param>
        /// <exception cref="ArgumentException"><paramref name="asyncResult"/> was not returned by a call to the <see cref="BeginUploadFiles(string,string,TransferOptions,AsyncCallback,object)"/> method.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="asyncResult"/> is <see langword="null"/>.</exception>
        /// <exception cref="FileOperationException">
        /// An I/O error occured (<see cref="FileOperationException.Status"/> is the same as <see cref="IOException.Source"/>).<br/>
        /// <see cref="FileOperationException.Path"/> property returns the file path on source <see cref="FileSystem"/>.<br/>
        /// <see cref="FileOperationException.DestinationPath"/> property returns the file path on destination <see cref="FileSystem"/>.
        /// </exception>
        /// <remarks>This member overrides <see cref="IRemoteFileSystem.TransferFilesAsync(IAsyncResult)"/> method.</remarks>
        public void EndUploadFiles(IAsyncResult asyncResult)
        {
            EndAsync(asyncResult, ScpMethodList.UploadFiles);
        }

        #endregion

        #endregion

        #region IAsyncParameters

        /// <inheritdoc />
        public object[] GetConnectionParameters()
        {
            return _connParams;
        }

        /// <inheritdoc />
        public object[] GetAuthenticationParameters()
        {
            return _authParams;
        }

        #endregion
    }
}
