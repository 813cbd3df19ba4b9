using System;
using System.Numerics;
using System.Security.Cryptography;
using System.Text;

using Quatezo.Net;

namespace Quatezo.Security.Cryptography
{
	/// <summary>
	/// bcrypt_pbkdf, the key derivation of passphrase-protected OpenSSH private keys: PBKDF2-like
	/// rounds over SHA-512 of the passphrase and salt, each round an "expensive key schedule"
	/// Blowfish (eksblowfish) that encrypts "OxychromaticBlowfishSwatDynamite" 64 times. The
	/// output bytes are spread over the key with a stride, so that every block of the key needs
	/// every round.
	/// </summary>
	internal static class BcryptPbkdf
	{
		private const int Words = 8;
		private static uint[] _initialState;

		public static byte[] DeriveKey(byte[] password, byte[] salt, int rounds, int length)
		{
			var key = new byte[length];
			int stride = (length + Words * 4 - 1) / (Words * 4);
			int amount = (length + stride - 1) / stride;
			var countSalt = new byte[salt.Length + 4];
			Array.Copy(salt, countSalt, salt.Length);
			using (SHA512 sha512 = SHA512.Create())
			{
				byte[] sha2pass = sha512.ComputeHash(password);
				int remaining = length;
				for (int count = 1; remaining > 0; count++)
				{
					countSalt[salt.Length] = (byte)(count >> 24);
					countSalt[salt.Length + 1] = (byte)(count >> 16);
					countSalt[salt.Length + 2] = (byte)(count >> 8);
					countSalt[salt.Length + 3] = (byte)count;
					byte[] block = Hash(sha2pass, sha512.ComputeHash(countSalt));
					byte[] output = (byte[])block.Clone();
					for (int round = 1; round < rounds; round++)
					{
						block = Hash(sha2pass, sha512.ComputeHash(block));
						for (int i = 0; i < output.Length; i++)
							output[i] ^= block[i];
					}
					amount = Math.Min(amount, remaining);
					int taken;
					for (taken = 0; taken < amount; taken++)
					{
						int destination = taken * stride + (count - 1);
						if (destination >= length)
							break;
						key[destination] = output[taken];
					}
					remaining -= taken;
				}
			}
			return key;
		}

		/// <summary>
		/// bcrypt_hash: eksblowfish keyed by the hashed passphrase and salt.
		/// </summary>
		private static byte[] Hash(byte[] sha2pass, byte[] sha2salt)
		{
			var blowfish = new Blowfish();
			blowfish.ExpandState(sha2salt, sha2pass);
			for (int i = 0; i < 64; i++)
			{
				blowfish.ExpandState(null, sha2salt);
				blowfish.ExpandState(null, sha2pass);
			}
			byte[] magic = Encoding.ASCII.GetBytes("OxychromaticBlowfishSwatDynamite");
			var data = new uint[Words];
			int position = 0;
			for (int i = 0; i < Words; i++)
				data[i] = Blowfish.StreamToWord(magic, ref position);
			for (int i = 0; i < 64; i++)
			{
				for (int j = 0; j < Words; j += 2)
					blowfish.Encipher(ref data[j], ref data[j + 1]);
			}
			// The words leave little-endian.
			var output = new byte[Words * 4];
			for (int i = 0; i < Words; i++)
				BitConverter.GetBytes(data[i]).CopyTo(output, i * 4);
			return output;
		}

		/// <summary>
		/// The Blowfish cipher (Schneier, 1993) with the key schedule steps of eksblowfish. Its
		/// initial P-array and S-boxes are the fraction digits of pi.
		/// </summary>
		private sealed class Blowfish
		{
			private readonly uint[] _p = new uint[18];
			private readonly uint[][] _s = { new uint[256], new uint[256], new uint[256], new uint[256] };

			public Blowfish()
			{
				if (_initialState == null)
				{
					var state = new uint[18 + 4 * 256];
					BigInteger pi = SshExtensions.PiBits(state.Length * 32);
					for (int i = 0; i < state.Length; i++)
						state[i] = (uint)((pi >> ((state.Length - 1 - i) * 32)) & uint.MaxValue);
					_initialState = state;
				}
				Array.Copy(_initialState, _p, 18);
				for (int i = 0; i < 4; i++)
					Array.Copy(_initialState, 18 + i * 256, _s[i], 0, 256);
			}

			public static uint StreamToWord(byte[] data, ref int position)
			{
				uint word = 0;
				for (int i = 0; i < 4; i++)
				{
					if (position >= data.Length)
						position = 0;
					word = word << 8 | data[position++];
				}
				return word;
			}

			private uint F(uint x)
			{
				return ((_s[0][x >> 24] + _s[1][(x >> 16) & 0xFF]) ^ _s[2][(x >> 8) & 0xFF]) + _s[3][x & 0xFF];
			}

			public void Encipher(ref uint left, ref uint right)
			{
				uint l = left ^ _p[0];
				uint r = right;
				for (int i = 1; i <= 16; i += 2)
				{
					r ^= F(l) ^ _p[i];
					l ^= F(r) ^ _p[i + 1];
				}
				left = r ^ _p[17];
				right = l;
			}

			/// <summary>
			/// XORs the key into the P-array, then replaces P and the S-boxes by the chained
			/// encryption of zeros, each block first XORed with the next words of data when data
			/// is given.
			/// </summary>
			public void ExpandState(byte[] data, byte[] key)
			{
				int position = 0;
				for (int i = 0; i < 18; i++)
					_p[i] ^= StreamToWord(key, ref position);
				position = 0;
				uint left = 0;
				uint right = 0;
				for (int i = 0; i < 18 + 4 * 256; i += 2)
				{
					if (data != null)
					{
						left ^= StreamToWord(data, ref position);
						right ^= StreamToWord(data, ref position);
					}
					Encipher(ref left, ref right);
					if (i < 18)
					{
						_p[i] = left;
						_p[i + 1] = right;
					}
					else
					{
						_s[(i - 18) / 256][(i - 18) % 256] = left;
						_s[(i - 18) / 256][(i - 18) % 256 + 1] = right;
					}
				}
			}
		}
	}
}
