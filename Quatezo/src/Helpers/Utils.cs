/*
 * Provides static helpers: a shared pseudo-random integer source, a buffered cryptographic random
 * filler, and a big-endian 32-bit integer reader.
 */
using System;
using System.Security.Cryptography;

namespace Quatezo.Helpers
{
    internal abstract class Utils
    {
        private static Random _rnd = new Random();

        private Utils()
        {
        }

        /// <summary>
        /// The upper bound is exclusive, as with Random.Next, so GetRandom(1, 6) yields 1 through
        /// 5.
        /// </summary>
        public static int GetRandom(int min, int max)
        {
            return _rnd.Next(min, max);
        }

        #region Random Generator
        private static byte[] _randomBuffer;
        private static int _randomBufferAvailableBytes;
        private static RandomNumberGenerator _rng;

        public static void RandomFill(byte[] buffer, int offset, int count)
        {
            // Double-checked creation: the outer test skips the lock once the generator exists,
            // and the inner test stops two racing threads from each creating one.
            if (_rng == null)
            {
                lock (typeof(Utils))
                {
                    if (_rng == null)
                    {
                        _rng = RandomNumberGenerator.Create();
                        _randomBuffer = new byte[1024];
                    }
                }
            }

            lock (_rng)
            {
                while (count > 0)
                {
                    if (_randomBufferAvailableBytes == 0)
                    {
                        _rng.GetBytes(_randomBuffer);
                        _randomBufferAvailableBytes = _randomBuffer.Length;
                    }

                    int chunk = count;
                    if (chunk > _randomBufferAvailableBytes)
                    {
                        chunk = _randomBufferAvailableBytes;
                    }
                    // Unused bytes are at the end of the buffer, so reading starts at Length minus
                    // available; with 1024 bytes and 1000 available, copying starts at index 24.
                    System.Array.Copy(_randomBuffer, _randomBuffer.Length - _randomBufferAvailableBytes,
                                      buffer, offset, chunk);

                    count -= chunk;
                    offset += chunk;
                    _randomBufferAvailableBytes -= chunk;
                }
            }
        }
        #endregion

        public static uint ToUInt32(byte[] buffer, int offset)
        {
            // Reads four bytes with the most significant first, so bytes 0x01 0x02 0x03 0x04 give
            // 0x01020304.
            return (uint)((buffer[offset]) << 24 | (buffer[offset + 1]) << 16 | (buffer[offset + 2]) << 8 | (buffer[offset + 3]));
        }
    }
}
