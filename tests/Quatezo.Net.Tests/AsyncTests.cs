/*
 * Exercises the asynchronous Begin/End methods of Sftp against the test server. A QueueInvoker set
 * as SynchronizingObject holds each completion until the test calls RunNext. This lets Completed
 * check, on the test thread, that the Completed event carries the same IAsyncResult that Begin
 * returned, before End is called. xUnit creates a fresh instance for each test, so the Tree
 * fixtures and the session are new each time, and Dispose closes them. Remote paths can also be
 * read through System.IO, which is how the results are checked. Other tests cover End given the
 * wrong result, failures wrapped in FileOperationException, and cancelling an upload from a
 * Progress handler.
 */
using System;
using System.IO;
using System.Reflection;
using System.Threading;
using Quatezo.IO;
using Xunit;

namespace Quatezo.Net.Tests
{
    public class AsyncTests : IDisposable
    {
        readonly Tree local = new Tree();
        readonly Tree remote = new Tree(remote: true);
        readonly Sftp sftp = new Sftp();
        readonly QueueInvoker invoker = new QueueInvoker();
        /// <summary>
        /// Written by Record from whichever Completed event fires. Completed clears completed
        /// before each call, so a stale result from an earlier call cannot satisfy its check.
        /// </summary>
        IAsyncResult completed;
        int completedThread;

        public void Dispose()
        {
            sftp.Disconnect();
            local.Dispose();
            remote.Dispose();
        }

        void Record(object sender, AsyncMethodCompletedEventArgs e)
        {
            completed = e.AsyncResult;
            completedThread = Thread.CurrentThread.ManagedThreadId;
        }

        // Starts a call, runs its completed event on this thread and hands its result to End.
        IAsyncResult Completed(Func<IAsyncResult> begin)
        {
            completed = null;
            IAsyncResult started = begin();
            // Runs the queued completion, which raises the Completed event through Record on this
            // thread rather than on a worker thread.
            invoker.RunNext();
            Assert.Same(started, completed);
            Assert.Equal(Thread.CurrentThread.ManagedThreadId, completedThread);
            return completed;
        }

