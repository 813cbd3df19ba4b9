/*
 * Tests of channels on a logged-in session: command output and exit status, the SFTP subsystem,
 * TCP tunnels to loopback ports, large transfers, timeouts and a lost connection. Each test logs
 * in through TestServer.Login and opens session channels or tunnels. It reads until it has the
 * expected byte count or until Receive returns 0, which marks the end of the channel's data, and
 * then closes the session.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Quatezo.Net;
using Xunit;

namespace Quatezo.Ssh.Tests
{
    public class ChannelTests
    {
        [Fact]
        public void ACommandGivesItsOutputAndExitStatus()
        {
            SshCom session = TestServer.Login();
            SecureChannel channel;
            // Execute returns standard output only, so "err" is absent; the exit code 3 shows up
            // on ExitStatus, and Execute has already closed the channel.
            Assert.Equal("out\n", TestServer.Execute(session, "echo out; echo err >&2; exit 3", out channel));
            Assert.Equal(3, channel.ExitStatus.ExitCode);
            Assert.Equal(SecureChannelState.Closed, channel.ChannelState);
            session.Close();
        }

        [Fact]
        public void TheSftpSubsystemAnswersInit()
        {
            SshCom session = TestServer.Login();
            SecureChannel channel = session.OpenSession();
            channel.SendSubsystemRequest("sftp");
            // SSH_FXP_INIT, version 3 (draft-ietf-secsh-filexfer-02, section 4).
            channel.Send(new byte[] { 0, 0, 0, 5, 1, 0, 0, 0, 3 }, 0, 9);
            // The reply is also 9 bytes: the type byte is at index 4 and the low byte of the
            // version is at index 8.
            var reply = new byte[9];
            // Receive can return fewer bytes than asked for, so the loop keeps going until the
            // buffer is full.
            for (int read = 0; read < reply.Length; )
                read += channel.Receive(reply, read, reply.Length - read);

            Assert.Equal(2, reply[4]); // SSH_FXP_VERSION
            Assert.Equal(3, reply[8]);
            session.Close();
        }

        [Fact]
        public void ARefusedSubsystemFails()
        {
            SshCom session = TestServer.Login();
            SecureChannel channel = session.OpenSession();
            // When the server refuses the subsystem, SendSubsystemRequest throws with
            // OperationFailed rather than returning.
            var x = Assert.Throws<SshClientException>(() => channel.SendSubsystemRequest("no-such-subsystem"));
            Assert.Equal(SshExceptionStatus.OperationFailed, x.Status);
            session.Close();
        }

        [Fact]
        public void ATunnelReachesALoopbackPort()
        {
            // Port 0 lets the operating system pick a free loopback port, which the tunnel then
            // reads from LocalEndpoint.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            // The thread accepts one client, reads the ping and answers with "pong".
            var echo = new Thread(() =>
            {
                using (TcpClient client = listener.AcceptTcpClient())
                {
                    NetworkStream stream = client.GetStream();
                    var buffer = new byte[4];
                    int read = stream.Read(buffer, 0, buffer.Length);
                    stream.Write(Encoding.ASCII.GetBytes("pong"), 0, 4);
                }
            });
            echo.Start();
            SshCom session = TestServer.Login();
            // The socket from the session's factory carries its traffic over the SSH connection,
            // and the server opens the TCP connection to the loopback port.
            INetworkSocket tunnel = session.ToSocketFactory().CreateSocket();
            tunnel.Connect("127.0.0.1", ((IPEndPoint)listener.LocalEndpoint).Port);
            tunnel.Send(Encoding.ASCII.GetBytes("ping"), 0, 4, SocketFlags.None);
            var reply = new byte[4];
            for (int read = 0; read < reply.Length; )
                read += tunnel.Receive(reply, read, reply.Length - read, SocketFlags.None);

            Assert.Equal("pong", Encoding.ASCII.GetString(reply));
            // Join waits until the echo thread has finished before the listener is stopped.
            echo.Join();
            listener.Stop();
            session.Close();
        }

        [Fact]
        public void ATunnelToAClosedPortIsRefused()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            // Stopping the listener leaves a port that was free a moment ago with nothing
            // listening on it, so the server's connection attempt is refused and OpenTcpIpTunnel
            // fails with OperationFailed.
            listener.Stop();
            SshCom session = TestServer.Login();
            var x = Assert.Throws<SshClientException>(() => session.OpenTcpIpTunnel(new IPEndPoint(IPAddress.Loopback, port)));
            Assert.Equal(SshExceptionStatus.OperationFailed, x.Status);
            session.Close();
        }

        /// <summary>
        /// Several megabytes each way: past the channel windows (1 MiB here, about 2 MiB at the
        /// server) and the server's RekeyLimit of 1M, so that keys change during the transfer.
        /// </summary>
        [Fact]
        public void LargeTransfersCrossWindowsAndRekeys()
        {
            // 5,000,000 bytes is about 4.8 times the 1 MiB window.
            const int Size = 5000000;
            SshCom session = TestServer.Login();
            var data = new byte[Size];
            // The fixed seed 7 gives the same data on every run.
            new Random(7).NextBytes(data);
            SecureChannel upload = session.OpenSession();
            // head -c stops after exactly Size bytes, so sha1sum finishes without waiting for end
            // of input from the client.
            upload.ExecuteCommand("head -c " + Size + " | sha1sum");
            Assert.Equal(Size, upload.Send(data, 0, data.Length));
            var output = new MemoryStream();
            var buffer = new byte[65536];
            int read;
            while ((read = upload.Receive(buffer, 0, buffer.Length)) > 0)
                output.Write(buffer, 0, read);
            // A lowercase hex digest without dashes matches how sha1sum prints it; sha1sum adds a
            // file marker and a newline, hence StartsWith.
            string expected = BitConverter.ToString(SHA1.Create().ComputeHash(data)).Replace("-", "").ToLowerInvariant();
            Assert.StartsWith(expected, Encoding.ASCII.GetString(output.ToArray()));

            SecureChannel download = session.OpenSession();
            download.ExecuteCommand("head -c " + Size + " /dev/zero | tr '\\0' 'q'");
            long total = 0;
            while ((read = download.Receive(buffer, 0, buffer.Length)) > 0)
            {
                // An index of -1 means that every byte of this read is 'q'.
                Assert.Equal(-1, Array.FindIndex(buffer, 0, read, b => b != (byte)'q'));
                total += read;
            }
            Assert.Equal(Size, total);
            session.Close();
        }

        [Fact]
        public void ReceiveTimesOutAndReturnsZeroOnceClosed()
        {
            SshCom session = TestServer.Login();
            SecureChannel channel = session.OpenSession();
            // sleep 10 prints nothing, so with a 1000 ms timeout Receive throws with Timeout after
            // about a second.
            session.Timeout = 1000;
            channel.ExecuteCommand("sleep 10");
            var buffer = new byte[16];
            var x = Assert.Throws<SshClientException>(() => channel.Receive(buffer, 0, buffer.Length));
            Assert.Equal(SshExceptionStatus.Timeout, x.Status);

            session.Close();
            // Once the session is closed, Receive on its channel returns 0 instead of throwing.
            Assert.Equal(0, channel.Receive(buffer, 0, buffer.Length));
        }

        [Fact]
        public void ALostConnectionFailsReceive()
        {
            SshCom session = TestServer.Login();
            SecureChannel channel = session.OpenSession();
            // The shell's parent is the server process of this connection.
            channel.ExecuteCommand("kill -9 $PPID");
            // Killing the server process drops the TCP connection, and Receive reports
            // ConnectionLost; there is no Close because the session is already gone.
            var x = Assert.Throws<SshException>(() => channel.Receive(new byte[16], 0, 16));
            Assert.Equal(DisconnectReason.ConnectionLost, x.Reason);
        }
    }
}
