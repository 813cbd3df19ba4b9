using System;
using System.Collections.Generic;
using System.Net;
using System.Text;

using Quatezo.IO;

namespace Quatezo.Net
{
	/// <summary>
	/// The connection protocol (RFC 4254): opening channels, global requests.
	/// </summary>
	internal partial class SshCom
	{
		private readonly Dictionary<uint, SecureChannel> _channels = new Dictionary<uint, SecureChannel>();
		private uint _nextChannelId;

		/// <summary>
		/// Opens a session channel, for a command or a subsystem.
		/// </summary>
		public SecureChannel OpenSession()
		{
			return OpenChannel(SecureChannelType.Session, null);
		}

		public SecureChannel OpenTcpIpTunnel(IPEndPoint remoteEP)
		{
			return OpenTcpIpTunnel(remoteEP.Address.ToString(), remoteEP.Port);
		}

		/// <summary>
		/// Opens a direct-tcpip channel: the server connects to host and port and relays
		/// (section 7.2).
		/// </summary>
		public SecureChannel OpenTcpIpTunnel(string host, int port)
		{
			var origin = _socket.LocalEndPoint as IPEndPoint;
			var extra = new MemoryStreamEx(Encoding.UTF8);
			Packet.Write(extra, host);
			Packet.Write(extra, (uint)port);
			Packet.Write(extra, origin == null ? "127.0.0.1" : origin.Address.ToString());
			Packet.Write(extra, (uint)(origin == null ? 0 : origin.Port));
			return OpenChannel(SecureChannelType.DirectTcpIp, extra);
		}

		private SecureChannel OpenChannel(SecureChannelType type, MemoryStreamEx extra)
		{
			SecureChannel channel;
			lock (_sync)
			{
				channel = new SecureChannel(this, type, _nextChannelId++);
				_channels.Add(channel.LocalId, channel);
			}
			MemoryStreamEx open = CreatePayload(PckTransPacketType.SSH_MSG_CHANNEL_OPEN);
			Packet.Write(open, type == SecureChannelType.Session ? "session" : "direct-tcpip");
			Packet.Write(open, channel.LocalId);
			Packet.Write(open, (uint)SecureChannel.WindowSize);
			Packet.Write(open, (uint)SecureChannel.MaximumPacket);
			if (extra != null)
				open.Write(extra.GetBuffer(), 0, (int)extra.Length);
			Send(open);
			channel.WaitOpen();
			return channel;
		}

		internal void RemoveChannel(SecureChannel channel)
		{
			lock (_sync)
			{
				_channels.Remove(channel.LocalId);
			}
		}

		/// <summary>
		/// The server may not open channels to this client (no forwarding was asked for).
		/// </summary>
		private void RefuseChannel(SshPacketParser open)
		{
			open.ReadString();
			uint sender = open.ReadUInt32();
			MemoryStreamEx failure = CreatePayload(PckTransPacketType.SSH_MSG_CHANNEL_OPEN_FAILURE);
			Packet.Write(failure, sender);
			Packet.Write(failure, 1u); // SSH_OPEN_ADMINISTRATIVELY_PROHIBITED
			Packet.Write(failure, "Not supported.");
			Packet.Write(failure, string.Empty);
			Send(failure);
		}

		/// <summary>
		/// Sends a global request that wants a reply and waits for it: any reply shows that the
		/// server is alive, since servers refuse requests they do not know.
		/// </summary>
		public void KeepAlive()
		{
			MemoryStreamEx request = CreatePayload(PckTransPacketType.SSH_MSG_GLOBAL_REQUEST);
			Packet.Write(request, "keepalive@openssh.com");
			Packet.Write(request, true);
			Send(request);
			byte[] reply = WaitReply();
			if (reply[0] == (byte)PckTransPacketType.SSH_MSG_REQUEST_SUCCESS)
				new PckConnectRequestSuccess(reply, 0, reply.Length, Encoding.UTF8, PckTransGlobalRequestType.General);
			else if (reply[0] != (byte)PckTransPacketType.SSH_MSG_REQUEST_FAILURE)
				throw new SshException(DisconnectReason.ProtocolError, "Unexpected reply " + reply[0] + " to the keep-alive request.");
		}
	}
}
