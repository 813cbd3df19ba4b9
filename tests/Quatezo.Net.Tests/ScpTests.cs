/*
 * Tests Scp transfers against the test server. It covers single files from paths and streams, and
 * directory trees. It also covers the Banner, HostKeyVerifying, CommandResponse and Progress
 * events, the Begin/End pairs completed through a QueueInvoker, and authentication retries. The
 * 300000-byte buffer is filled from a Random seeded with 11, so its content is the same on every
 * run. Each test connects its own Scp, and Dispose disconnects it and disposes both Tree fixtures.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Quatezo.IO;
using Xunit;

namespace Quatezo.Net.Tests
{
    public class ScpTests : IDisposable
    {
        readonly Tree local = new Tree();
        readonly Tree remote = new Tree(remote: true);
        readonly Scp scp = new Scp();
        readonly byte[] big = new byte[300000];

        public ScpTests()
        {
            new Random(11).NextBytes(big);
        }

        public void Dispose()
        {
            scp.Disconnect();
            local.Dispose();
            remote.Dispose();
        }

        [Fact]
        public void UploadsAndDownloadsFilesWithItsEvents()
        {
            string banner = null, fingerprint = null;
            var commands = new List<string>();
            var states = new List<TransferState>();
            scp.Banner += (s, e) => banner = e.Message;
            scp.HostKeyVerifying += (s, e) => { fingerprint = e.ServerIdentification; e.Accept = true; };
            // Entries with a null Command are left out, so only commands are collected.
            scp.CommandResponse += (s, e) => { if (e.Command != null) commands.Add(e.Command); };
            scp.Progress += (s, e) => states.Add(e.State);
            scp.Connect(TestServer.Host, TestServer.Port);
            scp.Authenticate(TestServer.User, TestServer.Password);
            local.Write("big.bin", big);

            Assert.Equal(big.Length, scp.UploadFile(local["big.bin"], remote["big.bin"]));
            Assert.Equal(4, scp.UploadFile(new MemoryStream(new byte[] { 1, 2, 3, 4 }), remote["four.bin"]));
            Assert.Equal(big, File.ReadAllBytes(remote["big.bin"]));
            Assert.Equal(new byte[] { 1, 2, 3, 4 }, File.ReadAllBytes(remote["four.bin"]));
            Assert.Equal(big.Length, scp.DownloadFile(remote["big.bin"], local["copy.bin"]));
            Assert.Equal(big, File.ReadAllBytes(local["copy.bin"]));
            var output = new MemoryStream();
            Assert.Equal(4, scp.DownloadFile(remote["four.bin"], output));
            Assert.Equal(new byte[] { 1, 2, 3, 4 }, output.ToArray());

            Assert.Equal("Quatezo test server", banner.Trim());
            Assert.Equal(TestServer.Fingerprint, fingerprint);
            // Uploads run scp -t on the quoted target directory; downloads run scp -f on the
            // quoted file.
            Assert.Contains("scp -t \"" + remote.Root + "\"", commands);
            Assert.Contains("scp -f \"" + remote["big.bin"] + "\"", commands);
            Assert.Contains(TransferState.Uploading, states);
            Assert.Contains(TransferState.Downloading, states);

            // A missing remote file is a ProtocolError; its message is checked after the loop
            // below.
            var x = Assert.Throws<ScpException>(() => scp.DownloadFile(remote["missing"], new MemoryStream()));
            Assert.Equal(ScpExceptionStatus.ProtocolError, x.Status);

            // Downloads skipped at their start close their channels: more of them than the server's
            // ten sessions leave room for the next download.
            bool skip = true;
            // Added after the first Progress handler. While skip is true, each download is skipped
            // at StartDownloadingFile and returns -1.
            scp.Progress += (s, e) => e.Skip = skip && e.State == TransferState.StartDownloadingFile;
            for (int i = 0; i < 12; i++)
                Assert.Equal(-1, scp.DownloadFile(remote["four.bin"], new MemoryStream()));
            skip = false;
            // With skip cleared, the same download returns its 4 bytes, showing that the 12
            // skipped downloads left channels free.
            Assert.Equal(4, scp.DownloadFile(remote["four.bin"], new MemoryStream()));
            Assert.Contains("No such file", x.Message);
        }

        [Fact]
        public void UploadsTreesAfterAKeyLogin()
        {
            local.Write("a.txt", "alpha");
            local.Write("sub/b.txt", "beta");
            local.Write("sub/deeper/c.txt", "gamma");
            scp.Connect(TestServer.Host, TestServer.Port);
            // Key login through the object-array form: user, null, key file, null.
            scp.Authenticate(new object[] { TestServer.User, null, TestServer.RsaKey, null });

            // UploadDirectory places the local root directory itself under tree, while UploadFiles
            // copies the matching files of sub straight into files.
            scp.UploadDirectory(local.Root, remote["tree"]);
            scp.UploadFiles(local["sub"], remote["files"], "*.txt");

            string uploaded = "tree/" + Path.GetFileName(local.Root) + "/";
            Assert.Equal("alpha", remote.Read(uploaded + "a.txt"));
            Assert.Equal("gamma", remote.Read(uploaded + "sub/deeper/c.txt"));
            Assert.Equal("beta", remote.Read("files/b.txt"));
        }

        [Fact]
        public void BeginEndPairsCompleteThroughTheSynchronizingObject()
        {
            var invoker = new QueueInvoker();
            IAsyncResult completed = null;
            // Every Completed event stores its result here; done runs the queued completion and
            // checks it matches what Begin returned.
            EventHandler<AsyncMethodCompletedEventArgs> record = (s, e) => completed = e.AsyncResult;
            scp.SynchronizingObject = invoker;
            scp.ConnectCompleted += record;
            scp.AuthenticateCompleted += record;
            scp.UploadFileCompleted += record;
            scp.UploadFilesCompleted += record;
            scp.DownloadFileCompleted += record;
            scp.DisconnectCompleted += record;
            Func<IAsyncResult, IAsyncResult> done = started =>
            {
                invoker.RunNext();
                Assert.Same(started, completed);
                return completed;
            };
            local.Write("a.txt", "alpha");
            local.Write("dir/b.txt", "beta");

            scp.EndConnect(done(scp.BeginConnect(TestServer.Host, TestServer.Port)));
            scp.EndAuthenticate(done(scp.BeginAuthenticate(TestServer.User, TestServer.Password)));
            Assert.Equal(5, scp.EndUploadFile(done(scp.BeginUploadFile(local["a.txt"], remote["a.txt"]))));
            scp.EndUploadFiles(done(scp.BeginUploadFiles(local["dir"], remote["dir"], new TransferOptions())));
            var output = new MemoryStream();
            Assert.Equal(4, scp.EndDownloadFile(done(scp.BeginDownloadFile(remote["dir/b.txt"], output))));
            Assert.Equal("alpha", remote.Read("a.txt"));
            Assert.Equal("beta", System.Text.Encoding.ASCII.GetString(output.ToArray()));
            IAsyncResult disconnect = scp.BeginDisconnect();
            // The wrong End refuses the disconnect result, and its completion stays queued for
            // done to run.
            Assert.Throws<ArgumentException>(() => scp.EndUploadFile(disconnect));
            scp.EndDisconnect(done(disconnect));
        }

        [Fact]
        public void WrongPasswordFailsAndLeavesTheSessionForAnotherTry()
        {
            scp.Connect(TestServer.Host, TestServer.Port);
            // A second Connect is refused. Unlike Sftp, a wrong password leaves the Scp session
            // open for another Authenticate, and a second successful Authenticate is refused.
            Assert.Throws<InvalidOperationException>(() => scp.Connect(TestServer.Host, TestServer.Port));
            Assert.Throws<ScpException>(() => scp.Authenticate(TestServer.User, "wrong password"));
            scp.Authenticate(TestServer.User, TestServer.Password);
            Assert.Throws<InvalidOperationException>(() => scp.Authenticate(TestServer.User, TestServer.Password));
            Assert.Equal(4, scp.UploadFile(new MemoryStream(new byte[] { 1, 2, 3, 4 }), remote["four.bin"]));
        }
    }
}
