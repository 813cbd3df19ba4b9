using System.Numerics;
using System.Security.Cryptography;

using Quatezo.Helpers;
using Quatezo.IO;

namespace Quatezo.Net
{
	/// <summary>
	/// diffie-hellman-group1-sha1 and diffie-hellman-group14-sha1 (RFC 4253, section 8): one
	/// exchange over a fixed group, with SHA-1 as the exchange hash.
	/// </summary>
	internal class DiffieHellmanNegotiation : SshNegotiation
	{
		private readonly BigInteger _p;
		private readonly BigInteger _g;

		public DiffieHellmanNegotiation(BigInteger p, BigInteger g)
		{
			_p = p;
			_g = g;
		}

		/// <summary>
		/// The Oakley group 2 prime of 1024 bits (RFC 2409, section 6.2), used by group1.
		/// </summary>
		public static BigInteger Group2Prime
		{
			get { return OakleyPrime(1024, 129093); }
		}

		/// <summary>
		/// The 2048-bit MODP group 14 prime (RFC 3526, section 3).
		/// </summary>
		public static BigInteger Group14Prime
		{
			get { return OakleyPrime(2048, 124476); }
		}

		/// <summary>
		/// p = 2^n - 2^(n-64) - 1 + 2^64 * (floor(2^(n-130) * pi) + offset), as both RFCs define
		/// their primes.
		/// </summary>
		private static BigInteger OakleyPrime(int bits, int offset)
		{
			BigInteger one = BigInteger.One;
			return (one << bits) - (one << (bits - 64)) - 1 + ((SshExtensions.PiBits(bits - 130) + offset) << 64);
		}

		public override void Negotiate(SshCom session, byte[] V_C, byte[] V_S, byte[] I_C, byte[] I_S, out byte[] K, out byte[] H, out byte[] K_S, out byte[] C_S)
		{
			BigInteger x;
			BigInteger e = CreateExchangeValue(_p, _g, out x);
			MemoryStreamEx init = session.CreatePayload(PckTransPacketType.SSH_MSG_KEXDH_INIT);
			Packet.Write(init, e.ToUnsignedBigEndian(), true);
			session.SendKexPacket(init);

			byte[] payload = session.ReceiveKexPacket();
			var reply = new PckTransportKexDhReply(payload, 0, payload.Length, PckTransPacketType.SSH_MSG_KEXDH_REPLY);
			K = SharedSecret(reply.F, x, _p);
			using (HashAlgorithm hash = SHA1.Create())
			{
				HashStart(hash, V_C, V_S, I_C, I_S, reply.HostKey);
				HashFinish(hash, e, reply.F, K);
				H = hash.Hash;
			}
			Validate(session.HostKeyAlgorithm, H, reply.GetSignatureBytes(), reply);
			K_S = reply.HostKey;
			C_S = reply.Signature;
		}

		/// <summary>
		/// Picks the secret exponent x and returns e = g^x mod p.
		/// </summary>
		protected static BigInteger CreateExchangeValue(BigInteger p, BigInteger g, out BigInteger x)
		{
			var random = new byte[64];
			Utils.RandomFill(random, 0, random.Length);
			x = random.ToBigInteger() % (p - 3) + 2;
			return BigInteger.ModPow(g, x, p);
		}

		/// <summary>
		/// K = f^x mod p as an mpint body, after checking that f lies in [2, p-2].
		/// </summary>
		protected static byte[] SharedSecret(BigInteger f, BigInteger x, BigInteger p)
		{
			if (f <= BigInteger.One || f >= p - 1)
				throw new SshException(DisconnectReason.KeyExchangeFailed, "The server's Diffie-Hellman value is out of range.");
			return Mpint(BigInteger.ModPow(f, x, p));
		}

		/// <summary>
		/// Two's complement big-endian bytes: the body of an mpint.
		/// </summary>
		protected static byte[] Mpint(BigInteger value)
		{
			byte[] bytes = value.ToByteArray();
			System.Array.Reverse(bytes);
			return bytes;
		}

