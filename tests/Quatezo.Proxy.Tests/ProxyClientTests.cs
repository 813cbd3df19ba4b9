/*
 * Tests ProxyClient and WebProxyEx sockets against each test proxy by tunnelling to a fresh echo
 * service and checking that the text sent comes back unchanged. Client builds a ProxyClient from
 * the settings resolved by Proxies.Of, and Exchange writes text and reads until exactly that many
 * bytes have returned. Further tests cover the completion event of BeginConnect, socket options
 * set before connecting, listening through SOCKS BIND, and the exception status for a wrong proxy
 * password, an unreachable target and an unreachable proxy.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using Xunit;

namespace Quatezo.Net.Tests
{
    public class ProxyClientTests : IDisposable
    {
        /// <summary>
        /// A new echo service for each test instance, stopped in Dispose.
        /// </summary>
        readonly EchoService echo = new EchoService();

        public void Dispose()
        {
            echo.Dispose();
        }

        // Each proxy server kind, without and with a login where the server has one, and HTTP
        // CONNECT with each login method.
        public static TheoryData<ProxyType, bool, ProxyHttpConnectAuthMethod> Kinds = new TheoryData<ProxyType, bool, ProxyHttpConnectAuthMethod>
        {
            { ProxyType.Socks4, false, ProxyHttpConnectAuthMethod.Basic },
            { ProxyType.Socks4A, false, ProxyHttpConnectAuthMethod.Basic },
            { ProxyType.Socks5, false, ProxyHttpConnectAuthMethod.Basic },
            { ProxyType.Socks5, true, ProxyHttpConnectAuthMethod.Basic },
            { ProxyType.HttpConnect, false, ProxyHttpConnectAuthMethod.Basic },
            { ProxyType.HttpConnect, true, ProxyHttpConnectAuthMethod.Basic },
            { ProxyType.HttpConnect, true, ProxyHttpConnectAuthMethod.Ntlm },
        };

        static ProxyClient Client(ProxyType type, bool login, ProxyHttpConnectAuthMethod method = ProxyHttpConnectAuthMethod.Basic)
        {
            WebProxyEx proxy = Proxies.Of(type, login, method);
            // Copies every setting out of the WebProxyEx into the ProxyClient constructor; the
            // last argument is null.
            return new ProxyClient(proxy.ProxyType, proxy.HttpConnectAuthMethod, proxy.Server, proxy.Port, proxy.UserName, proxy.Password, null);
        }

        static void Exchange(ProxyClient client, string text)
        {
            NetworkStream stream = client.GetStream();
            byte[] data = Encoding.ASCII.GetBytes(text);
            stream.Write(data, 0, data.Length);
            var echoed = new byte[data.Length];
            // Loops because Read may return fewer bytes than requested; a 0 means the connection
            // closed early and fails the test.
            for (int read = 0, n; read < echoed.Length; read += n)
            {
                n = stream.Read(echoed, read, echoed.Length - read);
                Assert.NotEqual(0, n);
            }
            Assert.Equal(text, Encoding.ASCII.GetString(echoed));
        }

        [Theory, MemberData(nameof(Kinds))]
        public void ConnectsByNameAndBeginsConnectingByAddressThroughEachProxy(ProxyType type, bool login, ProxyHttpConnectAuthMethod method)
        {
            using (ProxyClient client = Client(type, login, method))
            {
                client.Connect("localhost", echo.Port);
                Exchange(client, "by name through " + type);

                // A second connection on the same client, begun with an IPAddress and completed at
                // once by EndConnect.
                client.EndConnect(client.BeginConnect(IPAddress.Loopback, echo.Port, null, null));
                Assert.True(client.Connected);
                Exchange(client, "by address through " + type);
            }
        }

        [Fact]
        public void BeginConnectRaisesConnectCompleted()
        {
            // Invokes the private static ValidateMethods through reflection and requires it to
            // return an empty string.
            Assert.Equal("", typeof(ProxyClient).GetMethod("ValidateMethods", BindingFlags.Static | BindingFlags.NonPublic).Invoke(null, null));
            using (ProxyClient client = Client(ProxyType.Socks5, false))
            {
                var done = new ManualResetEvent(false);
                IAsyncResult completed = null;
                // The handler only records the result; EndConnect is called afterwards on the test
                // thread.
                client.ConnectCompleted += (s, e) => { completed = e.AsyncResult; done.Set(); };
                IAsyncResult started = client.BeginConnect("localhost", echo.Port, "state");
                Assert.True(done.WaitOne(10000));
                client.EndConnect(started);
                // The event carries the same IAsyncResult that BeginConnect returned, along with
                // its state object.
                Assert.Same(started, completed);
                Assert.Equal("state", completed.AsyncState);
                Exchange(client, "after the event");
            }
        }

        [Fact]
        public void SocketOptionsSetBeforeConnectingReachTheSocket()
        {
            using (ProxyClient client = Client(ProxyType.Socks5, false))
            {
                // Set before Connect, and checked afterwards on the socket that the connection
                // created.
                client.ReceiveTimeout = 5000;
                client.Connect("127.0.0.1", echo.Port);
                Assert.Equal(5000, client.ClientSocket.ReceiveTimeout);
            }
        }

        // danted answers SOCKS4 and SOCKS5 BIND requests (microsocks has no BIND); the host of the
        // control connection connects to the address that the proxy server listens on.
        [Theory]
        [InlineData(ProxyType.Socks4)]
        [InlineData(ProxyType.Socks5)]
        public void ListensThroughASocksProxy(ProxyType type)
        {
            var proxy = new WebProxyEx(type, ProxyHttpConnectAuthMethod.Basic, "127.0.0.1", Proxies.Port("TEST_SOCKS4_PORT", 1082), null, null, null);
            INetworkSocket control = proxy.CreateSocket();
            control.Connect("127.0.0.1", echo.Port);
            INetworkSocket data = proxy.CreateSocket();
            // BeginListen takes the control connection and returns the address where the proxy
            // listens; a port of 0 would mean no address was reported.
            var endPoint = (IPEndPoint)data.EndListen(data.BeginListen(control, null, null));
            Assert.NotEqual(0, endPoint.Port);
            using (var host = new TcpClient())
            {
                // The test plays the host, connecting to the proxy's listening address.
                host.Connect(endPoint);
                INetworkSocket accepted = data.EndAccept(data.BeginAccept(null, null));
                Assert.Equal(proxy.Port, ((IPEndPoint)accepted.RemoteEndPoint).Port);
                byte[] hello = Encoding.ASCII.GetBytes("hello");
                host.GetStream().Write(hello, 0, hello.Length);
                var received = new byte[5];
                // All 5 bytes are expected from a single Receive.
                Assert.Equal(5, accepted.Receive(received, 0, 5, SocketFlags.None));
                Assert.Equal(hello, received);
            }
            control.Close();
            data.Close();
        }

        [Theory]
        [InlineData(ProxyType.Socks5)]
        [InlineData(ProxyType.HttpConnect)]
        public void AWrongProxyPasswordIsAnAuthenticationFailure(ProxyType type)
        {
            WebProxyEx proxy = Proxies.Of(type, true);
            // The login server is given a password it will refuse.
            proxy.Password = "wrong";
            INetworkSocket socket = proxy.CreateSocket();
            var x = Assert.Throws<ProxySocketException>(() => socket.Connect("127.0.0.1", echo.Port));
            Assert.Equal(ProxySocketExceptionStatus.AuthenticationFailed, x.Status);
            // A failed login leaves the socket disconnected.
            Assert.False(socket.Connected);
        }

        [Theory]
        [InlineData(ProxyType.Socks4)]
        [InlineData(ProxyType.Socks5)]
        [InlineData(ProxyType.HttpConnect)]
        public void AnUnreachableTargetIsAConnectionFailure(ProxyType type)
        {
            using (ProxyClient client = Client(type, false))
            {
                // ClosedPort gives a target nothing listens on, which the proxy reports back as a
                // connection failure.
                var x = Assert.Throws<ProxySocketException>(() => client.Connect("127.0.0.1", Proxies.ClosedPort()));
                Assert.Equal(ProxySocketExceptionStatus.ConnectionFailed, x.Status);
                Assert.False(client.Connected);
            }
        }

        [Fact]
        public void AnUnreachableProxyIsAConnectionFailure()
        {
            using (var client = new ProxyClient(ProxyType.Socks5, ProxyHttpConnectAuthMethod.Basic, "127.0.0.1", Proxies.ClosedPort(), null, null, null))
            {
                // The proxy itself sits on a closed port, and the failure surfaces from
                // EndConnect.
                var x = Assert.Throws<ProxySocketException>(() => client.EndConnect(client.BeginConnect("127.0.0.1", echo.Port, null, null)));
                Assert.Equal(ProxySocketExceptionStatus.ConnectionFailed, x.Status);
                // The inner exception is the SocketException from the failed TCP connect to the
                // proxy.
                Assert.IsType<SocketException>(x.InnerException);
            }
        }
    }
}
