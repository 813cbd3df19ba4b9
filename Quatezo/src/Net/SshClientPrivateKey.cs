/*
 * Loads an RSA or DSA private key from PEM-framed text and then gives its SSH public key blob and
 * SHA-1 signature blobs. Load picks the path by the PEM label: OpenSSH keys go to LoadOpenSsh,
 * while PKCS #1 and DSA keys are first decrypted by DecryptPem when a DEK-Info header is present
 * and are then parsed with DerReader. Both paths end in SetRsa or SetDsa. These fill the parameter
 * struct and check the key's arithmetic, so a wrong passphrase that decrypts to garbage is
 * reported as WrongPassphrase. PublicKey and Sign then branch on _algorithmName.
 */
using System;
using System.IO;
using System.Numerics;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;

using Quatezo.IO;
using Quatezo.Security;
using Quatezo.Security.Cryptography;

namespace Quatezo.Net
{
	/// <summary>
	/// An RSA or DSA private key for public key authentication, read from a key file, its text
	/// or a stream, in the formats that ssh-keygen writes: "OPENSSH PRIVATE KEY" (optionally
	/// encrypted with bcrypt_pbkdf and AES) and PEM's "RSA/DSA PRIVATE KEY" (optionally
	/// encrypted as Proc-Type 4,ENCRYPTED with DEK-Info).
	/// </summary>
	internal class SshClientPrivateKey
	{
		/// <summary>
		/// Only the struct that matches _algorithmName is filled; the other keeps its default.
		/// </summary>
		private RSAParameters _rsa;
		private DSAParameters _dsa;
		/// <summary>
		/// Any value other than "ssh-rsa" sends PublicKey and Sign down the DSA branch.
		/// </summary>
		private string _algorithmName;

		/// <summary>
		/// keyFileOrText is the text of a key ("-----BEGIN ...") or the path of a key file.
		/// </summary>
		public SshClientPrivateKey(string keyFileOrText, string passphrase)
		{
			// Any text without the BEGIN marker is taken as a file path and read from disk.
			Load(keyFileOrText.Contains("-----BEGIN ") ? keyFileOrText : File.ReadAllText(keyFileOrText), passphrase);
		}

		public SshClientPrivateKey(Stream stream, string passphrase)
		{
			Load(new StreamReader(stream, Encoding.ASCII).ReadToEnd(), passphrase);
		}

		/// <summary>
		/// "ssh-rsa" or "ssh-dss".
		/// </summary>
		public string AlgorithmName
		{
			get { return _algorithmName; }
		}

		/// <summary>
		/// The public key blob (RFC 4253, section 6.6).
		/// </summary>
		public byte[] PublicKey
		{
			get
			{
				var blob = new MemoryStreamEx(Encoding.ASCII);
				Packet.Write(blob, _algorithmName);
				// The ssh-rsa blob orders the exponent before the modulus; ssh-dss orders p, q, g,
				// y.
				if (_algorithmName == "ssh-rsa")
				{
					Packet.Write(blob, _rsa.Exponent, true);
					Packet.Write(blob, _rsa.Modulus, true);
				}
				else
				{
					Packet.Write(blob, _dsa.P, true);
					Packet.Write(blob, _dsa.Q, true);
					Packet.Write(blob, _dsa.G, true);
					Packet.Write(blob, _dsa.Y, true);
				}
				return blob.ToArray();
			}
		}

		/// <summary>
		/// Signs data with SHA-1 and returns the signature blob.
		/// </summary>
		public byte[] Sign(byte[] data)
		{
			byte[] signature;
			if (_algorithmName == "ssh-rsa")
			{
				// The FIPS setting picks the platform providers; otherwise the AltRsa and AltDsa
				// classes sign. The DSA provider's SignData without a hash argument uses SHA-1.
				if (SecuritySettings.FipsAlgorithmsOnly)
				{
					using (var rsa = new RSACryptoServiceProvider())
					{
						rsa.ImportParameters(_rsa);
						signature = rsa.SignData(data, SHA1.Create());
					}
				}
				else
				{
					using (var rsa = new AltRsa())
					{
						rsa.ImportParameters(_rsa);
						signature = rsa.SignData(data, SHA1.Create());
					}
				}
			}
			else if (SecuritySettings.FipsAlgorithmsOnly)
			{
				using (var dsa = new DSACryptoServiceProvider())
				{
					dsa.ImportParameters(_dsa);
					signature = dsa.SignData(data);
				}
			}
			else
			{
				using (var dsa = new AltDsa())
				{
					dsa.ImportParameters(_dsa);
					signature = dsa.SignData(data, SHA1.Create());
				}
			}
			// The signature blob is the algorithm name followed by the raw signature, each written
			// through Packet.Write.
			var blob = new MemoryStreamEx(Encoding.ASCII);
			Packet.Write(blob, _algorithmName);
			Packet.Write(blob, signature, false);
			return blob.ToArray();
		}

