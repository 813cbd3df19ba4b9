/*
 * Tests Sftp directory listings over a remote Tree holding a.txt, b.log, sub/c.txt and .hidden. It
 * covers ListDirectory with masks, the Skip and Cancel flags of the Listing event, name and raw
 * listings, and failure on a missing directory. Names sorts entry names ordinally so the asserts
 * do not depend on server order.
 */
using System;
using System.IO;
using System.Linq;
using Quatezo.IO;
using Xunit;

namespace Quatezo.Net.Tests
{
    public class ListingTests : IDisposable
    {
        readonly Tree remote = new Tree(remote: true);
        readonly Sftp sftp = TestServer.Login();

        public ListingTests()
        {
            remote.Write("a.txt", "alpha");
            remote.Write("b.log", "beta");
            remote.Write("sub/c.txt", "gamma");
            remote.Write(".hidden", "h");
        }

        public void Dispose()
        {
            sftp.Disconnect();
            remote.Dispose();
        }

        static string[] Names(IFileInfoCollection items)
        {
            return items.Cast<IFileInfo>().Select(i => i.Name).OrderBy(n => n, StringComparer.Ordinal).ToArray();
        }

        [Fact]
        public void ListDirectoryFiltersAndRaisesListing()
        {
            IFileInfoCollection all = sftp.ListDirectory(remote.Root);
            Assert.Equal(new[] { ".hidden", "a.txt", "b.log", "sub" }, Names(all));
            // Nothing was filtered, so the unfiltered count equals the four entries.
            Assert.Equal(4, all.UnfilteredCount);
            IFileInfo a = all.Cast<IFileInfo>().Single(i => i.Name == "a.txt");
            Assert.True(a.IsFile);
            Assert.Equal(5, a.Length);
            Assert.Equal(remote["a.txt"], a.FullName);
            Assert.Equal(File.GetLastWriteTime(remote["a.txt"]).ToString("s"), a.LastWriteTime.ToString("s"));
            Assert.True(all.Cast<IFileInfo>().Single(i => i.Name == "sub").IsDirectory);
            // A leading dot in the name maps to FileAttributes.Hidden.
            Assert.Equal(FileAttributes.Hidden, all.Cast<IFileInfo>().Single(i => i.Name == ".hidden").Attributes);

            Assert.Equal(new[] { "a.txt" }, Names(sftp.ListDirectory(remote.Root, "*.txt")));
            // With the true argument, directories are kept even when they do not match the mask.
            Assert.Equal(new[] { "a.txt", "sub" }, Names(sftp.ListDirectory(remote.Root, "*.txt", true)));

            int raised = 0;
            bool cancel = false;
            // The first pass raises once per entry, 4 in all, and skips b.log. With cancel set,
            // the first raised entry cancels the listing: the result holds one entry and raised
            // only moves from 4 to 5.
            sftp.Listing += (s, e) =>
            {
                raised++;
                e.Skip = !cancel && e.File.Name == "b.log";
                e.Cancel = cancel;
            };
            Assert.DoesNotContain("b.log", Names(sftp.ListDirectory(remote.Root)));
            Assert.Equal(4, raised);
            cancel = true;
            Assert.Equal(1, sftp.ListDirectory(remote.Root).Count);
            Assert.Equal(5, raised);
        }

        [Fact]
        public void NameAndRawListings()
        {
            sftp.SetCurrentDirectory(remote.Root);
            Assert.Equal(new[] { ".hidden", "a.txt", "b.log", "sub" }, sftp.ListName().OrderBy(n => n, StringComparer.Ordinal).ToArray());
            // sub/.. resolves to the current directory, and the four lines include no entries for
            // . or ..
            string[] lines = sftp.ListRawName("sub/..");
            Assert.Equal(4, lines.Length);
            Assert.StartsWith("drwx", lines.Single(l => l.EndsWith(" sub")));
            // Each raw line is ls-style: mode, link count, numeric owner and group, size, date and
            // name.
            Assert.Matches(@"^-rw-r--r-- +1 +\d+ +\d+ +5 \w{3} \d\d \d\d:\d\d a\.txt$", lines.Single(l => l.EndsWith(" a.txt")));
        }

        [Fact]
        public void ListingAMissingDirectoryFails()
        {
            var x = Assert.Throws<SftpException>(() => sftp.ListDirectory(remote["missing"]));
            Assert.Equal(SftpErrorCode.NoSuchFile, x.Code);
        }
    }
}
