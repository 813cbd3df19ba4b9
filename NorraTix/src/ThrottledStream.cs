/*
 * Read and Write call the inner stream first and then hand the byte count to that direction's
 * Limit, which may sleep the calling thread. Each Limit keeps its own byte total and start tick,
 * reset by SetReadLimit or SetWriteLimit, so the pace is averaged over everything since the last
 * set rather than per block.
 */
using System;
using System.IO;
using System.Threading;

/// <summary>
/// Passes reads and writes through to another stream, holding each direction to its speed limit
/// in kilobytes per second (0 is no limit) by waiting after a block that came too early.
/// </summary>
internal class ThrottledStream : Stream
{
    private readonly Stream stream;
    private readonly Limit readLimit = new Limit();
    private readonly Limit writeLimit = new Limit();

    public ThrottledStream(Stream stream)
    {
        this.stream = stream;
    }

    public void SetReadLimit(int kilobytesPerSecond)
    {
        readLimit.Set(kilobytesPerSecond);
    }

    public void SetWriteLimit(int kilobytesPerSecond)
    {
        writeLimit.Set(kilobytesPerSecond);
    }

    public override int Read(byte[] buffer, int offset, int count)
    {
        int read = stream.Read(buffer, offset, count);
        // Only the bytes actually returned are counted, so a 0 at end of stream adds no wait.
        readLimit.Pass(read);
        return read;
    }

    public override void Write(byte[] buffer, int offset, int count)
    {
        stream.Write(buffer, offset, count);
        writeLimit.Pass(count);
    }

    public override void Close()
    {
        stream.Close();
        base.Close();
    }

    public override void Flush()
    {
        stream.Flush();
    }

    public override long Seek(long offset, SeekOrigin origin)
    {
        throw new NotSupportedException();
    }

    public override void SetLength(long value)
    {
        throw new NotSupportedException();
    }

    public override bool CanRead
    {
        get { return stream.CanRead; }
    }

    public override bool CanSeek
    {
        get { return false; }
    }

    public override bool CanWrite
    {
        get { return stream.CanWrite; }
    }

    public override long Length
    {
        get { throw new NotSupportedException(); }
    }

    public override long Position
    {
        get { throw new NotSupportedException(); }
        set { throw new NotSupportedException(); }
    }

    /// <summary>
    /// Counts the bytes since the limit was set and waits until they fit the allowed speed.
    /// </summary>
    private class Limit
    {
        private int kilobytesPerSecond;
        private long bytes;
        private int startTick;

        public void Set(int value)
        {
            lock (this)
            {
                kilobytesPerSecond = value;
                // Resetting the total and start tick makes a new rate apply from now, not from
                // earlier traffic.
                bytes = 0;
                startTick = Environment.TickCount;
            }
        }

        public void Pass(int count)
        {
            int wait;
            lock (this)
            {
                // Zero or a negative value means no limit, and nothing is counted while it holds.
                if (kilobytesPerSecond <= 0)
                    return;
                bytes += count;
                // Milliseconds by which these bytes should have taken. For example, at 512 KB/s
                // (524288 bytes per second) after 262144 bytes, due is 500; if 200 ms have passed,
                // wait is 300.
                long due = bytes * 1000 / (kilobytesPerSecond * 1024L);
                // If more time has passed than is due, wait is negative and no sleep happens.
                wait = (int)Math.Min(due - (Environment.TickCount - startTick), int.MaxValue);
            }
            // The sleep runs after the lock is released, so Set on this limit is not held up while
            // the caller waits.
            if (wait > 0)
                Thread.Sleep(wait);
        }
    }
}