		private void Load(string text, string passphrase)
		{
			// Group 1 is the label, group 2 the "Name: value" header lines and group 3 the base64
			// body. The back reference \1 makes the END label match the BEGIN label.
			Match pem = Regex.Match(text, @"-----BEGIN ([A-Z ]+)-----\r?\n((?:[A-Za-z-]+: .*\r?\n)*)\s*([A-Za-z0-9+/=\s]+?)-----END \1-----");
			if (!pem.Success)
				throw new SshClientException("The private key is not in a known format.", SshExceptionStatus.OperationFailed);
			string label = pem.Groups[1].Value;
			byte[] body = Convert.FromBase64String(pem.Groups[3].Value);
			if (label == "OPENSSH PRIVATE KEY")
			{
				LoadOpenSsh(body, passphrase);
				return;
			}
			// The first hex group is the IV and the salt; without a DEK-Info header the body is
			// parsed as plain DER.
			Match dekInfo = Regex.Match(pem.Groups[2].Value, @"DEK-Info: ([A-Z0-9-]+),([0-9A-Fa-f]+)");
			if (dekInfo.Success)
				body = DecryptPem(body, dekInfo.Groups[1].Value, dekInfo.Groups[2].Value, passphrase);
			try
			{
				var der = new DerReader(body);
				// The first INTEGER is the structure's version number and is discarded.
				der.ReadInteger();
				if (label == "RSA PRIVATE KEY")
				{
					// PKCS #1 stores n, e, d, p, q, dp, dq and qinv in this order, which is also
					// the order of SetRsa's parameters.
					BigInteger n = der.ReadInteger(), e = der.ReadInteger(), d = der.ReadInteger(), p = der.ReadInteger(), q = der.ReadInteger();
					SetRsa(n, e, d, p, q, der.ReadInteger(), der.ReadInteger(), der.ReadInteger());
				}
				else if (label == "DSA PRIVATE KEY")
				{
					SetDsa(der.ReadInteger(), der.ReadInteger(), der.ReadInteger(), der.ReadInteger(), der.ReadInteger());
				}
				else
				{
					throw new SshClientException("Private keys of type " + label + " are not supported.", SshExceptionStatus.OperationFailed);
				}
			}
			catch (Exception x) when (x is IndexOutOfRangeException || x is ArgumentException)
			{
				throw WrongPassphrase();
			}
		}

