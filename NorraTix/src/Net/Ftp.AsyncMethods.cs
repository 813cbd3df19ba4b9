/*
 * Exposes the FTP client's operations in the Begin/End asynchronous pattern. Each Begin overload
 * checks its arguments on the caller's thread, then hands a method descriptor from FtpMethodCache
 * and a packed argument array to the shared BeginInvoke. Each End method passes the IAsyncResult
 * and a descriptor to EndInvoke (or EndOperation) and casts the returned object to the operation's
 * result type. Overloads that take no callback plug in a matching On*Completed method, which
 * raises that operation's Completed event either directly or marshalled through
 * SynchronizingObject. Event subscription locks on the Ftp instance, and argument arrays must list
 * values in the order and types each cached method expects.
 */
namespace NorraTix.Net {
    public partial class Ftp : Quatezo.IO.FileSystem, Quatezo.IO.IRemoteFileSystem {
        /// <summary>
        /// Callback that the shorter BeginAuthenticate overloads pass in. It forwards the finished
        /// IAsyncResult to authenticateCompletedHandler subscribers, wrapped in a new
        /// AsyncMethodCompletedEventArgs, and returns without doing anything when nobody has
        /// subscribed.
        /// </summary>
        protected virtual void OnAuthenticateCompleted(System.IAsyncResult asyncResult) {
            if ((this.authenticateCompletedHandler != null)) {
                if ((this.SynchronizingObject != null)) {
                    // With a SynchronizingObject set, the handler is queued through its
                    // BeginInvoke, with sender and args packed in the order the EventHandler
                    // signature expects. This method therefore returns without waiting for
                    // subscribers to run.
                    this.SynchronizingObject.BeginInvoke(this.authenticateCompletedHandler, new object[] {
                                this,
                                new Quatezo.AsyncMethodCompletedEventArgs(asyncResult)});
                }
                else {
                    // Without a SynchronizingObject, subscribers run synchronously inside this
                    // completion callback, on whatever thread called it, so an exception from a
                    // handler propagates to that caller.
                    this.authenticateCompletedHandler(this, new Quatezo.AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }
        /// <summary>
        /// Full overload: the caller's own callback and state go straight to BeginInvoke. In this
        /// file only the On* callbacks raise Completed events, so a call made this way is reported
        /// only through the supplied callback. userName and password are not checked here and are
        /// packed as-is, in that order.
        /// </summary>
        public System.IAsyncResult BeginAuthenticate(string userName, string password, System.AsyncCallback callback, object state) {
            return this.BeginInvoke(callback, state, FtpMethodCache.AuthenticateMethod, new object[] {
                            userName,
                            password});
        }
        /// <summary>
        /// Routes completion to OnAuthenticateCompleted so that subscribers to the authenticate
        /// event are notified; state is handed on unchanged.
        /// </summary>
        public System.IAsyncResult BeginAuthenticate(string userName, string password, object state) {
            return this.BeginAuthenticate(userName, password, new System.AsyncCallback(this.OnAuthenticateCompleted), state);
        }
        /// <summary>
        /// Same as the overload above with a null state object.
        /// </summary>
        public System.IAsyncResult BeginAuthenticate(string userName, string password) {
            return this.BeginAuthenticate(userName, password, new System.AsyncCallback(this.OnAuthenticateCompleted), null);
        }
        /// <summary>
        /// Passes the same AuthenticateMethod descriptor the Begin side used; whatever EndInvoke
        /// returns is discarded, because authentication yields no value here.
        /// </summary>
        public void EndAuthenticate(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult, FtpMethodCache.AuthenticateMethod);
        }
        /// <summary>
        /// Backed by the uploadFileCompleted field and raised only from OnUploadFileCompleted, so
        /// it fires only for uploads begun without an explicit callback.
        /// </summary>
        [System.ComponentModel.Description("Occurs after a BeginUploadFile call has been completed.")]
        public event System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs> UploadFileCompleted {
            // MethodImplOptions.Synchronized on an instance accessor locks the Ftp object itself.
            // Concurrent add and remove calls on this event and the other Completed events in this
            // file are therefore serialized against each other and against any lock(this).
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.uploadFileCompleted += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.uploadFileCompleted -= value;
            }
        }
        /// <summary>
        /// Raises UploadFileCompleted for every BeginUploadFile overload that takes no explicit
        /// callback, whether the source was a stream or a local path; it uses the same marshalling
        /// rule as OnAuthenticateCompleted.
        /// </summary>
        protected virtual void OnUploadFileCompleted(System.IAsyncResult asyncResult) {
            if ((this.uploadFileCompleted != null)) {
                if ((this.SynchronizingObject != null)) {
                    this.SynchronizingObject.BeginInvoke(this.uploadFileCompleted, new object[] {
                                this,
                                new Quatezo.AsyncMethodCompletedEventArgs(asyncResult)});
                }
                else {
                    this.uploadFileCompleted(this, new Quatezo.AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }
        /// <summary>
        /// Whole-stream upload. It packs remoteOffset 0 and length -1, so the call has the same
        /// four-argument shape as the ranged stream overload below and reaches the same
        /// UploadFileFromStreamMethod. The null check runs before path validation, so a null stream
        /// combined with a bad path reports the stream.
        /// </summary>
        public System.IAsyncResult BeginUploadFile(System.IO.Stream sourceStream, string remotePath, System.AsyncCallback callback, object state) {
            if ((sourceStream == null)) {
                throw new System.ArgumentNullException("sourceStream", "Stream cannot be null.");
            }
            // Any exception from this check surfaces synchronously to the caller of
            // BeginUploadFile rather than through EndUploadFile, because nothing has been queued
            // yet.
            Quatezo.IO.FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            // The casts make the boxed values Int64 rather than Int32, matching the long
            // remoteOffset and length that the ranged overload places in the same slots.
            return this.BeginInvoke(callback, state, FtpMethodCache.UploadFileFromStreamMethod, new object[] {
                            sourceStream,
                            remotePath,
                            ((long)(0)),
                            ((long)(-1))});
        }
        /// <summary>
        /// Uses OnUploadFileCompleted as the callback so that UploadFileCompleted fires; state is
        /// passed through unchanged.
        /// </summary>
        public System.IAsyncResult BeginUploadFile(System.IO.Stream sourceStream, string remotePath, object state) {
            return this.BeginUploadFile(sourceStream, remotePath, new System.AsyncCallback(this.OnUploadFileCompleted), state);
        }
        public System.IAsyncResult BeginUploadFile(System.IO.Stream sourceStream, string remotePath) {
            return this.BeginUploadFile(sourceStream, remotePath, new System.AsyncCallback(this.OnUploadFileCompleted), null);
        }
        /// <summary>
        /// Whole-file upload from disk. The local path is validated before the remote path here,
        /// while the ranged overload below checks them in the opposite order. Afterwards
        /// localOffset 0, remoteOffset 0 and length -1 are packed for UploadFileRangeMethod.
        /// </summary>
        public System.IAsyncResult BeginUploadFile(string localPath, string remotePath, System.AsyncCallback callback, object state) {
            Quatezo.IO.FileSystemPath.ValidateLocalPath(localPath, "localPath");
            Quatezo.IO.FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            return this.BeginInvoke(callback, state, FtpMethodCache.UploadFileRangeMethod, new object[] {
                            localPath,
                            remotePath,
                            ((long)(0)),
                            ((long)(0)),
                            ((long)(-1))});
        }
        public System.IAsyncResult BeginUploadFile(string localPath, string remotePath, object state) {
            return this.BeginUploadFile(localPath, remotePath, new System.AsyncCallback(this.OnUploadFileCompleted), state);
        }
        public System.IAsyncResult BeginUploadFile(string localPath, string remotePath) {
            return this.BeginUploadFile(localPath, remotePath, new System.AsyncCallback(this.OnUploadFileCompleted), null);
        }
        /// <summary>
        /// Ranged stream upload. remoteOffset must be 0 or more and length -1 or more. For example,
        /// remoteOffset 100 with length -1 passes, while length -2 throws
        /// ArgumentOutOfRangeException carrying the rejected value. Nothing here compares length
        /// with the stream's actual size or checks whether the stream can be read.
        /// </summary>
        public System.IAsyncResult BeginUploadFile(System.IO.Stream sourceStream, string remotePath, long remoteOffset, long length, System.AsyncCallback callback, object state) {
            if ((sourceStream == null)) {
                throw new System.ArgumentNullException("sourceStream", "Stream cannot be null.");
            }
            Quatezo.IO.FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            // Zero is allowed; only a negative offset such as -1 is rejected.
            if ((remoteOffset < ((long)(0)))) {
                throw new System.ArgumentOutOfRangeException("remoteOffset", remoteOffset, "Argument is out of range of valid values.");
            }
            // -1 is the only negative length that passes, and it is the value the whole-stream
            // overload supplies.
            if ((length < ((long)(-1)))) {
                throw new System.ArgumentOutOfRangeException("length", length, "Argument is out of range of valid values.");
            }
            // Packs the same four slots as the whole-stream overload: stream, path, offset,
            // length.
            return this.BeginInvoke(callback, state, FtpMethodCache.UploadFileFromStreamMethod, new object[] {
                            sourceStream,
                            remotePath,
                            remoteOffset,
                            length});
        }
        /// <summary>
        /// Completion goes to OnUploadFileCompleted; the range checks still run in the full
        /// overload this delegates to.
        /// </summary>
        public System.IAsyncResult BeginUploadFile(System.IO.Stream sourceStream, string remotePath, long remoteOffset, long length, object state) {
            return this.BeginUploadFile(sourceStream, remotePath, remoteOffset, length, new System.AsyncCallback(this.OnUploadFileCompleted), state);
        }
        public System.IAsyncResult BeginUploadFile(System.IO.Stream sourceStream, string remotePath, long remoteOffset, long length) {
            return this.BeginUploadFile(sourceStream, remotePath, remoteOffset, length, new System.AsyncCallback(this.OnUploadFileCompleted), null);
        }
        /// <summary>
        /// Ranged upload from a local file. The checks run in the order remote path, local path,
        /// localOffset, remoteOffset, length, and the first one that fails throws. For example,
        /// localOffset -5 together with length -3 reports localOffset.
        /// </summary>
        public System.IAsyncResult BeginUploadFile(string localPath, string remotePath, long localOffset, long remoteOffset, long length, System.AsyncCallback callback, object state) {
            Quatezo.IO.FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            Quatezo.IO.FileSystemPath.ValidateLocalPath(localPath, "localPath");
            if ((localOffset < ((long)(0)))) {
                throw new System.ArgumentOutOfRangeException("localOffset", localOffset, "Argument is out of range of valid values.");
            }
            if ((remoteOffset < ((long)(0)))) {
                throw new System.ArgumentOutOfRangeException("remoteOffset", remoteOffset, "Argument is out of range of valid values.");
            }
            if ((length < ((long)(-1)))) {
                throw new System.ArgumentOutOfRangeException("length", length, "Argument is out of range of valid values.");
            }
            // The argument order is localPath, remotePath, localOffset, remoteOffset, length: the
            // same five slots the whole-file overload fills with 0, 0 and -1.
            return this.BeginInvoke(callback, state, FtpMethodCache.UploadFileRangeMethod, new object[] {
                            localPath,
                            remotePath,
                            localOffset,
                            remoteOffset,
                            length});
        }
        /// <summary>
        /// Delegates with OnUploadFileCompleted as the callback, so the range checks and the
        /// argument order stay defined in one place.
        /// </summary>
        public System.IAsyncResult BeginUploadFile(string localPath, string remotePath, long localOffset, long remoteOffset, long length, object state) {
            return this.BeginUploadFile(localPath, remotePath, localOffset, remoteOffset, length, new System.AsyncCallback(this.OnUploadFileCompleted), state);
        }
        public System.IAsyncResult BeginUploadFile(string localPath, string remotePath, long localOffset, long remoteOffset, long length) {
            return this.BeginUploadFile(localPath, remotePath, localOffset, remoteOffset, length, new System.AsyncCallback(this.OnUploadFileCompleted), null);
        }
        /// <summary>
        /// The single End method for stream and local-path uploads alike. It always passes
        /// UploadFileRangeMethod to EndInvoke and unboxes the result, so the stored result must be
        /// a boxed long; a null result would make this unboxing cast throw NullReferenceException.
        /// </summary>
        public long EndUploadFile(System.IAsyncResult asyncResult) {
            return ((long)(this.EndInvoke(asyncResult, FtpMethodCache.UploadFileRangeMethod)));
        }
        [System.ComponentModel.Description("Occurs after a BeginUploadUniqueFile call has been completed.")]
        public event System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs> UploadUniqueFileCompleted {
            // Synchronized on the instance, as with the other event accessors here.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.uploadUniqueFileCompleted += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.uploadUniqueFileCompleted -= value;
            }
        }
        /// <summary>
        /// Raises UploadUniqueFileCompleted for the BeginUploadUniqueFile overloads that take no
        /// callback, marshalled through SynchronizingObject when one is set.
        /// </summary>
        protected virtual void OnUploadUniqueFileCompleted(System.IAsyncResult asyncResult) {
            if ((this.uploadUniqueFileCompleted != null)) {
                if ((this.SynchronizingObject != null)) {
                    this.SynchronizingObject.BeginInvoke(this.uploadUniqueFileCompleted, new object[] {
                                this,
                                new Quatezo.AsyncMethodCompletedEventArgs(asyncResult)});
                }
                else {
                    this.uploadUniqueFileCompleted(this, new Quatezo.AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }
        /// <summary>
        /// Stream variant with no remote name argument. Only a non-null stream is required, and it
        /// is the sole packed argument for UploadUniqueFileFromStreamMethod.
        /// </summary>
        public System.IAsyncResult BeginUploadUniqueFile(System.IO.Stream sourceStream, System.AsyncCallback callback, object state) {
            if ((sourceStream == null)) {
                throw new System.ArgumentNullException("sourceStream", "Stream cannot be null.");
            }
            return this.BeginInvoke(callback, state, FtpMethodCache.UploadUniqueFileFromStreamMethod, new object[] {
                            sourceStream});
        }
        public System.IAsyncResult BeginUploadUniqueFile(System.IO.Stream sourceStream, object state) {
            return this.BeginUploadUniqueFile(sourceStream, new System.AsyncCallback(this.OnUploadUniqueFileCompleted), state);
        }
        public System.IAsyncResult BeginUploadUniqueFile(System.IO.Stream sourceStream) {
            return this.BeginUploadUniqueFile(sourceStream, new System.AsyncCallback(this.OnUploadUniqueFileCompleted), null);
        }
        /// <summary>
        /// Path variant. It validates the local path synchronously, then queues
        /// UploadUniqueFileNameMethod with that path as the only argument.
        /// </summary>
        public System.IAsyncResult BeginUploadUniqueFile(string localPath, System.AsyncCallback callback, object state) {
            Quatezo.IO.FileSystemPath.ValidateLocalPath(localPath, "localPath");
            return this.BeginInvoke(callback, state, FtpMethodCache.UploadUniqueFileNameMethod, new object[] {
                            localPath});
        }
        public System.IAsyncResult BeginUploadUniqueFile(string localPath, object state) {
            return this.BeginUploadUniqueFile(localPath, new System.AsyncCallback(this.OnUploadUniqueFileCompleted), state);
        }
        public System.IAsyncResult BeginUploadUniqueFile(string localPath) {
            return this.BeginUploadUniqueFile(localPath, new System.AsyncCallback(this.OnUploadUniqueFileCompleted), null);
        }
        /// <summary>
        /// Returns the operation's result as a string. Unlike the long unboxing casts, this
        /// reference cast lets a null result through unchanged. It names UploadUniqueFileNameMethod
        /// whether the upload began from a stream or a path.
        /// </summary>
        public string EndUploadUniqueFile(System.IAsyncResult asyncResult) {
            return ((string)(this.EndInvoke(asyncResult, FtpMethodCache.UploadUniqueFileNameMethod)));
        }
        [System.ComponentModel.Description("Occurs after a BeginReadResponse call has been completed.")]
        public event System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs> ReadResponseCompleted {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.readResponseCompleted += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.readResponseCompleted -= value;
            }
        }
        /// <summary>
        /// Raises ReadResponseCompleted for BeginReadResponse calls made without an explicit
        /// callback.
        /// </summary>
        protected virtual void OnReadResponseCompleted(System.IAsyncResult asyncResult) {
            if ((this.readResponseCompleted != null)) {
                if ((this.SynchronizingObject != null)) {
                    this.SynchronizingObject.BeginInvoke(this.readResponseCompleted, new object[] {
                                this,
                                new Quatezo.AsyncMethodCompletedEventArgs(asyncResult)});
                }
                else {
                    this.readResponseCompleted(this, new Quatezo.AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }
        /// <summary>
        /// The operation takes no arguments, so an empty array is passed rather than null;
        /// BeginClearCommandChannel, BeginDisconnect and BeginGetCurrentDirectory do the same.
        /// </summary>
        public System.IAsyncResult BeginReadResponse(System.AsyncCallback callback, object state) {
            return this.BeginInvoke(callback, state, FtpMethodCache.ReadResponseMethod, new object[0]);
        }
        public System.IAsyncResult BeginReadResponse(object state) {
            return this.BeginReadResponse(new System.AsyncCallback(this.OnReadResponseCompleted), state);
        }
        public System.IAsyncResult BeginReadResponse() {
            return this.BeginReadResponse(new System.AsyncCallback(this.OnReadResponseCompleted), null);
        }
        /// <summary>
        /// The cast to FtpResponse throws InvalidCastException if the stored result has another
        /// type; a null result passes through.
        /// </summary>
        public FtpResponse EndReadResponse(System.IAsyncResult asyncResult) {
            return ((FtpResponse)(this.EndInvoke(asyncResult, FtpMethodCache.ReadResponseMethod)));
        }
        [System.ComponentModel.Description("Occurs after a BeginSendCommand call has been completed.")]
        public event System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs> SendCommandCompleted {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.sendCommandCompleted += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.sendCommandCompleted -= value;
            }
        }
        /// <summary>
        /// Raises SendCommandCompleted, queuing through SynchronizingObject when one is set,
        /// otherwise calling subscribers inline.
        /// </summary>
        protected virtual void OnSendCommandCompleted(System.IAsyncResult asyncResult) {
            if ((this.sendCommandCompleted != null)) {
                if ((this.SynchronizingObject != null)) {
                    this.SynchronizingObject.BeginInvoke(this.sendCommandCompleted, new object[] {
                                this,
                                new Quatezo.AsyncMethodCompletedEventArgs(asyncResult)});
                }
                else {
                    this.sendCommandCompleted(this, new Quatezo.AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }
        /// <summary>
        /// command must be non-null and non-empty. Unlike the hostname checks further down, it is
        /// not trimmed, so a command made only of spaces passes. Null is checked first so that
        /// Length is never read on a null reference.
        /// </summary>
        public System.IAsyncResult BeginSendCommand(string command, System.AsyncCallback callback, object state) {
            if ((command == null)) {
                throw new System.ArgumentNullException("command");
            }
            if ((command.Length == 0)) {
                throw new System.ArgumentException("Command has zero length.", "command");
            }
            // The command string is the only packed argument for SendCommandMethod.
            return this.BeginInvoke(callback, state, FtpMethodCache.SendCommandMethod, new object[] {
                            command});
        }
        public System.IAsyncResult BeginSendCommand(string command, object state) {
            return this.BeginSendCommand(command, new System.AsyncCallback(this.OnSendCommandCompleted), state);
        }
        public System.IAsyncResult BeginSendCommand(string command) {
            return this.BeginSendCommand(command, new System.AsyncCallback(this.OnSendCommandCompleted), null);
        }
        /// <summary>
        /// Nothing is returned; EndInvoke is called only so that the operation is finished against
        /// SendCommandMethod.
        /// </summary>
        public void EndSendCommand(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult, FtpMethodCache.SendCommandMethod);
        }
        [System.ComponentModel.Description("Occurs after a BeginClearCommandChannel call has been completed.")]
        public event System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs> ClearCommandChannelCompleted {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                // The backing field follows the ...Handler naming used for authenticate, connect
                // and disconnect, not the bare ...Completed names used for the upload and download
                // events.
                this.clearCommandChannelCompletedHandler += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.clearCommandChannelCompletedHandler -= value;
            }
        }
        /// <summary>
        /// Raises ClearCommandChannelCompleted for the overloads without a callback.
        /// </summary>
        protected virtual void OnClearCommandChannelCompleted(System.IAsyncResult asyncResult) {
            if ((this.clearCommandChannelCompletedHandler != null)) {
                if ((this.SynchronizingObject != null)) {
                    this.SynchronizingObject.BeginInvoke(this.clearCommandChannelCompletedHandler, new object[] {
                                this,
                                new Quatezo.AsyncMethodCompletedEventArgs(asyncResult)});
                }
                else {
                    this.clearCommandChannelCompletedHandler(this, new Quatezo.AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }
        /// <summary>
        /// Takes no arguments beyond callback and state; an empty array is packed for
        /// ClearCommandChannelMethod.
        /// </summary>
        public System.IAsyncResult BeginClearCommandChannel(System.AsyncCallback callback, object state) {
            return this.BeginInvoke(callback, state, FtpMethodCache.ClearCommandChannelMethod, new object[0]);
        }
        public System.IAsyncResult BeginClearCommandChannel(object state) {
            return this.BeginClearCommandChannel(new System.AsyncCallback(this.OnClearCommandChannelCompleted), state);
        }
        public System.IAsyncResult BeginClearCommandChannel() {
            return this.BeginClearCommandChannel(new System.AsyncCallback(this.OnClearCommandChannelCompleted), null);
        }
        /// <summary>
        /// Void End method paired with ClearCommandChannelMethod.
        /// </summary>
        public void EndClearCommandChannel(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult, FtpMethodCache.ClearCommandChannelMethod);
        }
        [System.ComponentModel.Description("Occurs after a BeginConnect call has been completed.")]
        public event System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs> ConnectCompleted {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.connectCompletedHandler += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.connectCompletedHandler -= value;
            }
        }
        /// <summary>
        /// Raises ConnectCompleted for every BeginConnect overload that takes no callback, whether
        /// it was plain, explicit-port or secure.
        /// </summary>
        protected virtual void OnConnectCompleted(System.IAsyncResult asyncResult) {
            if ((this.connectCompletedHandler != null)) {
                if ((this.SynchronizingObject != null)) {
                    this.SynchronizingObject.BeginInvoke(this.connectCompletedHandler, new object[] {
                                this,
                                new Quatezo.AsyncMethodCompletedEventArgs(asyncResult)});
                }
                else {
                    this.connectCompletedHandler(this, new Quatezo.AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }
        /// <summary>
        /// Takes only serverName and a state object. BeginConnect("host", 21) does not land here:
        /// C# overload resolution prefers the exact int match of BeginConnect(string, int) over
        /// converting 21 to object. Write (object)21 to pass an int as state.
        /// </summary>
        public System.IAsyncResult BeginConnect(string serverName, object state) {
            return this.BeginConnect(serverName, new System.AsyncCallback(this.OnConnectCompleted), state);
        }
        public System.IAsyncResult BeginConnect(string serverName) {
            return this.BeginConnect(serverName, new System.AsyncCallback(this.OnConnectCompleted), null);
        }
        /// <summary>
        /// Default-port connect. The hostname must be non-null and contain a non-whitespace
        /// character, so "  " trims to length 0 and throws ArgumentException. DefaultPort is packed
        /// without the range check that the explicit-port overloads apply.
        /// </summary>
        public System.IAsyncResult BeginConnect(string serverName, System.AsyncCallback callback, object state) {
            if ((serverName == null)) {
                throw new System.ArgumentNullException("serverName", "Hostname cannot be null.");
            }
            // Null is rejected first, so Trim is never called on a null reference.
            if ((serverName.Trim().Length == 0)) {
                throw new System.ArgumentException("Hostname cannot be empty.", "serverName");
            }
            return this.BeginInvoke(callback, state, FtpMethodCache.ConnectMethod, new object[] {
                            serverName,
                            DefaultPort});
        }
        /// <summary>
        /// The explicit port must lie in 1..65535. Port 21 passes, while 0 or 65536 throws
        /// ArgumentOutOfRangeException carrying the rejected value. Arguments go to ConnectMethod
        /// as serverName, then serverPort, the same shape as the default-port overload.
        /// </summary>
        public System.IAsyncResult BeginConnect(string serverName, int serverPort, System.AsyncCallback callback, object state) {
            if ((serverName == null)) {
                throw new System.ArgumentNullException("serverName", "Hostname cannot be null.");
            }
            if ((serverName.Trim().Length == 0)) {
                throw new System.ArgumentException("Hostname cannot be empty.", "serverName");
            }
            if (((serverPort < 1) 
                        || (serverPort > 65535))) {
                throw new System.ArgumentOutOfRangeException("serverPort", serverPort, "Port is out of range of valid values.");
            }
            return this.BeginInvoke(callback, state, FtpMethodCache.ConnectMethod, new object[] {
                            serverName,
                            serverPort});
        }
        public System.IAsyncResult BeginConnect(string serverName, int serverPort, object state) {
            return this.BeginConnect(serverName, serverPort, new System.AsyncCallback(this.OnConnectCompleted), state);
        }
        public System.IAsyncResult BeginConnect(string serverName, int serverPort) {
            return this.BeginConnect(serverName, serverPort, new System.AsyncCallback(this.OnConnectCompleted), null);
        }
        /// <summary>
        /// Adds a SecurityMode and switches to ConnectSecureMethod with three arguments. security
        /// itself is not range-checked, so any SecurityMode value, including an undefined numeric
        /// one, passes through.
        /// </summary>
        public System.IAsyncResult BeginConnect(string serverName, int serverPort, SecurityMode security, System.AsyncCallback callback, object state) {
            if ((serverName == null)) {
                throw new System.ArgumentNullException("serverName", "Hostname cannot be null.");
            }
            if ((serverName.Trim().Length == 0)) {
                throw new System.ArgumentException("Hostname cannot be empty.", "serverName");
            }
            if (((serverPort < 1) 
                        || (serverPort > 65535))) {
                throw new System.ArgumentOutOfRangeException("serverPort", serverPort, "Port is out of range of valid values.");
            }
            return this.BeginInvoke(callback, state, FtpMethodCache.ConnectSecureMethod, new object[] {
                            serverName,
                            serverPort,
                            security});
        }
        /// <summary>
        /// Secure variant routed to OnConnectCompleted, so secure and plain connects raise the same
        /// ConnectCompleted event.
        /// </summary>
        public System.IAsyncResult BeginConnect(string serverName, int serverPort, SecurityMode security, object state) {
            return this.BeginConnect(serverName, serverPort, security, new System.AsyncCallback(this.OnConnectCompleted), state);
        }
        public System.IAsyncResult BeginConnect(string serverName, int serverPort, SecurityMode security) {
            return this.BeginConnect(serverName, serverPort, security, new System.AsyncCallback(this.OnConnectCompleted), null);
        }
        /// <summary>
        /// One End method serves plain and secure connects and passes ConnectMethod to EndInvoke in
        /// both cases; it returns nothing.
        /// </summary>
        public void EndConnect(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult, FtpMethodCache.ConnectMethod);
        }
        [System.ComponentModel.Description("Occurs after a BeginDisconnect call has been completed.")]
        public event System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs> DisconnectCompleted {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.disconnectCompletedHandler += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.disconnectCompletedHandler -= value;
            }
        }
        /// <summary>
        /// Raises DisconnectCompleted for BeginDisconnect calls without an explicit callback.
        /// </summary>
        protected virtual void OnDisconnectCompleted(System.IAsyncResult asyncResult) {
            if ((this.disconnectCompletedHandler != null)) {
                if ((this.SynchronizingObject != null)) {
                    this.SynchronizingObject.BeginInvoke(this.disconnectCompletedHandler, new object[] {
                                this,
                                new Quatezo.AsyncMethodCompletedEventArgs(asyncResult)});
                }
                else {
                    this.disconnectCompletedHandler(this, new Quatezo.AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }
        /// <summary>
        /// Empty argument array for DisconnectMethod; no state of the connection is checked before
        /// queuing.
        /// </summary>
        public System.IAsyncResult BeginDisconnect(System.AsyncCallback callback, object state) {
            return this.BeginInvoke(callback, state, FtpMethodCache.DisconnectMethod, new object[0]);
        }
        public System.IAsyncResult BeginDisconnect(object state) {
            return this.BeginDisconnect(new System.AsyncCallback(this.OnDisconnectCompleted), state);
        }
        public System.IAsyncResult BeginDisconnect() {
            return this.BeginDisconnect(new System.AsyncCallback(this.OnDisconnectCompleted), null);
        }
        /// <summary>
        /// Void End method paired with DisconnectMethod.
        /// </summary>
        public void EndDisconnect(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult, FtpMethodCache.DisconnectMethod);
        }
        [System.ComponentModel.Description("Occurs after a BeginGetCurrentDirectory call has been completed.")]
        public event System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs> GetCurrentDirectoryCompleted {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.getCurrentDirectoryCompleted += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.getCurrentDirectoryCompleted -= value;
            }
        }
        /// <summary>
        /// Raises GetCurrentDirectoryCompleted, queued through SynchronizingObject when one is set.
        /// </summary>
        protected virtual void OnGetCurrentDirectoryCompleted(System.IAsyncResult asyncResult) {
            if ((this.getCurrentDirectoryCompleted != null)) {
                if ((this.SynchronizingObject != null)) {
                    this.SynchronizingObject.BeginInvoke(this.getCurrentDirectoryCompleted, new object[] {
                                this,
                                new Quatezo.AsyncMethodCompletedEventArgs(asyncResult)});
                }
                else {
                    this.getCurrentDirectoryCompleted(this, new Quatezo.AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }
        /// <summary>
        /// No arguments; the directory comes back only through EndGetCurrentDirectory.
        /// </summary>
        public System.IAsyncResult BeginGetCurrentDirectory(System.AsyncCallback callback, object state) {
            return this.BeginInvoke(callback, state, FtpMethodCache.GetCurrentDirectoryMethod, new object[0]);
        }
        public System.IAsyncResult BeginGetCurrentDirectory(object state) {
            return this.BeginGetCurrentDirectory(new System.AsyncCallback(this.OnGetCurrentDirectoryCompleted), state);
        }
        public System.IAsyncResult BeginGetCurrentDirectory() {
            return this.BeginGetCurrentDirectory(new System.AsyncCallback(this.OnGetCurrentDirectoryCompleted), null);
        }
        /// <summary>
        /// Reference cast to string, so a null result is returned as null rather than throwing.
        /// </summary>
        public string EndGetCurrentDirectory(System.IAsyncResult asyncResult) {
            return ((string)(this.EndInvoke(asyncResult, FtpMethodCache.GetCurrentDirectoryMethod)));
        }
        /// <summary>
        /// Has only this full overload and no matching Completed event, so completion reaches the
        /// caller only through the supplied callback or the returned IAsyncResult. The path is
        /// validated, but origin and offset are packed without any checks.
        /// </summary>
        public System.IAsyncResult BeginGetDownloadStream(string remotePath, System.IO.SeekOrigin origin, long offset, System.AsyncCallback callback, object state) {
            Quatezo.IO.FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            return this.BeginInvoke(callback, state, FtpMethodCache.GetDownloadStreamMethod, new object[] {
                            remotePath,
                            origin,
                            offset});
        }
        /// <summary>
        /// Ends through EndOperation with a third argument of true rather than through EndInvoke,
        /// then casts the result to Stream; a null result passes the cast.
        /// </summary>
        public System.IO.Stream EndGetDownloadStream(System.IAsyncResult asyncResult) {
            return ((System.IO.Stream)(this.EndOperation(asyncResult, FtpMethodCache.GetDownloadStreamMethod, true)));
        }
        [System.ComponentModel.Description("Occurs after a BeginDownloadFile call has been completed.")]
        public event System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs> DownloadFileCompleted {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.downloadFileCompleted += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.downloadFileCompleted -= value;
            }
        }
        /// <summary>
        /// Raises DownloadFileCompleted for BeginDownloadFile overloads that take no callback, for
        /// both stream and local-file targets.
        /// </summary>
        protected virtual void OnDownloadFileCompleted(System.IAsyncResult asyncResult) {
            if ((this.downloadFileCompleted != null)) {
                if ((this.SynchronizingObject != null)) {
                    this.SynchronizingObject.BeginInvoke(this.downloadFileCompleted, new object[] {
                                this,
                                new Quatezo.AsyncMethodCompletedEventArgs(asyncResult)});
                }
                else {
                    this.downloadFileCompleted(this, new Quatezo.AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }
        /// <summary>
        /// Download into a caller-supplied stream. The path is validated before the stream null
        /// check, the reverse of the upload overloads, so a bad path combined with a null stream
        /// reports the path. One long 0 is packed as the third argument for
        /// DownloadFileToStreamMethod.
        /// </summary>
        public System.IAsyncResult BeginDownloadFile(string remotePath, System.IO.Stream outputStream, System.AsyncCallback callback, object state) {
            Quatezo.IO.FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            if ((outputStream == null)) {
                throw new System.ArgumentNullException("outputStream", "Stream cannot be null.");
            }
            return this.BeginInvoke(callback, state, FtpMethodCache.DownloadFileToStreamMethod, new object[] {
                            remotePath,
                            outputStream,
                            ((long)(0))});
        }
        public System.IAsyncResult BeginDownloadFile(string remotePath, System.IO.Stream outputStream, object state) {
            return this.BeginDownloadFile(remotePath, outputStream, new System.AsyncCallback(this.OnDownloadFileCompleted), state);
        }
        public System.IAsyncResult BeginDownloadFile(string remotePath, System.IO.Stream outputStream) {
            return this.BeginDownloadFile(remotePath, outputStream, new System.AsyncCallback(this.OnDownloadFileCompleted), null);
        }
        /// <summary>
        /// Download to a local file. Both paths are validated, remote first, then two long zeros
        /// are packed after remotePath and localPath for DownloadFileRangeMethod.
        /// </summary>
        public System.IAsyncResult BeginDownloadFile(string remotePath, string localPath, System.AsyncCallback callback, object state) {
            Quatezo.IO.FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            Quatezo.IO.FileSystemPath.ValidateLocalPath(localPath, "localPath");
            return this.BeginInvoke(callback, state, FtpMethodCache.DownloadFileRangeMethod, new object[] {
                            remotePath,
                            localPath,
                            ((long)(0)),
                            ((long)(0))});
        }
        /// <summary>
        /// Routes completion to OnDownloadFileCompleted; state is handed on unchanged.
        /// </summary>
        public System.IAsyncResult BeginDownloadFile(string remotePath, string localPath, object state) {
            return this.BeginDownloadFile(remotePath, localPath, new System.AsyncCallback(this.OnDownloadFileCompleted), state);
        }
        /// <summary>
        /// Same as the overload above with a null state object.
        /// </summary>
        public System.IAsyncResult BeginDownloadFile(string remotePath, string localPath) {
            return this.BeginDownloadFile(remotePath, localPath, new System.AsyncCallback(this.OnDownloadFileCompleted), null);
        }
    }
}
