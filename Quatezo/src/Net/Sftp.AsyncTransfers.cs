namespace Quatezo.Net
{
    using System;
    using System.ComponentModel;
    using System.IO;
    using System.Runtime.CompilerServices;

    using Quatezo;
    using Quatezo.IO;

    /// <content>
    /// Events and methods for asynchronous file transfer requests.
    /// </content>
    partial class Sftp
    {
        /// <summary>Occurs after a <b>BeginUploadFiles</b> call has been completed.</summary>
        [Description("Occurs after a BeginUploadFiles call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> UploadFilesCompleted
        {
            // Synchronized locks on this instance, so adding and removing handlers is serialized
            // against other synchronized members of the component.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                // Delegate combine builds a new delegate, so an invocation already underway keeps
                // its old handler list.
                _uploadFilesCompleted += value;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _uploadFilesCompleted -= value;
            }
        }

        /// <summary>Raises the <b>UploadFilesCompleted</b> event.</summary>
        /// <param name="asyncResult">Provides data for the <b>UploadFilesCompleted</b> event.</param>
        protected virtual void OnUploadFilesCompleted(IAsyncResult asyncResult)
        {
            // The field is read several times and never copied to a local. If a handler is removed
            // on another thread between the null check and the invoke, the later reads see the new
            // value.
            if (_uploadFilesCompleted != null)
            {
                // BeginInvoke queues the handler on the synchronizing object's thread and returns
                // at once, so the completing thread never blocks on UI code.
                if (SynchronizingObject != null)
                {
                    // The delegate and its arguments are passed as an object array. Its order must
                    // match the EventHandler signature: sender first, then the event args.
                    SynchronizingObject.BeginInvoke(
                        _uploadFilesCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                }
                else
                {
                    // With no synchronizing object, handlers run on the completing background
                    // thread. They must marshal to the UI themselves if they touch it.
                    _uploadFilesCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }

        /// <summary>Occurs after a <b>BeginDownloadFiles</b> call has been completed.</summary>
        [Description("Occurs after a BeginDownloadFiles call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> DownloadFilesCompleted
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _downloadFilesCompleted += value;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _downloadFilesCompleted -= value;
            }
        }

        /// <summary>Raises the <b>DownloadFilesCompleted</b> event.</summary>
        /// <param name="asyncResult">Provides data for the <b>DownloadFilesCompleted</b> event.</param>
        protected virtual void OnDownloadFilesCompleted(IAsyncResult asyncResult)
        {
            if (_downloadFilesCompleted != null)
            {
                if (SynchronizingObject != null)
                {
                    SynchronizingObject.BeginInvoke(
                        _downloadFilesCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                }
                else
                {
                    _downloadFilesCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }

        /// <summary>Occurs after a <b>BeginMoveFiles</b> call has been completed.</summary>
        [Description("Occurs after a BeginMoveFiles call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> MoveFilesCompleted
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _moveFilesCompleted += value;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _moveFilesCompleted -= value;
            }
        }

        /// <summary>Raises the <b>MoveFilesCompleted</b> event.</summary>
        /// <param name="asyncResult">Provides data for the <b>MoveFilesCompleted</b> event.</param>
        protected virtual void OnMoveFilesCompleted(IAsyncResult asyncResult)
        {
            if (_moveFilesCompleted != null)
            {
                if (SynchronizingObject != null)
                {
                    SynchronizingObject.BeginInvoke(
                        _moveFilesCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                }
                else
                {
                    _moveFilesCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }

        #region Upload async members

        /// <summary>Begins an asynchronous request to upload files to the server.</summary>
        /// <param name="localPath">The full path of the local file or directory to upload.</param>
        /// <param name="remoteDirectoryPath">
        /// The full remote path of the target directory on the server. If the directory does not exist, then
        /// an attempt will be made to create it.
        /// </param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnUploadFilesCompleted"/> is called.
        /// Alternatively, the <see cref="UploadFilesCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginUploadFiles(
            string localPath, string remoteDirectoryPath, TransferOptions transferOptions, AsyncCallback callback, object state)
        {
            // Every upload overload ends up here, each with its own method id. EndUploadFiles
            // checks against UploadFiles only, so results from the list-based and pattern-based
            // variants depend on how EndAsync matches the ids.
            return BeginAsync(
                callback, state, SftpClientMethodList.UploadFiles, localPath, remoteDirectoryPath, transferOptions);
        }

        /// <summary>Begins an asynchronous request to upload files to the server.</summary>
        /// <param name="localPath">The full path of the local file or directory to upload.</param>
        /// <param name="remoteDirectoryPath">
        /// The full remote path of the target directory on the server. If the directory does not exist, then
        /// an attempt will be made to create it.
        /// </param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginUploadFiles(
            string localPath, string remoteDirectoryPath, TransferOptions transferOptions, object state)
        {
            // The default callback raises UploadFilesCompleted. A caller who passes their own
            // callback through the longer overload does not get that event unless they raise it.
            return BeginUploadFiles(localPath, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, state);
        }

        /// <summary>Begins an asynchronous request to upload files to the server.</summary>
        /// <param name="localPath">The full path of the local file or directory to upload.</param>
        /// <param name="remoteDirectoryPath">
        /// The full remote path of the target directory on the server. If the directory does not exist, then
        /// an attempt will be made to create it.
        /// </param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginUploadFiles(string localPath, string remoteDirectoryPath, TransferOptions transferOptions)
        {
            // A null state leaves the AsyncState of the returned result empty.
            return BeginUploadFiles(localPath, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, null);
        }

        /// <summary>Begins an asynchronous request to upload files to the server.</summary>
        /// <param name="localDirectoryPath">
        /// The full path of the local directory containing the files to upload.
        /// </param>
        /// <param name="localFiles">A list of local files to upload to the server.</param>
        /// <param name="remoteDirectoryPath">
        /// The remote path of the target directory on the server. If the directory does not exist, then
        /// an attempt will be made to create it.
        /// </param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnUploadFilesCompleted"/> is called.
        /// Alternatively, the <see cref="UploadFilesCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginUploadFiles(
            string localDirectoryPath, string[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions, AsyncCallback callback, object state)
        {
            // The argument order here must match what the UploadFilesWithStringList worker
            // expects: local directory, file names, remote directory, then options.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.UploadFilesWithStringList,
                localDirectoryPath,
                localFiles,
                remoteDirectoryPath,
                transferOptions);
        }

        /// <summary>Begins an asynchronous request to upload files to the server.</summary>
        /// <param name="localDirectoryPath">The full path of the local directory containing the files to upload.</param>
        /// <param name="localFiles">A list of local files to upload to the server.</param>
        /// <param name="remoteDirectoryPath">
        /// The remote path of the target directory on the server. If the directory does not exist, then
        /// an attempt will be made to create it.
        /// </param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginUploadFiles(
            string localDirectoryPath, string[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions, object state)
        {
            return BeginUploadFiles(localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, state);
        }

        /// <summary>Begins an asynchronous request to upload files to the server.</summary>
        /// <param name="localDirectoryPath">The full path of the local directory containing the files to upload.</param>
        /// <param name="localFiles">A list of local files to upload to the server.</param>
        /// <param name="remoteDirectoryPath">
        /// The remote path of the target directory on the server. If the directory does not exist, then
        /// an attempt will be made to create it.
        /// </param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginUploadFiles(
            string localDirectoryPath, string[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions)
        {
            return BeginUploadFiles(
                localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, null);
        }

        /// <summary>Begins an asynchronous request to upload files to the server.</summary>
        /// <param name="localDirectoryPath">The full path of the local directory containing the files to upload.</param>
        /// <param name="localFiles">A list of local files to upload to the server.</param>
        /// <param name="remoteDirectoryPath">
        /// The remote path of target directory on the server. If the directory does not exist, then
        /// an attempt will be made to create it.
        /// </param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnUploadFilesCompleted"/> is called.
        /// Alternatively, the <see cref="UploadFilesCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginUploadFiles(
            string localDirectoryPath, IFileInfo[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions, AsyncCallback callback, object state)
        {
            // This is the same order as the string list overload, with IFileInfo items in place of
            // names.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.UploadFilesWithFileList,
                localDirectoryPath,
                localFiles,
                remoteDirectoryPath,
                transferOptions);
        }

        /// <summary>Begins an asynchronous request to upload files to the server.</summary>
        /// <param name="localDirectoryPath">
        /// The full path of the local directory containing the files to upload.
        /// </param>
        /// <param name="localFiles">A list of local files to upload to the server.</param>
        /// <param name="remoteDirectoryPath">
        /// The remote path of the target directory on the server. If the directory does not exist, then
        /// an attempt will be made to create it.
        /// </param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginUploadFiles(
            string localDirectoryPath, IFileInfo[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions, object state)
        {
            return BeginUploadFiles(localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, state);
        }

        /// <summary>Begins an asynchronous request to upload files to the server.</summary>
        /// <param name="localDirectoryPath">
        /// The full path of the local directory containing the files to upload.
        /// </param>
        /// <param name="localFiles">A list of local files to upload to the server.</param>
        /// <param name="remoteDirectoryPath">
        /// The remote path of the target directory on the server. If the directory does not exist, then
        /// an attempt will be made to create it.
        /// </param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginUploadFiles(
           string localDirectoryPath, IFileInfo[] localFiles, string remoteDirectoryPath, TransferOptions transferOptions)
        {
            return BeginUploadFiles(
                localDirectoryPath, localFiles, remoteDirectoryPath, transferOptions, OnUploadFilesCompleted, null);
        }

        /// <summary>Begins an asynchronous request to upload files to the server.</summary>
        /// <param name="localDirectoryPath">
        /// The full path of the local directory containing the files to upload.
        /// </param>
        /// <param name="remoteDirectoryPath">
        /// The remote path of the target directory on the server. If the directory does not exist, then
        /// an attempt will be made to create it.
        /// </param>
        /// <param name="searchPattern">
        /// A pattern to search for when searching for files in the local folder. The allowable
        /// syntax is as follows in the table below.
        /// Please note that the current version of <see cref="Sftp.GetDirectoryListing"/> only supports
        /// * (an asterisk to match 0 or more arbitrary charecters) and ? (a question mark to match
        /// exactly 1 arbitrary charecter).
        /// <para>
        ///     <b>Character</b><b>   Meaning</b>
        ///     *               Match 0 or more characters in that position.
        ///     ?               Match exactly one character in that position.
        ///                     Treat the character following as a literal.
        ///     [amk]           Match one character within the set.
        ///                     Inside the brackets any characters are taken literally.
        ///     [a-k]           Match any character within the range.
        ///     [!a-k]          Match one character, not within the range.
        /// </para> <para>
        /// Example: C*e will match files on starting C and ending e, Ca?e matches
        /// all files that are 4 charecter long and starts with Ca, and ends with e [abc]
        /// matches files that are only 1 charecter and is a, b, and/or c
        /// </para>
        /// </param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnUploadFilesCompleted"/> is called.
        /// Alternatively, the <see cref="UploadFilesCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginUploadFiles(
            string localDirectoryPath, string remoteDirectoryPath, string searchPattern, AsyncCallback callback, object state)
        {
            // The third argument here is a search pattern, not TransferOptions, so the worker gets
            // no options and uses its defaults.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.UploadFilesWithSearchPattern,
                localDirectoryPath,
                remoteDirectoryPath,
                searchPattern);
        }

        /// <summary>Begins an asynchronous request to upload files to the server.</summary>
        /// <param name="localDirectoryPath">
        /// The full path of the local directory containing the files to upload.
        /// </param>
        /// <param name="remoteDirectoryPath">
        /// The remote path of the target directory on the server. If the directory does not exist, then
        /// an attempt will be made to create it.
        /// </param>
        /// <param name="searchPattern">
        /// A pattern to search for when searching for files in the local folder. The allowable
        /// syntax is as follows in the table below.
        /// Please note that the current version of <see cref="Sftp.GetDirectoryListing"/> only supports
        /// * (an asterisk to match 0 or more arbitrary charecters) and ? (a question mark to match
        /// exactly 1 arbitrary charecter).
        /// <para>
        ///     <b>Character</b><b>   Meaning</b>
        ///     *               Match 0 or more characters in that position.
        ///     ?               Match exactly one character in that position.
        ///                     Treat the character following as a literal.
        ///     [amk]           Match one character within the set.
        ///                     Inside the brackets any characters are taken literally.
        ///     [a-k]           Match any character within the range.
        ///     [!a-k]          Match one character, not within the range.
        /// </para> <para>
        /// Example: C*e will match files on starting C and ending e, Ca?e matches
        /// all files that are 4 charecter long and starts with Ca, and ends with e [abc]
        /// matches files that are only 1 charecter and is a, b, and/or c
        /// </para>
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginUploadFiles(string localDirectoryPath, string remoteDirectoryPath, string searchPattern, object state)
        {
            return BeginUploadFiles(localDirectoryPath, remoteDirectoryPath, searchPattern, OnUploadFilesCompleted, state);
        }

        /// <summary>Begins an asynchronous request to upload files to the server.</summary>
        /// <param name="localDirectoryPath">
        /// The full path of the local directory containing the files to upload.
        /// </param>
        /// <param name="remoteDirectoryPath">
        /// The remote path of the target directory on the server. If the directory does not exist, then
        /// an attempt will be made to create it.
        /// </param>
        /// <param name="searchPattern">
        /// A pattern to search for when searching for files in the local folder. The allowable
        /// syntax is as follows in the table below.
        /// Please note that the current version of <see cref="Sftp.GetDirectoryListing"/> only supports
        /// * (an asterisk to match 0 or more arbitrary charecters) and ? (a question mark to match
        /// exactly 1 arbitrary charecter).
        /// <para>
        ///     <b>Character</b><b>   Meaning</b>
        ///     *               Match 0 or more characters in that position.
        ///     ?               Match exactly one character in that position.
        ///                     Treat the character following as a literal.
        ///     [amk]           Match one character within the set.
        ///                     Inside the brackets any characters are taken literally.
        ///     [a-k]           Match any character within the range.
        ///     [!a-k]          Match one character, not within the range.
        /// </para> <para>
        /// Example: C*e will match files on starting C and ending e, Ca?e matches
        /// all files that are 4 charecter long and starts with Ca, and ends with e [abc]
        /// matches files that are only 1 charecter and is a, b, and/or c
        /// </para>
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginUploadFiles(string localDirectoryPath, string remoteDirectoryPath, string searchPattern)
        {
            return BeginUploadFiles(
                localDirectoryPath, remoteDirectoryPath, searchPattern, OnUploadFilesCompleted, null);
        }

        /// <summary>Ends a pending asynchronous upload files operation.</summary>
        /// <param name="asyncResult">An <b>IAsyncResult</b> that references a pending asynchronous operation.</param>
        public void EndUploadFiles(IAsyncResult asyncResult)
        {
            // The upload id is checked against the result. All upload variants are ended through
            // this one method.
            EndAsync(asyncResult, SftpClientMethodList.UploadFiles);
        }

        #endregion Upload async members

        #region Download async members

        /// <summary>Begins an asynchronous request to download a file from the server.</summary>
        /// <param name="remotePath">A filtered remote path to files to download from the server.</param>
        /// <param name="localDirectoryPath">
        /// The full path of the local directory where the files will be saved.
        /// </param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnDownloadFilesCompleted"/> is called.
        /// Alternatively, the <see cref="DownloadFilesCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginDownloadFiles(
            string remotePath, string localDirectoryPath, TransferOptions transferOptions, AsyncCallback callback, object state)
        {
            // The remote path comes first for downloads, which is the reverse of uploads.
            return BeginAsync(
                callback, state, SftpClientMethodList.DownloadFiles, remotePath, localDirectoryPath, transferOptions);
        }

        /// <summary>Begins an asynchronous request to download a file from the server.</summary>
        /// <param name="remotePath">A filtered remote path to files to download from the server.</param>
        /// <param name="localDirectoryPath">
        /// The full path of the local directory where the files will be saved.
        /// </param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginDownloadFiles(
            string remotePath, string localDirectoryPath, TransferOptions transferOptions, object state)
        {
            return BeginDownloadFiles(remotePath, localDirectoryPath, transferOptions, OnDownloadFilesCompleted, state);
        }

        /// <summary>Begins an asynchronous request to download a file from the server.</summary>
        /// <param name="remotePath">A filtered remote path to files to download from the server.</param>
        /// <param name="localDirectoryPath">
        /// The full path of the local directory where the files will be saved.
        /// </param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginDownloadFiles(string remotePath, string localDirectoryPath, TransferOptions transferOptions)
        {
            return BeginDownloadFiles(
                remotePath, localDirectoryPath, transferOptions, OnDownloadFilesCompleted, null);
        }

        /// <summary>Begins an asynchronous request to download files from the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of the directory containing files to download.</param>
        /// <param name="remoteFiles">A list of remote files to download from the server.</param>
        /// <param name="localDirectoryPath">The full path of the local directory where the files will be saved.</param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnDownloadFilesCompleted"/> is called.
        /// Alternatively, the <see cref="DownloadFilesCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginDownloadFiles(
            string remoteDirectoryPath, string[] remoteFiles, string localDirectoryPath, TransferOptions transferOptions, AsyncCallback callback, object state)
        {
            // The argument order is remote directory, names, local directory, then options.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.DownloadFilesWithStringList,
                remoteDirectoryPath,
                remoteFiles,
                localDirectoryPath,
                transferOptions);
        }

        /// <summary>Begins an asynchronous request to download files from the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of the directory containing files to download.</param>
        /// <param name="remoteFiles">A list of remote files to download from the server.</param>
        /// <param name="localDirectoryPath">The full path of the local directory where the files will be saved.</param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginDownloadFiles(
            string remoteDirectoryPath, string[] remoteFiles, string localDirectoryPath, TransferOptions transferOptions, object state)
        {
            return BeginDownloadFiles(remoteDirectoryPath, remoteFiles, localDirectoryPath, transferOptions, OnDownloadFilesCompleted, state);
        }

        /// <summary>Begins an asynchronous request to download files from the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of the directory containing files to download.</param>
        /// <param name="remoteFiles">A list of remote files to download from the server.</param>
        /// <param name="localDirectoryPath">The full path of the local directory where the files will be saved.</param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginDownloadFiles(
            string remoteDirectoryPath, string[] remoteFiles, string localDirectoryPath, TransferOptions transferOptions)
        {
            return BeginDownloadFiles(
                remoteDirectoryPath, remoteFiles, localDirectoryPath, transferOptions, OnDownloadFilesCompleted, null);
        }

        /// <summary>Begins an asynchronous request to download files from the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to download.</param>
        /// <param name="remoteFiles">A list of remote files to download from the server.</param>
        /// <param name="localDirectoryPath">The full path of the local directory where the files will be saved.</param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnDownloadFilesCompleted"/> is called.
        /// Alternatively, the <see cref="DownloadFilesCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginDownloadFiles(
            string remoteDirectoryPath, IFileInfo[] remoteFiles, string localDirectoryPath, TransferOptions transferOptions, AsyncCallback callback, object state)
        {
            // This matches the string list order, with IFileInfo entries.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.DownloadFilesWithFileList,
                remoteDirectoryPath,
                remoteFiles,
                localDirectoryPath,
                transferOptions);
        }

        /// <summary>Begins an asynchronous request to download files from the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to download.</param>
        /// <param name="remoteFiles">A list of remote files to download from the server.</param>
        /// <param name="localDirectoryPath">The full path of the local directory where the files will be saved.</param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginDownloadFiles(
            string remoteDirectoryPath, IFileInfo[] remoteFiles, string localDirectoryPath, TransferOptions transferOptions, object state)
        {
            return BeginDownloadFiles(
                remoteDirectoryPath, remoteFiles, localDirectoryPath, transferOptions, OnDownloadFilesCompleted, state);
        }

        /// <summary>Begins an asynchronous request to download files from the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to download.</param>
        /// <param name="remoteFiles">A list of remote files to download from the server.</param>
        /// <param name="localDirectoryPath">The full path of the local directory where the files will be saved.</param>
        /// <param name="transferOptions">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginDownloadFiles(
            string remoteDirectoryPath, IFileInfo[] remoteFiles, string localDirectoryPath, TransferOptions transferOptions)
        {
            return BeginDownloadFiles(
                remoteDirectoryPath, remoteFiles, localDirectoryPath, transferOptions, OnDownloadFilesCompleted, null);
        }

        /// <summary>Begins an asynchronous request to download files from the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of the directory containing files to download.</param>
        /// <param name="localDirectoryPath">The full path of the local directory where the files will be saved.</param>
        /// <param name="searchPattern">
        /// A pattern to search for when searching for files in the local folder. The allowable
        /// syntax is as follows in the table below.
        /// Please note that the current version of GetDirectoryListing only supports
        /// * (an asterisk to match 0 or more arbitrary charecters) and ? (a question mark to match
        /// exactly 1 arbitrary charecter).
        /// <para>
        ///     <b>Character</b><b>   Meaning</b>
        ///     *               Match 0 or more characters in that position.
        ///     ?               Match exactly one character in that position.
        ///                     Treat the character following as a literal.
        ///     [amk]           Match one character within the set.
        ///                     Inside the brackets any characters are taken literally.
        ///     [a-k]           Match any character within the range.
        ///     [!a-k]          Match one character, not within the range.
        /// </para> <para>
        /// Example: C*e will match files on starting C and ending e, Ca?e matches
        /// all files that are 4 charecter long and starts with Ca, and ends with e [abc]
        /// matches files that are only 1 charecter and is a, b, and/or c
        /// </para>
        /// </param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnDownloadFilesCompleted"/> is called.
        /// Alternatively, the <see cref="DownloadFilesCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginDownloadFiles(
            string remoteDirectoryPath, string localDirectoryPath, string searchPattern, AsyncCallback callback, object state)
        {
            // The search pattern takes the place of options, so no TransferOptions are passed.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.DownloadFilesWithSearchPattern,
                remoteDirectoryPath,
                localDirectoryPath,
                searchPattern);
        }

        /// <summary>Begins an asynchronous request to download files from the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of the directory containing files to download.</param>
        /// <param name="localDirectoryPath">The full path of the local directory where the files will be saved.</param>
        /// <param name="searchPattern">
        /// A pattern to search for when searching for files in the local folder. The allowable
        /// syntax is as follows in the table below.
        /// Please note that the current version of GetDirectoryListing only supports
        /// * (an asterisk to match 0 or more arbitrary charecters) and ? (a question mark to match
        /// exactly 1 arbitrary charecter).
        /// <para>
        ///     <b>Character</b><b>   Meaning</b>
        ///     *               Match 0 or more characters in that position.
        ///     ?               Match exactly one character in that position.
        ///                     Treat the character following as a literal.
        ///     [amk]           Match one character within the set.
        ///                     Inside the brackets any characters are taken literally.
        ///     [a-k]           Match any character within the range.
        ///     [!a-k]          Match one character, not within the range.
        /// </para> <para>
        /// Example: C*e will match files on starting C and ending e, Ca?e matches
        /// all files that are 4 charecter long and starts with Ca, and ends with e [abc]
        /// matches files that are only 1 charecter and is a, b, and/or c
        /// </para>
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginDownloadFiles(
            string remoteDirectoryPath, string localDirectoryPath, string searchPattern, object state)
        {
            return BeginDownloadFiles(remoteDirectoryPath, localDirectoryPath, searchPattern, OnDownloadFilesCompleted, state);
        }

        /// <summary>Begins an asynchronous request to download files from the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of the directory containing files to download.</param>
        /// <param name="localDirectoryPath">The full path of the local directory where the files will be saved.</param>
        /// <param name="searchPattern">
        /// A pattern to search for when searching for files in the local folder. The allowable
        /// syntax is as follows in the table below.
        /// Please note that the current version of GetDirectoryListing only supports
        /// * (an asterisk to match 0 or more arbitrary charecters) and ? (a question mark to match
        /// exactly 1 arbitrary charecter).
        /// <para>
        ///     <b>Character</b><b>   Meaning</b>
        ///     *               Match 0 or more characters in that position.
        ///     ?               Match exactly one character in that position.
        ///                     Treat the character following as a literal.
        ///     [amk]           Match one character within the set.
        ///                     Inside the brackets any characters are taken literally.
        ///     [a-k]           Match any character within the range.
        ///     [!a-k]          Match one character, not within the range.
        /// </para> <para>
        /// Example: C*e will match files on starting C and ending e, Ca?e matches
        /// all files that are 4 charecter long and starts with Ca, and ends with e [abc]
        /// matches files that are only 1 charecter and is a, b, and/or c
        /// </para>
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginDownloadFiles(string remoteDirectoryPath, string localDirectoryPath, string searchPattern)
        {
            return BeginDownloadFiles(
                remoteDirectoryPath, localDirectoryPath, searchPattern, OnDownloadFilesCompleted, null);
        }

        /// <summary>Ends a pending asynchronous download file operation.</summary>
        /// <param name="asyncResult">An <b>IAsyncResult</b> that references a pending asynchronous operation.</param>
        public void EndDownloadFiles(IAsyncResult asyncResult)
        {
            // All download variants are ended through this method and the DownloadFiles id.
            EndAsync(asyncResult, SftpClientMethodList.DownloadFiles);
        }

        #endregion Download async members

        #region Move async members

        /// <summary>Moves remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="remoteFilesToTransfer">
        /// A list of remote files to move.
        /// </param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <param name="options">A set of options that control the behavior of the transfer operation.</param>
        public void MoveFiles(string remoteDirectoryPath, string[] remoteFilesToTransfer, string destinationRemoteDirectoryPath, TransferOptions options)
        {
            // This mutates the caller's TransferOptions, so MoveFiles stays true on that object
            // after the call returns. A null options throws NullReferenceException here before any
            // transfer starts, even though other overloads accept null.
            options.MoveFiles = true;
            // This instance is both source and destination, so the transfer runs entirely on the
            // server.
            FileSystem.TransferFiles(this, remoteDirectoryPath, remoteFilesToTransfer, this, destinationRemoteDirectoryPath, options, 0, false);
        }

        /// <summary>Begins an asynchronous request to move remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <param name="options">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnMoveFilesCompleted"/> is called.
        /// Alternatively, the <see cref="MoveFilesCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginMoveFiles(
            string remoteDirectoryPath, string destinationRemoteDirectoryPath, TransferOptions options, AsyncCallback callback, object state)
        {
            // Unlike MoveFiles, nothing here sets options.MoveFiles. Whatever the worker needs is
            // left to the MoveFiles method id.
            return BeginAsync(
                callback, state, SftpClientMethodList.MoveFiles, remoteDirectoryPath, destinationRemoteDirectoryPath, options);
        }

        /// <summary>Begins an asynchronous request to move remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <param name="options">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginMoveFiles(
            string remoteDirectoryPath, string destinationRemoteDirectoryPath, TransferOptions options, object state)
        {
            return BeginMoveFiles(remoteDirectoryPath, destinationRemoteDirectoryPath, options, OnMoveFilesCompleted, state);
        }

        /// <summary>Begins an asynchronous request to move remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <param name="options">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginMoveFiles(string remoteDirectoryPath, string destinationRemoteDirectoryPath, TransferOptions options)
        {
            return BeginMoveFiles(remoteDirectoryPath, destinationRemoteDirectoryPath, options, OnMoveFilesCompleted, null);
        }

        /// <summary>Begins an asynchronous request to move remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <param name="searchPattern">
        /// A pattern to search for when searching for files in the local folder. The allowable
        /// syntax is as follows in the table below.
        /// Please note that the current version of GetDirectoryListing only supports
        /// * (an asterisk to match 0 or more arbitrary charecters) and ? (a question mark to match
        /// exactly 1 arbitrary charecter).
        /// <para>
        ///     <b>Character</b><b>   Meaning</b>
        ///     *               Match 0 or more characters in that position.
        ///     ?               Match exactly one character in that position.
        ///                     Treat the character following as a literal.
        ///     [amk]           Match one character within the set.
        ///                     Inside the brackets any characters are taken literally.
        ///     [a-k]           Match any character within the range.
        ///     [!a-k]          Match one character, not within the range.
        /// </para> <para>
        /// Example: C*e will match files on starting C and ending e, Ca?e matches
        /// all files that are 4 charecter long and starts with Ca, and ends with e [abc]
        /// matches files that are only 1 charecter and is a, b, and/or c
        /// </para>
        /// </param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnMoveFilesCompleted"/> is called.
        /// Alternatively, the <see cref="MoveFilesCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginMoveFiles(
            string remoteDirectoryPath, string destinationRemoteDirectoryPath, string searchPattern, AsyncCallback callback, object state)
        {
            // A pattern-based move passes no options.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.MoveFilesWithSearchPattern,
                remoteDirectoryPath,
                destinationRemoteDirectoryPath,
                searchPattern);
        }

        /// <summary>Begins an asynchronous request to move remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <param name="searchPattern">
        /// A pattern to search for when searching for files in the local folder. The allowable
        /// syntax is as follows in the table below.
        /// Please note that the current version of GetDirectoryListing only supports
        /// * (an asterisk to match 0 or more arbitrary charecters) and ? (a question mark to match
        /// exactly 1 arbitrary charecter).
        /// <para>
        ///     <b>Character</b><b>   Meaning</b>
        ///     *               Match 0 or more characters in that position.
        ///     ?               Match exactly one character in that position.
        ///                     Treat the character following as a literal.
        ///     [amk]           Match one character within the set.
        ///                     Inside the brackets any characters are taken literally.
        ///     [a-k]           Match any character within the range.
        ///     [!a-k]          Match one character, not within the range.
        /// </para> <para>
        /// Example: C*e will match files on starting C and ending e, Ca?e matches
        /// all files that are 4 charecter long and starts with Ca, and ends with e [abc]
        /// matches files that are only 1 charecter and is a, b, and/or c
        /// </para>
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginMoveFiles(string remoteDirectoryPath, string destinationRemoteDirectoryPath, string searchPattern, object state)
        {
            return BeginMoveFiles(remoteDirectoryPath, destinationRemoteDirectoryPath, searchPattern, OnMoveFilesCompleted, state);
        }

        /// <summary>Begins an asynchronous request to move remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <param name="searchPattern">
        /// A pattern to search for when searching for files in the local folder. The allowable
        /// syntax is as follows in the table below.
        /// Please note that the current version of GetDirectoryListing only supports
        /// * (an asterisk to match 0 or more arbitrary charecters) and ? (a question mark to match
        /// exactly 1 arbitrary charecter).
        /// <para>
        ///     <b>Character</b><b>   Meaning</b>
        ///     *               Match 0 or more characters in that position.
        ///     ?               Match exactly one character in that position.
        ///                     Treat the character following as a literal.
        ///     [amk]           Match one character within the set.
        ///                     Inside the brackets any characters are taken literally.
        ///     [a-k]           Match any character within the range.
        ///     [!a-k]          Match one character, not within the range.
        /// </para> <para>
        /// Example: C*e will match files on starting C and ending e, Ca?e matches
        /// all files that are 4 charecter long and starts with Ca, and ends with e [abc]
        /// matches files that are only 1 charecter and is a, b, and/or c
        /// </para>
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginMoveFiles(string remoteDirectoryPath, string destinationRemoteDirectoryPath, string searchPattern)
        {
            return BeginMoveFiles(
                remoteDirectoryPath, destinationRemoteDirectoryPath, searchPattern, OnMoveFilesCompleted, null);
        }

        /// <summary>Begins an asynchronous request to move remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="remoteFilesToTransfer">
        /// A list of remote files to move.
        /// </param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <param name="options">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnMoveFilesCompleted"/> is called.
        /// Alternatively, the <see cref="MoveFilesCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginMoveFiles(
            string remoteDirectoryPath, IFileInfo[] remoteFilesToTransfer, string destinationRemoteDirectoryPath, TransferOptions options, AsyncCallback callback, object state)
        {
            // The argument order is source directory, files, destination directory, then options.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.MoveFilesWithFileList,
                remoteDirectoryPath,
                remoteFilesToTransfer,
                destinationRemoteDirectoryPath,
                options);
        }

        /// <summary>Begins an asynchronous request to move remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="remoteFilesToTransfer">
        /// A list of remote files to move.
        /// </param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <param name="options">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginMoveFiles(
            string remoteDirectoryPath, IFileInfo[] remoteFilesToTransfer, string destinationRemoteDirectoryPath, TransferOptions options, object state)
        {
            return BeginMoveFiles(remoteDirectoryPath, remoteFilesToTransfer, destinationRemoteDirectoryPath, options, OnMoveFilesCompleted, state);
        }

        /// <summary>Begins an asynchronous request to move remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="remoteFilesToTransfer">
        /// A list of remote files to move.
        /// </param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <param name="options">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginMoveFiles(string remoteDirectoryPath, IFileInfo[] remoteFilesToTransfer, string destinationRemoteDirectoryPath, TransferOptions options)
        {
            return BeginMoveFiles(remoteDirectoryPath, remoteFilesToTransfer, destinationRemoteDirectoryPath, options, OnMoveFilesCompleted, null);
        }

        /// <summary>Begins an asynchronous request to move remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="remoteFilesToTransfer">
        /// A list of remote files to move.
        /// </param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <param name="options">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnMoveFilesCompleted"/> is called.
        /// Alternatively, the <see cref="MoveFilesCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginMoveFiles(
            string remoteDirectoryPath, string[] remoteFilesToTransfer, string destinationRemoteDirectoryPath, TransferOptions options, AsyncCallback callback, object state)
        {
            // This is the string list form of the same argument order.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.MoveFilesWithStringList,
                remoteDirectoryPath,
                remoteFilesToTransfer,
                destinationRemoteDirectoryPath,
                options);
        }

        /// <summary>Begins an asynchronous request to move remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="remoteFilesToTransfer">
        /// A list of remote files to move.
        /// </param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <param name="options">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginMoveFiles(
            string remoteDirectoryPath, string[] remoteFilesToTransfer, string destinationRemoteDirectoryPath, TransferOptions options, object state)
        {
            return BeginMoveFiles(remoteDirectoryPath, remoteFilesToTransfer, destinationRemoteDirectoryPath, options, OnMoveFilesCompleted, state);
        }

        /// <summary>Begins an asynchronous request to move remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="remoteFilesToTransfer">
        /// A list of remote files to move.
        /// </param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <param name="options">
        /// An optional set of options that control the behavior of the transfer operation.
        /// Specify null or leave unset to use default settings.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginMoveFiles(string remoteDirectoryPath, string[] remoteFilesToTransfer, string destinationRemoteDirectoryPath, TransferOptions options)
        {
            return BeginMoveFiles(remoteDirectoryPath, remoteFilesToTransfer, destinationRemoteDirectoryPath, options, OnMoveFilesCompleted, null);
        }

        /// <summary>Begins an asynchronous request to move remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnMoveFilesCompleted"/> is called.
        /// Alternatively, the <see cref="MoveFilesCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginMoveFiles(
            string remoteDirectoryPath, string destinationRemoteDirectoryPath, AsyncCallback callback, object state)
        {
            // Only two arguments are passed, so the worker gets neither options nor a pattern.
            return BeginAsync(
                callback,
                state,
                SftpClientMethodList.MoveFilesWithoutSearchPattern,
                remoteDirectoryPath,
                destinationRemoteDirectoryPath);
        }

        /// <summary>Begins an asynchronous request to move remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginMoveFiles(string remoteDirectoryPath, string destinationRemoteDirectoryPath, object state)
        {
            return BeginMoveFiles(remoteDirectoryPath, destinationRemoteDirectoryPath, OnMoveFilesCompleted, state);
        }

        /// <summary>Begins an asynchronous request to move remote files on the server.</summary>
        /// <param name="remoteDirectoryPath">The remote path of directory containing files to move.</param>
        /// <param name="destinationRemoteDirectoryPath">The destination remote directory path on the server.</param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginMoveFiles(string remoteDirectoryPath, string destinationRemoteDirectoryPath)
        {
            return BeginMoveFiles(remoteDirectoryPath, destinationRemoteDirectoryPath, OnMoveFilesCompleted, null);
        }

        /// <summary>Ends a pending asynchronous move files operation.</summary>
        /// <param name="asyncResult">An <b>IAsyncResult</b> that references a pending asynchronous operation.</param>
        public void EndMoveFiles(IAsyncResult asyncResult)
        {
            // All move variants are ended through this method and the MoveFiles id.
            EndAsync(asyncResult, SftpClientMethodList.MoveFiles);
        }

        #endregion Move async members

        #region Resume async members

        /// <summary>Occurs after a <b>BeginResumeUploadFile</b> call has been completed.</summary>
        [Description("Occurs after a BeginResumeUploadFile call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> ResumeUploadFileCompleted
        {
            // This has the same instance-level locking as the other completion events.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _resumeUploadFileCompleted += value;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _resumeUploadFileCompleted -= value;
            }
        }

        /// <summary>Raises the <b>ResumeUploadFileCompleted</b> event.</summary>
        /// <param name="asyncResult">Provides data for the <b>ResumeUploadFileCompleted</b> event.</param>
        protected virtual void OnResumeUploadFileCompleted(IAsyncResult asyncResult)
        {
            // Returning early with no subscribers skips allocating the event args. This has the
            // same effect as the nested null check in the other On...Completed methods.
            if (_resumeUploadFileCompleted == null)
            {
                return;
            }

            // When SynchronizingObject is set, BeginInvoke marshals the handler to that object's
            // thread without waiting for it to finish. Otherwise the handler runs on whichever
            // thread completed the operation.
            if (SynchronizingObject != null)
            {
                SynchronizingObject.BeginInvoke(
                    _resumeUploadFileCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
            }
            else
            {
                _resumeUploadFileCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
            }
        }

        /// <summary>Begins an asynchronous request to resume a file upload.</summary>
        /// <param name="sourceStream">The local data input stream to read data that will be written to the server.</param>
        /// <param name="remotePath">The remote path of the file to write the data.</param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnResumeUploadFileCompleted"/> is called.
        /// Alternatively, the <see cref="ResumeUploadFileCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginResumeUploadFile(Stream sourceStream, string remotePath, AsyncCallback callback, object state)
        {
            // Null is rejected here, on the calling thread, so the caller gets the exception
            // directly instead of through EndResumeUploadFile.
            if (sourceStream == null)
            {
                throw new ArgumentNullException("sourceStream", "Stream cannot be null.");
            }

            // The path is validated before BeginAsync so bad input throws synchronously.
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

            // The stream is handed over as is. It must stay open until the operation ends.
            return BeginAsync(callback, state, SftpClientMethodList.ResumeUploadFile, sourceStream, remotePath);
        }

        /// <summary>Begins an asynchronous request to resume a file upload.</summary>
        /// <param name="sourceStream">The local data input stream to read data that will be written to the server.</param>
        /// <param name="remotePath">The remote path of the file to write the data.</param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginResumeUploadFile(Stream sourceStream, string remotePath, object state)
        {
            return BeginResumeUploadFile(sourceStream, remotePath, OnResumeUploadFileCompleted, state);
        }

        /// <summary>Begins an asynchronous request to resume a file upload.</summary>
        /// <param name="sourceStream">The local data input stream to read data that will be written to the server.</param>
        /// <param name="remotePath">The remote path of the file to write the data.</param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginResumeUploadFile(Stream sourceStream, string remotePath)
        {
            return BeginResumeUploadFile(sourceStream, remotePath, OnResumeUploadFileCompleted, null);
        }

        /// <summary>Begins an asynchronous request to resume a file upload.</summary>
        /// <param name="localPath">
        /// The path of the file to upload. The file will be saved with the specified remote path.
        /// If only the file name is supplied, the path of the current local directory will be assumed.
        /// </param>
        /// <param name="remotePath">
        /// The remote path of the target file. If only a filename is supplied, the path of the current
        /// remote directory will be assumed.
        /// </param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnResumeUploadFileCompleted"/> is called.
        /// Alternatively, the <see cref="ResumeUploadFileCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginResumeUploadFile(
            string localPath, string remotePath, AsyncCallback callback, object state)
        {
            // The remote path is validated before the local one, so when both are bad the
            // exception names remotePath.
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            FileSystemPath.ValidateLocalPath(localPath, "localPath");

            // The file path form uses a separate id, ResumeUploadFile2, while EndResumeUploadFile
            // checks against ResumeUploadFile.
            return BeginAsync(
                callback, state, SftpClientMethodList.ResumeUploadFile2, localPath, remotePath);
        }

        /// <summary>Begins an asynchronous request to resume a file upload.</summary>
        /// <param name="localPath">
        /// The path of the file to upload. The file will be saved with the specified remote path.
        /// If only the file name is supplied, the path of the current local directory will be assumed.
        /// </param>
        /// <param name="remotePath">
        /// The remote path of the target file. If only a filename is supplied, the path of the current
        /// remote directory will be assumed.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>The method returns an object that references the asynchronous request.</returns>
        public IAsyncResult BeginResumeUploadFile(string localPath, string remotePath, object state)
        {
            return BeginResumeUploadFile(localPath, remotePath, OnResumeUploadFileCompleted, state);
        }

        /// <summary>Begins an asynchronous request to resume a file upload.</summary>
        /// <param name="localPath">
        /// The path of the file to upload. The file will be saved with the specified remote path.
        /// If only the file name is supplied, the path of the current local directory will be assumed.
        /// </param>
        /// <param name="remotePath">
        /// The remote path of the target file. If only a filename is supplied, the path of the current
        /// remote directory will be assumed.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginResumeUploadFile(string localPath, string remotePath)
        {
            return BeginResumeUploadFile(localPath, remotePath, OnResumeUploadFileCompleted, null);
        }

        /// <summary>Ends a pending asynchronous resume upload file operation.</summary>
        /// <param name="asyncResult">An <b>IAsyncResult</b> that references a pending asynchronous operation.</param>
        /// <returns>Returns the resume value.</returns>
        public long EndResumeUploadFile(IAsyncResult asyncResult)
        {
            // EndAsync returns object, and the cast unboxes the resume offset. If the operation
            // stored anything other than a boxed long, this throws InvalidCastException.
            return ((long)EndAsync(asyncResult, SftpClientMethodList.ResumeUploadFile));
        }

        /// <summary>Occurs after a <b>BeginResumeDownloadFile</b> call has been completed.</summary>
        [Description("Occurs after a BeginResumeDownloadFile call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> ResumeDownloadFileCompleted
        {
            // Handler changes take the lock on this instance.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _resumeDownloadFileCompleted += value;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _resumeDownloadFileCompleted -= value;
            }
        }

        /// <summary>Raises the <b>ResumeDownloadFileCompleted</b> event.</summary>
        /// <param name="asyncResult">Provides data for the <b>ResumeDownloadFileCompleted</b> event.</param>
        protected virtual void OnResumeDownloadFileCompleted(IAsyncResult asyncResult)
        {
            if (_resumeDownloadFileCompleted != null)
            {
                if (SynchronizingObject != null)
                {
                    SynchronizingObject.BeginInvoke(
                        _resumeDownloadFileCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                }
                else
                {
                    _resumeDownloadFileCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
                }
            }
        }

        /// <summary>Begins an asynchronous request to resume a file download.</summary>
        /// <param name="remotePath">The remote file.</param>
        /// <param name="localPath">
        /// The path of the local file to write the content to. This path may either
        /// be fully qualified or refer to a location on the local drive relative to
        /// the current directory. If no file exists at the specified path it will be created.
        /// </param>
        /// <param name="callback">
        /// The optional parameter is an AsyncCallback delegate that represents the callback method to invoke when the
        /// operation completes. Upon completion of this operation, <see cref="OnResumeDownloadFileCompleted"/> is called.
        /// Alternatively, the <see cref="ResumeDownloadFileCompleted"/> event can be handled directly.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginResumeDownloadFile(string remotePath, string localPath, AsyncCallback callback, object state)
        {
            // The remote path is checked first, then the local one. Both checks run synchronously
            // before any work is queued.
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            FileSystemPath.ValidateLocalPath(localPath, "localPath");

            // Resume download passes the remote path first, then the local path.
            return BeginAsync(callback, state, SftpClientMethodList.ResumeDownloadFile, remotePath, localPath);
        }

        /// <summary>Begins an asynchronous request to resume a file download.</summary>
        /// <param name="remotePath">The remote file.</param>
        /// <param name="localPath">
        /// The path of the local file to write the content to. This path may either
        /// be fully qualified or refer to a location on the local drive relative to
        /// the current directory. If no file exists at the specified path it will be created.
        /// </param>
        /// <param name="state">
        /// The optional parameter is a user-specified object that contains information about the method's
        /// invocation.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginResumeDownloadFile(string remotePath, string localPath, object state)
        {
            return BeginResumeDownloadFile(remotePath, localPath, OnResumeDownloadFileCompleted, state);
        }

        /// <summary>Begins an asynchronous request to resume a file download.</summary>
        /// <param name="remotePath">The remote file.</param>
        /// <param name="localPath">
        /// The path of the local file to write the content to. This path may either
        /// be fully qualified or refer to a location on the local drive relative to
        /// the current directory. If no file exists at the specified path it will be created.
        /// </param>
        /// <returns>An object that references the asynchronous request.</returns>
        public IAsyncResult BeginResumeDownloadFile(string remotePath, string localPath)
        {
            return BeginResumeDownloadFile(remotePath, localPath, OnResumeDownloadFileCompleted, null);
        }

        /// <summary>Ends a pending asynchronous resume download file operation.</summary>
        /// <param name="asyncResult">An <b>IAsyncResult</b> that references a pending asynchronous operation.</param>
        /// <returns>Returns the resume value.</returns>
        public long EndResumeDownloadFile(IAsyncResult asyncResult)
        {
            // The unboxing is the same as for uploads. Both resume kinds report their offset as a
            // long.
            return ((long)EndAsync(asyncResult, SftpClientMethodList.ResumeDownloadFile));
        }

        #endregion Resume async members
    }

    /// <content>
    /// Connection members.
    /// </content>
    partial class Sftp
    {
        /// <summary>Gets or sets the network socket connection factory.</summary>
        internal INetworkSocketFactory NetworkSocketFactory
        {
            get
            {
                return _factory;
            }

            set
            {
                // Writes take the lock but reads do not, so the getter can see the previous
                // factory while a set is in progress.
                lock (_sync)
                {
                    _factory = value;
                }
            }
        }

        /// <summary>Gets a value indicating the connectivity state.</summary>
        internal SftpConnectionState ConnectionState
        {
            get
            {
                // A closed state or a cleared connected flag reports failure with error code 0 and
                // never queries the session. Only a live connection pays for
                // GetConnectionStateInner.
                if (_connected == false || _state == RemoteFileSystemState.Closed)
                {
                    return new SftpConnectionState(false, 0);
                }

                // A null result means the connection checked out, so the shared Ok state is
                // returned. Otherwise the failure carries the exception's native error code.
                var exception = GetConnectionStateInner();
                return exception == null
                    ? SftpConnectionState.Ok
                    : new SftpConnectionState(false, exception.NativeErrorCode);
            }
        }

        /// <summary>Gets the client session.</summary>
        internal SshCom ClientSession
        {
            get
            {
                // The session is read under the same lock that guards the socket factory, so a
                // reader sees either the old session or the new one and never a half-set value.
                lock (_sync)
                {
                    // A null session means there is no usable connection. Callers get
                    // InvalidOperationException here instead of a NullReferenceException deeper in
                    // the call.
                    if (_session == null)
                    {
                        throw new InvalidOperationException("Not connected to the server.");
                    }

                    return _session;
                }
            }
        }

		/// <summary>Gets or sets a value indicating whether a check should be performed to verify if the directory path exists before creating a folder.</summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
		public bool CheckDirectoryPathOnCreation
		{
			// This is a plain field with no lock, so a write on one thread is not ordered against
			// reads on another.
			get { return this._checkDirectoryPathOnCreation; }
			set { this._checkDirectoryPathOnCreation = value; }
		}
    }
}
