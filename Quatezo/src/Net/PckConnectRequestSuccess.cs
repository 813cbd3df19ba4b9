/*
 * Parses or writes an SSH_MSG_REQUEST_SUCCESS packet, the answer to a global request. Whether any
 * data follows the message byte depends on which kind of request it answers, so the caller must
 * pass that kind in.
 */
using System;
using System.Text;

using Quatezo.IO;
using System.Globalization;

namespace Quatezo.Net
{
	internal class PckConnectRequestSuccess : Packet
	{
		private readonly object[] _arguments;

		public PckConnectRequestSuccess(byte[] buffer, int offset, int count, Encoding encoding, PckTransGlobalRequestType kind)
		{
			var parser = new SshPacketParser(buffer, offset, count, encoding);

			// Any other first byte, such as REQUEST_FAILURE (82), throws a protocol error.
			byte packetType = parser.ReadByte();
			if (packetType != (byte)PckTransPacketType.SSH_MSG_REQUEST_SUCCESS)
				throw new SshException(DisconnectReason.ProtocolError, string.Format(CultureInfo.InvariantCulture, "Unexpected packet {0}.", new object[] { packetType }));

			switch (kind)
			{
				case PckTransGlobalRequestType.General:
				case PckTransGlobalRequestType.TcpForwardWithoutPort:
					this._arguments = new object[0];
					break;

				// Only this kind carries data: one uint32 after the message byte, kept boxed as
				// the single argument.
				case PckTransGlobalRequestType.TcpForwardWithPort:
					this._arguments = new object[1];
					this._arguments[0] = parser.ReadUInt32();
					break;

				default:
					throw new NotSupportedException();
			}
		}

		public PckConnectRequestSuccess()
		{
		}

		public object[] Arguments { get { return this._arguments; } }

		public override void Write(MemoryStreamEx output)
		{
			Write(output, (byte)PckTransPacketType.SSH_MSG_REQUEST_SUCCESS);
			Write(output, this._arguments);
		}
	}

}
