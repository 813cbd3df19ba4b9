/*
 * Verifies and makes DSA signatures by modular arithmetic on the parameters that ImportParameters
 * stores, so ImportParameters must come first. Verification unpacks r and s from the signature,
 * derives w, u1 and u2 from them and the hash, and compares the recomputed value with r. Signing
 * draws a random k and packs r and s into a fixed 40-byte signature. Dispose holds nothing to
 * release.
 */
using System;
using System.Numerics;
using System.Security.Cryptography;

using Quatezo.Helpers;
using Quatezo.Net;

namespace Quatezo.Security.Cryptography
{
	/// <summary>
	/// DSA on BigInteger (FIPS 186): the library's own implementation, used unless
	/// SecuritySettings.FipsAlgorithmsOnly is set. Signatures are r and s of 20 bytes each, as
	/// ssh-dss carries them (RFC 4253, section 6.6).
	/// </summary>
	internal class AltDsa : IDisposable
	{
		private DSAParameters _parameters;

		public void ImportParameters(DSAParameters parameters)
		{
			_parameters = parameters;
		}

		public bool VerifyData(byte[] data, HashAlgorithm hash, byte[] signature)
		{
			// The signature is r then s at 20 bytes each, so any other length fails before any
			// arithmetic.
			if (signature.Length != 40)
				return false;
			BigInteger p = _parameters.P.ToBigInteger();
			BigInteger q = _parameters.Q.ToBigInteger();
			BigInteger r = Half(signature, 0).ToBigInteger();
			BigInteger s = Half(signature, 20).ToBigInteger();
			// DSA accepts only 0 < r < q and 0 < s < q.
			if (r.IsZero || s.IsZero || r >= q || s >= q)
				return false;
			// The inverse of s mod q, by Fermat's little theorem with prime q: s^(q-2) mod q.
			BigInteger w = BigInteger.ModPow(s, q - 2, q);
			BigInteger u1 = hash.ComputeHash(data).ToBigInteger() * w % q;
			BigInteger u2 = r * w % q;
			// v = (g^u1 · y^u2 mod p) mod q, which equals r for a valid signature.
			BigInteger v = BigInteger.ModPow(_parameters.G.ToBigInteger(), u1, p) * BigInteger.ModPow(_parameters.Y.ToBigInteger(), u2, p) % p % q;
			return v == r;
		}

		public byte[] SignData(byte[] data, HashAlgorithm hash)
		{
			BigInteger p = _parameters.P.ToBigInteger();
			BigInteger q = _parameters.Q.ToBigInteger();
			BigInteger x = _parameters.X.ToBigInteger();
			BigInteger h = hash.ComputeHash(data).ToBigInteger();
			while (true)
			{
				// Eight bytes more than q makes the reduction mod (q-1) nearly uniform; adding 1
				// puts k in 1 to q-1.
				var random = new byte[_parameters.Q.Length + 8];
				Utils.RandomFill(random, 0, random.Length);
				BigInteger k = random.ToBigInteger() % (q - 1) + 1;
				BigInteger r = BigInteger.ModPow(_parameters.G.ToBigInteger(), k, p) % q;
				BigInteger s = BigInteger.ModPow(k, q - 2, q) * (h + x * r) % q;
				// A zero r or s would be rejected by VerifyData, so another k is drawn.
				if (r.IsZero || s.IsZero)
					continue;
				var signature = new byte[40];
				// Each value is padded to 20 big-endian bytes so that r and s keep fixed places.
				Array.Copy(r.ToUnsignedBigEndian(20), 0, signature, 0, 20);
				Array.Copy(s.ToUnsignedBigEndian(20), 0, signature, 20, 20);
				return signature;
			}
		}

		private static byte[] Half(byte[] signature, int offset)
		{
			var half = new byte[20];
			Array.Copy(signature, offset, half, 0, 20);
			return half;
		}

		public void Dispose()
		{
		}
	}
}
