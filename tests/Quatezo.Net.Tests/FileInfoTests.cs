/*
 * Checks the metadata calls of Sftp: file info, length, write times, existence tests, permission
 * attributes and symbolic links. The constructor writes a.txt and sub/c.txt into a fresh remote
 * Tree before each test. Results are compared with what System.IO reports for the same paths.
 */
using System;
using System.IO;
using System.Linq;
using Quatezo.IO;
using Xunit;

namespace Quatezo.Net.Tests
{
    public class FileInfoTests : IDisposable
    {
        readonly Tree remote = new Tree(remote: true);
        readonly Sftp sftp = TestServer.Login();

        public FileInfoTests()
        {
            remote.Write("a.txt", "alpha");
            remote.Write("sub/c.txt", "gamma");
        }

        public void Dispose()
        {
            sftp.Disconnect();
            remote.Dispose();
        }

        [Fact]
        public void InfoLengthTimesAndExistence()
        {
            IFileInfo info = sftp.GetFileInfo(remote["a.txt"]);
            Assert.True(info.IsFile);
            Assert.Equal("a.txt", info.Name);
            Assert.Equal(5, sftp.GetFileLength(remote["a.txt"]));
            // Times are compared only to the second, through the sortable "s" format.
            Assert.Equal(File.GetLastWriteTime(remote["a.txt"]).ToString("s"), sftp.GetLastWriteTime(remote["a.txt"]).ToString("s"));
            Assert.True(sftp.FileExists(remote["a.txt"]));
            // FileExists is false for a directory, and DirectoryExists is false for a file.
            Assert.False(sftp.FileExists(remote["sub"]));
            Assert.False(sftp.FileExists(remote["missing"]));
            Assert.True(sftp.DirectoryExists(remote["sub"]));
            Assert.False(sftp.DirectoryExists(remote["a.txt"]));

            // A local-kind time set remotely reads back unchanged through File.GetLastWriteTime.
            var time = new DateTime(2020, 5, 17, 10, 30, 0, DateTimeKind.Local);
            sftp.SetLastWriteTime(remote["sub/c.txt"], time);
            Assert.Equal(time, File.GetLastWriteTime(remote["sub/c.txt"]));

            var x = Assert.Throws<SftpException>(() => sftp.GetFileLength(remote["missing"]));
            Assert.Equal(SftpErrorCode.NoSuchFile, x.Code);
        }

        [Fact]
        public void AttributesSetPermissions()
        {
            // An ordinary file reports Normal. After owner and group read only, it reports
            // ReadOnly and the raw listing shows mode -r--r-----.
            Assert.Equal(FileAttributes.Normal, sftp.GetFileInfo(remote["a.txt"]).Attributes);

            sftp.SetFileAttributes(remote["a.txt"], new SftpFileAttributes { Permissions = SftpFilePermissions.OwnerRead | SftpFilePermissions.GroupRead });

            Assert.Equal(FileAttributes.ReadOnly, sftp.GetFileInfo(remote["a.txt"]).Attributes);
            Assert.StartsWith("-r--r----- ", sftp.ListRawName(remote.Root).Single(l => l.EndsWith(" a.txt")));
            Assert.Equal(FileAttributes.Directory, sftp.GetFileInfo(remote["sub"]).Attributes);
            Assert.Throws<SftpException>(() => sftp.SetFileAttributes(remote["missing"], new SftpFileAttributes { Permissions = SftpFilePermissions.OwnerRead }));
        }

        [Fact]
        public void SymlinksAreListedAndFollowed()
        {
            TestServer.Run("ln", "-s " + remote["a.txt"] + " " + remote["link"]);

            // Listing does not follow the link, so the entry is a symlink and not a file.
            // GetFileInfo does follow it, to the 5-byte target.
            IFileInfo listed = sftp.ListDirectory(remote.Root).Cast<IFileInfo>().Single(i => i.Name == "link");
            Assert.True(listed.IsSymlink);
            Assert.False(listed.IsFile);
            Assert.Equal(remote["a.txt"], sftp.GetSymlinkPath(remote["link"]));
            IFileInfo followed = sftp.GetFileInfo(remote["link"]);
            Assert.True(followed.IsFile);
            Assert.Equal(5, followed.Length);
            // Asking for the target of a regular file throws.
            Assert.Throws<SftpException>(() => sftp.GetSymlinkPath(remote["a.txt"]));
        }
    }
}
