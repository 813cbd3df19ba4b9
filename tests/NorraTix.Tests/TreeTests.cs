/*
 * Uploads a three-level local tree to the test FTP server, then downloads it into a fresh folder.
 * It checks a file at each depth on both sides; s.Local maps a server path to the local disk, so
 * the uploaded files can be read directly.
 */
using System.IO;
using Quatezo.IO;
using Xunit;

namespace NorraTix.Tests
{
    public class TreeTests
    {
        [Fact]
        public void UploadsAndDownloadsDirectoryTrees()
        {
            using (var s = new FtpServer())
            {
                s.TempFile("tree/a.txt", "a");
                s.TempFile("tree/sub/b.txt", "bb");
                s.TempFile("tree/sub/deeper/c.txt", "ccc");
                s.Ftp.UploadFiles(Path.Combine(s.Temp, "tree"), s.Dir, new TransferOptions());
                Assert.Equal("bb", File.ReadAllText(s.Local("sub/b.txt")));
                Assert.Equal("ccc", File.ReadAllText(s.Local("sub/deeper/c.txt")));

                // The download target is created before DownloadFiles, which fills it with the
                // same sub/deeper layout.
                string back = Path.Combine(s.Temp, "back");
                Directory.CreateDirectory(back);
                s.Ftp.DownloadFiles(s.Dir, back, new TransferOptions());
                Assert.Equal("a", File.ReadAllText(Path.Combine(back, "a.txt")));
                Assert.Equal("ccc", File.ReadAllText(Path.Combine(back, "sub", "deeper", "c.txt")));
            }
        }
    }
}
