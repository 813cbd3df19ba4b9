/*
 * Locates the test proxy servers and the SSH server through environment variables, and provides
 * two loopback helpers. Port reads a port from a named variable, or else takes PORT_BASE plus a
 * fixed offset. Of maps a proxy kind, a login flag and an HTTP method to a port, polls that port
 * until it accepts TCP connections, and builds a WebProxyEx with or without credentials.
 * ClosedPort picks a free loopback port that nothing listens on, and EchoService accepts
 * connections, serves each on its own background thread and writes back every byte it reads.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace Quatezo.Net.Tests
{
    // The proxy servers of tests/servers/proxies.sh and the sshd of sshd.sh, from the TEST_*
    // variables.
    internal static class Proxies
    {
        public static readonly string User = Environment.GetEnvironmentVariable("TEST_PROXY_USER") ?? "qzproxy";
        public static readonly string Password = Environment.GetEnvironmentVariable("TEST_PROXY_PASSWORD") ?? "Qz-proxy-pass-1";
        /// <summary>
        /// With no variables set this is 20000 + 22 = 20022, the same port that TestServer.Port
        /// gives.
        /// </summary>
        public static readonly int SshPort = Port("TEST_SSH_PORT", 22);
        public static readonly string SshUser = Environment.GetEnvironmentVariable("TEST_USER") ?? "qztest";
        public static readonly string SshPassword = Environment.GetEnvironmentVariable("TEST_PASSWORD") ?? "Qz-test-pass-1";

        public static int Port(string variable, int offset)
        {
            string port = Environment.GetEnvironmentVariable(variable);
            // For example, "TEST_SOCKS5_PORT" unset and PORT_BASE unset give 20000 + 1080 = 21080.
            return port != null ? int.Parse(port) : int.Parse(Environment.GetEnvironmentVariable("PORT_BASE") ?? "20000") + offset;
        }

        // The proxy server of a kind, logged in to when login is set (HTTP CONNECT with the
        // method given); ssh -D (SOCKS4A) starts after the sshd, so it is waited for.
        public static WebProxyEx Of(ProxyType type, bool login, ProxyHttpConnectAuthMethod method = ProxyHttpConnectAuthMethod.Basic)
        {
            int port;
            switch (type)
            {
                case ProxyType.Socks4: port = Port("TEST_SOCKS4_PORT", 1082); break;
                case ProxyType.Socks4A: port = Port("TEST_SOCKS4A_PORT", 1083); break;
                // SOCKS5 is the only SOCKS kind with separate ports for login and no login.
                case ProxyType.Socks5: port = login ? Port("TEST_SOCKS5_AUTH_PORT", 1081) : Port("TEST_SOCKS5_PORT", 1080); break;
                // Every other type is treated as HTTP CONNECT: 3128 without a login, 3130 for
                // NTLM, and 3129 for any other login method.
                default: port = !login ? Port("TEST_HTTP_PROXY_PORT", 3128) : method == ProxyHttpConnectAuthMethod.Ntlm ? Port("TEST_HTTP_PROXY_NTLM_PORT", 3130) : Port("TEST_HTTP_PROXY_AUTH_PORT", 3129); break;
            }
            // Up to 100 tries, 100 ms apart (about 10 seconds). If the port never answers, the
            // proxy is returned anyway and the test fails when it connects.
            for (int i = 0; i < 100 && !Answers(port); i++)
                Thread.Sleep(100);
            // Credentials are null without a login; the last argument is null in either case.
            return new WebProxyEx(type, method, "127.0.0.1", port, login ? User : null, login ? Password : null, null);
        }

        // A port that nothing listens on.
        public static int ClosedPort()
        {
            // Port 0 lets the system choose a free port, which is released again by Stop.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        static bool Answers(int port)
        {
            try
            {
                using (var client = new TcpClient())
                {
                    // The connection is only opened and then disposed. Only a SocketException
                    // counts as "not answering"; any other exception propagates.
                    client.Connect(IPAddress.Loopback, port);
                    return true;
                }
            }
            catch (SocketException)
            {
                return false;
            }
        }
    }

    // A loopback service that sends back what it receives, on as many connections as come.
    public sealed class EchoService : IDisposable
    {
        readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);

        public EchoService()
        {
            listener.Start();
            // A background thread does not keep the test process alive after the tests end.
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public int Port
        {
            get { return ((IPEndPoint)listener.LocalEndpoint).Port; }
        }

        void Serve()
        {
            try
            {
                while (true)
                {
                    // Blocks until a client connects, and throws once Dispose has stopped the
                    // listener.
                    TcpClient client = listener.AcceptTcpClient();
                    new Thread(() =>
                    {
                        using (client)
                        {
                            NetworkStream stream = client.GetStream();
                            var buffer = new byte[4096];
                            int n;
                            // Read returns 0 when the peer closes its side, which ends the loop
                            // and disposes the client.
                            while ((n = stream.Read(buffer, 0, buffer.Length)) > 0)
                                stream.Write(buffer, 0, n);
                        }
                    }) { IsBackground = true }.Start();
                }
            }
            catch (Exception)
            {
                // The listener was stopped.
            }
        }

        public void Dispose()
        {
            // Stopping the listener ends Serve. Connections already accepted keep echoing until
            // their peers close them.
            listener.Stop();
        }
    }
}