		/// <summary>
		/// The OpenSSH key format: "openssh-key-v1", cipher, KDF and its options, one public key,
		/// then the private part, encrypted as a whole, starting with a check number twice.
		/// </summary>
		private void LoadOpenSsh(byte[] body, string passphrase)
		{
			// The magic includes its terminating NUL, so it is 15 bytes long.
			const string Magic = "openssh-key-v1\0";
			if (Encoding.ASCII.GetString(body, 0, Math.Min(body.Length, Magic.Length)) != Magic)
				throw new SshClientException("The private key is not in a known format.", SshExceptionStatus.OperationFailed);
			var parser = new SshPacketParser(body, Magic.Length, body.Length - Magic.Length, Encoding.ASCII);
			string cipher = parser.ReadString();
			string kdf = parser.ReadString();
			byte[] kdfOptions = parser.ReadBinary();
			if (parser.ReadUInt32() != 1)
				throw new SshClientException("The key file must hold one key.", SshExceptionStatus.OperationFailed);
			// The public key copy is skipped because the private section repeats every public
			// part.
			parser.ReadBinary();
			byte[] secret = parser.ReadBinary();
			if (cipher != "none")
			{
				if (kdf != "bcrypt" || !cipher.StartsWith("aes", StringComparison.Ordinal))
					throw new SshClientException("Private keys encrypted with " + cipher + " are not supported.", SshExceptionStatus.OperationFailed);
				if (passphrase == null)
					throw WrongPassphrase();
				var options = new SshPacketParser(kdfOptions, 0, kdfOptions.Length, Encoding.ASCII);
				byte[] salt = options.ReadBinary();
				int rounds = (int)options.ReadUInt32();
				// The key size comes from the cipher name: "aes256-ctr" gives "256" and so 32
				// bytes. Another 16 bytes are derived for the IV.
				int keyLength = int.Parse(cipher.Substring(3, 3)) / 8;
				byte[] derived = BcryptPbkdf.DeriveKey(Encoding.UTF8.GetBytes(passphrase), salt, rounds, keyLength + 16);
				var key = new byte[keyLength];
				var iv = new byte[16];
				Array.Copy(derived, key, keyLength);
				Array.Copy(derived, keyLength, iv, 0, 16);
				Aes aes = Aes.Create();
				ICryptoTransform decryptor;
				if (cipher.EndsWith("-ctr", StringComparison.Ordinal))
				{
					decryptor = new CtrTransform(aes, key, iv);
				}
				else
				{
					// No padding is removed, because the encrypted section is already a whole
					// number of cipher blocks.
					aes.Padding = PaddingMode.None;
					decryptor = aes.CreateDecryptor(key, iv);
				}
				secret = decryptor.TransformFinalBlock(secret, 0, secret.Length);
			}
			var parts = new SshPacketParser(secret, 0, secret.Length, Encoding.ASCII);
			// The two check numbers are equal in a correctly decrypted section; a wrong key makes
			// them differ.
			if (parts.ReadUInt32() != parts.ReadUInt32())
				throw WrongPassphrase();
			string type = parts.ReadString();
			if (type == "ssh-rsa")
			{
				// OpenSSH stores iqmp before p and q and stores no CRT exponents. dp and dq are
				// therefore computed as d mod (p-1) and d mod (q-1).
				BigInteger n = parts.ReadMpint(), e = parts.ReadMpint(), d = parts.ReadMpint(), inverseQ = parts.ReadMpint(), p = parts.ReadMpint(), q = parts.ReadMpint();
				SetRsa(n, e, d, p, q, d % (p - 1), d % (q - 1), inverseQ);
			}
			else if (type == "ssh-dss")
			{
				SetDsa(parts.ReadMpint(), parts.ReadMpint(), parts.ReadMpint(), parts.ReadMpint(), parts.ReadMpint());
			}
			else
			{
				throw new SshClientException("Private keys of type " + type + " are not supported.", SshExceptionStatus.OperationFailed);
			}
		}

		/// <summary>
		/// OpenSSL's traditional PEM encryption: the key is MD5(passphrase, salt) chained
		/// (EVP_BytesToKey with one round), the salt the IV's first 8 bytes.
		/// </summary>
		private static byte[] DecryptPem(byte[] body, string algorithm, string ivHex, string passphrase)
		{
			if (passphrase == null)
				throw WrongPassphrase();
			// Two hex digits make one byte: 32 digits give the 16-byte AES IV, 16 digits give the
			// 8-byte 3DES IV.
			var iv = new byte[ivHex.Length / 2];
			for (int i = 0; i < iv.Length; i++)
				iv[i] = Convert.ToByte(ivHex.Substring(i * 2, 2), 16);
			SymmetricAlgorithm cipher;
			int keyLength;
			if (algorithm == "DES-EDE3-CBC")
			{
				cipher = TripleDES.Create();
				keyLength = 24;
			}
			else if (algorithm.StartsWith("AES-", StringComparison.Ordinal) && algorithm.EndsWith("-CBC", StringComparison.Ordinal))
			{
				cipher = Aes.Create();
				// "AES-256-CBC" gives Substring(4, 3) = "256", so the key is 32 bytes.
				keyLength = int.Parse(algorithm.Substring(4, 3)) / 8;
			}
			else
			{
				throw new SshClientException("Private keys encrypted with " + algorithm + " are not supported.", SshExceptionStatus.OperationFailed);
			}
			byte[] password = Encoding.UTF8.GetBytes(passphrase);
			var key = new MemoryStream();
			byte[] digest = new byte[0];
			using (MD5 md5 = MD5.Create())
			{
				// Each round hashes the previous digest, the passphrase and the 8-byte salt,
				// adding 16 bytes. A 24-byte 3DES key takes two rounds, 32 bytes, truncated to 24.
				while (key.Length < keyLength)
				{
					var input = new MemoryStream();
					input.Write(digest, 0, digest.Length);
					input.Write(password, 0, password.Length);
					input.Write(iv, 0, 8);
					digest = md5.ComputeHash(input.ToArray());
					key.Write(digest, 0, digest.Length);
				}
			}
			var keyBytes = new byte[keyLength];
			Array.Copy(key.ToArray(), keyBytes, keyLength);
			try
			{
				// A wrong key usually leaves invalid padding, which throws here. When it does not,
				// the DER checks and SetRsa or SetDsa catch the bad result.
				return cipher.CreateDecryptor(keyBytes, iv).TransformFinalBlock(body, 0, body.Length);
			}
			catch (CryptographicException)
			{
				throw WrongPassphrase();
			}
		}

