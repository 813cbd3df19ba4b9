using System.Numerics;
using System.Security.Cryptography;
using System.Text;

namespace Quatezo.Net
{
	/// <summary>
	/// The server's Diffie-Hellman reply: SSH_MSG_KEXDH_REPLY (RFC 4253, section 8) or
	/// SSH_MSG_KEX_DH_GEX_REPLY (RFC 4419, section 3), which carry the same fields: the host key
	/// K_S, the server's public value f and the signature of the exchange hash.
	/// </summary>
	internal class PckTransportKexDhReply : Packet
	{
		private readonly byte[] _hostKey;
		private readonly BigInteger _f;
		private readonly byte[] _signature;

		public PckTransportKexDhReply(byte[] buffer, int offset, int count, PckTransPacketType type)
		{
			var parser = new SshPacketParser(buffer, offset, count, Encoding.ASCII);
			byte packetType = parser.ReadByte();
			if (packetType != (byte)type)
				throw new SshException(DisconnectReason.ProtocolError, "Unexpected packet " + packetType + " during key exchange.");
			_hostKey = parser.ReadBinary();
			_f = parser.ReadMpint();
			_signature = parser.ReadBinary();
		}

		/// <summary>
		/// K_S, the host key blob.
		/// </summary>
		public byte[] HostKey
		{
			get { return _hostKey; }
		}

		public BigInteger F
		{
			get { return _f; }
		}

		/// <summary>
		/// The signature blob: the algorithm name and the signature bytes.
		/// </summary>
		public byte[] Signature
		{
			get { return _signature; }
		}

		/// <summary>
		/// The bare signature bytes inside the signature blob.
		/// </summary>
		public byte[] GetSignatureBytes()
		{
			var parser = new SshPacketParser(_signature, 0, _signature.Length, Encoding.ASCII);
			parser.ReadString();
			return parser.ReadBinary();
		}

		public RSAParameters GetRSAParameters()
		{
			SshPacketParser parser = OpenKey("ssh-rsa");
			var rsa = new RSAParameters();
			rsa.Exponent = parser.ReadMpint().ToUnsignedBigEndian();
			rsa.Modulus = parser.ReadMpint().ToUnsignedBigEndian();
			return rsa;
		}

		public DSAParameters GetDSAParameters()
		{
			SshPacketParser parser = OpenKey("ssh-dss");
			BigInteger p = parser.ReadMpint();
			BigInteger q = parser.ReadMpint();
			BigInteger g = parser.ReadMpint();
			BigInteger y = parser.ReadMpint();
			var dsa = new DSAParameters();
			dsa.P = p.ToUnsignedBigEndian();
			dsa.Q = q.ToUnsignedBigEndian(20);
			dsa.G = g.ToUnsignedBigEndian(dsa.P.Length);
			dsa.Y = y.ToUnsignedBigEndian(dsa.P.Length);
			return dsa;
		}

		private SshPacketParser OpenKey(string algorithm)
		{
			var parser = new SshPacketParser(_hostKey, 0, _hostKey.Length, Encoding.ASCII);
			if (parser.ReadString() != algorithm)
				throw new SshException(DisconnectReason.KeyExchangeFailed, "The host key is not of the agreed type " + algorithm + ".");
			return parser;
		}
	}
}
