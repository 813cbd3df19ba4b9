/*
 * Wraps an open SFTP handle on MainCommunicator as a forward-only Stream. _position starts at
 * zero, and each Read or Write sends its request at that offset, then advances it by the bytes
 * moved. Read asks for one block per call, while Write splits its data into as many blocks as it
 * needs. Length queries the server each time instead of keeping a size. Dispose marks the stream
 * closed and, when called from Dispose rather than from a finalizer, closes the handle once.
 */
using System;
using System.IO;

namespace Quatezo.Net
{
    /// <summary>
    /// A stream over an open remote file, reading or writing it from the start in requests of at
    /// most 32 KB. Closing the stream closes the handle.
    /// </summary>
    internal class FileTransferStream : Stream
    {
        /// <summary>
        /// Upper limit on the data in one request. Read never asks for more than this, and Write
        /// cuts larger buffers into pieces of this size.
        /// </summary>
        private const int BlockSize = 32768;

        private readonly MainCommunicator _ftp;
        private readonly SftpHandle _handle;
        private readonly RemoteFileOpenMode _mode;
        private long _position;
        private bool _closed;

        public FileTransferStream(MainCommunicator ftp, SftpHandle handle, RemoteFileOpenMode mode)
        {
            _ftp = ftp;
            _handle = handle;
            _mode = mode;
        }

        public override bool CanRead
        {
            get { return !_closed && (_mode & RemoteFileOpenMode.Read) != 0; }
        }

        public override bool CanWrite
        {
            get { return !_closed && (_mode & RemoteFileOpenMode.Write) != 0; }
        }

        public override bool CanSeek
        {
            get { return false; }
        }

        /// <summary>
        /// The size of the remote file now, asked of the server.
        /// </summary>
        public override long Length
        {
            get
            {
                CheckOpen();
                return _ftp.FStat(_handle, PckFxpAttributeFlags.SSH_FILEXFER_ATTR_SIZE).Length;
            }
        }

        public override long Position
        {
            get { return _position; }
            set { throw new NotSupportedException("Seeking is not supported."); }
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            CheckOpen();
            if (!CanRead)
                throw new NotSupportedException("The stream does not support reading.");
            if (count == 0)
                return 0;
            // Only one request goes out per call, so received can be less than count even in the
            // middle of the file, and callers must loop. For a count of 100000 this asks for 32768
            // bytes.
            uint requestId = _ftp.StartRead(_handle, _position, Math.Min(count, BlockSize));
            byte[] data;
            int dataOffset;
            int received;
            _ftp.EndRead(requestId, out data, out dataOffset, out received);
            Array.Copy(data, dataOffset, buffer, offset, received);
            _position += received;
            return received;
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            CheckOpen();
            if (!CanWrite)
                throw new NotSupportedException("The stream does not support writing.");
            while (count > 0)
            {
                // For a count of 70000, the loop writes 32768 bytes at position 0, then 32768 at
                // 32768, then 4464 at 65536.
                int block = Math.Min(count, BlockSize);
                _ftp.Write(_handle, _position, buffer, offset, block);
                _position += block;
                offset += block;
                count -= block;
            }
        }

        public override void Flush()
        {
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            throw new NotSupportedException("Seeking is not supported.");
        }

        public override void SetLength(long value)
        {
            throw new NotSupportedException("The stream does not support setting its length.");
        }

        private void CheckOpen()
        {
            if (_closed)
                throw new ObjectDisposedException(GetType().Name);
        }

        protected override void Dispose(bool disposing)
        {
            if (!_closed)
            {
                // The flag is set before the handle is closed, so a second Dispose, or one after
                // Close threw, does not close it again. The finalizer path skips the remote call.
                _closed = true;
                if (disposing)
                    _ftp.Close(_handle, false);
            }
            base.Dispose(disposing);
        }
    }
}
