using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using Quatezo;
using Quatezo.IO;
using Quatezo.Net;
using NorraTix.Security;

namespace NorraTix.Net
{
    public partial class Ftp : FileSystem, IRemoteFileSystem
    {
        /// <summary>
        /// Begins to asynchronously perform an DownloadFile operation.
        /// </summary>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="outputStream">The stream in which to output the server's file.</param>
        /// <param name="remoteOffset">The point on the server's file where to start the download. Use 0 to download from the beginning.</param>
        /// <param name="callback">An optional asynchronous callback, to be called when the operation completes.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndDownloadFile method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginDownloadFile(string remotePath, Stream outputStream, long remoteOffset, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            if (outputStream == null)
                throw new ArgumentNullException("outputStream", "Stream cannot be null.");
            if (remoteOffset < 0)
                throw new ArgumentOutOfRangeException("remoteOffset", remoteOffset, "Argument is out of range of valid values.");

            return BeginInvoke(callback, state, FtpMethodCache.DownloadFileToStreamMethod, new object[] { remotePath, outputStream, remoteOffset });
        }

        /// <summary>
        /// Begins to asynchronously perform an DownloadFile operation.
        /// </summary>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="outputStream">The stream in which to output the server's file.</param>
        /// <param name="remoteOffset">The point on the server's file where to start the download. Use 0 to download from the beginning.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndDownloadFile method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginDownloadFile(string remotePath, Stream outputStream, long remoteOffset, object state)
        {
            return BeginDownloadFile(remotePath, outputStream, remoteOffset, OnDownloadFileCompleted, state);
        }

        /// <summary>
        /// Begins to asynchronously perform an DownloadFile operation.
        /// </summary>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="outputStream">The stream in which to output the server's file.</param>
        /// <param name="remoteOffset">The point on the server's file where to start the download. Use 0 to download from the beginning.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginDownloadFile(string remotePath, Stream outputStream, long remoteOffset)
        {
            return BeginDownloadFile(remotePath, outputStream, remoteOffset, OnDownloadFileCompleted, null);
        }

        /// <summary>
        /// Begins to asynchronously perform an DownloadFile operation.
        /// </summary>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="localPath">The path of a local file.</param>
        /// <param name="remoteOffset">The point on the server's file where to start the download. Use 0 to download from the beginning.</param>
        /// <param name="localOffset">The point on the local file where to start the download. Use 0 to download from the beginning.</param>
        /// <param name="callback">An optional asynchronous callback, to be called when the operation completes.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndDownloadFile method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginDownloadFile(string remotePath, string localPath, long remoteOffset, long localOffset, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            FileSystemPath.ValidateLocalPath(localPath, "localPath");
            if (remoteOffset < 0)
                throw new ArgumentOutOfRangeException("remoteOffset", remoteOffset, "Argument is out of range of valid values.");
            if (localOffset < 0)
                throw new ArgumentOutOfRangeException("localOffset", localOffset, "Argument is out of range of valid values.");

