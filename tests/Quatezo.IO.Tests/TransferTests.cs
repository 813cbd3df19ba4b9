/*
 * Copies between two TempTrees with FileSystem.TransferFiles, using one DiskFileSystem for the
 * source and another for the destination. The tests check the files that arrive, the states each
 * side reports in Progress, and LastTransferStatistics. TransferConfirm on the destination answers
 * for existing files and folders that cannot be made, and Skip in a source Progress event leaves a
 * file out. Other tests write streams to files and read them back at offsets, or run a transfer on
 * two threads.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading.Tasks;
using Xunit;

namespace Quatezo.IO.Tests
{
    public class TransferTests : IDisposable
    {
        readonly TempTree src = new TempTree();
        readonly TempTree dst = new TempTree();
        readonly DiskFileSystem source = new DiskFileSystem();
        readonly DiskFileSystem destination = new DiskFileSystem();

        public void Dispose()
        {
            src.Dispose();
            dst.Dispose();
        }

        void Transfer(TransferOptions options, string sourcePath = null)
        {
            // The null file array, cast to pick the overload, leaves the source path itself as
            // what is copied, and that path may end in a mask.
            FileSystem.TransferFiles(source, sourcePath ?? src.Root, (IFileInfo[])null, destination, dst.Root, options);
        }

        [Fact]
        public void CopiesAFolderTreeWithItsEmptyFoldersAndReportsProgress()
        {
            // a.txt is 90 minutes old, not the default 60, and its write time carries over to the
            // copy.
            src.Write("a.txt", "alpha", 90);
            src.Write("sub/b.txt", "beta");
            src.Write("sub/deep/c.txt", "gamma");
            src.Dir("empty");
            var sourceStates = new List<TransferState>();
            var destinationStates = new List<TransferState>();
            source.Progress += (s, e) => sourceStates.Add(e.State);
            destination.Progress += (s, e) => destinationStates.Add(e.State);

            Transfer(new TransferOptions());

            Assert.Equal("alpha", dst.Read("a.txt"));
            Assert.Equal("beta", dst.Read("sub/b.txt"));
            Assert.Equal("gamma", dst.Read("sub/deep/c.txt"));
            Assert.True(Directory.Exists(dst["empty"]));
            Assert.Equal(File.GetLastWriteTime(src["a.txt"]), File.GetLastWriteTime(dst["a.txt"]));
            Assert.Equal(3, source.LastTransferStatistics.FilesTransferred);
            // Bytes count 5 for alpha, 4 for beta and 5 for gamma, 14 in all.
            Assert.Equal(14, destination.LastTransferStatistics.BytesTransferred);
            // The source reports downloads and the built structure; the destination reports each
            // upload's start and end.
            Assert.Contains(TransferState.DirectoryStructureBuilt, sourceStates);
            Assert.Equal(3, sourceStates.FindAll(s => s == TransferState.FileDownloaded).Count);
            Assert.Equal(3, destinationStates.FindAll(s => s == TransferState.StartUploadFile).Count);
            Assert.Equal(3, destinationStates.FindAll(s => s == TransferState.FileUploaded).Count);
        }

        [Fact]
        public void LeavesOutSubfoldersEmptyFoldersAndSkippedFilesWhenAsked()
        {
            src.Write("a.txt", "alpha");
            src.Write("skip.txt", "skipped");
            src.Write("sub/b.txt", "beta");
            src.Dir("empty");
            // Skip set at StartDownloadFile leaves skip.txt out of the copy.
            source.Progress += (s, e) => e.Skip = e.State == TransferState.StartDownloadFile && e.SourceFileInfo.Name == "skip.txt";

            Transfer(new TransferOptions { Recursive = false });
            Assert.Equal("alpha", dst.Read("a.txt"));
            Assert.Null(dst.Read("skip.txt"));
            Assert.False(Directory.Exists(dst["sub"]));

            // The second run copies into the same folder, now recursively, so sub/b.txt arrives,
            // but the empty folder is not made.
            Transfer(new TransferOptions { CreateEmptyDirectories = false });
            Assert.Equal("beta", dst.Read("sub/b.txt"));
            Assert.False(Directory.Exists(dst["empty"]));
        }

        [Fact]
        public void TakesTheMaskInTheSourcePathAsSearchCondition()
        {
            src.Write("a.txt", "alpha");
            src.Write("b.log", "beta");
            src.Write("sub/c.txt", "gamma");

            // Without ScanSubDirectoriesMatchedSearchCondition only folders that match are entered.
            Transfer(new TransferOptions { ScanSubDirectoriesMatchedSearchCondition = true }, Path.Combine(src.Root, "*.txt"));

            Assert.Equal("alpha", dst.Read("a.txt"));
            Assert.Equal("gamma", dst.Read("sub/c.txt"));
            // b.log fails the mask and is not copied.
            Assert.Null(dst.Read("b.log"));
        }

        // Each existing destination file is older and shorter, newer and as long, as long and
        // different, or older and a prefix of its source. Resuming appends the missing tail.
        [Theory]
        [InlineData(FileExistsResolveAction.OverwriteAll, "new older|new newer|new+size|new prefix")]
        [InlineData(FileExistsResolveAction.SkipAll, "old|old newer|old+size|new")]
        [InlineData(FileExistsResolveAction.OverwriteOlderFiles, "new older|old newer|new+size|new prefix")]
        [InlineData(FileExistsResolveAction.OverwriteFilesWithDifferentSizes, "new older|old newer|old+size|new prefix")]
        [InlineData(FileExistsResolveAction.ResumeFileTransfer, "old older|new newer|new+size|new prefix")]
        [InlineData(FileExistsResolveAction.CustomCompare, "new older|new newer|new+size|new prefix")]
        public void ResolvesExistingFilesByTheChosenRule(FileExistsResolveAction action, string expected)
        {
            // Each source file is 10 minutes old and its counterpart 100, except newer.txt, where
            // it is the other way round.
            src.Write("older.txt", "new older", 10);
            dst.Write("older.txt", "old", 100);
            src.Write("newer.txt", "new newer", 100);
            dst.Write("newer.txt", "old newer", 10);
            src.Write("size.txt", "new+size", 10);
            dst.Write("size.txt", "old+size", 100);
            src.Write("prefix.txt", "new prefix", 10);
            dst.Write("prefix.txt", "new", 100);

            // Every pair differs in content, so with the content comparer CustomCompare overwrites
            // all four.
            Transfer(new TransferOptions { FileExistsResolveAction = action, Comparer = FileSystem.FileContentComparer });

            // Resuming appends the source from the destination's length: older.txt keeps its 3
            // bytes old and gains new older from offset 3, giving old older. Overwriting by size
            // leaves the two pairs of equal length, newer.txt at 9 bytes and size.txt at 8.
            Assert.Equal(expected, string.Join("|", dst.Read("older.txt"), dst.Read("newer.txt"), dst.Read("size.txt"), dst.Read("prefix.txt")));
        }

        [Fact]
        public void AsksWhatToDoWithAnExistingFile()
        {
            src.Write("keep.txt", "new keep");
            dst.Write("keep.txt", "old keep");
            src.Write("rename.txt", "new rename");
            dst.Write("rename.txt", "old rename");
            var reasons = new List<TransferConfirmReason>();
            destination.TransferConfirm += (s, e) =>
            {
                reasons.Add(e.ConfirmReason);
                if (e.SourceFileInfo.Name == "keep.txt")
                {
                    // Skip keeps the existing file and counts in FilesSkipped on the source;
                    // Rename writes the copy under NewName and leaves the existing file as it is.
                    e.NextAction = TransferConfirmNextActions.Skip;
                }
                else
                {
                    e.NewName = "renamed.txt";
                    e.NextAction = TransferConfirmNextActions.Rename;
                }
            };

            Transfer(new TransferOptions { FileExistsResolveAction = FileExistsResolveAction.Confirm });

            Assert.Equal(2, reasons.Count);
            Assert.All(reasons, r => Assert.Equal(TransferConfirmReason.FileAlreadyExists, r));
            Assert.Equal("old keep", dst.Read("keep.txt"));
            Assert.Equal("old rename", dst.Read("rename.txt"));
            Assert.Equal("new rename", dst.Read("renamed.txt"));
            Assert.Equal(1, source.LastTransferStatistics.FilesSkipped);
        }

        [Fact]
        public void ConfirmCancelStopsTheTransferWithAnError()
        {
            src.Write("a.txt", "new");
            dst.Write("a.txt", "old");
            destination.TransferConfirm += (s, e) => e.NextAction = TransferConfirmNextActions.Cancel;

            // Cancel ends the transfer with a FileOperationException of status FileAlreadyExists,
            // and the existing file keeps its text.
            var x = Assert.Throws<FileOperationException>(() => Transfer(new TransferOptions(null, FileExistsResolveAction.Confirm, false)));

            Assert.Equal(FileOperationExceptionStatus.FileAlreadyExists, x.Status);
            Assert.Equal("old", dst.Read("a.txt"));
        }

        // A MemoryStream that, like a network stream, returns less than asked on each Read.
        sealed class ShortReadStream : MemoryStream
        {
            public ShortReadStream(byte[] data) : base(data) { }

            public override int Read(byte[] buffer, int offset, int count)
            {
                // Each Read gives at most 1000 bytes, so writing the 100000 bytes below takes at
                // least 100 reads.
                return base.Read(buffer, offset, Math.Min(count, 1000));
            }
        }

        [Fact]
        public void WritesAStreamWholeToAFileEvenWhenItsReadsComeShort()
        {
            byte[] data = Enumerable.Range(0, 100000).Select(i => (byte)(i * i % 251)).ToArray();
            var packed = new MemoryStream();
            // leaveOpen is true, so disposing the GZipStream flushes the compressed data into
            // packed without closing it; the position is then rewound for reading.
            using (var gzip = new GZipStream(packed, CompressionMode.Compress, true))
            {
                gzip.Write(data, 0, data.Length);
            }
            packed.Position = 0;
            long reported = 0;
            // reported keeps the last BytesTransferred, which must end at the full 100000 bytes.
            destination.Progress += (s, e) => reported = e.BytesTransferred;

            destination.TransferDataFromStreamToFile(new ShortReadStream(data), dst["plain.bin"]);
            Assert.Equal(data, File.ReadAllBytes(dst["plain.bin"]));
            destination.TransferDataFromStreamToFile(new GZipStream(packed, CompressionMode.Decompress), dst["unpacked.bin"]);
            Assert.Equal(data, File.ReadAllBytes(dst["unpacked.bin"]));
            Assert.Equal(data.Length, reported);
        }

        [Fact]
        public void WritesAndReadsAPartOfAFileAtItsOffset()
        {
            byte[] data = Enumerable.Range(0, 20000).Select(i => (byte)(i % 251)).ToArray();
            // The file starts as 30000 zero bytes.
            File.WriteAllBytes(dst["part.bin"], new byte[30000]);
            IFileInfo part = destination.GetFileInfo(dst["part.bin"]);

            // The test expects 10000 bytes from the start of the stream to be written at file
            // offset 5000, with the bytes around them left zero and the length kept at 30000.
            destination.TransferDataFromStreamToFile(null, null, new MemoryStream(data), 0, part, 5000, 10000);
            Assert.Equal(new byte[5000].Concat(data.Take(10000)).Concat(new byte[15000]), File.ReadAllBytes(dst["part.bin"]));
            var read = new MemoryStream();
            // Reading 10000 bytes back from offset 5000 returns the same slice.
            destination.TransferDataFromFileToStream(part, 5000, null, part, read, 10000);
            Assert.Equal(data.Take(10000), read.ToArray());

            // A stream opened for writing at 100 overwrites three bytes there without truncating
            // the file.
            using (Stream stream = destination.GetStreamForWriting(dst["part.bin"], 100))
                stream.Write(data, 0, 3);
            byte[] written = File.ReadAllBytes(dst["part.bin"]);
            Assert.Equal(30000, written.Length);
            Assert.Equal(data.Take(3), written.Skip(100).Take(3));
        }

        [Fact]
        public void SkipsAFolderThatCannotBeCreatedWithItsFiles()
        {
            src.Write("a.txt", "alpha");
            src.Write("sub/b.txt", "beta");
            // A file named sub sits where the folder must go, so making it fails and
            // TransferConfirm is raised once with CannotCreateDirectory; after Skip, a.txt still
            // arrives.
            dst.Write("sub", "a file where the folder goes");
            var reasons = new List<TransferConfirmReason>();
            destination.TransferConfirm += (s, e) =>
            {
                reasons.Add(e.ConfirmReason);
                e.NextAction = TransferConfirmNextActions.Skip;
            };

            // The transfer runs on a task with a 20-second bound, so one that never returns fails
            // the test instead of hanging it.
            Assert.True(Task.Run(() => Transfer(new TransferOptions())).Wait(20000), "the transfer still runs");
            Assert.Equal(TransferConfirmReason.CannotCreateDirectory, Assert.Single(reasons));
            Assert.Equal("alpha", dst.Read("a.txt"));
        }

        [Fact]
        public void TransfersOnSeveralThreads()
        {
            for (int i = 0; i < 6; i++)
            {
                // i % 2 spreads the six files over d0 and d1, three in each.
                src.Write("d" + i % 2 + "/f" + i + ".txt", "file " + i);
            }
            int threadsCompleted = 0;
            source.ThreadsCompleted += (s, e) => threadsCompleted++;

            // With 2 threads the call returns one pair per thread, each with its own source
            // object, and ThreadsCompleted is raised once for the whole run.
            SourceDestinationFileSystemsPair[] pairs = FileSystem.TransferFiles(source, src.Root, (IFileInfo[])null, destination, dst.Root, new TransferOptions(), 2, true);

            Assert.Equal(2, pairs.Length);
            Assert.NotSame(pairs[0].Source, pairs[1].Source);
            for (int i = 0; i < 6; i++)
            {
                Assert.Equal("file " + i, dst.Read("d" + i % 2 + "/f" + i + ".txt"));
            }
            Assert.Equal(1, threadsCompleted);
        }
    }
}
