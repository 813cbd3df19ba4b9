using System;
using System.Globalization;
using System.Text;

using Quatezo.IO;

namespace Quatezo.Net
{
    /// <summary>
    /// Base of the SSH transport and SFTP packets: a packet writes its payload in the SSH data
    /// types (RFC 4251, section 5) to a MemoryStreamEx, whose encoding gives the bytes of strings.
    /// Parsed replies only read, so Write is not abstract.
    /// </summary>
    internal abstract class Packet
    {
        public virtual void Write(MemoryStreamEx output)
        {
            throw new NotSupportedException();
        }

        public static void Write(MemoryStreamEx output, byte value)
        {
            output.WriteByte(value);
        }

        public static void Write(MemoryStreamEx output, bool value)
        {
            output.WriteByte(value ? (byte)1 : (byte)0);
        }

        public static void Write(MemoryStreamEx output, uint value)
        {
            output.WriteByte((byte)(value >> 24));
            output.WriteByte((byte)(value >> 16));
            output.WriteByte((byte)(value >> 8));
            output.WriteByte((byte)value);
        }

        public static void Write(MemoryStreamEx output, long value)
        {
            Write(output, (uint)(value >> 32));
            Write(output, (uint)value);
        }

        public static void Write(MemoryStreamEx output, string value)
        {
            Write(output, output.Encoding.GetBytes(value), false);
        }

        /// <summary>
        /// Writes a byte string with its length, or with mpint set, an unsigned big-endian number
        /// as an mpint: leading zero bytes dropped, and one zero byte put back when the top bit is
        /// set, so that the number reads as positive.
        /// </summary>
        public static void Write(MemoryStreamEx output, byte[] value, bool mpint)
        {
            Write(output, value, 0, value.Length, mpint);
        }

        public static void Write(MemoryStreamEx output, byte[] value, int offset, int count, bool mpint)
        {
            bool pad = false;
            if (mpint)
            {
                while (count > 0 && value[offset] == 0)
                {
                    offset++;
                    count--;
                }
                pad = count > 0 && value[offset] >= 0x80;
            }
            Write(output, (uint)(count + (pad ? 1 : 0)));
            if (pad)
                output.WriteByte(0);
            output.Write(value, offset, count);
        }

        /// <summary>
        /// Writes each argument by its type: byte, bool, uint, int (as uint32), long (as uint64),
        /// string or byte string.
        /// </summary>
        public static void Write(MemoryStreamEx output, object[] values)
        {
            foreach (object value in values)
            {
                if (value is byte)
                    Write(output, (byte)value);
                else if (value is bool)
                    Write(output, (bool)value);
                else if (value is uint)
                    Write(output, (uint)value);
                else if (value is int)
                    Write(output, (uint)(int)value);
                else if (value is long)
                    Write(output, (long)value);
                else if (value is string)
                    Write(output, (string)value);
                else if (value is byte[])
                    Write(output, (byte[])value, false);
                else
                    throw new ArgumentException("Unsupported packet field type.", "values");
            }
        }

        /// <summary>
        /// Hexadecimal form of a handle or other binary field for traces, for example "0a1b".
        /// </summary>
        public static string ToPacketString(byte[] value)
        {
            if (value == null)
                return string.Empty;
            var text = new StringBuilder(value.Length * 2);
            foreach (byte b in value)
                text.Append(b.ToString("x2", CultureInfo.InvariantCulture));
            return text.ToString();
        }
    }
}
