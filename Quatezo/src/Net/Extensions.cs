using System;
using System.Numerics;

namespace Quatezo.Net
{
	#region Extension methods

	/// <summary>
	/// Conversions between BigInteger and the unsigned big-endian byte strings that SSH, PEM and
	/// the RSA and DSA parameter structures use.
	/// </summary>
	internal static class SshExtensions
	{
		public static BigInteger ToBigInteger(this byte[] unsignedBigEndian)
		{
			var littleEndian = new byte[unsignedBigEndian.Length + 1];
			for (int i = 0; i < unsignedBigEndian.Length; i++)
				littleEndian[i] = unsignedBigEndian[unsignedBigEndian.Length - 1 - i];
			return new BigInteger(littleEndian);
		}

		/// <summary>
		/// Unsigned big-endian bytes of a non-negative number, left-padded with zeros to length
		/// when length is given (RSAParameters and DSAParameters want fixed lengths).
		/// </summary>
		public static byte[] ToUnsignedBigEndian(this BigInteger value, int length = 0)
		{
			byte[] littleEndian = value.ToByteArray();
			int count = littleEndian.Length;
			while (count > 1 && littleEndian[count - 1] == 0)
				count--;
			var result = new byte[Math.Max(count, length)];
			for (int i = 0; i < count; i++)
				result[result.Length - 1 - i] = littleEndian[i];
			return result;
		}

		/// <summary>
		/// floor(pi * 2^bits), from Machin's formula pi = 16 atan(1/5) - 4 atan(1/239). The
		/// Diffie-Hellman primes (RFC 2409, section 6.2; RFC 3526) and Blowfish's initial tables
		/// are defined by the digits of pi.
		/// </summary>
		public static BigInteger PiBits(int bits)
		{
			int scale = bits + 64;
			BigInteger pi = 16 * ArcTanInverse(5, scale) - 4 * ArcTanInverse(239, scale);
			return pi >> 64;
		}

		private static BigInteger ArcTanInverse(int x, int scale)
		{
			BigInteger term = (BigInteger.One << scale) / x;
			BigInteger sum = term;
			BigInteger square = x * x;
			for (int k = 1; !term.IsZero; k++)
			{
				term /= square;
				if ((k & 1) == 1)
					sum -= term / (2 * k + 1);
				else
					sum += term / (2 * k + 1);
			}
			return sum;
		}
	}

	#endregion

	#region SshExtendedDataService

	/// <summary>
	/// Handles the extended data (stderr) that arrives on a channel according to its
	/// SecureChannelExtendedDataMode.
	/// </summary>
	internal static class SshExtendedDataService
	{
		/// <summary>
		/// Returns true when the data goes to the channel's normal data stream; discarded data is
		/// handed back to the window at once.
		/// </summary>
		public static bool Deliver(SecureChannelExtendedDataMode mode)
		{
			return mode == SecureChannelExtendedDataMode.TreatAsNormalData;
		}
	}

	#endregion
}
