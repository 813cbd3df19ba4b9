/*
 * Checks the Sftp client's single-file and tree transfers against the test server, reading the
 * remote tree straight from disk to verify results. Each test gets fresh local and remote trees, a
 * logged-in session, and a 300000-byte buffer filled by a Random seeded with 7, so the data is the
 * same on every run. Together the tests cover transfers from paths and streams, resume and offset
 * writes, ASCII line-ending conversion, recursive uploads filtered by a search condition, moves,
 * confirmation of existing files, and progress byte counts.
 */
using System;
using System.IO;
using System.Linq;
using Quatezo.IO;
using Xunit;

namespace Quatezo.Net.Tests
{
    public class TransferTests : IDisposable
    {
        readonly Tree local = new Tree();
        readonly Tree remote = new Tree(remote: true);
        readonly Sftp sftp = TestServer.Login();
        readonly byte[] big = new byte[300000];

        public TransferTests()
        {
            // The fixed seed makes the buffer's content repeatable, so any failure can be
            // reproduced.
            new Random(7).NextBytes(big);
        }

        public void Dispose()
        {
            sftp.Disconnect();
            local.Dispose();
            remote.Dispose();
        }

        [Fact]
        public void SingleFilesFromAndToPathsAndStreams()
        {
            local.Write("big.bin", big);
            local.Write("small.txt", "small");

            // UploadFile returns the number of bytes transferred, which here is the whole file.
            Assert.Equal(big.Length, sftp.UploadFile(local["big.bin"], remote["big.bin"]));
            // A stream source works the same way: "small" is 5 bytes.
            Assert.Equal(5, sftp.UploadFile(new MemoryStream(File.ReadAllBytes(local["small.txt"])), remote["small.txt"]));
            Assert.Equal(big, File.ReadAllBytes(remote["big.bin"]));
            Assert.Equal("small", remote.Read("small.txt"));

            Assert.Equal(big.Length, sftp.DownloadFile(remote["big.bin"], local["copy.bin"]));
            Assert.Equal(big, File.ReadAllBytes(local["copy.bin"]));
            var output = new MemoryStream();
            Assert.Equal(5, sftp.DownloadFile(remote["small.txt"], output));
            Assert.Equal("small", System.Text.Encoding.ASCII.GetString(output.ToArray()));

            // Disposing the stream completes the remote file before it is read back below.
            using (Stream upload = sftp.GetUploadStream(remote["stream.bin"]))
            {
                upload.Write(big, 0, big.Length);
            }
            Assert.Equal(big, File.ReadAllBytes(remote["stream.bin"]));
            var read = new MemoryStream();
            using (Stream download = sftp.GetDownloadStream(remote["stream.bin"]))
            {
                // The download stream reports the size of the remote file before anything has been
                // read.
                Assert.Equal(big.Length, download.Length);
                download.CopyTo(read);
            }
            Assert.Equal(big, read.ToArray());

            // A missing remote file raises SftpException with the NoSuchFile code rather than
            // returning 0.
            var x = Assert.Throws<SftpException>(() => sftp.DownloadFile(remote["missing"], new MemoryStream()));
            Assert.Equal(SftpErrorCode.NoSuchFile, x.Code);
        }

        [Fact]
        public void ResumeAndAppend()
        {
            local.Write("big.bin", big);
            // The remote file holds the first 100000 bytes, so resuming sends only 300000 − 100000
            // = 200000.
            remote.Write("big.bin", big.Take(100000).ToArray());
            Assert.Equal(200000, sftp.ResumeUploadFile(local["big.bin"], remote["big.bin"]));
            Assert.Equal(big, File.ReadAllBytes(remote["big.bin"]));
            // Once both sizes match, resuming transfers nothing and returns 0.
            Assert.Equal(0, sftp.ResumeUploadFile(local["big.bin"], remote["big.bin"]));

            local.Write("part.bin", big.Take(70000).ToArray());
            // The local part holds 70000 bytes, so 300000 − 70000 = 230000 bytes come down.
            Assert.Equal(230000, sftp.ResumeDownloadFile(remote["big.bin"], local["part.bin"]));
            Assert.Equal(big, File.ReadAllBytes(local["part.bin"]));

            remote.Write("log.txt", "one\n");
            // Writes at remote offset 4, just after the 4 bytes of "one\n". With −1 as the last
            // argument the whole 4-byte source is sent.
            Assert.Equal(4, sftp.UploadFile(new MemoryStream(System.Text.Encoding.ASCII.GetBytes("two\n")), remote["log.txt"], 4, -1));
            Assert.Equal("one\ntwo\n", remote.Read("log.txt"));

            // In ASCII mode to a Unix server the length counts source bytes, before CRLF becomes LF.
            sftp.TransferMode = SftpTransferMode.Ascii;
            sftp.ServerOs = RemoteServerOs.Unix;
            // Trace: the first 6 source bytes are "a\r\nb\r\n". They become "a\nb\n", so 4 bytes
            // are written and the "c" line is left out.
            Assert.Equal(4, sftp.UploadFile(new MemoryStream(System.Text.Encoding.ASCII.GetBytes("a\r\nb\r\nc\r\n")), remote["ascii.txt"], 0, 6));
            Assert.Equal("a\nb\n", remote.Read("ascii.txt"));

            // A negative offset is rejected, while −1 as the last argument was accepted above.
            Assert.Throws<ArgumentOutOfRangeException>(() => sftp.UploadFile(new MemoryStream(), remote["log.txt"], -1, -1));
        }

