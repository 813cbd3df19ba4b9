using System;

namespace Quatezo.Net
{
    /// <content>
    /// The delegate fields behind the events that Sftp.AsyncTransfers.cs, Sftp.FileSystem.cs and Sftp.AsyncMethods.cs declare.
    /// </content>
    partial class Sftp
    {
        private EventHandler<AsyncMethodCompletedEventArgs> a;  // UploadFilesCompleted
        private EventHandler<AsyncMethodCompletedEventArgs> b;  // DownloadFilesCompleted
        private EventHandler<AsyncMethodCompletedEventArgs> c;  // MoveFilesCompleted
        private EventHandler<AsyncMethodCompletedEventArgs> d;  // ResumeUploadFileCompleted
        private EventHandler<AsyncMethodCompletedEventArgs> f;  // ResumeDownloadFileCompleted
        private EventHandler<AsyncMethodCompletedEventArgs> g;  // SetMultipleFilesAttributesCompleted
        private BannerEventHandler h;
        private HostKeyVerifyingEventHandler i;
        private CommandResponseEventHandler j;
        private SftpListingEventHandler k;
        private Quatezo.IO.RemoteFileSystemStateChangedEventHandler l;
        private PasswordChangeRequestEventHandler m;
        private EventHandler<AsyncMethodCompletedEventArgs> n;  // ConnectCompleted
        private EventHandler<AsyncMethodCompletedEventArgs> o;  // DisconnectCompleted
        private EventHandler<AsyncMethodCompletedEventArgs> p;  // DownloadFileCompleted
        private EventHandler<AsyncMethodCompletedEventArgs> q;  // AuthenticateCompleted
        private EventHandler<AsyncMethodCompletedEventArgs> r;  // UploadFileCompleted
        private EventHandler<AsyncMethodCompletedEventArgs> t;  // GetSymlinkPathCompleted
        private EventHandler<AsyncMethodCompletedEventArgs> u;  // GetServerTimeDifferenceCompleted
        private EventHandler<AsyncMethodCompletedEventArgs> v;  // SetFileAttributesCompleted
    }
}
