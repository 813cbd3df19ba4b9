using System;
using System.Numerics;
using System.Text;

namespace Quatezo.Net
{
    /// <summary>
    /// Reads the SSH data types (RFC 4251, section 5) from a packet payload, front to back. It
    /// serves the transport packets and the SFTP packets alike; a read past the end throws.
    /// </summary>
    internal class SshPacketParser
    {
        private readonly byte[] _buffer;
        private readonly int _end;
        private readonly Encoding _encoding;
        private int _position;

        public SshPacketParser(byte[] buffer, int offset, int count, Encoding encoding)
        {
            _buffer = buffer;
            _position = offset;
            _end = offset + count;
            _encoding = encoding;
        }

        public int Remaining
        {
            get { return _end - _position; }
        }

        public int Position
        {
            get { return _position; }
        }

        private int Take(int count)
        {
            if (count < 0 || count > Remaining)
                throw new SshException(DisconnectReason.ProtocolError, "Packet is shorter than its fields.");
            int start = _position;
            _position += count;
            return start;
        }

        public byte ReadByte()
        {
            return _buffer[Take(1)];
        }

        public bool ReadBoolean()
        {
            return ReadByte() != 0;
        }

        public uint ReadUInt32()
        {
            int i = Take(4);
            return (uint)(_buffer[i] << 24 | _buffer[i + 1] << 16 | _buffer[i + 2] << 8 | _buffer[i + 3]);
        }

        public ulong ReadUInt64()
        {
            return (ulong)ReadUInt32() << 32 | ReadUInt32();
        }

        public byte[] ReadBytes(int count)
        {
            var value = new byte[count];
            Array.Copy(_buffer, Take(count), value, 0, count);
            return value;
        }

        /// <summary>
        /// Reads a byte string with its length.
        /// </summary>
        public byte[] ReadBinary()
        {
            return ReadBytes((int)ReadUInt32());
        }

        public string ReadString()
        {
            int count = (int)ReadUInt32();
            return _encoding.GetString(_buffer, Take(count), count);
        }

        /// <summary>
        /// Reads an mpint as a non-negative number (the protocol sends no negative ones).
        /// </summary>
        public BigInteger ReadMpint()
        {
            return ReadBinary().ToBigInteger();
        }

        public string[] ReadNameList()
        {
            string list = ReadString();
            return list.Length == 0 ? new string[0] : list.Split(',');
        }
    }
}
