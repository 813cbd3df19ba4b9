using System;
using System.Net.Sockets;
using System.Text;

using Quatezo.IO;

namespace Quatezo.Net
{
	#region Enumerations

	enum SecureChannelState
	{
		None = 0,
		Connected,
		Closed
	}

	enum SecureChannelType
	{
		Session = 0,
		DirectTcpIp,
		ForwardedTcpIp
	}

	/// <summary>
	/// Decides what happens to extended-data packets received on a channel.
	/// </summary>
	enum SecureChannelExtendedDataMode
	{
		/// <summary>
		/// Extended data packets are discarded.
		/// </summary>
		Discard = 0,

		/// <summary>
		/// Extended data is delivered together with the normal data stream.
		/// </summary>
		TreatAsNormalData
	}

	#endregion

	/// <summary>
	/// One channel of an SshCom session (RFC 4254): a session running a command or a subsystem,
	/// or a direct-tcpip tunnel. Data waits in a buffer as large as the window granted to the
	/// server, which grows back as the caller reads. Every wait ends after the session's Timeout
	/// counted from the last ResetTimeout.
	/// </summary>
	internal class SecureChannel
	{
		internal const int WindowSize = 1048576;
		internal const int MaximumPacket = 32768;

		private readonly SshCom _session;
		private readonly object _sync;
		private readonly SecureChannelType _type;
		private readonly uint _localId;
		private uint _remoteId;
		private SecureChannelState _state = SecureChannelState.None;
		private string _openFailure;
		private uint _remoteWindow;
		private uint _remoteMaximumPacket;
		private uint _localWindow = WindowSize;
		private uint _consumed;
		private readonly RBuffer _data = new RBuffer(WindowSize);
		private bool _eofReceived;
		private bool _connectionLost;
		private bool _closeSent;
		private SecureChannelRequestResult _requestResult;
		private SecureChannelExitStatus _exitStatus;
		private SecureChannelExtendedDataMode _extendedDataMode = SecureChannelExtendedDataMode.Discard;
		private int _lastActivity = Environment.TickCount;

		internal SecureChannel(SshCom session, SecureChannelType type, uint localId)
		{
			_session = session;
			_sync = session.SyncRoot;
			_type = type;
			_localId = localId;
		}

		public SshCom Session
		{
			get { return _session; }
		}

		public SecureChannelType ChannelType
		{
			get { return _type; }
		}

		internal uint LocalId
		{
			get { return _localId; }
		}

		public SecureChannelState ChannelState
		{
			get { return _state; }
		}

		/// <summary>
		/// Bytes received and not yet read.
		/// </summary>
		public int Available
		{
			get { return _data.Length; }
		}

		/// <summary>
		/// How the command ended, once the server has told (before it closes the channel);
		/// otherwise null.
		/// </summary>
		public SecureChannelExitStatus ExitStatus
		{
			get { return _exitStatus; }
		}

		/// <summary>
		/// What becomes of extended data (the command's standard error): discarded by default.
		/// </summary>
		public SecureChannelExtendedDataMode ExtendedDataMode
		{
			get { return _extendedDataMode; }
			set { _extendedDataMode = value; }
		}

		private int Deadline
		{
			get { return _lastActivity + _session.Timeout; }
		}

		public void ResetTimeout()
		{
			_lastActivity = Environment.TickCount;
		}

		/// <summary>
		/// Handles the packets that have arrived for the session; with wait, and none there, waits
		/// for the next one.
		/// </summary>
		public void ProcessIfAvailable(bool wait)
		{
			if (wait)
			{
				long read = _session.PacketsRead;
				_session.WaitFor(() => _session.PacketsRead != read, Deadline);
			}
			_session.WaitFor(() => false, Deadline, true);
		}

		/// <summary>
		/// Like Socket.Poll: readable when data is there or no more will come, writable while the
		/// server's window is open.
		/// </summary>
		public bool Poll(int microSeconds, SelectMode mode)
		{
			int deadline = Environment.TickCount + microSeconds / 1000;
			switch (mode)
			{
				case SelectMode.SelectRead:
					_session.WaitFor(() => false, deadline, true);
					return _session.WaitFor(() => _data.Length > 0 || _eofReceived || _state != SecureChannelState.Connected, deadline);
				case SelectMode.SelectWrite:
					_session.WaitFor(() => false, deadline, true);
					return _session.WaitFor(() => _remoteWindow > 0 || _state != SecureChannelState.Connected, deadline) && _state == SecureChannelState.Connected;
				default:
					return false;
			}
		}

