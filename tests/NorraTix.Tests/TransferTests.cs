using System.IO;
using System.Text;
using NorraTix.Net;
using Xunit;

namespace NorraTix.Tests
{
    public class TransferTests
    {
        static byte[] Data(int length)
        {
            var data = new byte[length];
            for (int i = 0; i < length; i++)
                data[i] = (byte)(i * 7 + i / 251);
            return data;
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void UploadsAndDownloadsFilesPassivelyAndActively(bool passive)
        {
            using (var s = new FtpServer())
            {
                s.Ftp.Passive = passive;
                // Active data connections listen on the local ports set aside for them.
                int firstPort = FtpServer.Port + 200;
                s.Ftp.SetLocalPortRange(firstPort, firstPort + 9);
                var ports = new System.Collections.Generic.List<int>();
                s.Ftp.CommandResponse += (sender, e) =>
                {
                    if (e.Command != null && e.Command.StartsWith("PORT "))
                    {
                        string[] numbers = e.Command.Substring(5).Split(',');
                        ports.Add(int.Parse(numbers[4]) * 256 + int.Parse(numbers[5]));
                    }
                };
                byte[] data = Data(300000);
                string local = Path.Combine(s.Temp, "up.bin");
                File.WriteAllBytes(local, data);
                Assert.Equal(data.Length, s.Ftp.UploadFile(local, s.Dir + "/up.bin"));
                Assert.Equal(data, File.ReadAllBytes(s.Local("up.bin")));
                string back = Path.Combine(s.Temp, "back.bin");
                Assert.Equal(data.Length, s.Ftp.DownloadFile(s.Dir + "/up.bin", back, 0, 0));
                Assert.Equal(data, File.ReadAllBytes(back));
                Assert.Equal(passive ? 0 : 2, ports.Count);
                Assert.All(ports, port => Assert.InRange(port, firstPort, firstPort + 9));
            }
        }

        [Fact]
        public void UploadsAndDownloadsStreamsAndParts()
        {
            using (var s = new FtpServer())
            {
                byte[] data = Data(100000);
                Assert.Equal(data.Length, s.Ftp.UploadFile(new MemoryStream(data), s.Dir + "/s.bin", 0, -1));
                Assert.Equal(data, File.ReadAllBytes(s.Local("s.bin")));
                var part = new MemoryStream();
                Assert.Equal(40000, s.Ftp.DownloadFile(s.Dir + "/s.bin", part, 60000));
                Assert.Equal(data.Skip(60000), part.ToArray());
                part.SetLength(0);
                s.Ftp.TransferDataFromFileToStream(s.Ftp.GetFileInfo(s.Dir + "/s.bin"), 90000, null, null, part, -1);
                Assert.Equal(data.Skip(90000), part.ToArray());
                using (Stream upload = s.Ftp.GetUploadStream(s.Dir + "/w.txt"))
                    upload.Write(Encoding.ASCII.GetBytes("written"), 0, 7);
                using (var reader = new StreamReader(s.Ftp.GetDownloadStream(s.Dir + "/w.txt")))
                    Assert.Equal("written", reader.ReadToEnd());
                Assert.Equal(7, s.Ftp.GetFileLength(s.Dir + "/w.txt"));
            }
        }

        [Fact]
        public void AppendsToARemoteFile()
        {
            using (var s = new FtpServer())
            {
                s.Ftp.UploadFile(new MemoryStream(Encoding.ASCII.GetBytes("first,")), s.Dir + "/log.txt", 0, -1);
                Assert.Equal(7, s.Ftp.AppendFile(new MemoryStream(Encoding.ASCII.GetBytes("second,")), s.Dir + "/log.txt"));
                string local = s.TempFile("more.txt", "xxthird");
                Assert.Equal(5, s.Ftp.AppendFile(local, s.Dir + "/log.txt", 2, -1));
                Assert.Equal("first,second,third", File.ReadAllText(s.Local("log.txt")));
            }
        }

        [Fact]
        public void ResumesBrokenUploadsAndDownloads()
        {
            using (var s = new FtpServer())
            {
                byte[] data = Data(50000);
                string local = Path.Combine(s.Temp, "big.bin");
                File.WriteAllBytes(local, data);
                s.Put("big.bin", data.Take(20000));
                Assert.Equal(30000, s.Ftp.ResumeUploadFile(local, s.Dir + "/big.bin"));
                Assert.Equal(data, File.ReadAllBytes(s.Local("big.bin")));
                Assert.Equal(0, s.Ftp.ResumeUploadFile(local, s.Dir + "/big.bin"));

                string back = Path.Combine(s.Temp, "back.bin");
                File.WriteAllBytes(back, data.Take(12345));
                Assert.Equal(50000 - 12345, s.Ftp.ResumeDownloadFile(s.Dir + "/big.bin", back));
                Assert.Equal(data, File.ReadAllBytes(back));
                File.WriteAllBytes(back, Data(60000));
                Assert.Equal(-1, s.Ftp.ResumeDownloadFile(s.Dir + "/big.bin", back));
            }
        }

        // vsftpd offers no MODE Z (its FEAT lists none), so a session that asks for compressed
        // transfers sends no MODE command and moves the data in stream mode.
        [Fact]
        public void CompressedModeFallsBackToStreamModeWhereTheServerHasNoModeZ()
        {
            using (var s = new FtpServer())
            {
                var commands = new System.Collections.Generic.List<string>();
                s.Ftp.CommandResponse += (sender, e) => { if (e.Command != null) commands.Add(e.Command); };
                s.Ftp.TransferMode = FtpTransferMode.ZlibCompressed;
                byte[] data = Data(70000);
                s.Ftp.UploadFile(new MemoryStream(data), s.Dir + "/z.bin", 0, -1);
                var back = new MemoryStream();
                s.Ftp.DownloadFile(s.Dir + "/z.bin", back, 0);
                Assert.Equal(data, back.ToArray());
                Assert.DoesNotContain(commands, c => c.StartsWith("MODE"));
            }
        }

        // ProFTPD offers MODE Z (mod_deflate): the session switches to it, the data goes
        // compressed both ways, in whole files and in the transfer streams, and arrives whole.
        // The data compress about 3:1: ProFTPD 1.3.8 stores an upload wrongly once a read of it
        // inflates to more than some 128 KB (a repeating pattern, 100:1, breaks at 131243).
        [Fact]
        public void CompressedModeTransfersThroughModeZWhereTheServerOffersIt()
        {
            using (var s = new FtpServer(ftp => ftp.Connect("127.0.0.1", FtpServer.ProftpdPort)))
            {
                var log = new System.Collections.Generic.List<string>();
                s.Ftp.CommandResponse += (sender, e) => log.Add(e.Command ?? e.Response);
                s.Ftp.TransferMode = FtpTransferMode.ZlibCompressed;
                var random = new System.Random(1);
                byte[] data = new byte[300000];
                for (int i = 0; i < data.Length; i++)
                    data[i] = (byte)('a' + random.Next(4));
                Assert.Equal(data.Length, s.Ftp.UploadFile(new MemoryStream(data), s.Dir + "/z.bin", 0, -1));
                Assert.Equal(data, File.ReadAllBytes(s.Local("z.bin")));
                var back = new MemoryStream();
                Assert.Equal(data.Length, s.Ftp.DownloadFile(s.Dir + "/z.bin", back, 0));
                Assert.Equal(data, back.ToArray());
                using (Stream upload = s.Ftp.GetUploadStream(s.Dir + "/w.bin"))
                    upload.Write(data, 0, data.Length);
                Assert.Equal(data, File.ReadAllBytes(s.Local("w.bin")));
                back = new MemoryStream();
                using (Stream download = s.Ftp.GetDownloadStream(s.Dir + "/w.bin"))
                    download.CopyTo(back);
                Assert.Equal(data, back.ToArray());
                int mode = log.IndexOf("MODE Z");
                Assert.StartsWith("200 ", log[mode + 1]);
                Assert.Equal(1, log.FindAll(line => line.StartsWith("MODE")).Count);
            }
        }
    }

    static class Bytes
    {
        public static byte[] Skip(this byte[] data, int count)
        {
            var rest = new byte[data.Length - count];
            System.Array.Copy(data, count, rest, 0, rest.Length);
            return rest;
        }

        public static byte[] Take(this byte[] data, int count)
        {
            var first = new byte[count];
            System.Array.Copy(data, first, count);
            return first;
        }
    }
}
