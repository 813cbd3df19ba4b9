using System;
using System.Net;
using Xunit;

namespace Quatezo.Net.Tests
{
    public class SftpThroughProxyTests
    {
        // SOCKS4A is asked for by name, so that the proxy server resolves it.
        [Theory, MemberData(nameof(ProxyClientTests.Kinds), MemberType = typeof(ProxyClientTests))]
        public void AnSftpSessionRunsThroughEachProxy(ProxyType type, bool login)
        {
            var sftp = new Sftp();
            sftp.Proxy = Proxies.Of(type, login);
            sftp.Connect(type == ProxyType.Socks4A ? "localhost" : "127.0.0.1", Proxies.SshPort);
            try
            {
                Assert.Equal(sftp.Proxy.Port, ((IPEndPoint)sftp.RemoteEndPoint).Port);
                sftp.Authenticate(Proxies.SshUser, Proxies.SshPassword);
                Assert.Equal(Environment.GetEnvironmentVariable("TEST_HOME") ?? "/home/qztest", sftp.GetCurrentDirectory());
            }
            finally
            {
                sftp.Disconnect();
            }
        }

        [Fact]
        public void AnUnreachableServerBehindAProxyIsAConnectionFailure()
        {
            var sftp = new Sftp();
            sftp.Proxy = Proxies.Of(ProxyType.HttpConnect, false);
            var x = Assert.Throws<SftpException>(() => sftp.Connect("127.0.0.1", Proxies.ClosedPort()));
            Assert.Equal(SftpExceptionStatus.ConnectionFailed, x.Status);
            Assert.IsType<ProxySocketException>(x.InnerException);
        }
    }
}
