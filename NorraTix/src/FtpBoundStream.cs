using System.IO;
using NorraTix.Net;

/// <summary>
/// A <see cref="Stream"/> that wraps another <see cref="Stream"/> for the
/// purpose of handling exceptions.
/// </summary>
internal class FtpBoundStream : Stream
    {
        readonly Ftp ftp;
        readonly Stream innerStream;

        
	/// <summary>
        /// Initializes a new instance of the <see cref="FtpBoundStream"/> class.
        /// </summary>
        /// <param name="stream">The <see cref="Stream"/> to wrap.</param>
        /// <param name="ftp">The <see cref="Ftp"/> instance to disconnect when the stream is closed.</param>
        public FtpBoundStream(Stream stream, Ftp ftp)
        {
            innerStream = stream;
            this.ftp = ftp;
        }

        
	/// <summary>
        /// Closes the stream.
        /// </summary>
        public override void Close()
        {
            try {
                innerStream.Close();
            } catch (FtpException e) {
                throw e.ToWebException();
            } finally {
                // The disconnect happens in finally, so it runs even when closing the inner stream
                // fails.
                ftp.Disconnect();
            }
        }

        /// <summary>
        /// Flushes the stream.
        /// </summary>
        public override void Flush()
        {
            innerStream.Flush();
        }

        /// <summary>
        /// Reads from the stream.
        /// </summary>
        /// <param name="buffer">Destination buffer.</param>
        /// <param name="offset">The offset into the <i>buffer</i> at which to begin reading.</param>
        /// <param name="count">The maximum number of bytes to read.</param>
        /// <returns>The number of bytes read from the stream.</returns>
        public override int Read(byte[] buffer, int offset, int count)
        {
            try {
                return innerStream.Read(buffer, offset, count);
            } catch (FtpException e) {
                throw e.ToWebException();
            }
        }

        /// <summary>
        /// Seek in the stream.
        /// </summary>
        /// <param name="offset">Offset relative to the <i>origin</i> parameter.</param>
        /// <param name="origin">Origin where seek starts.</param>
        /// <returns>The position after seeking.</returns>
        public override long Seek(long offset, SeekOrigin origin)
        {
            return innerStream.Seek(offset, origin);
        }

        /// <summary>
        /// Sets the length of the stream.
        /// </summary>
        /// <param name="value">Stream length.</param>
        public override void SetLength(long value)
        {
            innerStream.SetLength(value);
        }

        /// <summary>
        /// Writes to the stream.
        /// </summary>
        /// <param name="buffer">Source buffer.</param>
        /// <param name="offset">The zero-based byte offset in <i>buffer</i> at which to begin copying bytes to the current stream.</param>
        /// <param name="count">The number of bytes to be written to the current stream.</param>
        public override void Write(byte[] buffer, int offset, int count)
        {
            try {
                innerStream.Write(buffer, offset, count);
            } catch (FtpException e) {
                throw e.ToWebException();
            }
        }

        public override bool CanRead {
            get {
                return innerStream.CanRead;
            }
        }

        public override bool CanSeek {
            get {
                return innerStream.CanSeek;
            }
        }

        public override bool CanWrite {
            get {
                return innerStream.CanWrite;
            }
        }

        public override long Length {
            get {
                return innerStream.Length;
            }
        }

        public override long Position {
            get {
                return innerStream.Position;
            }
            set {
                innerStream.Position = value;
            }
        }
    }