        [Fact]
        public void UploadDownloadAndMoveTrees()
        {
            local.Write("a.txt", "alpha");
            local.Write("b.log", "beta");
            local.Write("sub/c.txt", "gamma");
            local.Write("sub/deeper/d.txt", "delta");

            // With ScanSubDirectoriesMatchedSearchCondition set, folders are entered even though
            // their names do not match *.txt, as up/sub/deeper/d.txt shows below.
            var options = new TransferOptions { Recursive = true, ScanSubDirectoriesMatchedSearchCondition = true, SearchCondition = "*.txt" };
            sftp.UploadFiles(local.Root, remote["up"], options);
            Assert.Equal("alpha", remote.Read("up/a.txt"));
            Assert.Equal("delta", remote.Read("up/sub/deeper/d.txt"));
            // b.log does not match *.txt and is not uploaded.
            Assert.False(File.Exists(remote["up/b.log"]));

            sftp.DownloadFiles(remote["up"], local["down"], new TransferOptions { Recursive = false });
            // Without recursion only top-level files come down, and up holds only a.txt because
            // b.log was never uploaded.
            Assert.Equal(new[] { "a.txt" }, Directory.GetFiles(local["down"]).Select(Path.GetFileName).ToArray());
            sftp.DownloadFiles(remote["up/sub"], local["down"], "*.txt");
            Assert.Equal("gamma", local.Read("down/c.txt"));
            // This overload with a pattern does not descend, so the deeper folder is not created
            // locally.
            Assert.False(Directory.Exists(local["down/deeper"]));

            sftp.CreateDirectory(remote["moved"]);
            // Default options still move the subfolder deeper along with c.txt, and the source
            // files are removed.
            sftp.MoveFiles(remote["up/sub"], remote["moved"], new TransferOptions());
            Assert.Equal("gamma", remote.Read("moved/c.txt"));
            Assert.Equal("delta", remote.Read("moved/deeper/d.txt"));
            Assert.False(File.Exists(remote["up/sub/c.txt"]));

            Assert.Equal(SftpErrorCode.NoSuchFile, Assert.Throws<SftpException>(() => sftp.DownloadFiles(remote["missing"], local["down"], new TransferOptions())).Code);
        }

        [Fact]
        public void ExistingFilesAreConfirmedAndProgressIsReported()
        {
            local.Write("a.txt", "new");
            local.Write("b.txt", "bee");
            remote.Write("up/a.txt", "old");
            remote.Write("up/b.txt", "old");
            var confirmed = new System.Collections.Generic.List<string>();
            long bytes = 0;
            // Each existing destination file is reported: a.txt is overwritten and b.txt is
            // skipped.
            sftp.TransferConfirm += (s, e) =>
            {
                confirmed.Add(e.DestinationFileInfo.Name);
                e.NextAction = e.DestinationFileInfo.Name == "a.txt" ? TransferConfirmNextActions.Overwrite : TransferConfirmNextActions.Skip;
            };
            // Sums the bytes per progress event; only a.txt's 3 bytes of "new" are sent, so the
            // total is 3.
            sftp.Progress += (s, e) => bytes += e.LastBytesTransferred;

            sftp.UploadFiles(local.Root, remote["up"], new TransferOptions { FileExistsResolveAction = FileExistsResolveAction.Confirm });

            // Sorted because the assertion does not depend on the order in which the events
            // arrive.
            Assert.Equal(new[] { "a.txt", "b.txt" }, confirmed.OrderBy(n => n).ToArray());
            Assert.Equal("new", remote.Read("up/a.txt"));
            Assert.Equal("old", remote.Read("up/b.txt"));
            Assert.Equal(3, bytes);
        }
    }
}
