/*
 * Deletes folders in a TempTree through DiskFileSystem.DeleteDirectory, with and without recursion
 * and masks, and counts the Progress states it reports while a handler sets Skip to keep one file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Xunit;

namespace Quatezo.IO.Tests
{
    public class DeleteTests : IDisposable
    {
        readonly TempTree tree = new TempTree();
        readonly DiskFileSystem disk = new DiskFileSystem();

        public void Dispose()
        {
            tree.Dispose();
        }

        [Fact]
        public void DeletesAFolderTreeButNotWhatProgressSkips()
        {
            tree.Write("top/a.txt", "a");
            tree.Write("top/sub/keep.txt", "keep");
            tree.Write("top/other/b.txt", "b");
            tree.Dir("top/empty");
            var states = new List<TransferState>();
            disk.Progress += (s, e) =>
            {
                states.Add(e.State);
                // SourceFileInfo is checked for null before its name is read; skipping keep.txt
                // keeps its folder sub and top, while other and empty go.
                e.Skip = e.SourceFileInfo != null && e.SourceFileInfo.Name == "keep.txt";
            };

            disk.DeleteDirectory(tree["top"], true);

            Assert.Equal(new[] { "sub" }, Array.ConvertAll(Directory.GetDirectories(tree["top"]), Path.GetFileName));
            Assert.Equal(new[] { "keep.txt" }, Array.ConvertAll(Directory.GetFileSystemEntries(tree["top/sub"]), Path.GetFileName));
            // The three file events include the skipped keep.txt; the two folder events match the
            // two folders that are removed.
            Assert.Equal(3, states.FindAll(s => s == TransferState.DeletingFile).Count);
            Assert.Equal(2, states.FindAll(s => s == TransferState.DeletingDirectory).Count);
        }

        [Fact]
        public void DeletesOnlyTheFilesThatMatchTheMask()
        {
            tree.Write("a.tmp", "a");
            tree.Write("keep.txt", "keep");
            // The upper-case b.TMP still matches *.tmp, since its folder sub is gone afterwards.
            tree.Write("sub/b.TMP", "b");
            tree.Write("sub2/c.txt", "c");
            tree.Write("sub2/d.tmp", "d");
            tree.Write("one/x.txt", "x");
            tree.Write("one/y.txt", "y");

            disk.DeleteDirectory(tree.Root, true, "*.tmp");
            // Without recursion a plain name works as the mask: only x.txt goes and y.txt stays.
            disk.DeleteDirectory(tree["one"], false, "x.txt");

            Assert.True(File.Exists(tree["keep.txt"]));
            Assert.True(File.Exists(tree["sub2/c.txt"]));
            Assert.True(File.Exists(tree["one/y.txt"]));
            Assert.False(File.Exists(tree["a.tmp"]) || File.Exists(tree["sub2/d.tmp"]) || File.Exists(tree["one/x.txt"]));
            // A folder that held only matching files goes with them.
            Assert.False(Directory.Exists(tree["sub"]));
        }

        [Fact]
        public void ReportsAFolderThatCannotBeDeleted()
        {
            // Called directly, DeleteDirectory throws DirectoryNotFoundException itself, not the
            // FileOperationException that the asynchronous End wraps it in.
            Assert.Throws<DirectoryNotFoundException>(() => disk.DeleteDirectory(tree["missing"], true));
        }
    }
}
