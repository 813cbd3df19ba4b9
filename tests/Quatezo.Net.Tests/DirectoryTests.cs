/*
 * Checks Sftp directory and file operations against a remote Tree whose paths are also read
 * through System.IO. It covers creating directories with and without parent creation, deleting
 * empty, recursive and masked trees, and renaming and deleting files. Each test gets a logged-in
 * session, which Dispose disconnects.
 */
using System;
using System.IO;
using Xunit;

namespace Quatezo.Net.Tests
{
    public class DirectoryTests : IDisposable
    {
        readonly Tree remote = new Tree(remote: true);
        readonly Sftp sftp = TestServer.Login();

        public void Dispose()
        {
            sftp.Disconnect();
            remote.Dispose();
        }

        [Fact]
        public void CreateDirectoryMakesMissingParentsOnlyWhenAsked()
        {
            // Without CheckDirectoryPathOnCreation, missing parent directories give NoSuchFile.
            var x = Assert.Throws<SftpException>(() => sftp.CreateDirectory(remote["a/b/c"]));
            Assert.Equal(SftpErrorCode.NoSuchFile, x.Code);

            sftp.CheckDirectoryPathOnCreation = true;
            sftp.CreateDirectory(remote["a/b/c"]);
            sftp.SetCurrentDirectory(remote["a"]);
            // Relative to the current directory set just above, so this creates a/b/d.
            sftp.CreateDirectory("b/d");

            Assert.True(Directory.Exists(remote["a/b/c"]));
            Assert.True(Directory.Exists(remote["a/b/d"]));
            Assert.Throws<SftpException>(() => sftp.SetCurrentDirectory("missing"));
        }

        [Fact]
        public void DeleteDirectoriesFilesAndRename()
        {
            remote.Write("tree/a.txt", "a");
            remote.Write("tree/sub/b.txt", "b");
            remote.Write("masked/keep.txt", "keep");
            remote.Write("masked/drop.tmp", "drop");
            remote.Write("masked/sub/drop2.tmp", "drop");
            remote.Write("file.txt", "file");
            remote.Dir("empty");

            // A non-empty directory is refused unless the second argument is true.
            Assert.Throws<SftpException>(() => sftp.DeleteDirectory(remote["tree"]));
            sftp.DeleteDirectory(remote["tree"], true);
            // With the *.tmp mask only matching files are removed, including the one in sub.
            // keep.txt survives, or the DeleteFile of it below would throw.
            sftp.DeleteDirectory(remote["masked"], true, "*.tmp");
            sftp.DeleteDirectory(remote["empty"]);
            sftp.Rename(remote["file.txt"], remote["renamed.txt"]);
            sftp.DeleteFile(remote["masked/keep.txt"]);

            Assert.False(Directory.Exists(remote["tree"]));
            Assert.False(Directory.Exists(remote["empty"]));
            Assert.False(File.Exists(remote["masked/drop.tmp"]));
            Assert.False(File.Exists(remote["masked/sub/drop2.tmp"]));
            Assert.False(File.Exists(remote["masked/keep.txt"]));
            Assert.Equal("file", remote.Read("renamed.txt"));
            // After Rename the old name no longer exists.
            var x = Assert.Throws<SftpException>(() => sftp.DeleteFile(remote["file.txt"]));
            Assert.Equal(SftpErrorCode.NoSuchFile, x.Code);
        }
    }
}