		protected static void HashStart(HashAlgorithm hash, byte[] V_C, byte[] V_S, byte[] I_C, byte[] I_S, byte[] K_S)
		{
			TransformBlock(hash, V_C);
			TransformBlock(hash, V_S);
			TransformBlock(hash, I_C);
			TransformBlock(hash, I_S);
			TransformBlock(hash, K_S);
		}

		protected static void HashFinish(HashAlgorithm hash, BigInteger e, BigInteger f, byte[] K)
		{
			TransformBlock(hash, Mpint(e));
			TransformBlock(hash, Mpint(f));
			TransformBlock(hash, K);
			hash.TransformFinalBlock(new byte[0], 0, 0);
		}
	}

	/// <summary>
	/// diffie-hellman-group-exchange-sha1 (RFC 4419): the server picks the group from the sizes
	/// that the client asks for.
	/// </summary>
	internal class GroupExchangeNegotiation : DiffieHellmanNegotiation
	{
		private const uint MinimumBits = 1024;
		private const uint PreferredBits = 2048;
		private const uint MaximumBits = 8192;

		public GroupExchangeNegotiation()
			: base(BigInteger.Zero, BigInteger.Zero)
		{
		}

		public override void Negotiate(SshCom session, byte[] V_C, byte[] V_S, byte[] I_C, byte[] I_S, out byte[] K, out byte[] H, out byte[] K_S, out byte[] C_S)
		{
			MemoryStreamEx request = session.CreatePayload(PckTransPacketType.SSH_MSG_KEX_DH_GEX_REQUEST);
			Packet.Write(request, MinimumBits);
			Packet.Write(request, PreferredBits);
			Packet.Write(request, MaximumBits);
			session.SendKexPacket(request);

			byte[] payload = session.ReceiveKexPacket();
			var group = new SshPacketParser(payload, 0, payload.Length, System.Text.Encoding.ASCII);
			if (group.ReadByte() != (byte)PckTransPacketType.SSH_MSG_KEX_DH_GEX_GROUP)
				throw new SshException(DisconnectReason.ProtocolError, "Expected the server's group.");
			BigInteger p = group.ReadMpint();
			BigInteger g = group.ReadMpint();
			if (p.ToUnsignedBigEndian().Length * 8 < MinimumBits)
				throw new SshException(DisconnectReason.KeyExchangeFailed, "The server's group is too small.");

			BigInteger x;
			BigInteger e = CreateExchangeValue(p, g, out x);
			MemoryStreamEx init = session.CreatePayload(PckTransPacketType.SSH_MSG_KEX_DH_GEX_INIT);
			Packet.Write(init, e.ToUnsignedBigEndian(), true);
			session.SendKexPacket(init);

			payload = session.ReceiveKexPacket();
			var reply = new PckTransportKexDhReply(payload, 0, payload.Length, PckTransPacketType.SSH_MSG_KEX_DH_GEX_REPLY);
			K = SharedSecret(reply.F, x, p);
			using (HashAlgorithm hash = SHA1.Create())
			{
				HashStart(hash, V_C, V_S, I_C, I_S, reply.HostKey);
				foreach (uint bits in new[] { MinimumBits, PreferredBits, MaximumBits })
				{
					byte[] value = { (byte)(bits >> 24), (byte)(bits >> 16), (byte)(bits >> 8), (byte)bits };
					hash.TransformBlock(value, 0, 4, value, 0);
				}
				TransformBlock(hash, Mpint(p));
				TransformBlock(hash, Mpint(g));
				HashFinish(hash, e, reply.F, K);
				H = hash.Hash;
			}
			Validate(session.HostKeyAlgorithm, H, reply.GetSignatureBytes(), reply);
			K_S = reply.HostKey;
			C_S = reply.Signature;
		}
	}
}
