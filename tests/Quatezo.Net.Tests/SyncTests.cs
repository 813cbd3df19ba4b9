/*
 * Checks the library's asynchronous folder synchronization against a live SFTP test server, in
 * both directions between a temporary local folder and one in the server account's home. Each test
 * instance gets fresh trees and a logged-in session, and Dispose disconnects and deletes them.
 * Synchronize starts BeginSynchronize, blocks until the SynchronizeCompleted handler has called
 * EndSynchronize, and returns any exception instead of throwing it, so one test can assert both
 * successful and failing runs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Quatezo.IO;
using Xunit;

namespace Quatezo.Net.Tests
{
    public class SyncTests : IDisposable
    {
        readonly Tree local = new Tree();
        readonly Tree remote = new Tree(remote: true);
        readonly Sftp sftp = TestServer.Login();

        public void Dispose()
        {
            sftp.Disconnect();
            local.Dispose();
            remote.Dispose();
        }

        static string Files(Tree tree)
        {
            // Turns the whole tree into one comparable string of sorted "relative=content" pairs.
            // The +1 drops the separator after Root, so a file at Root/sub/b.txt containing beta
            // gives "sub/b.txt=beta".
            return string.Join(" ", Directory.GetFiles(tree.Root, "*", SearchOption.AllDirectories)
                .Select(p => p.Substring(tree.Root.Length + 1) + "=" + File.ReadAllText(p))
                .OrderBy(p => p, StringComparer.Ordinal));
        }

        // As PririTo backs up (local folder master) and restores (remote folder master).
        Exception Synchronize(string remoteFolder, bool remoteIsMaster)
        {
            var options = new SyncOptions();
            options.Comparer = FileSystem.FileSizeComparerWithResumabilityCheck;
            options.Recursive = true;
            // All names, minus directories that have the Hidden attribute.
            options.SearchConditions = new NameSearchCondition("*") - new AttributeSearchCondition(FileAttributes.Hidden, SearchConditionFileTypes.Directory);
            var done = new ManualResetEvent(false);
            Exception error = null;
            EventHandler<AsyncMethodCompletedEventArgs> completed = (s, e) =>
            {
                // A failure is stored rather than thrown on the thread that raised the event,
                // where the test could not catch it.
                try { sftp.EndSynchronize(e.AsyncResult); }
                catch (Exception x) { error = x; }
                // Set on both paths, so the wait below ends even when EndSynchronize throws.
                done.Set();
            };
            sftp.SynchronizeCompleted += completed;
            sftp.BeginSynchronize(remoteFolder, local.Root, remoteIsMaster, options, "state");
            Assert.True(done.WaitOne(60000));
            // Removed so that a later call on the same session does not run this handler, and its
            // EndSynchronize, a second time.
            sftp.SynchronizeCompleted -= completed;
            return error;
        }

        [Fact]
        public void BackupAndRestoreInBothDirections()
        {
            // The local a.txt differs in size from the remote one, and old.txt exists only
            // remotely.
            local.Write("a.txt", "alpha, longer now");
            local.Write("sub/b.txt", "beta");
            remote.Write("backup/a.txt", "alpha");
            remote.Write("backup/old.txt", "old");
            var changes = new List<string>();
            sftp.SyncApplyingChange += (s, e) => changes.Add(e.ChangeType + " " + (e.NewFile ?? e.CurrentFile).Name);
            sftp.CheckDirectoryPathOnCreation = true;

            Assert.Null(Synchronize(remote["backup"], false));

            Assert.Equal("backup/a.txt=alpha, longer now backup/sub/b.txt=beta", Files(remote));
            // Formatting with "s" compares the two times to the second.
            Assert.Equal(File.GetLastWriteTime(local["a.txt"]).ToString("s"), File.GetLastWriteTime(remote["backup/a.txt"]).ToString("s"));
            Assert.NotEmpty(changes);

            // "ALPHA" is 5 bytes against the local 17, so the sizes differ again.
            remote.Write("backup/a.txt", "ALPHA");
            File.Delete(local["sub/b.txt"]);
            Assert.Null(Synchronize(remote["backup"], true));

            Assert.Equal("a.txt=ALPHA sub/b.txt=beta", Files(local));

            // A remote master folder that does not exist ends in an error, which Synchronize
            // returns.
            Assert.NotNull(Synchronize(remote["missing"], true));
        }
    }
}
