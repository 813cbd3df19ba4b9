using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Org.BouncyCastle.Crypto.Digests;

namespace Quatezo.Net
{
	/// <summary>
	/// The NTLM messages of an HTTP CONNECT proxy login (MS-NLMP): NEGOTIATE, then AUTHENTICATE
	/// with an NTLMv2 response to the server's CHALLENGE. The framework has no NTLM client that
	/// hands out these messages for a connection of one's own, so they are made here.
	/// </summary>
	internal static class NtlmAuthentication
	{
		private static readonly byte[] Signature = Encoding.ASCII.GetBytes("NTLMSSP\0");

		/// <summary>
		/// Unicode, OEM, request target, NTLM, always sign, extended session security, 128 and 56
		/// bit.
		/// </summary>
		private const uint Flags = 0xA0088207;

		public static byte[] Negotiate()
		{
			var message = new MemoryStream();
			Write(message, Signature);
			Write(message, 1u);
			Write(message, Flags);
			// Empty domain and workstation fields, pointing at the end of the message.
			Write(message, 0u);
			Write(message, 32u);
			Write(message, 0u);
			Write(message, 32u);
			return message.ToArray();
		}

		/// <summary>
		/// The AUTHENTICATE message that answers a CHALLENGE message.
		/// </summary>
		public static byte[] Authenticate(byte[] challenge, string user, string password, string domain)
		{
			if (challenge.Length < 32 || BitConverter.ToUInt32(challenge, 8) != 2)
				throw new ProxySocketException("The proxy server sent an invalid NTLM challenge.", ProxySocketExceptionStatus.ProtocolError, null);
			var serverChallenge = new byte[8];
			Array.Copy(challenge, 24, serverChallenge, 0, 8);
			byte[] targetInfo = new byte[0];
			if (challenge.Length >= 48 && (BitConverter.ToUInt32(challenge, 20) & 0x00800000) != 0)
			{
				targetInfo = new byte[BitConverter.ToUInt16(challenge, 40)];
				Array.Copy(challenge, BitConverter.ToInt32(challenge, 44), targetInfo, 0, targetInfo.Length);
			}
			var clientChallenge = new byte[8];
			new RNGCryptoServiceProvider().GetBytes(clientChallenge);
			byte[] key = NtOwfV2(user, domain ?? "", password ?? "");
			byte[] lm = Response(key, serverChallenge, clientChallenge);
			byte[] nt = Response(key, serverChallenge, Blob(DateTime.UtcNow.ToFileTimeUtc(), clientChallenge, targetInfo));
			byte[][] payload = { lm, nt, Unicode(domain ?? ""), Unicode(user), Unicode(Environment.MachineName), new byte[0] };

			var message = new MemoryStream();
			Write(message, Signature);
			Write(message, 3u);
			uint offset = 64;
			foreach (byte[] field in payload)
			{
				Write(message, (uint)(field.Length | field.Length << 16));
				Write(message, offset);
				offset += (uint)field.Length;
			}
			Write(message, Flags & BitConverter.ToUInt32(challenge, 20));
			foreach (byte[] field in payload)
				Write(message, field);
			return message.ToArray();
		}

		/// <summary>
		/// NTOWFv2: the HMAC-MD5, keyed with the MD4 hash of the password, of the upper-case user
		/// name and the domain.
		/// </summary>
		internal static byte[] NtOwfV2(string user, string domain, string password)
		{
			byte[] data = Unicode(password);
			var md4 = new MD4Digest();
			md4.BlockUpdate(data, 0, data.Length);
			var hash = new byte[16];
			md4.DoFinal(hash, 0);
			return new HMACMD5(hash).ComputeHash(Unicode(user.ToUpperInvariant() + domain));
		}

		/// <summary>
		/// The client's part of an NTLMv2 response: version, time, client challenge and the
		/// server's target information.
		/// </summary>
		internal static byte[] Blob(long time, byte[] clientChallenge, byte[] targetInfo)
		{
			var blob = new MemoryStream();
			Write(blob, new byte[] { 1, 1, 0, 0, 0, 0, 0, 0 });
			Write(blob, BitConverter.GetBytes(time));
			Write(blob, clientChallenge);
			Write(blob, 0u);
			Write(blob, targetInfo);
			Write(blob, 0u);
			return blob.ToArray();
		}

		/// <summary>
		/// HMAC-MD5 of the server challenge and the client's part, followed by that part: the
		/// NTLMv2 response for a blob, the LMv2 response for the bare client challenge.
		/// </summary>
		internal static byte[] Response(byte[] key, byte[] serverChallenge, byte[] clientPart)
		{
			var data = new byte[serverChallenge.Length + clientPart.Length];
			serverChallenge.CopyTo(data, 0);
			clientPart.CopyTo(data, serverChallenge.Length);
			byte[] proof = new HMACMD5(key).ComputeHash(data);
			var response = new byte[proof.Length + clientPart.Length];
			proof.CopyTo(response, 0);
			clientPart.CopyTo(response, proof.Length);
			return response;
		}

		private static byte[] Unicode(string text)
		{
			return Encoding.Unicode.GetBytes(text);
		}

		private static void Write(MemoryStream stream, uint value)
		{
			Write(stream, BitConverter.GetBytes(value));
		}

		private static void Write(MemoryStream stream, byte[] data)
		{
			stream.Write(data, 0, data.Length);
		}
	}
}