		private void SetRsa(BigInteger n, BigInteger e, BigInteger d, BigInteger p, BigInteger q, BigInteger dp, BigInteger dq, BigInteger inverseQ)
		{
			_algorithmName = "ssh-rsa";
			// The other fields are padded to the modulus length or half of it, because the
			// RSAParameters importers need those sizes. For example, a 256-byte modulus gives
			// 128-byte primes.
			int length = n.ToUnsignedBigEndian().Length;
			int half = (length + 1) / 2;
			_rsa = new RSAParameters
			{
				Modulus = n.ToUnsignedBigEndian(length),
				Exponent = e.ToUnsignedBigEndian(),
				D = d.ToUnsignedBigEndian(length),
				P = p.ToUnsignedBigEndian(half),
				Q = q.ToUnsignedBigEndian(half),
				DP = dp.ToUnsignedBigEndian(half),
				DQ = dq.ToUnsignedBigEndian(half),
				InverseQ = inverseQ.ToUnsignedBigEndian(half)
			};
			// Raising 2 to e and then to d modulo n returns 2 only when d inverts e, so wrongly
			// decrypted numbers fail this test.
			if (BigInteger.ModPow(BigInteger.ModPow(2, e, n), d, n) != 2)
				throw WrongPassphrase();
		}

		private void SetDsa(BigInteger p, BigInteger q, BigInteger g, BigInteger y, BigInteger x)
		{
			_algorithmName = "ssh-dss";
			// Q and X are padded to 20 bytes, the 160-bit size that ssh-dss keys use.
			int length = p.ToUnsignedBigEndian().Length;
			_dsa = new DSAParameters
			{
				P = p.ToUnsignedBigEndian(length),
				Q = q.ToUnsignedBigEndian(20),
				G = g.ToUnsignedBigEndian(length),
				Y = y.ToUnsignedBigEndian(length),
				X = x.ToUnsignedBigEndian(20)
			};
			// The public y must equal g^x mod p, which ties the private x to the rest of the key.
			if (BigInteger.ModPow(g, x, p) != y)
				throw WrongPassphrase();
		}

		private static SshClientException WrongPassphrase()
		{
			return new SshClientException("The private key cannot be read: the passphrase is wrong or missing.", SshExceptionStatus.OperationFailed);
		}

		/// <summary>
		/// Reads the INTEGERs of a DER SEQUENCE (the PKCS #1 and DSA key structures).
		/// </summary>
		private sealed class DerReader
		{
			private readonly byte[] _data;
			private int _position;

			public DerReader(byte[] data)
			{
				_data = data;
				// The data must open with a SEQUENCE tag (0x30). The sequence length is read only
				// to move past it.
				if (_data[_position++] != 0x30)
					throw WrongPassphrase();
				ReadLength();
			}

			private int ReadLength()
			{
				// Short form is used below 0x80; otherwise the low bits count the length bytes.
				// For example, 0x82 0x01 0x00 gives 256.
				int length = _data[_position++];
				if (length < 0x80)
					return length;
				int count = length & 0x7F;
				length = 0;
				for (int i = 0; i < count; i++)
					length = length << 8 | _data[_position++];
				return length;
			}

			public BigInteger ReadInteger()
			{
				// Each value must carry the INTEGER tag (0x02). Its content bytes are copied whole
				// and handed to ToBigInteger.
				if (_data[_position++] != 0x02)
					throw WrongPassphrase();
				int length = ReadLength();
				var value = new byte[length];
				Array.Copy(_data, _position, value, 0, length);
				_position += length;
				return value.ToBigInteger();
			}
		}
	}
}
