using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using NorraTix.Net;
using NorraTix.Security;
using Xunit;

namespace NorraTix.Tests
{
    // FTPS against the test vsftpd: explicit (AUTH TLS on the plain port) and implicit (its own
    // port, which also wants a client certificate), with the server's self-made certificate, and
    // sessions through proxies.
    public class FtpsAndProxyTests
    {
        static readonly int ImplicitPort = int.Parse(Environment.GetEnvironmentVariable("TEST_FTPS_IMPLICIT_PORT") ?? "20990");
        static readonly string ClientCertificate = Environment.GetEnvironmentVariable("TEST_FTPS_CLIENT_CERT");

        static List<string> Commands(Ftp ftp)
        {
            var commands = new List<string>();
            ftp.CommandResponse += (sender, e) => { if (e.Command != null) commands.Add(e.Command); };
            return commands;
        }

        // The test servers' certificates are self-signed: a user of such a server trusts it in the handler.
        static void TrustTheTestServer(object sender, CertificateReceivedEventArgs e)
        {
            e.Accept = true;
        }

        // Uploads, lists and downloads a file over the session's data connections.
        static void Transfer(FtpServer s)
        {
            byte[] data = new byte[200000];
            new Random(1).NextBytes(data);
            Assert.Equal(data.Length, s.Ftp.UploadFile(new MemoryStream(data), s.Dir + "/tls.bin", 0, -1));
            Assert.Equal(data, File.ReadAllBytes(s.Local("tls.bin")));
            Assert.Equal(new[] { "tls.bin" }, s.Ftp.ListDirectory(s.Dir).Cast<FtpFileInfo>().Select(f => f.Name));
            var back = new MemoryStream();
            Assert.Equal(data.Length, s.Ftp.DownloadFile(s.Dir + "/tls.bin", back, 0));
            Assert.Equal(data, back.ToArray());
        }

        [Theory]
        [InlineData(true, true)]
        [InlineData(false, true)]
        [InlineData(true, false)]
        public void ExplicitFtpsSecuresTheSessionAndItsTransfers(bool passive, bool secureData)
        {
            var certificates = new List<CertificateReceivedEventArgs>();
            int required = 0;
            List<string> commands = null;
            using (var s = new FtpServer(ftp =>
            {
                ftp.Passive = passive;
                ftp.SecureDataTransfers = secureData;
                ftp.CertificateReceived += (sender, e) => { certificates.Add(e); e.Accept = true; };
                ftp.CertificateRequired += (sender, e) => required++;
                commands = Commands(ftp);
                ftp.Connect("127.0.0.1", FtpServer.Port, SecurityMode.Explicit);
            }))
            {
                Assert.True(s.Ftp.IsConnectionSecured);
                Transfer(s);
                Assert.Equal("AUTH TLS", commands[0]);
                Assert.Contains(secureData ? "PROT P" : "PROT C", commands);
            }
            // The data connections take the certificate accepted on the control connection.
            var received = Assert.Single(certificates);
            Assert.Contains("CN=qz-test-server", received.Certificate.Subject);
            Assert.NotEqual(SslPolicyErrors.None, received.Errors);
            // This server does not ask for a client certificate.
            Assert.Equal(0, required);
        }

        [Fact]
        public void ImplicitFtpsGivesTheClientCertificateThatTheHandlerSupplies()
        {
            var certificate = new X509Certificate2(ClientCertificate, "");
            int asked = 0;
            using (var s = new FtpServer(ftp =>
            {
                ftp.CertificateRequired += (sender, e) => { asked++; e.Certificate = certificate; };
                ftp.CertificateReceived += TrustTheTestServer;
                ftp.Connect("127.0.0.1", ImplicitPort, SecurityMode.Implicit);
            }))
            {
                Assert.True(s.Ftp.IsConnectionSecured);
                Transfer(s);
            }
            Assert.Equal(1, asked);
        }

        [Fact]
        public void ImplicitFtpsWithoutTheClientCertificateIsRefused()
        {
            Ftp ftp = FtpServer.Create();
            Assert.Throws<SecureSocketException>(() => ftp.Connect("127.0.0.1", ImplicitPort, SecurityMode.Implicit));
            Assert.False(ftp.IsConnected);
        }

        [Fact]
        public void ACertificateThatTheHandlerRejectsStopsTheConnection()
        {
            Ftp ftp = FtpServer.Create();
            ftp.CertificateReceived += (sender, e) => e.Accept = false;
            Assert.Throws<SecureSocketException>(() => ftp.Connect("127.0.0.1", FtpServer.Port, SecurityMode.Explicit));
            Assert.False(ftp.IsConnected);
            Assert.Equal(Quatezo.IO.RemoteFileSystemState.Disconnected, ftp.State);
            // Without a handler the framework's check decides, and the test server's certificate is self-signed.
            Assert.Throws<SecureSocketException>(() => FtpServer.Create().Connect("127.0.0.1", FtpServer.Port, SecurityMode.Explicit));
        }

