using System.IO;
using Xunit;

namespace NorraTix.Tests
{
    public class SmokeTests
    {
        [Fact]
        public void Smoke()
        {
            using (var s = new FtpServer())
            {
                string local = s.TempFile("a.txt", "hello world");
                s.Ftp.UploadFile(local, s.Dir + "/a.txt");
                Assert.Equal("hello world", File.ReadAllText(s.Local("a.txt")));
                var list = s.Ftp.ListDirectory(s.Dir);
                Assert.Equal(1, list.Count);
                var ms = new MemoryStream();
                s.Ftp.DownloadFile(s.Dir + "/a.txt", ms, 0);
                Assert.Equal("hello world", System.Text.Encoding.ASCII.GetString(ms.ToArray()));
            }
        }
    }
}