		/// <summary>
		/// Reads what has arrived, waiting for data if none has; 0 once the server has sent EOF or
		/// the channel is closed.
		/// </summary>
		public int Receive(byte[] buffer, int offset, int count)
		{
			ResetTimeout();
			while (true)
			{
				lock (_sync)
				{
					if (_data.Length > 0)
					{
						int read = _data.Read(buffer, offset, count);
						Consumed((uint)read);
						return read;
					}
					if (_connectionLost && !_eofReceived)
						throw _session.Failed();
					if (_eofReceived || _state != SecureChannelState.Connected)
						return 0;
				}
				if (!_session.WaitFor(() => _data.Length > 0 || _eofReceived || _state != SecureChannelState.Connected, Deadline))
					throw Timeout();
			}
		}

		/// <summary>
		/// Sends all of buffer in packets as large as the server's window and packet size allow,
		/// waiting for the window to open when it is exhausted.
		/// </summary>
		public int Send(byte[] buffer, int offset, int count)
		{
			ResetTimeout();
			int sent = 0;
			while (sent < count)
			{
				int chunk;
				lock (_sync)
				{
					if (_state != SecureChannelState.Connected || _closeSent)
						throw new SshClientException("The channel is closed.", SshExceptionStatus.ConnectionClosed);
					chunk = (int)Math.Min((uint)(count - sent), Math.Min(_remoteWindow, Math.Min(_remoteMaximumPacket, MaximumPacket)));
					_remoteWindow -= (uint)chunk;
				}
				if (chunk == 0)
				{
					if (!_session.WaitFor(() => _remoteWindow > 0 || _state != SecureChannelState.Connected, Deadline))
						throw Timeout();
					continue;
				}
				MemoryStreamEx data = CreatePayload(PckTransPacketType.SSH_MSG_CHANNEL_DATA);
				Packet.Write(data, buffer, offset + sent, chunk, false);
				_session.Send(data);
				sent += chunk;
			}
			return sent;
		}

		/// <summary>
		/// Starts a subsystem, such as "sftp", on a session channel.
		/// </summary>
		public void SendSubsystemRequest(string subsystem)
		{
			Request("subsystem", subsystem);
		}

		/// <summary>
		/// Runs a command on a session channel.
		/// </summary>
		public void ExecuteCommand(string command)
		{
			Request("exec", command);
		}

		/// <summary>
		/// Closes the channel and waits (up to the timeout) for the server's close, taking in what
		/// arrives before it, such as the exit status.
		/// </summary>
		public void Close()
		{
			ResetTimeout();
			lock (_sync)
			{
				if (_state != SecureChannelState.Connected)
				{
					_state = SecureChannelState.Closed;
					_session.RemoveChannel(this);
					return;
				}
				SendClose();
			}
			try
			{
				_session.WaitFor(() => _state == SecureChannelState.Closed, Deadline);
			}
			catch (SshException)
			{
			}
			lock (_sync)
			{
				_state = SecureChannelState.Closed;
				_session.RemoveChannel(this);
			}
		}

		/// <summary>
		/// Waits for the server's answer to the channel open.
		/// </summary>
		internal void WaitOpen()
		{
			if (!_session.WaitFor(() => _state != SecureChannelState.None, Deadline))
			{
				_session.RemoveChannel(this);
				throw Timeout();
			}
			if (_openFailure != null)
			{
				_session.RemoveChannel(this);
				throw new SshClientException("The server refused the channel: " + _openFailure, SshExceptionStatus.OperationFailed);
			}
		}

		/// <summary>
		/// The session has ended: nothing more will arrive. After a lost connection, Receive
		/// fails rather than report an end that the server never sent.
		/// </summary>
		internal void OnSessionClosed(bool connectionLost)
		{
			_state = SecureChannelState.Closed;
			_connectionLost = connectionLost;
		}

