using System.Collections.Generic;
using System.IO;
using System.Linq;
using NorraTix.Net;
using Quatezo.IO;
using Xunit;

namespace NorraTix.Tests
{
    public class ListingTests
    {
        [Fact]
        public void ListsParsedEntriesRawLinesAndNames()
        {
            using (var s = new FtpServer())
            {
                s.Put("one.txt", "1");
                s.Put("two.log", "22");
                Directory.CreateDirectory(s.Local("dir"));
                var heard = new List<string>();
                s.Ftp.Listing += (sender, e) => heard.Add(e.RawData);

                var entries = s.Ftp.ListDirectory(s.Dir).Cast<FtpFileInfo>().OrderBy(f => f.Name).ToList();
                Assert.Equal(new[] { "dir", "one.txt", "two.log" }, entries.Select(f => f.Name));
                Assert.True(entries[0].IsDirectory);
                Assert.Equal(2, entries[2].Length);
                Assert.Equal(s.Dir + "/two.log", entries[2].FullName);
                Assert.Equal(3, heard.Count);

                string[] raw = s.Ftp.ListRawName(s.Dir);
                Assert.Equal(3, raw.Length);
                Assert.Contains(raw, line => line.StartsWith("d") && line.EndsWith(" dir"));
                Assert.Equal(new[] { "dir", "one.txt", "two.log" }, s.Ftp.ListName(s.Dir).Select(Path.GetFileName).OrderBy(n => n));
            }
        }

        [Fact]
        public void RawListingLinesGiveTimesAndPermissions()
        {
            var files = new FtpFileInfoCollection(new[] {
                "12-31-24  12:05          10 noon.txt",
                "12-31-24  12:05AM        10 night.txt",
                "-rwxr-x---   1 owner group   10 Jan  1  2024 unix.txt",
                "LAST.TXT;1  1/3  31-DEC-2024 12:05:00  [GROUP,OWNER]  (RWED,RWED,RE,)" });
            Assert.Equal(4, files.Count);
            Assert.Equal(new System.DateTime(2024, 12, 31, 12, 5, 0), files["noon.txt"].LastWriteTime);
            Assert.Equal(new System.DateTime(2024, 12, 31, 0, 5, 0), files["night.txt"].LastWriteTime);
            Assert.Equal((FtpFilePermissions)0x750, files["unix.txt"].FilePermissionsEnum);
        }

        [Fact]
        public void FiltersTheCurrentDirectoryByASearchCondition()
        {
            using (var s = new FtpServer())
            {
                s.Put("one.txt", "1");
                s.Put("two.log", "22");
                Directory.CreateDirectory(s.Local("dir"));
                s.Ftp.SetCurrentDirectory(s.Dir);
                Assert.Equal(new[] { "one.txt" }, s.Ftp.ListDirectory(new NameSearchCondition("*.txt")).Cast<FtpFileInfo>().Select(f => f.Name));
                Assert.Equal(new[] { "dir", "one.txt" }, s.Ftp.ListDirectory(new NameSearchCondition("*.txt"), true).Cast<FtpFileInfo>().Select(f => f.Name).OrderBy(n => n));
            }
        }
    }
}
