/*
 * Synchronizes two TempTrees with FileSystem.Synchronize, each side through its own
 * DiskFileSystem. Tree flattens a tree into ordinally sorted entries, files as path=text and
 * folders as path/. The changes rightDisk reports are recorded as Create, Update or Delete strings
 * in applied and skipped. The tests vary the master side, the comparer, skipping from
 * SyncApplyingChange and resuming partial copies.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Xunit;

namespace Quatezo.IO.Tests
{
    public class SyncTests : IDisposable
    {
        readonly TempTree left = new TempTree();
        readonly TempTree right = new TempTree();
        readonly DiskFileSystem leftDisk = new DiskFileSystem();
        readonly DiskFileSystem rightDisk = new DiskFileSystem();
        readonly List<string> applied = new List<string>();
        readonly List<string> skipped = new List<string>();

        public SyncTests()
        {
            // A change is named by its new file, or by the current file when there is no new one.
            rightDisk.SyncAppliedChange += (s, e) => applied.Add(Change(e.ChangeType, e.NewFile ?? e.CurrentFile));
            rightDisk.SyncSkippedChange += (s, e) => skipped.Add(Change(e.ChangeType, e.NewFile ?? e.CurrentFile));
        }

        public void Dispose()
        {
            left.Dispose();
            right.Dispose();
        }

        // The change types have aliases, so their names are spelt out here.
        static string Change(SyncChangeType type, IFileInfo file)
        {
            return (type == SyncChangeType.Create ? "Create " : type == SyncChangeType.Update ? "Update " : "Delete ") + file.Name;
        }

        static string Tree(TempTree tree)
        {
            // Backslashes become slashes, so nested paths read as dir/inner.txt.
            return string.Join(" ", Directory.GetFileSystemEntries(tree.Root, "*", SearchOption.AllDirectories)
                .Select(p => p.Substring(tree.Root.Length + 1).Replace('\\', '/') + (File.Exists(p) ? "=" + File.ReadAllText(p) : "/"))
                .OrderBy(p => p, StringComparer.Ordinal));
        }

        void Sync(bool leftIsMaster, FileComparer comparer)
        {
            FileSystem.Synchronize(leftDisk, rightDisk, left.Root, right.Root, leftIsMaster, new SyncOptions { Comparer = comparer });
        }

        [Fact]
        public void MakesTheOtherFolderLikeTheMasterInEitherDirection()
        {
            left.Write("same.txt", "same");
            right.Write("same.txt", "same");
            left.Write("changed.txt", "new text");
            right.Write("changed.txt", "old");
            left.Write("new.txt", "new");
            left.Write("dir/inner.txt", "inner");
            right.Write("extra.txt", "extra");
            right.Write("gone/deep.txt", "deep");
            var applying = new List<SyncChangeType>();
            rightDisk.SyncApplyingChange += (s, e) => applying.Add(e.ChangeType);

            // The size comparer sees changed.txt differ, 8 bytes against 3, and leaves same.txt
            // alone.
            Sync(true, FileSystem.FileSizeComparer);

            Assert.Equal("changed.txt=new text dir/ dir/inner.txt=inner new.txt=new same.txt=same", Tree(right));
            Assert.Equal(File.GetLastWriteTime(left["changed.txt"]), File.GetLastWriteTime(right["changed.txt"]));
            // Removing the folder gone is reported as a change of its own besides deep.txt, and
            // same.txt makes no change.
            Assert.Equal(new[] { "Create dir", "Create inner.txt", "Create new.txt", "Delete deep.txt", "Delete extra.txt", "Delete gone", "Update changed.txt" }, applied.OrderBy(a => a, StringComparer.Ordinal));
            // Each applied change had a SyncApplyingChange event, one for one.
            Assert.Equal(applied.Count, applying.Count);

            right.Write("dir/inner.txt", "changed on the right");
            right.Write("back.txt", "back");
            File.Delete(right["new.txt"]);
            // Now the right is master and contents are compared: the changed inner.txt, the new
            // back.txt and the removal of new.txt all reach the left.
            Sync(false, FileSystem.FileContentComparer);

            Assert.Equal("back.txt=back changed.txt=new text dir/ dir/inner.txt=changed on the right same.txt=same", Tree(left));
        }

        [Fact]
        public void SkippedChangesAreLeftAsTheyAre()
        {
            left.Write("a.txt", "new");
            right.Write("a.txt", "older");
            right.Write("keep.txt", "keep");
            right.Write("gone/keep.txt", "keep too");
            right.Write("gone/drop.txt", "drop");
            // Every change but a delete is skipped, and so is the delete of any file named
            // keep.txt.
            rightDisk.SyncApplyingChange += (s, e) => e.SkipChange = e.ChangeType != SyncChangeType.Delete || e.CurrentFile.Name == "keep.txt";

            Sync(true, FileSystem.FileSizeComparer);

            // Delete gone is reported as applied, yet gone stays with keep.txt still in it.
            Assert.Equal("a.txt=older gone/ gone/keep.txt=keep too keep.txt=keep", Tree(right));
            Assert.Equal(new[] { "Delete keep.txt", "Delete keep.txt", "Update a.txt" }, skipped.OrderBy(a => a, StringComparer.Ordinal));
            Assert.Equal(new[] { "Delete drop.txt", "Delete gone" }, applied.OrderBy(a => a, StringComparer.Ordinal));
        }

        // A copy that the master file starts with is resumed; the size comparer takes any
        // shorter copy for such a start, the content comparer checks it.
        [Theory]
        [InlineData(false, "differs.txt=abxdef grown.txt=abcdef shrunk.txt=abc", "0 3 3")]
        [InlineData(true, "differs.txt=abcdef grown.txt=abcdef shrunk.txt=abc", "0 0 3")]
        public void ResumesOnlyACopyThatTheLongerMasterFileStartsWith(bool byContent, string expected, string offsets)
        {
            left.Write("grown.txt", "abcdef");
            right.Write("grown.txt", "abc");
            left.Write("shrunk.txt", "abc");
            right.Write("shrunk.txt", "abcdef");
            left.Write("differs.txt", "abcdef");
            right.Write("differs.txt", "abx");
            var resumedAt = new List<long>();
            // DestinationOffset at FileUploaded is where writing began, 0 for a whole copy.
            rightDisk.Progress += (s, e) => { if (e.State == TransferState.FileUploaded) resumedAt.Add(e.DestinationOffset); };

            // The size comparer takes the 3-byte abx as a start of abcdef and appends from offset
            // 3, giving abxdef; the content comparer finds x where c is and copies from 0.
            // shrunk.txt, longer on the right, is copied whole either way.
            Sync(true, byContent ? FileSystem.FileContentComparerWithResumabilityCheck : FileSystem.FileSizeComparerWithResumabilityCheck);

            Assert.Equal(expected, Tree(right));
            Assert.Equal(offsets, string.Join(" ", resumedAt.OrderBy(o => o)));
        }
    }
}
