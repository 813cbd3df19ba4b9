using System;
using System.IO;

/// <summary>
/// Running CRC-32 using the reflected polynomial 0xEDB88320, with the register inverted on reset
/// and on read.
/// </summary>
internal class Crc32
    {
        uint crc;
        // per byte CRC lookup table
        static uint[] crcTable;

        /// <summary>
        /// Intialise a new instance of the <see cref="Crc32"/>
        /// class.
        /// </summary>
        public Crc32()
        {
            InitialiseLookupTableMembers();
            Reset();
        }

        private static void InitialiseLookupTableMembers()
        {
            // The table is shared by all instances and built lazily. This check is not
            // synchronised.
            if (crcTable == null) {
                crcTable = new uint[256];
                for (int i = 0; i < 256; i++) {
                    uint value = (uint)i;
                    for (int j = 8; j > 0; j--) {
                        uint lsbit = value & 1;
                        value >>= 1;
                        if (lsbit != 0) {
                            value ^= 0xEDB88320;
                        }
                    }
                    crcTable[i] = value;
                }
            }
        }

        public void Update(byte[] buffer)
        {
            Update(buffer, 0, buffer.Length);
        }

        /// <summary>
        /// Add the contents of a stream to the calculation
        /// </summary>
        /// <param name="stream">Data to add to calculation</param>
        public void Update(Stream stream)
        {
            byte[] buffer = new byte[1024];
            while (true) {
                int read = stream.Read(buffer, 0, buffer.Length);
                // A read of zero means end of stream, so that is where the calculation ends.
                if (read == 0) {
                    return;
                }
                Update(buffer, 0, read);
            }
        }

        public void Update(Stream stream, long length)
        {
            byte[] buffer = new byte[1024];
            // Consumes at most length bytes and stops early if the stream ends first.
            while (length > 0L) {
                int read = (int)Math.Min(length, buffer.Length);
                read = stream.Read(buffer, 0, read);
                if (read == 0) {
                    return;
                }
                Update(buffer, 0, read);
                length -= read;
            }
        }

        /// <summary>
        /// Add a block of data to the running CRC calculation.
        /// </summary>
        /// <param name="buffer">The data block to add</param>
        /// <param name="offset">The offset into the data block to start at</param>
        /// <param name="count">The number of bytes to use in the data block.</param>
        public void Update(byte[] buffer, int offset, int count)
        {
            for (int i = 0; i < count; i++) {
                // This processes one byte per table lookup, starting with the low byte of the
                // register.
                crc = (crc >> 8) ^ crcTable[(buffer[offset++] ^ crc) & 0xff];
            }
        }

        /// <summary>
        /// Add a file contents to the CRC calculation
        /// </summary>
        /// <param name="fileName">The file contents to add</param>
        public void Update(string fileName)
        {
            using (Stream stream = File.OpenRead(fileName)) {
                Update(stream);
            }
        }

        public void Update(string fileName, long offset, long length)
        {
            using (Stream stream = File.OpenRead(fileName)) {
                stream.Position = offset;
                Update(stream, length);
            }
        }

        /// <summary>
        /// Reset the CRC.
        /// </summary>
        public void Reset()
        {
            // Starting from all ones means leading zero bytes still change the result.
            crc = ~0u;
        }

        /// <summary>
        /// Get the current CRC value
        /// </summary>
        /// <value>The CRC value</value>
        public long Value
        {
            get
            {
                // The final inversion gives the standard CRC-32. Setting Value inverts again, so a
                // saved value can be resumed.
                return ~crc;
            }
            set
            {
                crc = ~(uint)value;
            }
        }
    }
