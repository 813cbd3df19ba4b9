using System;
using System.IO;
using System.Linq;
using NorraTix.Net;
using Quatezo.IO;
using Xunit;

namespace NorraTix.Tests
{
    public class FileOperationTests
    {
        [Fact]
        public void MakesRenamesAndDeletesFilesAndDirectories()
        {
            using (var s = new FtpServer())
            {
                s.Ftp.CreateDirectory(s.Dir + "/sub");
                Assert.True(Directory.Exists(s.Local("sub")));
                Assert.True(s.Ftp.DirectoryExists(s.Dir + "/sub"));
                Assert.False(s.Ftp.DirectoryExists(s.Dir + "/none"));
                s.Put("sub/a.txt", "abc");
                Assert.True(s.Ftp.FileExists(s.Dir + "/sub/a.txt"));
                Assert.False(s.Ftp.FileExists(s.Dir + "/sub"));
                s.Ftp.Rename(s.Dir + "/sub/a.txt", s.Dir + "/b.txt");
                Assert.True(File.Exists(s.Local("b.txt")));
                Assert.False(s.Ftp.FileExists(s.Dir + "/sub/a.txt"));
                s.Ftp.DeleteFile(s.Dir + "/b.txt");
                Assert.False(File.Exists(s.Local("b.txt")));
                s.Ftp.DeleteDirectory(s.Dir + "/sub");
                Assert.False(Directory.Exists(s.Local("sub")));
            }
        }

        [Fact]
        public void ChangesTheCurrentDirectory()
        {
            using (var s = new FtpServer())
            {
                Directory.CreateDirectory(s.Local("in"));
                s.Ftp.SetCurrentDirectory(s.Dir + "/in");
                Assert.Equal(s.Dir + "/in", s.Ftp.GetCurrentDirectory());
                s.Ftp.SetCurrentDirectory("..");
                Assert.Equal(s.Dir, s.Ftp.GetCurrentDirectory());
                Assert.True(s.Ftp.DirectoryExists("in"));
                Assert.Equal(s.Dir, s.Ftp.GetCurrentDirectory());
                // A refused change is refused again, and the directory stays where it was.
                Assert.Throws<FtpException>(() => s.Ftp.SetCurrentDirectory(s.Dir + "/missing"));
                Assert.Throws<FtpException>(() => s.Ftp.SetCurrentDirectory(s.Dir + "/missing"));
                Assert.Equal(s.Dir, s.Ftp.GetCurrentDirectory());
            }
        }

        [Fact]
        public void ReadsAndSetsSizesAndTimes()
        {
            using (var s = new FtpServer())
            {
                s.Put("t.txt", "12345");
                Assert.Equal(5, s.Ftp.GetFileLength(s.Dir + "/t.txt"));
                var time = new DateTime(2020, 2, 3, 4, 5, 6);
                s.Ftp.SetLastWriteTime(s.Dir + "/t.txt", time);
                Assert.Equal(time, File.GetLastWriteTimeUtc(s.Local("t.txt")));
                Assert.Equal(time, s.Ftp.GetLastWriteTime(s.Dir + "/t.txt"));
            }
        }

        [Fact]
        public void SetsPermissionsWithSiteChmod()
        {
            using (var s = new FtpServer())
            {
                s.Put("p.txt", "x");
                s.Ftp.SetFilePermissions(s.Dir + "/p.txt", "640");
                var file = (FtpFileInfo)s.Ftp.ListDirectory(s.Dir).Cast<FtpFileInfo>().Single();
                Assert.Equal("-rw-r-----", file.FilePermissions);
                Assert.Throws<FtpException>(() => s.Ftp.SetMultipleFilesPermissions(s.Dir + "/missing", "640", false));
            }
        }

        [Fact]
        public void AMissingFileRaisesTheServersRefusal()
        {
            using (var s = new FtpServer())
            {
                var e = Assert.Throws<FtpException>(() => s.Ftp.DownloadFile(s.Dir + "/missing.txt", new MemoryStream(), 0));
                Assert.Equal(FtpExceptionStatus.ProtocolError, e.Status);
                Assert.Equal(550, e.Response.Code);
                e = Assert.Throws<FtpException>(() => s.Ftp.GetFileLength(s.Dir + "/missing.txt"));
                Assert.Equal(550, e.Response.Code);
                s.Ftp.KeepAlive();
            }
        }
    }
}
