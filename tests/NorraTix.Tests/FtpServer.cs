using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using NorraTix.Licensing.Ftp;
using NorraTix.Net;

namespace NorraTix.Tests
{
    // The test vsftpd (tests/servers/vsftpd.sh) and a session with it that begins behind the licence
    // check, which refuses every Ftp that the product code makes. Each test works in its own folder
    // of the test user's home, seen both over FTP (Dir) and on the disk (Local), and in a local
    // folder (Temp); both are deleted afterwards.
    public sealed class FtpServer : IDisposable
    {
        public static readonly int Port = int.Parse(Environment.GetEnvironmentVariable("TEST_FTP_PORT") ?? "20021");
        // The test ProFTPD (tests/servers/proftpd.sh), for MODE Z and CCC.
        public static readonly int ProftpdPort = int.Parse(Environment.GetEnvironmentVariable("TEST_PROFTPD_PORT") ?? "22121");
        public static readonly string User = Environment.GetEnvironmentVariable("TEST_USER") ?? "qztest";
        public static readonly string Password = Environment.GetEnvironmentVariable("TEST_PASSWORD") ?? "Qz-test-pass-1";
        static readonly string Home = Environment.GetEnvironmentVariable("TEST_HOME") ?? "/home/" + User;

        public readonly string Name = "ftp-" + Guid.NewGuid().ToString("N");
        public readonly string Temp = Path.Combine(Path.GetTempPath(), "qzftp-" + Guid.NewGuid().ToString("N"));
        public readonly Ftp Ftp;

        public FtpServer() : this(ftp => ftp.Connect("127.0.0.1", Port))
        {
        }

        // Connects as the given step does (FTPS, through a proxy), then logs in.
        public FtpServer(Action<Ftp> connect)
        {
            Directory.CreateDirectory(Temp);
            Ftp = Create();
            connect(Ftp);
            Ftp.Authenticate(User, Password);
            Ftp.CreateDirectory(Dir);
        }

        // The remote folder of the test, as an absolute FTP path.
        public string Dir
        {
            get { return Home + "/" + Name; }
        }

        // The same folder on this machine's disk.
        public string Local(string relative = "")
        {
            return Path.Combine(Home, Name, relative);
        }

        // Writes a file into the test's remote folder as the test user, who owns what vsftpd
        // writes, so that the server may change it too.
        public string Put(string relative, byte[] data)
        {
            string path = Local(relative);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllBytes(path, data);
            using (var chown = Process.Start("chown", "-R " + User + " " + Local()))
                chown.WaitForExit();
            return path;
        }

        public string Put(string relative, string text)
        {
            return Put(relative, System.Text.Encoding.ASCII.GetBytes(text));
        }

        public string TempFile(string name, string text)
        {
            string path = Path.Combine(Temp, name);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
            return path;
        }

        // Runs Ftp's constructor up to the licence check, which refuses, then the steps that follow
        // the check (CFCreate: the instance count is left out).
        public static Ftp Create()
        {
            Ftp ftp = (Ftp)FormatterServices.GetUninitializedObject(typeof(Ftp));
            try
            {
                typeof(Ftp).GetConstructor(Type.EmptyTypes).Invoke(ftp, null);
            }
            catch (TargetInvocationException e) when (e.InnerException is UltimateLicenseException)
            {
            }
            typeof(Ftp).GetMethod("AdditionalConstructor", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(ftp, null);
            return ftp;
        }

        public void Dispose()
        {
            try
            {
                Ftp.Dispose();
            }
            finally
            {
                if (Directory.Exists(Local()))
                    Directory.Delete(Local(), true);
                Directory.Delete(Temp, true);
            }
        }
    }
}