        [Fact]
        public void ImplicitModeOnAPlainFtpPortIsToldApart()
        {
            Ftp ftp = FtpServer.Create();
            var e = Assert.Throws<FtpException>(() => ftp.Connect("127.0.0.1", FtpServer.Port, SecurityMode.Implicit));
            Assert.Equal(FtpExceptionStatus.InvalidResponse, e.Status);
            Assert.Contains("Explicit security mode", e.Message);
        }

        // vsftpd has no CCC: the refusal leaves the control connection secured and usable. On a
        // plain connection there is no TLS to clear.
        [Fact]
        public void ClearCommandChannelRefusedByTheServerKeepsTheSessionSecured()
        {
            using (var s = new FtpServer(ftp =>
            {
                ftp.CertificateReceived += TrustTheTestServer;
                ftp.Connect("127.0.0.1", FtpServer.Port, SecurityMode.Explicit);
            }))
            {
                var e = Assert.Throws<FtpException>(() => s.Ftp.ClearCommandChannel());
                Assert.Equal(500, e.Response.Code);
                Assert.True(s.Ftp.IsConnectionSecured);
                Assert.Empty(s.Ftp.ListDirectory(s.Dir).Cast<FtpFileInfo>());
            }
            using (var s = new FtpServer())
                Assert.Throws<InvalidOperationException>(() => s.Ftp.ClearCommandChannel());
        }

        // ProFTPD (mod_tls) answers CCC: the control connection goes on in plain text after an
        // explicit FTPS login, while the data connections stay protected.
        [Fact]
        public void ClearCommandChannelGoesOnInPlainTextWithProtectedData()
        {
            List<string> commands = null;
            using (var s = new FtpServer(ftp =>
            {
                commands = Commands(ftp);
                ftp.CertificateReceived += TrustTheTestServer;
                ftp.Connect("127.0.0.1", FtpServer.ProftpdPort, SecurityMode.Explicit);
            }))
            {
                Assert.True(s.Ftp.IsConnectionSecured);
                s.Ftp.ClearCommandChannel();
                Assert.False(s.Ftp.IsConnectionSecured);
                Transfer(s);
                Assert.InRange(commands.IndexOf("PROT P"), 0, commands.IndexOf("CCC"));
                Assert.DoesNotContain("PROT C", commands);
            }
        }

        // The same FTPS session through a SOCKS5 proxy (microsocks), an HTTP CONNECT proxy
        // (tinyproxy) and, in active mode (the data connections bound at the proxy), through a
        // SOCKS4 proxy (danted): the control connection ends at the proxy.
        [Theory]
        [InlineData(FtpProxyType.Socks5, "TEST_SOCKS5_PORT", 21080, true)]
        [InlineData(FtpProxyType.HttpConnect, "TEST_HTTP_PROXY_PORT", 23128, true)]
        [InlineData(FtpProxyType.Socks4, "TEST_SOCKS4_PORT", 21082, false)]
        public void FtpsRunsThroughProxies(FtpProxyType type, string portVariable, int defaultPort, bool passive)
        {
            int proxyPort = int.Parse(Environment.GetEnvironmentVariable(portVariable) ?? defaultPort.ToString());
            using (var s = new FtpServer(ftp =>
            {
                ftp.Passive = passive;
                ftp.Proxy = new FtpProxy(type, "127.0.0.1", proxyPort);
                ftp.CertificateReceived += TrustTheTestServer;
                ftp.Connect("127.0.0.1", FtpServer.Port, SecurityMode.Explicit);
            }))
            {
                Assert.Equal(proxyPort, ((System.Net.IPEndPoint)s.Ftp.RemoteEndPoint).Port);
                Transfer(s);
            }
        }

        // An FTP proxy of the USER kind (ftp-proxy) takes the server from the login name and
        // relays the data connections too. Such proxies relay plain FTP only.
        [Fact]
        public void FtpRunsThroughAUserProxy()
        {
            int proxyPort = int.Parse(Environment.GetEnvironmentVariable("TEST_FTP_USER_PROXY_PORT") ?? "22021");
            var proxy = new FtpProxy(FtpProxyType.User, "127.0.0.1", proxyPort);
            using (var s = new FtpServer(ftp =>
            {
                ftp.Proxy = proxy;
                ftp.Connect("127.0.0.1", FtpServer.Port);
            }))
            {
                Assert.Equal(proxyPort, ((System.Net.IPEndPoint)s.Ftp.RemoteEndPoint).Port);
                Transfer(s);
            }
            Ftp secure = FtpServer.Create();
            secure.Proxy = proxy;
            Assert.Throws<InvalidOperationException>(() => secure.Connect("127.0.0.1", FtpServer.Port, SecurityMode.Explicit));
        }
    }
}
