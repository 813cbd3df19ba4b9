/*
 * Builds an SFTP fstat request for an open handle. Write serializes it as the type byte, the
 * request id and the handle.
 */
using System.Globalization;

namespace Quatezo.Net {
	internal class PckFxpFStat : Packet {
		private readonly byte[] _handle;
		private readonly uint _requestId;

		/// <summary>
		/// The handle array is kept by reference, so any change to it before Write shows up in the
		/// output.
		/// </summary>
		public PckFxpFStat(uint requestId, byte[] handle, int version) {
			_requestId = requestId;
			_handle = handle;
		}

		public override string ToString() {
			return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_FSTAT, Handle:0x{0}, Id:{1}", ToPacketString(_handle), _requestId);
		}

		public override void Write(Quatezo.IO.MemoryStreamEx output) {
			// The SSH_FXP_FSTAT type byte must precede the request id.
			Write(output, (byte)SshPacketType.SSH_FXP_FSTAT);
			Write(output, _requestId);
			Write(output, _handle, false);
		}
	}
}