        [Fact]
        public void EachBeginEndPairCompletesThroughTheSynchronizingObject()
        {
            // Calls Sftp's non-public static ValidateMethods through reflection and requires it to
            // return an empty string before any pair is exercised.
            Assert.Equal("", typeof(Sftp).GetMethod("ValidateMethods", BindingFlags.Static | BindingFlags.NonPublic).Invoke(null, null));
            sftp.SynchronizingObject = invoker;
            sftp.ConnectCompleted += Record;
            sftp.AuthenticateCompleted += Record;
            sftp.UploadFileCompleted += Record;
            sftp.DownloadFileCompleted += Record;
            sftp.UploadFilesCompleted += Record;
            sftp.DownloadFilesCompleted += Record;
            sftp.MoveFilesCompleted += Record;
            sftp.ResumeUploadFileCompleted += Record;
            sftp.ResumeDownloadFileCompleted += Record;
            sftp.GetSymlinkPathCompleted += Record;
            sftp.GetServerTimeDifferenceCompleted += Record;
            sftp.SetFileAttributesCompleted += Record;
            sftp.SetMultipleFilesAttributesCompleted += Record;
            sftp.DisconnectCompleted += Record;
            local.Write("a.txt", "alpha");
            local.Write("dir/b.txt", "beta");
            remote.Dir("moved");
            // Creates a symbolic link to a.txt on the server side; GetSymlinkPath reads it back
            // near the end of the test.
            TestServer.Run("ln", "-s " + remote["a.txt"] + " " + remote["link"]);

            sftp.EndConnect(Completed(() => sftp.BeginConnect(TestServer.Host, TestServer.Port, "connect")));
            // The third BeginConnect argument comes back as the AsyncState of the completed
            // result.
            Assert.Equal("connect", completed.AsyncState);
            sftp.EndAuthenticate(Completed(() => sftp.BeginAuthenticate(TestServer.User, TestServer.Password)));
            // Each transfer End returns the byte count; "alpha" is 5 bytes.
            Assert.Equal(5, sftp.EndUploadFile(Completed(() => sftp.BeginUploadFile(local["a.txt"], remote["a.txt"]))));
            var output = new MemoryStream();
            Assert.Equal(5, sftp.EndDownloadFile(Completed(() => sftp.BeginDownloadFile(remote["a.txt"], output))));
            // Uploads dir to up, downloads its *.txt files into down, then moves them into moved;
            // the two asserts below check both ends.
            sftp.EndUploadFiles(Completed(() => sftp.BeginUploadFiles(local["dir"], remote["up"], new TransferOptions())));
            sftp.EndDownloadFiles(Completed(() => sftp.BeginDownloadFiles(remote["up"], local["down"], "*.txt")));
            sftp.EndMoveFiles(Completed(() => sftp.BeginMoveFiles(remote["up"], remote["moved"], "*.txt")));
            Assert.Equal("beta", local.Read("down/b.txt"));
            Assert.Equal("beta", remote.Read("moved/b.txt"));

            local.Write("long.txt", "alpha and more");
            // Remote a.txt holds 5 bytes and local long.txt holds 14, so resuming sends only the
            // remaining 14 - 5 = 9 bytes.
            Assert.Equal(9, sftp.EndResumeUploadFile(Completed(() => sftp.BeginResumeUploadFile(local["long.txt"], remote["a.txt"]))));
            // Now remote a.txt holds 14 bytes and local a.txt still holds 5, so 9 bytes come back
            // and the local file becomes the full text.
            Assert.Equal(9, sftp.EndResumeDownloadFile(Completed(() => sftp.BeginResumeDownloadFile(remote["a.txt"], local["a.txt"]))));
            Assert.Equal("alpha and more", local.Read("a.txt"));
            Assert.Equal(remote["a.txt"], sftp.EndGetSymlinkPath(Completed(() => sftp.BeginGetSymlinkPath(remote["link"]))));
            Assert.True(Math.Abs(sftp.EndGetServerTimeDifference(Completed(() => sftp.BeginGetServerTimeDifference())).TotalMinutes) < 1);
            var readOnly = new SftpFileAttributes { Permissions = SftpFilePermissions.OwnerRead };
            sftp.EndSetFileAttributes(Completed(() => sftp.BeginSetFileAttributes(remote["a.txt"], readOnly)));
            // Owner read alone maps back to FileAttributes.ReadOnly.
            Assert.Equal(FileAttributes.ReadOnly, sftp.GetFileInfo(remote["a.txt"]).Attributes);
            var readOnlyTree = new SftpFileAttributes { Permissions = SftpFilePermissions.OwnerRead | SftpFilePermissions.OwnerExecute };
            // Applied to moved with the true argument, the attributes reach moved/b.txt; read plus
            // execute still reports ReadOnly.
            sftp.EndSetMultipleFilesAttributes(Completed(() => sftp.BeginSetMultipleFilesAttributes(remote["moved"], readOnlyTree, true, null)));
            Assert.Equal(FileAttributes.ReadOnly, sftp.GetFileInfo(remote["moved/b.txt"]).Attributes);
            sftp.EndDisconnect(Completed(() => sftp.BeginDisconnect()));
            Assert.False(sftp.IsConnected);
        }

        [Fact]
        public void EndTakesOnlyTheResultOfItsOwnBegin()
        {
            // Null callback and state. The result is first handed to the wrong End, and the
            // ArgumentException does not consume it, because EndConnect still completes
            // afterwards.
            IAsyncResult connect = sftp.BeginConnect(TestServer.Host, TestServer.Port, null, null);
            Assert.Throws<ArgumentException>(() => sftp.EndDisconnect(connect));
            sftp.EndConnect(connect);
            IAsyncResult login = sftp.BeginAuthenticate(TestServer.User, "wrong password", null, null);
            // On the asynchronous path the authentication failure is wrapped: a
            // FileOperationException with the SftpException inside. Synchronous Authenticate
            // throws the SftpException directly.
            var x = Assert.Throws<FileOperationException>(() => sftp.EndAuthenticate(login));
            Assert.IsType<SftpException>(x.InnerException);
        }

        [Fact]
        public void CancelStopsAnUploadInTheMiddle()
        {
            // 2,000,000 zero bytes, enough to raise Progress many times before the end.
            var data = new byte[2000000];
            local.Write("big.bin", data);
            var login = TestServer.Login();
            long sent = 0;
            login.Progress += (s, e) =>
            {
                sent = e.BytesTransferred;
                // Cancel is called from inside the Progress handler once more than 100000 bytes
                // are reported.
                if (sent > 100000)
                    login.Cancel();
            };
            IAsyncResult upload = login.BeginUploadFile(local["big.bin"], remote["big.bin"], null, null);
            var x = Assert.Throws<FileOperationException>(() => login.EndUploadFile(upload));
            Assert.Equal(FileOperationExceptionStatus.OperationCancelled, x.Status);
            // The partial remote file holds at least the 100000 bytes seen before cancelling and
            // is shorter than the full data, and the session stays connected.
            Assert.InRange(new FileInfo(remote["big.bin"]).Length, 100000, data.Length - 1);
            Assert.True(login.IsConnected);
            login.Disconnect();
        }
    }
}
