/*
 * Covers the synchronous session life cycle of Sftp. That includes connecting, password and key
 * authentication, the events raised along the way, failures that must leave no connection, and
 * KeepAlive. It also covers SshIntegrate, which takes its transport from an ISshIntegration
 * instead of Connect. Each test builds its own Sftp and disconnects it at the end.
 * SftpServerProcess supplies that transport by relaying a local TCP connection to the standard
 * input and output of an sftp-server process.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Diagnostics;
using System.Threading;
using Quatezo.IO;
using Xunit;

namespace Quatezo.Net.Tests
{
    public class ConnectionTests
    {
        [Fact]
        public void PasswordLoginRaisesTheSessionEventsAndDisconnectCloses()
        {
            var sftp = new Sftp();
            string banner = null, fingerprint = null;
            var states = new List<RemoteFileSystemState>();
            var commands = new List<string>();
            sftp.Banner += (s, e) => banner = e.Message;
            sftp.HostKeyVerifying += (s, e) => { fingerprint = e.ServerIdentification; e.Accept = true; };
            sftp.StateChanged += (s, e) => states.Add(e.NewState);
            // Records the command text when there is one, otherwise the response, in the order
            // raised.
            sftp.CommandResponse += (s, e) => commands.Add(e.Command ?? e.Response);

            sftp.Connect(TestServer.Host, TestServer.Port);
            sftp.Authenticate(TestServer.User, TestServer.Password);
            Assert.True(sftp.IsConnected);
            // A second Connect is refused and leaves the session working.
            Assert.Throws<InvalidOperationException>(() => sftp.Connect(TestServer.Host, TestServer.Port));
            Assert.Equal(TestServer.Home, sftp.GetCurrentDirectory());
            sftp.Disconnect();

            Assert.False(sftp.IsConnected);
            Assert.Equal("Quatezo test server", banner.Trim());
            Assert.Equal(TestServer.Fingerprint, fingerprint);
            // Exactly three state changes, in this order, across Connect, Authenticate and
            // Disconnect.
            Assert.Equal(new[] { RemoteFileSystemState.Connecting, RemoteFileSystemState.Connected, RemoteFileSystemState.Disconnected }, states.ToArray());
            // The first two entries are the SFTP init request and the server's version 3 reply.
            Assert.StartsWith("SSH_FXP_INIT", commands[0]);
            Assert.StartsWith("SSH_FXP_VERSION, Version:3", commands[1]);
        }

        [Fact]
        public void WrongPasswordOrRejectedHostKeyFailsAndLeavesNoConnection()
        {
            var sftp = new Sftp();
            sftp.Connect(TestServer.Host, TestServer.Port);
            // A failed password closes the session instead of leaving it open for another try.
            Assert.Throws<SftpException>(() => sftp.Authenticate(TestServer.User, "wrong password"));
            Assert.False(sftp.IsConnected);

            // Rejecting the host key makes Connect itself throw.
            sftp.HostKeyVerifying += (s, e) => e.Accept = false;
            Assert.Throws<SftpException>(() => sftp.Connect(TestServer.Host, TestServer.Port));
            Assert.False(sftp.IsConnected);

            // Binds port 0 to get a free port, then stops listening, so the Connect below reaches
            // a closed port and reports SocketError.
            var unused = new TcpListener(IPAddress.Loopback, 0);
            unused.Start();
            int closedPort = ((IPEndPoint)unused.LocalEndpoint).Port;
            unused.Stop();
            var x = Assert.Throws<SftpException>(() => sftp.Connect(TestServer.Host, closedPort));
            Assert.Equal(SftpExceptionStatus.SocketError, x.Status);

            // A server that never identifies itself: the connection is closed when the wait ends.
            var silent = new TcpListener(IPAddress.Loopback, 0);
            silent.Start();
            // A Timeout of 1000 bounds how long Connect waits for the silent server.
            sftp.Timeout = 1000;
            Assert.Throws<SftpException>(() => sftp.Connect(TestServer.Host, ((IPEndPoint)silent.LocalEndpoint).Port));
            // The pending connection is accepted only after Connect has failed. Receive returning
            // 0 shows the client closed it. The 5000 ms ReceiveTimeout makes Receive throw instead
            // of hanging if the client did not close it.
            using (Socket accepted = silent.AcceptSocket())
            {
                accepted.ReceiveTimeout = 5000;
                while (accepted.Receive(new byte[256]) > 0)
                {
                }
            }
            silent.Stop();
        }

        [Fact]
        public void PrivateKeyLoginFromAFileOrAStream()
        {
            var byFile = new Sftp();
            byFile.Connect(TestServer.Host, TestServer.Port);
            // The key is given as a file path here and as an open stream below; the third argument
            // is null in both cases.
            byFile.Authenticate(TestServer.User, TestServer.RsaKey, null);
            Assert.Equal(TestServer.Home, byFile.GetCurrentDirectory());
            byFile.Disconnect();

            var byStream = new Sftp();
            byStream.Connect(TestServer.Host, TestServer.Port);
            using (Stream key = File.OpenRead(TestServer.DsaKey))
            {
                byStream.Authenticate(TestServer.User, key, null);
            }
            Assert.True(byStream.DirectoryExists(TestServer.Home));
            // The casts select the string overload, and all-null arguments there throw
            // ArgumentException.
            Assert.Throws<ArgumentException>(() => byStream.Authenticate(TestServer.User, (string)null, (string)null, (string)null));
            byStream.Disconnect();
        }

        [Fact]
        public void KeepAliveNeedsAConnection()
        {
            var sftp = TestServer.Login();
            sftp.KeepAlive();
            // The relative name resolves against the home directory, which the other tests show is
            // current after login.
            Assert.True(sftp.FileExists(".profile"));
            sftp.Disconnect();

            // After Disconnect, KeepAlive throws InvalidOperationException.
            Assert.Throws<InvalidOperationException>(() => sftp.KeepAlive());
        }

        // The caller hands in a transport that already speaks SFTP: here a TCP connection to a
        // local OpenSSH sftp-server process.
        sealed class SftpServerProcess : ISshIntegration
        {
            public object StartIntegration()
            {
                // Port 0 lets the system pick a free port. The listener is started before the
                // relay thread, so the socket connect at the end of this method is queued even if
                // the thread has not yet accepted.
                var listener = new TcpListener(IPAddress.Loopback, 0);
                listener.Start();
                new Thread(() =>
                {
                    using (TcpClient client = listener.AcceptTcpClient())
                    using (Process server = Process.Start(new ProcessStartInfo("/usr/lib/openssh/sftp-server")
                    {
                        UseShellExecute = false,
                        RedirectStandardInput = true,
                        RedirectStandardOutput = true
                    }))
                    {
                        // Only one client is served, so the listener stops once that client is
                        // accepted.
                        listener.Stop();
                        NetworkStream network = client.GetStream();
                        // Copies client bytes into the server's stdin with a one-byte buffer.
                        // Stdin is closed when the client side ends, so the server sees end of
                        // input.
                        var input = new Thread(() => { network.CopyTo(server.StandardInput.BaseStream, 1); server.StandardInput.Close(); });
                        input.Start();
                        var buffer = new byte[32768];
                        int count;
                        // Relays server output to the client until the server's stdout ends;
                        // leaving the using blocks then closes the client and disposes the
                        // process.
                        while ((count = server.StandardOutput.BaseStream.Read(buffer, 0, buffer.Length)) > 0)
                        {
                            network.Write(buffer, 0, count);
                        }
                    }
                }) { IsBackground = true }.Start();
                // Returns a socket already connected to the relay; the accept side runs on the
                // background thread.
                INetworkSocket socket = new WebProxyEx().CreateSocket();
                socket.Connect("127.0.0.1", ((IPEndPoint)listener.LocalEndpoint).Port);
                return socket;
            }
        }

        [Fact]
        public void SshIntegrateRunsSftpOverAHandedInTransport()
        {
            using (var local = new Tree())
            {
                local.Write("a.txt", "alpha");
                var sftp = new Sftp();
                // There is no Connect or Authenticate here: SshIntegrate alone makes the session
                // usable.
                sftp.SshIntegrate(new SftpServerProcess());

                // Both paths are local because the relayed sftp-server runs on this machine.
                sftp.UploadFile(local["a.txt"], local["b.txt"]);
                Assert.Equal("alpha", local.Read("b.txt"));
                Assert.Equal(new[] { "a.txt", "b.txt" }, Sorted(sftp.ListName(local.Root)));
                // A second integration while the session is connected is refused.
                Assert.Throws<InvalidOperationException>(() => sftp.SshIntegrate(new SftpServerProcess()));
                sftp.Disconnect();
            }
        }

        /// <summary>
        /// Sorts in place with ordinal comparison and returns the same array, so server listing
        /// order cannot affect the assert.
        /// </summary>
        static string[] Sorted(string[] names)
        {
            Array.Sort(names, StringComparer.Ordinal);
            return names;
        }
    }
}
