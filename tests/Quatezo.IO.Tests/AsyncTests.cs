/*
 * Runs DiskFileSystem operations through their Begin and End methods. With QueueInvoker as
 * SynchronizingObject, each completed event is queued instead of run. RunNext then runs it on the
 * test thread, where the handler calls the matching End method for the result. The second test
 * sets no synchronizing object and checks what End throws.
 */
using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.IO;
using System.Threading;
using Xunit;

namespace Quatezo.IO.Tests
{
    public class AsyncTests : IDisposable
    {
        readonly TempTree left = new TempTree();
        readonly TempTree right = new TempTree();
        readonly DiskFileSystem disk = new DiskFileSystem();
        readonly QueueInvoker invoker = new QueueInvoker();

        public void Dispose()
        {
            left.Dispose();
            right.Dispose();
        }

        // Marshals the completed events to the thread that calls RunNext, as a form would.
        sealed class QueueInvoker : ISynchronizeInvoke
        {
            readonly BlockingCollection<Action> calls = new BlockingCollection<Action>();

            public IAsyncResult BeginInvoke(Delegate method, object[] args)
            {
                // BeginInvoke may be called from a worker thread; the blocking collection hands
                // the call over to RunNext.
                calls.Add(() => method.DynamicInvoke(args));
                return null;
            }

            public void RunNext()
            {
                Action call;
                // Waits up to 30 seconds, so a completed event that never comes fails the test
                // instead of blocking it.
                Assert.True(calls.TryTake(out call, 30000), "no completed event was marshalled");
                call();
            }

            public bool InvokeRequired { get { return true; } }
            public object EndInvoke(IAsyncResult result) { throw new NotSupportedException(); }
            public object Invoke(Delegate method, object[] args) { throw new NotSupportedException(); }
        }

        [Fact]
        public void CompletedEventsReachTheSynchronizingObjectAndEndGivesTheResult()
        {
            left.Write("a.txt", "alpha");
            right.Write("old.txt", "old");
            disk.SynchronizingObject = invoker;
            object state = null;
            int thread = 0;
            disk.SynchronizeCompleted += (s, e) =>
            {
                state = e.AsyncResult.AsyncState;
                thread = Thread.CurrentThread.ManagedThreadId;
                disk.EndSynchronize(e.AsyncResult);
            };
            IFileInfoCollection listed = null;
            disk.ListDirectoryCompleted += (s, e) => listed = disk.EndListDirectory(e.AsyncResult);

            disk.BeginSynchronize(new DiskFileSystem(), left.Root, right.Root, true, new SyncOptions(), "the state");
            // The listing starts only after the sync's completed event has run; a count of one
            // then shows that old.txt was removed from the right.
            invoker.RunNext();
            disk.BeginListDirectory(right.Root);
            invoker.RunNext();

            Assert.Equal("the state", state);
            Assert.Equal(Thread.CurrentThread.ManagedThreadId, thread);
            Assert.Equal("alpha", right.Read("a.txt"));
            Assert.Equal(1, listed.Count);
        }

        [Fact]
        public void EndReportsTheErrorOfTheCallOnce()
        {
            // The folder is missing, yet Begin returns a result; the error comes out only at End,
            // wrapped with AsyncCallError status.
            IAsyncResult result = disk.BeginDeleteDirectory(left["missing"], true, (AsyncCallback)null, null);

            var x = Assert.Throws<FileOperationException>(() => disk.EndDeleteDirectory(result));
            Assert.Equal(FileOperationExceptionStatus.AsyncCallError, x.Status);
            Assert.IsType<DirectoryNotFoundException>(x.InnerException);
            // A second End on the same result and an End given another operation's result are both
            // refused.
            Assert.Throws<InvalidOperationException>(() => disk.EndDeleteDirectory(result));
            IAsyncResult listing = disk.BeginListDirectory(left.Root, null, null);
            Assert.Throws<ArgumentException>(() => disk.EndDeleteDirectory(listing));
        }
    }
}
