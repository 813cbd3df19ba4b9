/*
 * Gives RSA on the parameters stored by ImportParameters, with PKCS #1 v1.5 signatures. VerifyData
 * raises the signature to the public exponent and compares the result with the encoding that
 * Encode builds from the hash. SignData raises that same encoding to the private exponent through
 * the Chinese remainder theorem, using P, Q, DP, DQ and InverseQ. Both use a block length of
 * KeySizeBytes, which ImportParameters sets from the modulus.
 */
using System;
using System.Numerics;
using System.Security.Cryptography;

using Quatezo.Net;

namespace Quatezo.Security.Cryptography
{
	/// <summary>
	/// RSA on BigInteger with PKCS #1 v1.5 signatures (RFC 8017, sections 8.2 and 9.2): the
	/// library's own implementation, used unless SecuritySettings.FipsAlgorithmsOnly is set.
	/// </summary>
	internal class AltRsa : RSA
	{
		private RSAParameters _parameters;

		public override string KeyExchangeAlgorithm
		{
			get { return null; }
		}

		public override string SignatureAlgorithm
		{
			get { return "RSA"; }
		}

		public override RSAParameters ExportParameters(bool includePrivateParameters)
		{
			// Without the private parts only the modulus and exponent leave the object.
			if (!includePrivateParameters)
				return new RSAParameters { Modulus = _parameters.Modulus, Exponent = _parameters.Exponent };
			return _parameters;
		}

		public override void ImportParameters(RSAParameters parameters)
		{
			_parameters = parameters;
			// The key size is the modulus's byte count as an unsigned number times 8, so 256 bytes
			// give 2048 bits.
			KeySizeValue = parameters.Modulus.ToBigInteger().ToUnsignedBigEndian().Length * 8;
		}

		/// <summary>
		/// Hashes data and checks the signature against the DigestInfo of the hash.
		/// </summary>
		public bool VerifyData(byte[] data, HashAlgorithm hash, byte[] signature)
		{
			BigInteger n = _parameters.Modulus.ToBigInteger();
			BigInteger s = signature.ToBigInteger();
			// A value not below n is no valid signature representative.
			if (s >= n)
				return false;
			byte[] expected = Encode(hash, data, KeySizeBytes);
			// Padding to the key length keeps the leading 00 of the encoding, so both arrays line
			// up byte for byte.
			byte[] actual = BigInteger.ModPow(s, _parameters.Exponent.ToBigInteger(), n).ToUnsignedBigEndian(KeySizeBytes);
			// CryptographicEquals reads every byte with no early exit, so timing does not show
			// where the first difference lies.
			return expected != null && actual.Length == expected.Length && CryptographicEquals(actual, expected);
		}

		public byte[] SignData(byte[] data, HashAlgorithm hash)
		{
			BigInteger m = Encode(hash, data, KeySizeBytes).ToBigInteger();
			BigInteger p = _parameters.P.ToBigInteger();
			BigInteger q = _parameters.Q.ToBigInteger();
			// Chinese remainder theorem: m^d mod n from the two half-size exponentiations.
			BigInteger m1 = BigInteger.ModPow(m, _parameters.DP.ToBigInteger(), p);
			BigInteger m2 = BigInteger.ModPow(m, _parameters.DQ.ToBigInteger(), q);
			// C#'s % keeps the dividend's sign, so a negative m1 - m2 can give a negative h, which
			// is moved into 0 to p-1.
			BigInteger h = (_parameters.InverseQ.ToBigInteger() * (m1 - m2)) % p;
			if (h.Sign < 0)
				h += p;
			// m2 + h·q is m^d mod n, padded to the key length.
			return (m2 + h * q).ToUnsignedBigEndian(KeySizeBytes);
		}

		private int KeySizeBytes
		{
			// Rounds bits up to whole bytes: 2047 bits give 256.
			get { return (KeySizeValue + 7) / 8; }
		}

		/// <summary>
		/// EMSA-PKCS1-v1_5: 00 01 FF..FF 00 DigestInfo(hash of data).
		/// </summary>
		private static byte[] Encode(HashAlgorithm hash, byte[] data, int length)
		{
			byte[] digest = hash.ComputeHash(data);
			// Any hash that is not SHA1, MD5 or SHA256 is taken to be SHA512.
			byte[] oid = CryptoConfig.EncodeOID(CryptoConfig.MapNameToOID(hash is SHA1 ? "SHA1" : hash is MD5 ? "MD5" : hash is SHA256 ? "SHA256" : "SHA512"));
			// DigestInfo ::= SEQUENCE { SEQUENCE { oid, NULL }, OCTET STRING digest }
			int algorithmLength = oid.Length + 2;
			// For SHA-256 the encoded OID is 11 bytes, so algorithmLength is 13 and infoLength is
			// 2+2+13+2+32 = 51.
			int infoLength = 2 + 2 + algorithmLength + 2 + digest.Length;
			// The 11 covers 00 01, at least eight FF bytes and the 00 separator.
			if (length < infoLength + 11)
				throw new CryptographicException("Key is too short for the hash.");
			var em = new byte[length];
			em[1] = 1;
			// The byte just before the DigestInfo stays 0 as the separator.
			for (int i = 2; i < length - infoLength - 1; i++)
				em[i] = 0xFF;
			int k = length - infoLength;
			em[k++] = 0x30;
			// Each length is written as one byte, the short DER form.
			em[k++] = (byte)(infoLength - 2);
			em[k++] = 0x30;
			em[k++] = (byte)algorithmLength;
			Array.Copy(oid, 0, em, k, oid.Length);
			k += oid.Length;
			em[k++] = 0x05;
			em[k++] = 0x00;
			em[k++] = 0x04;
			em[k++] = (byte)digest.Length;
			Array.Copy(digest, 0, em, k, digest.Length);
			return em;
		}

		private static bool CryptographicEquals(byte[] a, byte[] b)
		{
			int difference = 0;
			for (int i = 0; i < a.Length; i++)
				difference |= a[i] ^ b[i];
			return difference == 0;
		}
	}
}
