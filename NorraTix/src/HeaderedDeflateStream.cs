using System.IO;
using System.IO.Compression;
using NorraTix.Net;

/// <summary>
/// A wrapper for the <see cref="DeflateStream"/> class suitable
/// for use with FTP. It writes or skips a two-byte header and
/// drains the remaining data once the compressed data has ended.
/// </summary>
internal class HeaderedDeflateStream : DeflateStream
    {
        readonly Stream baseStream;
        /// <summary>
        /// The two bytes written or skipped are a zlib-style header that a raw DeflateStream
        /// neither produces nor expects.
        /// </summary>
        public HeaderedDeflateStream(Stream stream, CompressionMode mode, bool leaveOpen) : base(stream, mode, leaveOpen)
        {
            if (mode == CompressionMode.Compress) {
                stream.WriteByte(0x58);
                stream.WriteByte(0x85);
            }
            else {
                stream.ReadByte();
                stream.ReadByte();
            }
            baseStream = stream;
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            int read;
            try {
                read = base.Read(buffer, offset, count);
            } catch (InvalidDataException ex) {
                throw new FtpException("Error while extracting the compressed data stream.", ex, FtpExceptionStatus.InvalidResponse);
            }
            // At the end of the compressed data, up to 32 trailing bytes, such as the checksum,
            // are drained from the base stream.
            if (read == 0 && count > 0) {
                byte[] trailer = new byte[16];
                if (baseStream.Read(trailer, 0, 16) > 0) {
                    baseStream.Read(trailer, 0, 16);
                }
            }
            return read;
        }
    }
