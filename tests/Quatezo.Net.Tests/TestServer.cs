/*
 * Supplies the test SSH server's settings and the folders that tests work in. TestServer reads
 * each setting from an environment variable, falling back to a default for most of them. Login
 * returns a connected, password-authenticated Sftp session, and Run starts a process and waits for
 * it to exit. Tree creates a uniquely named folder either in the temp directory or under the
 * account's home; on the remote side it runs chown after each change so that the server account
 * owns the files. QueueInvoker queues the delegates given to BeginInvoke and runs them one at a
 * time on whichever thread calls RunNext.
 */
using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace Quatezo.Net.Tests
{
    // The sshd of tests/servers/sshd.sh and its account, from the TEST_* variables.
    internal static class TestServer
    {
        public const string Host = "127.0.0.1";
        /// <summary>
        /// TEST_SSH_PORT when set, otherwise PORT_BASE plus 22. With PORT_BASE unset this gives
        /// 20000 + 22 = 20022.
        /// </summary>
        public static readonly int Port = int.Parse(Environment.GetEnvironmentVariable("TEST_SSH_PORT") ??
            (int.Parse(Environment.GetEnvironmentVariable("PORT_BASE") ?? "20000") + 22).ToString());
        public static readonly string User = Environment.GetEnvironmentVariable("TEST_USER") ?? "qztest";
        public static readonly string Password = Environment.GetEnvironmentVariable("TEST_PASSWORD") ?? "Qz-test-pass-1";
        public static readonly string Home = Environment.GetEnvironmentVariable("TEST_HOME") ?? "/home/qztest";
        /// <summary>
        /// Unlike the settings above, these three have no default and are null when the variable is
        /// unset.
        /// </summary>
        public static readonly string RsaKey = Environment.GetEnvironmentVariable("TEST_SSH_KEY");
        public static readonly string DsaKey = Environment.GetEnvironmentVariable("TEST_SSH_DSA_KEY");
        public static readonly string Fingerprint = Environment.GetEnvironmentVariable("TEST_SSH_HOSTKEY_FINGERPRINT");

        /// <summary>
        /// The caller owns the returned session and must Disconnect it.
        /// </summary>
        public static Sftp Login()
        {
            var sftp = new Sftp();
            sftp.Connect(Host, Port);
            sftp.Authenticate(User, Password);
            return sftp;
        }

        public static void Run(string file, string arguments)
        {
            // UseShellExecute is false, so the program is started directly. The exit code is not
            // checked.
            using (Process process = Process.Start(new ProcessStartInfo(file, arguments) { UseShellExecute = false }))
            {
                process.WaitForExit();
            }
        }
    }

    // A folder that a test fills and that is deleted after it: on the local disk, or in the
    // test account's home, where the server sees it under the same path (owned by the account).
    public sealed class Tree : IDisposable
    {
        public readonly string Root;
        readonly bool remote;

        public Tree(bool remote = false)
        {
            this.remote = remote;
            // The "N" format gives 32 hex digits without hyphens, so concurrent trees get distinct
            // names. A remote tree is placed under Home so this process can write it as ordinary
            // files.
            Root = Path.Combine(remote ? TestServer.Home : Path.GetTempPath(), "qznet-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Root);
            Own();
        }

        public string this[string relative]
        {
            // Joined with "/" so the same string serves both as a local file path and as an SFTP
            // path. The relative part may contain folders, as in "sub/b.txt".
            get { return Root + "/" + relative; }
        }

        // Writes a file (making its folders) and gives it a fixed age in minutes.
        public string Write(string relative, string text, int ageMinutes = 60)
        {
            return Write(relative, System.Text.Encoding.UTF8.GetBytes(text), ageMinutes);
        }

        public string Write(string relative, byte[] data, int ageMinutes = 60)
        {
            string path = this[relative];
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllBytes(path, data);
            // Back-dates the file by ageMinutes; with the default of 60 its write time is an hour
            // before now.
            File.SetLastWriteTime(path, DateTime.Now.AddMinutes(-ageMinutes));
            // Files are created by this process's user, so ownership is handed to the server
            // account after every write.
            Own();
            return path;
        }

        public string Dir(string relative)
        {
            string path = Directory.CreateDirectory(this[relative]).FullName;
            Own();
            return path;
        }

        public string Read(string relative)
        {
            string path = this[relative];
            // Returns null for a file that does not exist.
            return File.Exists(path) ? File.ReadAllText(path) : null;
        }

        void Own()
        {
            if (remote)
            {
                // Changes ownership recursively from Root down, so it covers every file and folder
                // written so far.
                TestServer.Run("chown", "-R " + TestServer.User + " " + Root);
            }
        }

        public void Dispose()
        {
            if (Directory.Exists(Root))
            {
                // Deletes recursively, including anything the server created inside the tree.
                Directory.Delete(Root, true);
            }
        }
    }

    // Marshals the completed events to the thread that calls RunNext, as a form would.
    internal sealed class QueueInvoker : ISynchronizeInvoke
    {
        /// <summary>
        /// By default a BlockingCollection is backed by a FIFO queue, so calls run in the order
        /// they were queued.
        /// </summary>
        readonly BlockingCollection<Action> calls = new BlockingCollection<Action>();

        public IAsyncResult BeginInvoke(Delegate method, object[] args)
        {
            // The delegate only runs later, in RunNext; its return value is discarded.
            calls.Add(() => method.DynamicInvoke(args));
            return null;
        }

        public void RunNext()
        {
            Action call;
            // Waits up to 60 seconds for a queued call and otherwise fails the test with this
            // message.
            Assert.True(calls.TryTake(out call, 60000), "no completed event was marshalled");
            call();
        }

        /// <summary>
        /// Always true, so every caller has to go through BeginInvoke.
        /// </summary>
        public bool InvokeRequired { get { return true; } }
        public object EndInvoke(IAsyncResult result) { throw new NotSupportedException(); }
        public object Invoke(Delegate method, object[] args) { throw new NotSupportedException(); }
    }
}
