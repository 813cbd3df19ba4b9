/*
 * Integration tests that run an SFTP session through each kind of proxy and check how a failed
 * connection behind a proxy is reported. The first test connects through the proxy that Proxies.Of
 * builds, logs in and compares the working directory with TEST_HOME or its default. The second
 * expects an SftpException whose status matches the case and whose inner exception is a
 * ProxySocketException.
 */
using System;
using System.Net;
using Xunit;

namespace Quatezo.Net.Tests
{
    public class SftpThroughProxyTests
    {
        // SOCKS4A is asked for by name, so that the proxy server resolves it.
        [Theory, MemberData(nameof(ProxyClientTests.Kinds), MemberType = typeof(ProxyClientTests))]
        public void AnSftpSessionRunsThroughEachProxy(ProxyType type, bool login, ProxyHttpConnectAuthMethod method)
        {
            var sftp = new Sftp();
            sftp.Proxy = Proxies.Of(type, login, method);
            sftp.Connect(type == ProxyType.Socks4A ? "localhost" : "127.0.0.1", Proxies.SshPort);
            try
            {
                // The socket's remote end is the proxy's port, not the SSH port, which shows that
                // the session really went through the proxy.
                Assert.Equal(sftp.Proxy.Port, ((IPEndPoint)sftp.RemoteEndPoint).Port);
                sftp.Authenticate(Proxies.SshUser, Proxies.SshPassword);
                Assert.Equal(Environment.GetEnvironmentVariable("TEST_HOME") ?? "/home/qztest", sftp.GetCurrentDirectory());
            }
            finally
            {
                // Disconnect sits in finally so that a failed assertion still ends the session.
                sftp.Disconnect();
            }
        }

        // A SOCKS4 proxy server takes addresses only, so the name is resolved before it is asked.
        [Theory]
        [InlineData(ProxyType.HttpConnect, "127.0.0.1", SftpExceptionStatus.ConnectionFailed)]
        [InlineData(ProxyType.Socks4, "no-such-host.invalid", SftpExceptionStatus.UnknownHost)]
        public void AFailureBehindAProxyHasItsStatus(ProxyType type, string host, SftpExceptionStatus status)
        {
            var sftp = new Sftp();
            sftp.Proxy = Proxies.Of(type, false);
            // With HTTP CONNECT the proxy reaches the closed port and the connection fails, giving
            // ConnectionFailed; with SOCKS4 the invalid name fails first, giving UnknownHost.
            var x = Assert.Throws<SftpException>(() => sftp.Connect(host, Proxies.ClosedPort()));
            Assert.Equal(status, x.Status);
            Assert.IsType<ProxySocketException>(x.InnerException);
        }
    }
}
