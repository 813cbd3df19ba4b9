/*
 * Builds an SFTP remove request for one path. Write emits the type byte, the request id and the
 * path, and ToString gives a log line.
 */
using System.Globalization;

namespace Quatezo.Net {
	internal class PckFxpRemove : Packet {
		private readonly string _filename;
		private readonly uint _requestId;

		public PckFxpRemove(uint requestId, string path) {
			_requestId = requestId;
			_filename = path;
		}

		public override string ToString() {
			// The path is quoted, so an empty path shows as ''.
			return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_REMOVE, Path:'{0}', Id:{1}", _filename, _requestId);
		}

		public override void Write(Quatezo.IO.MemoryStreamEx output) {
			// The SSH_FXP_REMOVE type byte is written before the request id and path.
			Write(output, (byte)SshPacketType.SSH_FXP_REMOVE);
			Write(output, _requestId);
			Write(output, _filename);
		}
	}
}
