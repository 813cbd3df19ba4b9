using System.Globalization;

namespace Quatezo.Net {
	/// <summary>
	/// Request to delete the remote file at the given path.
	/// </summary>
	internal class PckFxpRemove : Packet {
		private readonly string _filename;
		private readonly uint _requestId;

		public PckFxpRemove(uint requestId, string path) {
			_requestId = requestId;
			_filename = path;
		}

		public override string ToString() {
			var value = CultureInfo.InvariantCulture;
			var format = "SSH_FXP_REMOVE, Path:'{0}', Id:{1}";
			var args = new object[2];
			args[0] = _filename;
			args[1] = _requestId;
			return string.Format(value, format, args);
		}

		public override void Write(Quatezo.IO.MemoryStreamEx output) {
			// The SSH_FXP_REMOVE type byte is written before the request id and path.
			Write(output, (byte)SshPacketType.SSH_FXP_REMOVE);
			Write(output, _requestId);
			Write(output, _filename);
		}
	}
}