            return BeginInvoke(callback, state, FtpMethodCache.DownloadFileRangeMethod, new object[] { remotePath, localPath, remoteOffset, localOffset });
        }

        /// <summary>
        /// Begins to asynchronously perform an DownloadFile operation.
        /// </summary>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="localPath">The path of a local file.</param>
        /// <param name="remoteOffset">The point on the server's file where to start the download. Use 0 to download from the beginning.</param>
        /// <param name="localOffset">The point on the local file where to start the download. Use 0 to download from the beginning.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndDownloadFile method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginDownloadFile(string remotePath, string localPath, long remoteOffset, long localOffset, object state)
        {
            return BeginDownloadFile(remotePath, localPath, remoteOffset, localOffset, OnDownloadFileCompleted, state);
        }

        /// <summary>
        /// Begins to asynchronously perform an DownloadFile operation.
        /// </summary>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="localPath">The path of a local file.</param>
        /// <param name="remoteOffset">The point on the server's file where to start the download. Use 0 to download from the beginning.</param>
        /// <param name="localOffset">The point on the local file where to start the download. Use 0 to download from the beginning.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginDownloadFile(string remotePath, string localPath, long remoteOffset, long localOffset)
        {
            return BeginDownloadFile(remotePath, localPath, remoteOffset, localOffset, OnDownloadFileCompleted, null);
        }

        /// <summary>
        /// Retrieves the result of a DownloadFile operation.
        /// </summary>
        /// <param name="asyncResult">The IAsyncResult object returned by the BeginDownloadFile method.</param>
        /// <returns>The number of bytes that have been downloaded.</returns>
        public long EndDownloadFile(IAsyncResult asyncResult)
        {
            return (long)EndInvoke(asyncResult, FtpMethodCache.DownloadFileRangeMethod);
        }

        #region AppendFileCompleted

        /// <summary>
        /// Occurs after a BeginAppendFile call has been completed.
        /// </summary>
        [Description("Occurs after a BeginAppendFile call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> AppendFileCompleted
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { appendFileCompletedHandler += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { appendFileCompletedHandler -= value; }
        }

        /// <summary>
        /// Raises the AppendFileCompleted event.
        /// </summary>
        /// <param name="asyncResult">The IAsyncResult object returned by the BeginAppendFile method.</param>
        protected virtual void OnAppendFileCompleted(IAsyncResult asyncResult)
        {
            if (appendFileCompletedHandler != null)
            {
                if (SynchronizingObject != null)
                    SynchronizingObject.BeginInvoke(appendFileCompletedHandler, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                else
                    appendFileCompletedHandler(this, new AsyncMethodCompletedEventArgs(asyncResult));
            }
        }

        #endregion

        #region BeginAppendFile - Wrappers

        /// <summary>
        /// Begins to asynchronously perform an AppendFile operation.
        /// </summary>
        /// <param name="sourceStream">The input stream.</param>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="callback">An optional asynchronous callback, to be called when the operation completes.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndAppendFile method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginAppendFile(Stream sourceStream, string remotePath, AsyncCallback callback, object state)
        {
            if (sourceStream == null)
                throw new ArgumentNullException("sourceStream", "Stream cannot be null.");
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

            return BeginInvoke(callback, state, FtpMethodCache.AppendStreamMethod, new object[] { sourceStream, remotePath, -1L });
        }

        /// <summary>
        /// Begins to asynchronously perform an AppendFile operation.
        /// </summary>
        /// <param name="sourceStream">The input stream.</param>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndAppendFile method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginAppendFile(Stream sourceStream, string remotePath, object state)
        {
            return BeginAppendFile(sourceStream, remotePath, OnAppendFileCompleted, state);
        }

        /// <summary>
        /// Begins to asynchronously perform an AppendFile operation.
        /// </summary>
        /// <param name="sourceStream">The input stream.</param>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginAppendFile(Stream sourceStream, string remotePath)
        {
            return BeginAppendFile(sourceStream, remotePath, OnAppendFileCompleted, null);
        }

        /// <summary>
        /// Begins to asynchronously perform an AppendFile operation.
        /// </summary>
        /// <param name="localPath">The path of a local file.</param>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="callback">An optional asynchronous callback, to be called when the operation completes.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndAppendFile method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginAppendFile(string localPath, string remotePath, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateLocalPath(localPath, "localPath");
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

            return BeginInvoke(callback, state, FtpMethodCache.AppendFileMethod, new object[] { localPath, remotePath, 0L, -1L });
        }

        /// <summary>
        /// Begins to asynchronously perform an AppendFile operation.
        /// </summary>
        /// <param name="localPath">The path of a local file.</param>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndAppendFile method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginAppendFile(string localPath, string remotePath, object state)
        {
            return BeginAppendFile(localPath, remotePath, OnAppendFileCompleted, state);
        }

        /// <summary>
        /// Begins to asynchronously perform an AppendFile operation.
        /// </summary>
        /// <param name="localPath">The path of a local file.</param>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginAppendFile(string localPath, string remotePath)
        {
            return BeginAppendFile(localPath, remotePath, OnAppendFileCompleted, null);
        }

        /// <summary>
        /// Begins to asynchronously perform an AppendFile operation.
        /// </summary>
        /// <param name="sourceStream">The input stream.</param>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="length">The number of bytes to append from the local file. Specify -1 to upload all that's remaining.</param>
        /// <param name="callback">An optional asynchronous callback, to be called when the operation completes.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndAppendFile method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginAppendFile(Stream sourceStream, string remotePath, long length, AsyncCallback callback, object state)
        {
            if (sourceStream == null)
                throw new ArgumentNullException("sourceStream", "Stream cannot be null.");
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            if (length < -1)
                throw new ArgumentOutOfRangeException("length", length, "Argument is out of range of valid values.");

            return BeginInvoke(callback, state, FtpMethodCache.AppendStreamMethod, new object[] { sourceStream, remotePath, length });
        }

        /// <summary>
        /// Begins to asynchronously perform an AppendFile operation.
        /// </summary>
        /// <param name="sourceStream">The input stream.</param>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="length">The number of bytes to append from the local file. Specify -1 to upload all that's remaining.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndAppendFile method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginAppendFile(Stream sourceStream, string remotePath, long length, object state)
        {
            return BeginAppendFile(sourceStream, remotePath, length, OnAppendFileCompleted, state);
        }

        /// <summary>
        /// Begins to asynchronously perform an AppendFile operation.
        /// </summary>
        /// <param name="sourceStream">The input stream.</param>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="length">The number of bytes to append from the local file. Specify -1 to upload all that's remaining.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginAppendFile(Stream sourceStream, string remotePath, long length)
        {
            return BeginAppendFile(sourceStream, remotePath, length, OnAppendFileCompleted, null);
        }

        /// <summary>
        /// Begins to asynchronously perform an AppendFile operation.
        /// </summary>
        /// <param name="localPath">The path of a local file.</param>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="localOffset">The point of the local file to start appending. Use 0 to call from the beginning.</param>
        /// <param name="length">The number of bytes to append from the local file. Specify -1 to upload all that's remaining.</param>
        /// <param name="callback">An optional asynchronous callback, to be called when the operation completes.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndAppendFile method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginAppendFile(string localPath, string remotePath, long localOffset, long length, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateLocalPath(localPath, "localPath");
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            if (localOffset < 0)
                throw new ArgumentOutOfRangeException("localOffset", localOffset, "Argument is out of range of valid values.");
            if (length < -1)
                throw new ArgumentOutOfRangeException("length", length, "Argument is out of range of valid values.");

            return BeginInvoke(callback, state, FtpMethodCache.AppendFileMethod, new object[] { localPath, remotePath, localOffset, length });
        }

        /// <summary>
        /// Begins to asynchronously perform an AppendFile operation.
        /// </summary>
        /// <param name="localPath">The path of a local file.</param>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="localOffset">The point of the local file to start appending. Use 0 to call from the beginning.</param>
        /// <param name="length">The number of bytes to append from the local file. Specify -1 to upload all that's remaining.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndAppendFile method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginAppendFile(string localPath, string remotePath, long localOffset, long length, object state)
        {
            return BeginAppendFile(localPath, remotePath, localOffset, length, OnAppendFileCompleted, state);
        }

        /// <summary>
        /// Begins to asynchronously perform an AppendFile operation.
        /// </summary>
        /// <param name="localPath">The path of a local file.</param>
        /// <param name="remotePath">The path of a file on the server.</param>
        /// <param name="localOffset">The point of the local file to start appending. Use 0 to call from the beginning.</param>
        /// <param name="length">The number of bytes to append from the local file. Specify -1 to upload all that's remaining.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginAppendFile(string localPath, string remotePath, long localOffset, long length)
        {
            return BeginAppendFile(localPath, remotePath, localOffset, length, OnAppendFileCompleted, null);
        }

        #endregion

        /// <summary>
        /// Retrieves the result of a AppendFile operation.
        /// </summary>
        /// <param name="asyncResult">The IAsyncResult object returned by the BeginAppendFile method.</param>
        /// <returns>The number of bytes that have been appended.</returns>
        public long EndAppendFile(IAsyncResult asyncResult)
        {
            return (long)EndInvoke(asyncResult, FtpMethodCache.AppendFileMethod);
        }

        #region SetFilePermissionsCompleted

        /// <summary>
        /// Occurs after a BeginSetFilePermissions call has been completed.
        /// </summary>
        [Description("Occurs after a BeginSetFilePermissions call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> SetFilePermissionsCompleted
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { setFilePermissionsCompleted += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { setFilePermissionsCompleted -= value; }
        }

        /// <summary>
        /// Raises the SetFilePermissionsCompleted event.
        /// </summary>
        /// <param name="asyncResult">The IAsyncResult object returned by the BeginSetFilePermissions method.</param>
        protected virtual void OnSetFilePermissionsCompleted(IAsyncResult asyncResult)
        {
            if (setFilePermissionsCompleted == null)
                return;
            if (SynchronizingObject != null)
                SynchronizingObject.BeginInvoke(setFilePermissionsCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
            else
                setFilePermissionsCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
        }

        #endregion

        #region BeginSetFilePermissions - Wrappers

        /// <summary>
        /// Begins to asynchronously perform an SetFilePermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <param name="callback">An optional asynchronous callback, to be called when the operation completes.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndSetFilePermissions method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetFilePermissions(string remotePath, FtpFilePermissions permissions, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

            return BeginInvoke(callback, state, FtpMethodCache.SetFilePermissionsMethod, new object[] { remotePath, permissions });
        }

        /// <summary>
        /// Begins to asynchronously perform an SetFilePermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndSetFilePermissions method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetFilePermissions(string remotePath, FtpFilePermissions permissions, object state)
        {
            return BeginSetFilePermissions(remotePath, permissions, OnSetFilePermissionsCompleted, state);
        }

        /// <summary>
        /// Begins to asynchronously perform an SetFilePermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetFilePermissions(string remotePath, FtpFilePermissions permissions)
        {
            return BeginSetFilePermissions(remotePath, permissions, OnSetFilePermissionsCompleted, null);
        }

        /// <summary>
        /// Begins to asynchronously perform an SetFilePermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <param name="callback">An optional asynchronous callback, to be called when the operation completes.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndSetFilePermissions method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetFilePermissions(string remotePath, int permissions, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

            return BeginInvoke(callback, state, FtpMethodCache.SetFilePermissionsCodeMethod, new object[] { remotePath, permissions });
        }

        /// <summary>
        /// Begins to asynchronously perform an SetFilePermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndSetFilePermissions method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetFilePermissions(string remotePath, int permissions, object state)
        {
            return BeginSetFilePermissions(remotePath, permissions, OnSetFilePermissionsCompleted, state);
        }

        /// <summary>
        /// Begins to asynchronously perform an SetFilePermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetFilePermissions(string remotePath, int permissions)
        {
            return BeginSetFilePermissions(remotePath, permissions, OnSetFilePermissionsCompleted, null);
        }

        /// <summary>
        /// Begins to asynchronously perform an SetFilePermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <param name="callback">An optional asynchronous callback, to be called when the operation completes.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndSetFilePermissions method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetFilePermissions(string remotePath, string permissions, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");

            return BeginInvoke(callback, state, FtpMethodCache.SetFilePermissionsTextMethod, new object[] { remotePath, permissions });
        }

        /// <summary>
        /// Begins to asynchronously perform an SetFilePermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndSetFilePermissions method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetFilePermissions(string remotePath, string permissions, object state)
        {
            return BeginSetFilePermissions(remotePath, permissions, OnSetFilePermissionsCompleted, state);
        }

        /// <summary>
        /// Begins to asynchronously perform an SetFilePermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetFilePermissions(string remotePath, string permissions)
        {
            return BeginSetFilePermissions(remotePath, permissions, OnSetFilePermissionsCompleted, null);
        }

        #endregion

        /// <summary>
        /// Retrieves the result of a SetFilePermissions operation.
        /// </summary>
        /// <param name="asyncResult">The IAsyncResult object returned by the BeginSetFilePermissions method.</param>
        public void EndSetFilePermissions(IAsyncResult asyncResult)
        {
            EndInvoke(asyncResult, FtpMethodCache.SetFilePermissionsMethod);
        }

        #region GetServerTimeDifferenceCompleted

        /// <summary>
        /// Occurs after a BeginGetServerTimeDifference call has been completed.
        /// </summary>
        [Description("Occurs after a BeginGetServerTimeDifference call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> GetServerTimeDifferenceCompleted
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { getServerTimeDifferenceCompleted += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { getServerTimeDifferenceCompleted -= value; }
        }

        /// <summary>
        /// Raises the GetServerTimeDifferenceCompleted event.
        /// </summary>
        /// <param name="asyncResult">The IAsyncResult object returned by the BeginGetServerTimeDifference method.</param>
        protected virtual void OnGetServerTimeDifferenceCompleted(IAsyncResult asyncResult)
        {
            if (getServerTimeDifferenceCompleted == null)
                return;
            if (SynchronizingObject != null)
                SynchronizingObject.BeginInvoke(getServerTimeDifferenceCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
            else
                getServerTimeDifferenceCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
        }

        #endregion

        #region BeginGetServerTimeDifference - Wrappers

        /// <summary>
        /// Begins to asynchronously perform an GetServerTimeDifference operation.
        /// </summary>
        /// <param name="callback">An optional asynchronous callback, to be called when the operation completes.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndGetServerTimeDifference method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginGetServerTimeDifference(AsyncCallback callback, object state)
        {
            return BeginInvoke(callback, state, FtpMethodCache.GetServerTimeDifferenceMethod, new object[0]);
        }

        /// <summary>
        /// Begins to asynchronously perform an GetServerTimeDifference operation.
        /// </summary>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndGetServerTimeDifference method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginGetServerTimeDifference(object state)
        {
            return BeginGetServerTimeDifference(OnGetServerTimeDifferenceCompleted, state);
        }

        /// <summary>
        /// Begins to asynchronously perform an GetServerTimeDifference operation.
        /// </summary>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginGetServerTimeDifference()
        {
            return BeginGetServerTimeDifference(OnGetServerTimeDifferenceCompleted, null);
        }

        #endregion

        /// <summary>
        /// Retrieves the result of a GetServerTimeDifference operation.
        /// </summary>
        /// <param name="asyncResult">The IAsyncResult object returned by the BeginGetServerTimeDifference method.</param>
        /// <returns>The time difference between this server and a client PC.</returns>
        public TimeSpan EndGetServerTimeDifference(IAsyncResult asyncResult)
        {
            return (TimeSpan)EndInvoke(asyncResult, FtpMethodCache.GetServerTimeDifferenceMethod);
        }

        #region SetMultipleFilesPermissionsCompleted

        /// <summary>
        /// Occurs after a BeginSetMultipleFilesPermissions call has been completed.
        /// </summary>
        [Description("Occurs after a BeginSetMultipleFilesPermissions call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> SetMultipleFilesPermissionsCompleted
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { setMultipleFilesPermissionsCompleted += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { setMultipleFilesPermissionsCompleted -= value; }
        }

        /// <summary>
        /// Raises the SetMultipleFilesPermissionsCompleted event.
        /// </summary>
        /// <param name="asyncResult">The IAsyncResult object returned by the BeginSetMultipleFilesPermissions method.</param>
        protected virtual void OnSetMultipleFilesPermissionsCompleted(IAsyncResult asyncResult)
        {
            if (setMultipleFilesPermissionsCompleted == null)
                return;
            if (SynchronizingObject != null)
                SynchronizingObject.BeginInvoke(setMultipleFilesPermissionsCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
            else
                setMultipleFilesPermissionsCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
        }

        #endregion

        #region BeginSetMultipleFilesPermissions - Wrappers

        /// <summary>
        /// Begins to asynchronously perform an SetMultipleFilesPermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        /// <param name="searchCondition">A SearchCondition object defining the search criteria.</param>
        /// <param name="callback">An optional asynchronous callback, to be called when the operation completes.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndSetFilePermissions method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetMultipleFilesPermissions(string remotePath, FtpFilePermissions permissions, bool recursive, SearchCondition searchCondition, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateRemotePathCanBeEmpty(remotePath, "remotePath");

            return BeginInvoke(callback, state, FtpMethodCache.SetMultipleFilesPermissionsMethod, new object[] { remotePath, permissions, recursive, searchCondition });
        }

        /// <summary>
        /// Begins to asynchronously perform an SetMultipleFilesPermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        /// <param name="searchCondition">A SearchCondition object defining the search criteria.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndSetFilePermissions method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetMultipleFilesPermissions(string remotePath, FtpFilePermissions permissions, bool recursive, SearchCondition searchCondition, object state)
        {
            return BeginSetMultipleFilesPermissions(remotePath, permissions, recursive, searchCondition, OnSetMultipleFilesPermissionsCompleted, state);
        }

        /// <summary>
        /// Begins to asynchronously perform an SetMultipleFilesPermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        /// <param name="searchCondition">A SearchCondition object defining the search criteria.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetMultipleFilesPermissions(string remotePath, FtpFilePermissions permissions, bool recursive, SearchCondition searchCondition)
        {
            return BeginSetMultipleFilesPermissions(remotePath, permissions, recursive, searchCondition, OnSetMultipleFilesPermissionsCompleted, null);
        }

        /// <summary>
        /// Begins to asynchronously perform an SetMultipleFilesPermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        /// <param name="searchCondition">A SearchCondition object defining the search criteria.</param>
        /// <param name="callback">An optional asynchronous callback, to be called when the operation completes.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndSetFilePermissions method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetMultipleFilesPermissions(string remotePath, int permissions, bool recursive, SearchCondition searchCondition, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateRemotePathCanBeEmpty(remotePath, "remotePath");

            return BeginInvoke(callback, state, FtpMethodCache.SetMultipleFilesPermissionsCodeMethod, new object[] { remotePath, permissions, recursive, searchCondition });
        }

        /// <summary>
        /// Begins to asynchronously perform an SetMultipleFilesPermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        /// <param name="searchCondition">A SearchCondition object defining the search criteria.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndSetFilePermissions method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetMultipleFilesPermissions(string remotePath, int permissions, bool recursive, SearchCondition searchCondition, object state)
        {
            return BeginSetMultipleFilesPermissions(remotePath, permissions, recursive, searchCondition, OnSetMultipleFilesPermissionsCompleted, state);
        }

        /// <summary>
        /// Begins to asynchronously perform an SetMultipleFilesPermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        /// <param name="searchCondition">A SearchCondition object defining the search criteria.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetMultipleFilesPermissions(string remotePath, int permissions, bool recursive, SearchCondition searchCondition)
        {
            return BeginSetMultipleFilesPermissions(remotePath, permissions, recursive, searchCondition, OnSetMultipleFilesPermissionsCompleted, null);
        }

        /// <summary>
        /// Begins to asynchronously perform an SetMultipleFilesPermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        /// <param name="searchCondition">A SearchCondition object defining the search criteria.</param>
        /// <param name="callback">An optional asynchronous callback, to be called when the operation completes.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndSetFilePermissions method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetMultipleFilesPermissions(string remotePath, string permissions, bool recursive, SearchCondition searchCondition, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateRemotePathCanBeEmpty(remotePath, "remotePath");

            return BeginInvoke(callback, state, FtpMethodCache.SetMultipleFilesPermissionsTextMethod, new object[] { remotePath, permissions, recursive, searchCondition });
        }

        /// <summary>
        /// Begins to asynchronously perform an SetMultipleFilesPermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        /// <param name="searchCondition">A SearchCondition object defining the search criteria.</param>
        /// <param name="state">An object that you define to refer to this async operation throughout it's lifecycle. This object will be returned by the EndSetFilePermissions method.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetMultipleFilesPermissions(string remotePath, string permissions, bool recursive, SearchCondition searchCondition, object state)
        {
            return BeginSetMultipleFilesPermissions(remotePath, permissions, recursive, searchCondition, OnSetMultipleFilesPermissionsCompleted, state);
        }

        /// <summary>
        /// Begins to asynchronously perform an SetMultipleFilesPermissions operation.
        /// </summary>
        /// <param name="remotePath">The path of a file or a directory on the server.</param>
        /// <param name="permissions">The file permissions to set.</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        /// <param name="searchCondition">A SearchCondition object defining the search criteria.</param>
        /// <returns>An IAsyncResult object that references the asynchronous operation.</returns>
        public IAsyncResult BeginSetMultipleFilesPermissions(string remotePath, string permissions, bool recursive, SearchCondition searchCondition)
        {
            return BeginSetMultipleFilesPermissions(remotePath, permissions, recursive, searchCondition, OnSetMultipleFilesPermissionsCompleted, null);
        }

        #endregion

        /// <summary>
        /// Retrieves the result of a SetMultipleFilesPermissions operation.
        /// </summary>
        /// <param name="asyncResult">The IAsyncResult object returned by the BeginSetMultipleFilesPermissions method.</param>
        public void EndSetMultipleFilesPermissions(IAsyncResult asyncResult)
        {
            EndInvoke(asyncResult, FtpMethodCache.SetMultipleFilesPermissionsMethod);
        }

        /// <summary>
        /// Transfer files from the FTP server using either ASCII, EBCDIC or Binary <see cref="T:NorraTix.Net.FtpTransferType" />.
        /// </summary>
        /// <param name="transferType">ASCII, EBCDIC or Binary.</param>
        public void SetActiveTransferType(FtpTransferType transferType)
        {
            Lock();
            try
            {
                EnsureConnected();
                SetTransferType(transferType);
            }
            finally { Unlock(); }
        }

        /// <summary>
        /// Returns the time difference between this server and a client PC.
        /// </summary>
        /// <returns>The time difference between this server and a client PC.</returns>
        public TimeSpan GetServerTimeDifference()
        {
            EnsureConnected();

            // Create a temporary file and upload it.
            string path = Path.GetTempFileName();
            StreamWriter writer = new StreamWriter(path, true);
            TraceEvent(TraceEventType.Verbose, FtpTraceCategory.Common, "This is a temp file was uploaded by the UltimateFtp component\r\nThe file is used to compute the time difference between this server and a client PC and should be deleted within seconds.\r\nThe user who uploaded it was ", new object[] { userName, " at ", DateTime.Now.ToLongTimeString(), " (client time)." });
            writer.Close();
            try
            {
                string remotePath = Path.GetFileName(path);

                // Upload the file to the remote side
                UploadFile(path, remotePath);
                try
                {
                    // Communicate with the server directly in order not to mix the flow.
                    Lock();
                    // Take the time on our side.
                    DateTime clientTime = DateTime.Now;
                    // Retrieves the "last write time" of that file from the server.
                    // RawResponse = "213" WHITESPACE date WHITESPACE time SEPARATOR remote_path NEWLINE
                    WriteCommand("MDTM " + remotePath);
                    FtpResponse response = ReadResponse(2);
                    DateTime serverTime = FtpResponseParser.ParseModifiedTime(response.RawResponse);
                    return clientTime - serverTime;
                }
                finally
                {
                    Unlock();
                    DeleteFile(remotePath);
                }
            }
            catch { throw new FtpException("Operation is not supported", FtpExceptionStatus.OperationFailed); }
            finally { File.Delete(path); }
        }

        /// <summary>
        /// Set a file's permissions.
        /// </summary>
        /// <param name="remotePath">The path of the file or directory on the FTP server.</param>
        /// <param name="permissions">The permissions to set.</param>
        public void SetFilePermissions(string remotePath, FtpFilePermissions permissions)
        {
            SetFilePermissions(remotePath, Convert.ToString((uint)permissions, 16));
        }

        /// <summary>
        /// Set a file's permissions.
        /// </summary>
        /// <param name="remotePath">The path of the file or directory on the FTP server.</param>
        /// <param name="permissions">The permissions to set, such as 755.</param>
        public void SetFilePermissions(string remotePath, string permissions)
        {
            FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
            if (permissions == null) throw new ArgumentNullException("permissions");
            if (permissions.Length == 0) throw new ArgumentException("Permissions string cannot be empty.", "permissions");
            if (permissions.IndexOfAny(new[] { '\r', '\n' }) >= 0 || (remotePath != null && remotePath.IndexOfAny(new[] { '\r', '\n' }) >= 0))
                throw new ArgumentException("Line breaks are not allowed in a command argument.");

            Lock();
            try
            {
                try
                {
                    EnsureConnected();
                    // Send the command to set it's permissions.
                    WriteCommand("SITE CHMOD " + permissions + " " + remotePath);
                    // If the response is a positive completion the command executed properly.
                    if (ReadResponse(0).codeGroup != 2)
                        throw new FtpException("The requested operation is not supported.", FtpExceptionStatus.OperationFailed);
                }
                catch (Exception e)
                {
                    ProcessException(e);
                    throw;
                }
            }
            finally
            {
                Unlock();
            }
        }

        /// <summary>
        /// Set a file's permissions.
        /// </summary>
        /// <param name="remotePath">The path of the file or directory on the FTP server.</param>
        /// <param name="permissions">The permissions to set, such as 0x755: an octal digit in each hexadecimal digit, as in <see cref="FtpFilePermissions"/>.</param>
        public void SetFilePermissions(string remotePath, int permissions)
        {
            SetFilePermissions(remotePath, Convert.ToString(permissions, 16));
        }

        /// <summary>
        /// Set the permissions of multiple files.
        /// </summary>
        /// <param name="remotePath">The path of the file or directory on the FTP server.</param>
        /// <param name="permissions">The permissions to set.</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        public void SetMultipleFilesPermissions(string remotePath, FtpFilePermissions permissions, bool recursive)
        {
            SetMultipleFilesPermissions(remotePath, permissions, recursive, null);
        }

        /// <summary>
        /// Set the permissions of multiple files.
        /// </summary>
        /// <param name="remotePath">The path of the file or directory on the FTP server.</param>
        /// <param name="permissions">The permissions to set.</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        /// <param name="searchCondition">A candidate <see cref="SearchCondition" />, or <b>null</b> if none is needed.</param>
        public void SetMultipleFilesPermissions(string remotePath, FtpFilePermissions permissions, bool recursive, SearchCondition searchCondition)
        {
            SetMultipleFilesPermissions(remotePath, (int)permissions, recursive, searchCondition);
        }

        /// <summary>
        /// Set the permissions of multiple files.
        /// </summary>
        /// <param name="remotePath">The path of the file or directory on the FTP server.</param>
        /// <param name="permissions">The permissions to set.</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        public void SetMultipleFilesPermissions(string remotePath, int permissions, bool recursive)
        {
            SetMultipleFilesPermissions(remotePath, permissions, recursive, null);
        }

        /// <summary>
        /// Set the permissions of multiple files.
        /// </summary>
        /// <param name="remotePath">The path of the file or directory on the FTP server.</param>
        /// <param name="permissions">The permissions to set.</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        /// <param name="searchCondition">A candidate <see cref="SearchCondition" />, or <b>null</b> if none is needed.</param>
        public void SetMultipleFilesPermissions(string remotePath, int permissions, bool recursive, SearchCondition searchCondition)
        {
            SetMultipleFilesPermissions(remotePath, Convert.ToString(permissions, 16), recursive, searchCondition);
        }

        /// <summary>
        /// Set the permissions of multiple files.
        /// </summary>
        /// <param name="remotePath">The path of the file or directory on the FTP server.</param>
        /// <param name="permissions">The permissions to set, such as "755".</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        public void SetMultipleFilesPermissions(string remotePath, string permissions, bool recursive)
        {
            SetMultipleFilesPermissions(remotePath, permissions, recursive, null);
        }

        /// <summary>
        /// Set the permissions of multiple files.
        /// </summary>
        /// <param name="remotePath">The path of the file or directory on the FTP server.</param>
        /// <param name="permissions">The permissions to set, such as "755".</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        /// <param name="searchCondition">A candidate <see cref="SearchCondition" />, or <b>null</b> if none is needed.</param>
        public void SetMultipleFilesPermissions(string remotePath, string permissions, bool recursive, SearchCondition searchCondition)
        {
            FileSystemPath.ValidateRemotePathCanBeEmpty(remotePath, "remotePath");

            string currentDir = null;
            if (ChangeDirectoryBeforeListing || ChangeDirectoryBeforeFileOperation)
                currentDir = GetCurrentDirectory();

            if (!IsPathRooted(remotePath))
            {
                if (currentDir == null)
                    currentDir = GetCurrentDirectory();
                remotePath = FileSystemPath.Combine(currentDir, remotePath);
            }

            BeginLoop();
            try
            {
                ApplyPermissionsRecursively(currentDir, remotePath, permissions, recursive, searchCondition);

                // If Searchcondition is null and we're not at the top of the path, do the top folder too.
                if (searchCondition == null && remotePath != "/")
                    SetFilePermissions(remotePath, permissions);
            }
            catch
            {
                if (ChangeDirectoryBeforeFileOperation || ChangeDirectoryBeforeListing)
                {
                    try { SetCurrentDirectory(currentDir); }
                    catch { }
                }
                throw;
            }
            finally { EndLoop(); }
        }

        /// <summary>
        /// The internal routine for the Set*Permissions functions.
        /// </summary>
        /// <param name="originalPath">The directory in which we started execution.</param>
        /// <param name="remotePath">The path of the file or directory on the FTP server.</param>
        /// <param name="permissions">The permissions to set, such as "755".</param>
        /// <param name="recursive"><b>true</b> to perform the operation recursively (i.e. include subdirectories), <b>false</b> otherwise.</param>
        /// <param name="searchCondition">A candidate <see cref="SearchCondition" />, or <b>null</b> if none is needed.</param>
        private void ApplyPermissionsRecursively(string originalPath, string remotePath, string permissions, bool recursive, SearchCondition searchCondition)
        {
            IFileInfoCollection files;

            // If we don't need to cd we can use the same operation
            if (ChangeDirectoryBeforeListing || ChangeDirectoryBeforeFileOperation)
            {
                SetCurrentDirectory(remotePath);
                files = ListDirectory(searchCondition, recursive);
            }
            else
            {
                files = ListDirectory(remotePath, searchCondition, recursive);
            }
            foreach (FtpFileInfo file in files)
            {
                // Check for abort
                CheckForCancelation();

                string path = FileSystemPath.Combine(remotePath, file.Name);
                if (file.IsFile)
                {
                    // It's a file.
                    if (ChangeDirectoryBeforeFileOperation)
                        SetFilePermissions(file.Name, permissions);
                    else
                        SetFilePermissions(path, permissions);
                }
                else if (recursive && file.IsDirectory)
                {
                    // It's a directory. Let's step into it.
                    ApplyPermissionsRecursively(remotePath, path, permissions, true, searchCondition);

                    // Now that we're stepping out of this directory, we can set its permissions.
                    if (ChangeDirectoryBeforeFileOperation)
                        SetFilePermissions(file.Name, permissions);
                    else
                        SetFilePermissions(path, permissions);
                }
            }

            // Get back to our original position
            if (ChangeDirectoryBeforeListing || ChangeDirectoryBeforeFileOperation)
                SetCurrentDirectory(originalPath);
        }

        #region Events

        #region CommandResponse
        /// <summary>
        /// Occurs when a command is sent to the server.
        /// </summary>
        [Description("Occurs when a command is sent to the server.")]
        public event CommandResponseEventHandler CommandResponse
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { commandResponseHandler += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { commandResponseHandler -= value; }
        }
        #endregion

        #region Listing
        /// <summary>
        /// Occurs when a file and directory listing item is received by the ListDirectory, ListRawName or ListName methods.
        /// </summary>
        [Description("Occurs when a file and directory listing item is received by the ListDirectory, ListRawName or ListName methods.")]
        public event FtpListingEventHandler Listing
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { listingHandler += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { listingHandler -= value; }
        }
        #endregion

        #region StateChanged
        /// <summary>
        /// Occurs when the state of the Ftp object is changed.
        /// </summary>
        [Description("Occurs when the state of the Ftp object is changed.")]
        public event RemoteFileSystemStateChangedEventHandler StateChanged
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { stateChangedHandler += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { stateChangedHandler -= value; }
        }
        #endregion

        #region CertificateReceived
        /// <summary>
        /// Occurs when an FTP server's certificate was received and verified.
        /// </summary>
        [Description("Occurs when an FTP server's certificate was received and verified.")]
        public event CertificateReceivedEventHandler CertificateReceived
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { certificateReceivedHandler += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { certificateReceivedHandler -= value; }
        }
        #endregion

        #region CertificateRequired
        /// <summary>
        /// Occurs when a client certificate is required by the FTP server, or the one provided was not accepted.
        /// </summary>
        [Description("Occurs when a client certificate is required by the FTP server, or the one provided was not accepted.")]
        public event CertificateRequiredEventHandler CertificateRequired
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { certificateRequiredHandler += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { certificateRequiredHandler -= value; }
        }
        #endregion

        #endregion

        #region Event Wrappers

        #region OnStateChanged
        /// <summary>
        /// Raises the StateChanged event.
        /// </summary>
        /// <param name="e">Event argument.</param>
        protected virtual void OnStateChanged(RemoteFileSystemStateChangedEventArgs e)
        {
            if (stateChangedHandler != null)
                stateChangedHandler(this, e);
        }
        #endregion

        #region OnCommandResponse
        /// <summary>
        /// Raises the CommandResponse event.
        /// </summary>
        /// <param name="e">Event argument.</param>
        protected virtual void OnCommandResponse(CommandResponseEventArgs e)
        {
            if (commandResponseHandler != null)
                commandResponseHandler(this, e);
        }
        #endregion

        #region OnCertificateReceived
        /// <summary>
        /// Raises the CertificateReceived event.
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event argument.</param>
        protected virtual void OnCertificateReceived(object sender, CertificateReceivedEventArgs e)
        {
            // Without a handler, Accept stays as the framework's check left it.
            if (certificateReceivedHandler != null)
                certificateReceivedHandler(this, e);
        }
        #endregion

        #region OnCertificateRequired
        /// <summary>
        /// Raises the CertificateRequired event.
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event argument.</param>
        protected virtual void OnCertificateRequired(object sender, CertificateRequiredEventArgs e)
        {
           if (certificateRequiredHandler != null)
                certificateRequiredHandler(this, e);
        }
        #endregion

        #endregion

        /// <summary>
        /// Retrieves the connection parameters object.
        /// </summary>
        /// <returns>The connection parameters object.</returns>
        public object[] GetConnectionParameters()
        {
            return connectionParameters;
        }

        /// <summary>
        /// Retrieves the authentication parameters object.
        /// </summary>
        /// <returns>The authentication parameters object.</returns>
        public object[] GetAuthenticationParameters()
        {
            return authParameters;
        }
    }
}