		/// <summary>
		/// Handles a channel packet, under the session's lock; parser stands after the recipient
		/// channel number.
		/// </summary>
		internal void Dispatch(byte[] payload, SshPacketParser parser)
		{
			switch ((PckTransPacketType)payload[0])
			{
				case PckTransPacketType.SSH_MSG_CHANNEL_OPEN_CONFIRMATION:
					_remoteId = parser.ReadUInt32();
					_remoteWindow = parser.ReadUInt32();
					_remoteMaximumPacket = parser.ReadUInt32();
					_state = SecureChannelState.Connected;
					break;
				case PckTransPacketType.SSH_MSG_CHANNEL_OPEN_FAILURE:
					parser.ReadUInt32();
					_openFailure = parser.ReadString();
					_state = SecureChannelState.Closed;
					break;
				case PckTransPacketType.SSH_MSG_CHANNEL_WINDOW_ADJUST:
					_remoteWindow += parser.ReadUInt32();
					break;
				case PckTransPacketType.SSH_MSG_CHANNEL_DATA:
					Take(payload, parser, true);
					break;
				case PckTransPacketType.SSH_MSG_CHANNEL_EXTENDED_DATA:
					parser.ReadUInt32();
					Take(payload, parser, SshExtendedDataService.Deliver(_extendedDataMode));
					break;
				case PckTransPacketType.SSH_MSG_CHANNEL_EOF:
					_eofReceived = true;
					break;
				case PckTransPacketType.SSH_MSG_CHANNEL_CLOSE:
					if (!_closeSent && _state == SecureChannelState.Connected)
						SendClose();
					_state = SecureChannelState.Closed;
					_session.RemoveChannel(this);
					break;
				case PckTransPacketType.SSH_MSG_CHANNEL_REQUEST:
					TakeRequest(parser);
					break;
				case PckTransPacketType.SSH_MSG_CHANNEL_SUCCESS:
					_requestResult = SecureChannelRequestResult.Ok;
					break;
				case PckTransPacketType.SSH_MSG_CHANNEL_FAILURE:
					_requestResult = SecureChannelRequestResult.Failure;
					break;
			}
		}

		private void Take(byte[] payload, SshPacketParser parser, bool deliver)
		{
			uint length = parser.ReadUInt32();
			if (length > _localWindow || length > parser.Remaining)
				throw new SshException(DisconnectReason.ProtocolError, "The server sent more than the channel's window.");
			_localWindow -= length;
			if (deliver)
				_data.Write(payload, parser.Position, (int)length);
			else
				Consumed(length);
		}

		/// <summary>
		/// Gives read or discarded bytes back to the server's window once half of it is used.
		/// </summary>
		private void Consumed(uint count)
		{
			_consumed += count;
			if (_consumed < WindowSize / 2 || _state != SecureChannelState.Connected)
				return;
			MemoryStreamEx adjust = CreatePayload(PckTransPacketType.SSH_MSG_CHANNEL_WINDOW_ADJUST);
			Packet.Write(adjust, _consumed);
			_session.Send(adjust);
			_localWindow += _consumed;
			_consumed = 0;
		}

		/// <summary>
		/// The requests a server sends on a session channel (section 6.10); others are refused.
		/// </summary>
		private void TakeRequest(SshPacketParser parser)
		{
			string request = parser.ReadString();
			bool wantReply = parser.ReadBoolean();
			if (request == "exit-status")
			{
				_exitStatus = new SecureChannelExitStatus();
				_exitStatus.SetExitCode(parser.ReadUInt32());
			}
			else if (request == "exit-signal")
			{
				_exitStatus = new SecureChannelExitStatus();
				_exitStatus.SetExitSignal(parser.ReadString(), parser.ReadBoolean(), parser.ReadString());
			}
			else if (wantReply)
			{
				_session.Send(CreatePayload(PckTransPacketType.SSH_MSG_CHANNEL_FAILURE));
			}
		}

		/// <summary>
		/// Sends a channel request that wants a reply, with one string argument, and waits for
		/// the answer.
		/// </summary>
		private void Request(string request, string argument)
		{
			ResetTimeout();
			_requestResult = SecureChannelRequestResult.None;
			MemoryStreamEx message = CreatePayload(PckTransPacketType.SSH_MSG_CHANNEL_REQUEST);
			Packet.Write(message, request);
			Packet.Write(message, true);
			Packet.Write(message, argument);
			_session.Send(message);
			if (!_session.WaitFor(() => _requestResult != SecureChannelRequestResult.None || _state != SecureChannelState.Connected, Deadline))
				throw Timeout();
			if (_requestResult != SecureChannelRequestResult.Ok)
				throw new SshClientException("The server refused the " + request + " request \"" + argument + "\".", SshExceptionStatus.OperationFailed);
		}

		private void SendClose()
		{
			_closeSent = true;
			_session.Send(CreatePayload(PckTransPacketType.SSH_MSG_CHANNEL_CLOSE));
		}

		/// <summary>
		/// A channel message to the server, with its channel number written.
		/// </summary>
		private MemoryStreamEx CreatePayload(PckTransPacketType type)
		{
			MemoryStreamEx payload = _session.CreatePayload(type);
			Packet.Write(payload, _remoteId);
			return payload;
		}

		private static SshClientException Timeout()
		{
			return new SshClientException("Timeout exceeded.", SshExceptionStatus.Timeout);
		}
	}
}
