/*
 * Holds the delegate lists behind the Sftp events. Each add or remove accessor combines into its
 * field under MethodImplOptions.Synchronized, and each raiser invokes its field only when it is
 * non-null.
 */
using System;

namespace Quatezo.Net
{
    /// <content>
    /// The delegate fields behind the events that Sftp.AsyncTransfers.cs, Sftp.FileSystem.cs and Sftp.AsyncMethods.cs declare.
    /// </content>
    partial class Sftp
    {
        private EventHandler<AsyncMethodCompletedEventArgs> _uploadFilesCompleted;
        private EventHandler<AsyncMethodCompletedEventArgs> _downloadFilesCompleted;
        private EventHandler<AsyncMethodCompletedEventArgs> _moveFilesCompleted;
        private EventHandler<AsyncMethodCompletedEventArgs> _resumeUploadFileCompleted;
        private EventHandler<AsyncMethodCompletedEventArgs> _resumeDownloadFileCompleted;
        /// <summary>
        /// OnSetMultipleFilesAttributesCompleted is the default callback for the
        /// BeginSetMultipleFilesAttributes overloads that take none. It posts this handler through
        /// SynchronizingObject.BeginInvoke when one is set, and otherwise calls it directly.
        /// </summary>
        private EventHandler<AsyncMethodCompletedEventArgs> _setMultipleFilesAttributesCompleted;
        private BannerEventHandler _banner;
        /// <summary>
        /// When no handler is attached, OnHostKeyVerifying sets Accept to true, so the host key is
        /// accepted without any check.
        /// </summary>
        private HostKeyVerifyingEventHandler _hostKeyVerifying;
        /// <summary>
        /// Clone assigns this field, _hostKeyVerifying and _passwordChangeRequest straight to the
        /// new instance.
        /// </summary>
        private CommandResponseEventHandler _commandResponse;
        private SftpListingEventHandler _listing;
        private Quatezo.IO.RemoteFileSystemStateChangedEventHandler _stateChanged;
        private PasswordChangeRequestEventHandler _passwordChangeRequest;
        private EventHandler<AsyncMethodCompletedEventArgs> _connectCompleted;
        private EventHandler<AsyncMethodCompletedEventArgs> _disconnectCompleted;
        private EventHandler<AsyncMethodCompletedEventArgs> _downloadFileCompleted;
        private EventHandler<AsyncMethodCompletedEventArgs> _authenticateCompleted;
        private EventHandler<AsyncMethodCompletedEventArgs> _uploadFileCompleted;
        private EventHandler<AsyncMethodCompletedEventArgs> _getSymlinkPathCompleted;
        private EventHandler<AsyncMethodCompletedEventArgs> _getServerTimeDifferenceCompleted;
        private EventHandler<AsyncMethodCompletedEventArgs> _setFileAttributesCompleted;
    }
}
