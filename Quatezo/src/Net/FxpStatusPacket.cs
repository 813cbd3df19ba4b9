/*
 * Parses an SFTP status reply from a byte range into its request id, status code and message, and
 * exposes them read-only. ToString formats all three for logging.
 */
using System;
using System.Globalization;
using System.Text;

namespace Quatezo.Net {
	internal class FxpStatusPacket : Packet {
		private readonly uint _code;
		private readonly string _message;
		private readonly uint _requestId;

		/// <summary>
		/// The fields are read in wire order: type byte, request id, code, then message. Each read
		/// moves the parser forward, so reordering these reads would misparse the reply.
		/// </summary>
		public FxpStatusPacket(byte[] buffer, int offset, int count, System.Text.Encoding encoding) {
			SshPacketParser sshPacketParser = new SshPacketParser(buffer, offset, count, encoding);
			// Any leading type byte other than SSH_FXP_STATUS means the buffer holds a different
			// message.
			if (sshPacketParser.ReadByte() != (byte)SshPacketType.SSH_FXP_STATUS) {
				throw new System.InvalidOperationException("Invalid message.");
			}
			this._requestId = sshPacketParser.ReadUInt32();
			this._code = sshPacketParser.ReadUInt32();
			// If the reply ends right after the code, the message is left empty and no read is
			// attempted.
			this._message = ((sshPacketParser.Remaining <= 0) ? string.Empty : sshPacketParser.ReadString());
		}

		public uint Code => _code;
		public string Message => _message;
		public uint RequestId => _requestId;

		public override string ToString() {
			return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_STATUS, Code:{0}, Msg:'{1}', Id:{2}", _code, _message, _requestId);
		}
	}
}
