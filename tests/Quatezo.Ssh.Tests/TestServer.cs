/*
 * Helpers for the loopback test server, configured from environment variables with defaults.
 * Connect opens a socket, wraps it in an SshCom with 20-second timeouts, accepts any host key and
 * negotiates. Login adds a password login on top of Connect. Execute runs one command on a new
 * channel and collects its output, and ProtectedCopy makes a temporary key file protected by a
 * passphrase.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using Quatezo.Net;

namespace Quatezo.Ssh.Tests
{
    /// <summary>
    /// The loopback sshd that tests/servers/sshd.sh starts, and sessions to it.
    /// </summary>
    internal static class TestServer
    {
        /// <summary>
        /// TEST_SSH_PORT takes priority; otherwise the port is PORT_BASE plus 22, so the default is
        /// 20000 + 22 = 20022 and a PORT_BASE of 30000 gives 30022.
        /// </summary>
        public static readonly int Port = int.Parse(Environment.GetEnvironmentVariable("TEST_SSH_PORT") ??
            (int.Parse(Environment.GetEnvironmentVariable("PORT_BASE") ?? "20000") + 22).ToString());
        public static readonly string User = Environment.GetEnvironmentVariable("TEST_USER") ?? "qztest";
        public static readonly string Password = Environment.GetEnvironmentVariable("TEST_PASSWORD") ?? "Qz-test-pass-1";
        /// <summary>
        /// The key paths and the fingerprint have no defaults and are null when their variables are
        /// unset.
        /// </summary>
        public static readonly string RsaKey = Environment.GetEnvironmentVariable("TEST_SSH_KEY");
        public static readonly string DsaKey = Environment.GetEnvironmentVariable("TEST_SSH_DSA_KEY");
        public static readonly string Fingerprint = Environment.GetEnvironmentVariable("TEST_SSH_HOSTKEY_FINGERPRINT");

        /// <summary>
        /// A negotiated session that accepts the host key.
        /// </summary>
        public static SshCom Connect(SshSecuritySettings settings = null)
        {
            INetworkSocket socket = new WebProxyEx().CreateSocket();
            socket.Timeout = 20000;
            socket.Connect("127.0.0.1", Port);
            var session = new SshCom(socket);
            session.Timeout = 20000;
            session.SecuritySettings = settings;
            // Any host key is accepted, so negotiation needs no known key; the handler has to be
            // attached before Negotiate, because that is when the key is checked.
            session.HostKeyVerifying += (sender, e) => e.IsValid = true;
            session.Negotiate();
            return session;
        }

        public static SshCom Login()
        {
            SshCom session = Connect();
            session.Authenticate(User, Password, null);
            return session;
        }

        /// <summary>
        /// Runs a command and returns its standard output; the exit status stays on the channel.
        /// </summary>
        public static string Execute(SshCom session, string command, out SecureChannel channel)
        {
            channel = session.OpenSession();
            channel.ExecuteCommand(command);
            var output = new StringBuilder();
            var buffer = new byte[4096];
            int read;
            // The loop reads until Receive returns 0 and decodes each chunk as UTF-8.
            while ((read = channel.Receive(buffer, 0, buffer.Length)) > 0)
                output.Append(Encoding.UTF8.GetString(buffer, 0, read));
            // The channel is closed but still handed back through the out parameter, so the caller
            // can read ExitStatus.
            channel.Close();
            return output.ToString();
        }

        /// <summary>
        /// A copy of a key file, rewritten by ssh-keygen with a passphrase (and format options).
        /// </summary>
        public static string ProtectedCopy(string keyFile, string passphrase, string options)
        {
            // GetTempFileName creates an empty file, which Copy with overwrite set to true then
            // replaces.
            string copy = Path.GetTempFileName();
            File.Copy(keyFile, copy, true);
            // -p changes the passphrase in place, -P "" gives the source key's empty passphrase,
            // -N gives the new one, and the options string can add a format such as "-m PEM".
            var start = new ProcessStartInfo("ssh-keygen", "-q -p -P \"\" -N \"" + passphrase + "\" " + options + " -f " + copy)
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            using (Process keygen = Process.Start(start))
            {
                keygen.WaitForExit();
                // A nonzero exit code throws with ssh-keygen's error output as the message.
                if (keygen.ExitCode != 0)
                    throw new InvalidOperationException(keygen.StandardError.ReadToEnd());
            }
            // The caller owns the copy and deletes it.
            return copy;
        }
    }
}
