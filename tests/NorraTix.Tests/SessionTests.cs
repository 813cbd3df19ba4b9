using System.Collections.Generic;
using NorraTix.Net;
using Quatezo.IO;
using Quatezo.Net;
using Xunit;

namespace NorraTix.Tests
{
    public class SessionTests
    {
        [Fact]
        public void ConnectsLogsInAndDisconnects()
        {
            Ftp ftp = FtpServer.Create();
            var states = new List<RemoteFileSystemState>();
            ftp.StateChanged += (sender, e) => states.Add(e.NewState);
            // The security mode is the optional third item.
            ftp.Connect(new object[] { "127.0.0.1", FtpServer.Port });
            Assert.Equal(ServerType.VsFtpd, ftp.ServerType);
            ftp.Authenticate(FtpServer.User, FtpServer.Password);
            Assert.Equal(FtpServer.User, ftp.UserName);
            Assert.True(ftp.IsConnected);
            Assert.StartsWith("/", ftp.GetCurrentDirectory());
            ftp.Disconnect();
            Assert.False(ftp.IsConnected);
            Assert.Equal(RemoteFileSystemState.Disconnected, ftp.State);
            Assert.Contains(RemoteFileSystemState.Connecting, states);
        }

        [Fact]
        public void WrongPasswordIsRefusedWithTheServersReply()
        {
            Ftp ftp = FtpServer.Create();
            ftp.Connect("127.0.0.1", FtpServer.Port);
            var e = Assert.Throws<FtpException>(() => ftp.Authenticate(FtpServer.User, "wrong password"));
            Assert.Equal(FtpExceptionStatus.ProtocolError, e.Status);
            Assert.Equal(530, e.Response.Code);
            ftp.Dispose();
        }

        [Fact]
        public void RawCommandsAndTheirRepliesReachTheCommandResponseEvent()
        {
            using (var s = new FtpServer())
            {
                var commands = new List<string>();
                var responses = new List<string>();
                s.Ftp.CommandResponse += (sender, e) =>
                {
                    if (e.Command != null) commands.Add(e.Command);
                    if (e.Response != null) responses.Add(e.Response);
                };
                s.Ftp.SendCommand("MKD " + s.Dir + "/raw");
                Assert.True(System.IO.Directory.Exists(s.Local("raw")));
                Assert.Contains("MKD " + s.Dir + "/raw", commands);
                Assert.Contains(responses, r => r.StartsWith("257 "));
                var e2 = Assert.Throws<FtpException>(() => s.Ftp.SendCommand("RMD " + s.Dir + "/missing"));
                Assert.Equal(550, e2.Response.Code);
                s.Ftp.KeepAlive();
            }
        }
    }
}
